' Identity shared by users and groups: the object id, display name and item type are set only in
' the constructor and have no setters. ToString returns DisplayName, so converting an entry to a
' string yields its name.
Imports MIVETIA.MaxxClient
Namespace Global.MIVETIA
	Public MustInherit Class UserItemBase
		Private _DisplayName As String
		Private _ObjectId As System.Guid
		''' <summary>
		''' The None initializer is always overwritten by the constructor's itemType argument.
		''' </summary>
		Private _ItemType As UserItemType = UserItemType.None

		Sub New(ByVal objectId As System.Guid, ByVal displayName As String, ByVal itemType As UserItemType)
			Me._ObjectId = objectId
			Me._DisplayName = displayName
			Me._ItemType = itemType
		End Sub

		Public ReadOnly Property DisplayName() As String
			Get
				Return Me._DisplayName
			End Get
		End Property

		Public ReadOnly Property ObjectId() As System.Guid
			Get
				Return Me._ObjectId
			End Get
		End Property

		Public ReadOnly Property ItemType() As UserItemType
			Get
				Return Me._ItemType
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return DisplayName
		End Function
	End Class
End Namespace
