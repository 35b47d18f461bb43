''' <summary>
'''     PropertyName für ColumnDisplay-Spalte
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public NotInheritable Class ColumnPropertyNameAttribute
    Inherits Attribute

    ''' <summary>
    '''     PropertyName für ColumnDisplay-Spalte
    ''' </summary>
    Public Sub New(ByVal PropertyName As String)
        ' Keeps the name exactly as passed; an empty or Nothing name is stored unchanged.
        _strPropertyName = PropertyName
    End Sub

    ''' <summary>
    '''     PropertyName für ColumnDisplay-Spalte
    ''' </summary>
    Public ReadOnly Property PropertyName As String
        Get
            Return _strPropertyName
        End Get
    End Property

    Private ReadOnly _strPropertyName As String
End Class

''' <summary>
'''     Eigene Klassen von DisableAttribute erben lassen, da values automatisch übernommen werden
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public MustInherit Class DisableAttribute
    Inherits Attribute

    ''' <summary>
    ''' With no arguments, ParamArray passes an empty array, so the list stays empty. Values keep
    ''' their order, and duplicates are kept.
    ''' </summary>
    Protected Sub New(ByVal ParamArray ValuesToDisable As Integer())
        _genValuesToDisable.AddRange(ValuesToDisable)
    End Sub

    ''' <summary>
    ''' Returns the attribute's own list, not a copy, so a caller that adds or removes values
    ''' changes what later reads see.
    ''' </summary>
    Public ReadOnly Property ValuesToDisable As List(Of Integer)
        Get
            Return _genValuesToDisable
        End Get
    End Property

    ''' <summary>
    ''' Created with the field, before the constructor body runs, so AddRange always has a list.
    ''' </summary>
    Private ReadOnly _genValuesToDisable As New List(Of Integer)
End Class

<AttributeUsage(AttributeTargets.Field)>
Public NotInheritable Class DisableSummierungAttribute
    Inherits DisableAttribute

    Public Sub New(ByVal ParamArray ValuesToDisable As Integer())
        ' Passes the values on unchanged; for example, DisableSummierung(1, 3) yields
        ' ValuesToDisable {1, 3}.
        MyBase.New(ValuesToDisable)
    End Sub
End Class

<AttributeUsage(AttributeTargets.Field)>
Public NotInheritable Class DisableDarstellungAttribute
    Inherits DisableAttribute

    Public Sub New(ByVal ParamArray ValuesToDisable As Integer())
        ' Same as DisableSummierungAttribute; only the attribute type tells the two apart.
        MyBase.New(ValuesToDisable)
    End Sub
End Class
