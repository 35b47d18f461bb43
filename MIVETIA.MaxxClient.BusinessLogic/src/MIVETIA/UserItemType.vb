' Kind of user entry; None is the zero default.
Imports MIVETIA.MaxxClient
Namespace Global.MIVETIA
	Public Enum [UserItemType]
		None
		User
		Group
	End Enum
End Namespace
