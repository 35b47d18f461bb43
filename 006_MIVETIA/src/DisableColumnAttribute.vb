''' <summary>
''' Field attribute, repeatable, holding a list of strings to disable and an Exclusive flag. The
''' ParamArray-only constructor sets Exclusive to False.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=True)> _
Public NotInheritable Class DisableColumnAttribute
    Inherits Attribute

    Public Sub New(ByVal ParamArray ValuesToDisable() As String)
        Me.New(False, ValuesToDisable)
    End Sub
    Public Sub New(ByVal Exclusive As Boolean, ByVal ParamArray ValuesToDisable() As String)
        _booExclusive = Exclusive
        _genValuesToDisable.AddRange(ValuesToDisable)
    End Sub

    ''' <summary>
    ''' The list is created by the field initializer before the constructor body adds to it. The
    ''' getter returns this same list, so callers can change its contents.
    ''' </summary>
    Private _genValuesToDisable As New List(Of String)
    Private _booExclusive As Boolean

    Public ReadOnly Property ValuesToDisable() As List(Of String)
        Get
            Return _genValuesToDisable
        End Get
    End Property
    Public ReadOnly Property Exclusive() As Boolean
        Get
            Return _booExclusive
        End Get
    End Property
End Class
