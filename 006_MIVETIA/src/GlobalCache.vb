''' <summary>
''' Globale Datenhaltung um die bereits geladenen Objekte allgemein zu halten.
''' </summary>
Public NotInheritable Class GlobalCache
    ''' <summary>
    ''' Read-only ID/Name pair whose values are set only by the constructor.
    ''' </summary>
    Public Structure User
        Private _ID As Integer
        Private _Name As String

        Public Sub New(ID As Integer, Name As String)
            _ID = ID
            _Name = Name
        End Sub
        Public ReadOnly Property ID As Integer
            Get
                Return _ID
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' One process-wide list. The getter hands out this same instance, so whatever callers add is
    ''' what GetUserName searches.
    ''' </summary>
    Private Shared _Users As New List(Of User)
    Public Shared ReadOnly Property Users As List(Of User)
        Get
            Return _Users
        End Get
    End Property

    Private Shared _UsersTimestampGuid As Guid = Guid.Empty
    Public Shared Property UsersTimestampGuid As Guid
        Get
            Return _UsersTimestampGuid
        End Get
        Set(value As Guid)
            _UsersTimestampGuid = value
        End Set
    End Property

    ''' <summary>
    ''' The first match in list order wins. With no match, or an empty name, ID 7 yields "Benutzer
    ''' 7".
    ''' </summary>
    Public Shared Function GetUserName(ID As Integer) As String
        Return If(String.IsNullOrEmpty(Users.Where(Function(b) b.ID = ID).Select(Function(b) b.Name).FirstOrDefault), String.Format("Benutzer {0}", ID), Users.Where(Function(b) b.ID = ID).Select(Function(b) b.Name).FirstOrDefault)
    End Function

    ''' <summary>
    ''' The private constructor limits the class to its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
