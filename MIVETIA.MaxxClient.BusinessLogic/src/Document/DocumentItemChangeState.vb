' Change states of a document item; None is the zero default.
Namespace Document
	Public Enum DocumentItemChangeState
		None
		Unchanged
		Modified
		Deleted
	End Enum
End Namespace
