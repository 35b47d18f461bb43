' Describes one sort key of a query: the field's internal name and whether it sorts ascending. The
' public constructor takes a field definition and uses its internal name.
Imports MIVETIA.MaxxClient.List

Namespace Query
Public Class OrderByElement

	Public Sub New(field As FieldDefinition, ascending As Boolean)
		Me.New(field.InternalName, ascending)
	End Sub

	Friend Sub New(name As String, ascending As Boolean)
		MyBase.New()
		Me._Name = name
		Me._Ascending = ascending
	End Sub

	Public ReadOnly Property Name As String
		Get
			Return Me._Name
		End Get
	End Property
	Dim _Name As String = Nothing

	Public ReadOnly Property Ascending As Boolean
		Get
			Return Me._Ascending
		End Get
	End Property
	Dim _Ascending As Boolean = Nothing

End Class
End Namespace
