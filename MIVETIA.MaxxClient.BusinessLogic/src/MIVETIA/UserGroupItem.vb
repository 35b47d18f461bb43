' Group entry whose name becomes its display name, with type UserItemType.Group.
Imports MIVETIA.MaxxClient
Namespace Global.MIVETIA
	Public Class UserGroupItem
		Inherits UserItemBase

		Public Sub New(ByVal objectId As System.Guid, ByVal name As String)
			MyBase.New(objectId, name, UserItemType.Group)
		End Sub

	End Class
End Namespace
