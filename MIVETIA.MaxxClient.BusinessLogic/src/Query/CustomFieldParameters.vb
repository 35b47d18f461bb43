' Collects the query parameters for the custom fields of one list definition. Each parameter is
' checked against that definition when it is added. Only the parameters that actually filter
' something are handed back.
Namespace Query
Friend Class CustomFieldParameters

#Region "Constructors"

	Friend Sub New(listDefinition As List.ListDefinitionBase)
		MyBase.New
		Me._ListDefinition = listDefinition
	End Sub

#End Region

#Region "Properties"

	Private ReadOnly Property ListDefinition As List.ListDefinitionBase
		Get
			Return _ListDefinition
		End Get
	End Property
	Private _ListDefinition As List.ListDefinitionBase = Nothing

	Private ReadOnly Property CustomFieldParameterList As List(Of QueryParameter)
		Get
			Return _CustomFieldParameterList
		End Get
	End Property
	Dim _CustomFieldParameterList As New List(Of QueryParameter)

#End Region

#Region "Methods"

	Friend Function GetQueryParameters() As IEnumerable(Of QueryParameter)
		' Keeps null and not-null checks, parameters with a value, and groups with members. The
		' LINQ query is deferred, so it reflects the list as it is when enumerated, including any
		' later Clear or Add.
		Return Me.CustomFieldParameterList.Where(Function(p) p.Operator = QueryOperator.IsNull Or p.Operator = QueryOperator.IsNotNull _
											 OrElse p.Value IsNot Nothing _
												Orelse p.ParameterGroup.Count > 0)
	End Function

	Friend Sub ClearCustomFieldParameter()
		Me.CustomFieldParameterList.Clear()
	End Sub

	Friend Sub AddCustomFieldParameter(parameter As QueryParameter)
		' System fields and grouped parameters skip the existence check; adding the same key twice
		' keeps both entries.
		If Not parameter.IsSystemField AndAlso parameter.ParameterGroup.Count = 0 AndAlso Not Me.ListDefinition.FieldDefinitionExists(parameter.Key) Then
			Throw New ArgumentException(String.Format("Custom field '{0}' is not defined.", parameter.Key))
		End If
		Me.CustomFieldParameterList.Add(parameter)
	End Sub

#End Region

End Class
End Namespace
