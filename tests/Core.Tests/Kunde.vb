''' <summary>
''' Business objects of the tests: a customer with a required name and a list of contacts, a stored record.
''' </summary>
Public Class Kunde
    Inherits ObjectBase

    Private _strName As String
    ''' <summary>
    ''' Both attributes carry "Name" as their last argument, the same text as the property they sit
    ''' on.
    ''' </summary>
    <MIVETIARequired("Name"), MIVETIAStringLength(10, "Name")>
    Public Property Name As String
        Get
            Return _strName
        End Get
        Set(value As String)
            ' The setter does not write _strName itself. It hands the field and the new value to
            ' the inherited SetProperty, and every setter in these classes follows the same
            ' pattern.
            SetProperty(_strName, value)
        End Set
    End Property

    Private _intRabatt As Integer
    <MIVETIARange(0, 50, "Rabatt")>
    Public Property Rabatt As Integer
        Get
            Return _intRabatt
        End Get
        Set(value As Integer)
            SetProperty(_intRabatt, value)
        End Set
    End Property

    Private _strNotiz As String
    ''' <summary>
    ''' Notiz is the only Kunde property marked ChangeTracking(Mode.None). Name and Rabatt carry no
    ''' such attribute.
    ''' </summary>
    <ChangeTracking(Mode.None)>
    Public Property Notiz As String
        Get
            Return _strNotiz
        End Get
        Set(value As String)
            SetProperty(_strNotiz, value)
        End Set
    End Property

    ''' <summary>
    ''' A ReadOnly property with a New initializer is created once with the object and cannot be
    ''' replaced. Only its contents can change.
    ''' </summary>
    Public ReadOnly Property Kontakte As New ObjectCollection(Of Kontakt)

    Public Overrides Function ToString() As String
        ' Returns Name as it is, so the result is Nothing until a name is set.
        Return Name
    End Function
End Class

Public Class Kontakt
    Inherits ObjectBase

    Private _strName As String
    Public Property Name As String
        Get
            Return _strName
        End Get
        Set(value As String)
            SetProperty(_strName, value)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

''' <summary>
''' Beleg declares no members of its own. Everything comes from DataObjectBase, while Kunde and
''' Kontakt derive from ObjectBase.
''' </summary>
Public Class Beleg
    Inherits DataObjectBase
End Class
