' User entry of type User that adds a login name and a user principal name to the base identity.
' Both values are set once in the constructor and can only be read afterwards.
Imports MIVETIA.MaxxClient
Namespace Global.MIVETIA
	Public Class UserItem
		Inherits UserItemBase

		Private _LoginName As String

		Private _UserPrincipalName As String

		Sub New(ByVal objectId As System.Guid, ByVal displayName As String, ByVal loginName As String, ByVal userPrincipalName As String)
			MyBase.New(objectId, displayName, UserItemType.User)
			Me._LoginName = loginName
			Me._UserPrincipalName = userPrincipalName
		End Sub

		Public ReadOnly Property LoginName() As String
			Get
				Return Me._LoginName
			End Get
		End Property

		Public ReadOnly Property UserPrincipalName() As String
			Get
				Return Me._UserPrincipalName
			End Get
		End Property
	End Class
End Namespace
