Namespace List
    ''' <summary>
    ''' Schema of a SharePoint list or library: title, kind, visibility and the custom fields, found by title or
    ''' internal name. Lists that use a reference id carry the integer column FieldDefinitionReferenceId.
    ''' </summary>
    Public MustInherit Class ListDefinitionBase

        Public Shared ReadOnly Property FieldDefinitionReferenceId As New FieldDefinition With {.Title = "RefId", .Type = FieldType.Integer, .Indexed = True}

        Protected Sub New(client As ClientContext, listType As ListType, title As String)
            Me.Client = client
            Me.ListType = listType
            Me.Title = title
        End Sub

        Public ReadOnly Property Client As ClientContext
        Public ReadOnly Property ListType As ListType
        Public ReadOnly Property Title As String
        Public Property Hidden As Boolean = False
        Public ReadOnly Property Fields As New List(Of FieldDefinition)

        Public Overridable ReadOnly Property UseReferenceId As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>Throws when no field has the title.</summary>
        Public Function GetFieldDefinitionByTitle(title As String) As FieldDefinition
            Dim field = Fields.FirstOrDefault(Function(f) f.Title = title)
            If field Is Nothing Then Throw New ArgumentException($"Field '{title}' is not defined in list '{Me.Title}'.")
            Return field
        End Function

        ''' <summary>Whether a field with this internal name is defined.</summary>
        Public Function FieldDefinitionExists(name As String) As Boolean
            Return Fields.Any(Function(f) f.Name = name)
        End Function

    End Class
End Namespace
