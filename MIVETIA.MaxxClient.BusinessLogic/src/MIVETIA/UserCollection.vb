' Builds a read-only observable list with users first, followed by groups. The constructor is
' private, so CreateUserCollection is the only way to build one. Users are sorted by DisplayName
' and groups by Name, each group sorted separately, and the two runs are then appended.
Imports MIVETIA.MaxxClient
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports MIVETIA.MaxxClient.DataContracts

Namespace Global.MIVETIA
	Public Class UserCollection
		Inherits ReadOnlyObservableCollection(Of UserItemBase)

		Private Sub New(ByVal userCollection As ObservableCollection(Of UserItemBase))
			MyBase.New(userCollection)
		End Sub

		Public Shared Function CreateUserCollection(ByVal userInfos As IEnumerable(Of UserInfo), ByVal userGroupInfos As IEnumerable(Of UserGroupInfo)) As UserCollection
			Dim result = New List(Of UserItemBase)()
			result.AddRange((From u In userInfos
							  Order By u.DisplayName
							  Select New UserItem(u.ObjectId, u.DisplayName, u.LoginName, u.UserPrincipalName)))
			result.AddRange((From g In userGroupInfos
						  Order By g.Name
						  Select New UserGroupItem(g.ObjectId, g.Name)))
			' The inner ObservableCollection is new and only referenced here, so the contents are
			' fixed once it is built.
			Return New UserCollection(New ObservableCollection(Of UserItemBase)(result))
		End Function

	End Class
End Namespace
