' Presents a user group from a UserGroupInfo for selection. Name and ObjectId are copied once at
' construction, while Selected reads and writes the wrapped info object directly, so the selection
' is held there.
Imports MIVETIA.MaxxClient.DataContracts

Namespace Management.UserGroup
Public Class MaxxUserGroup
    Inherits ObjectBase
    Private _userGroupInfo As UserGroupInfo
    Public Sub New(userGroupInfo As UserGroupInfo)
        _Name = userGroupInfo.Name
        _ObjectId = userGroupInfo.ObjectId
        _userGroupInfo = userGroupInfo
    End Sub

    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Private _ObjectId As Guid
    Public ReadOnly Property ObjectId As Guid
        Get
            Return _ObjectId
        End Get
    End Property

    Public Property Selected As Boolean
        Get
            Return _userGroupInfo.Selected
        End Get
        Set(value As Boolean)
            ' Passing the property ByRef makes Visual Basic copy the value in and write it back to
            ' the info object after SetProperty returns.
            SetProperty(_userGroupInfo.Selected, value, NameOf(Selected))
        End Set
    End Property
End Class

End Namespace
