' Builds the schema XML for a SharePoint Field element from a FieldDefinition, for use when a
' field is created. GetSchemaXml writes the common attributes, then asks each helper for one
' attribute fragment chosen by field.Type; a helper returns an empty string when its attribute
' does not apply. The start tag closes before the Default and CHOICES child elements are added.
' Helpers throw InvalidOperationException when a setting required by the type is missing. For
' lookup types, GetListXml makes a blocking server round trip to read the foreign list's Id.
Imports System.Text

Namespace List
Friend NotInheritable Class FieldXmlSchemaFactory

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; all of its members are
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetSchemaXml(context As Microsoft.SharePoint.Client.ClientContext, field As FieldDefinition, referenceField As Microsoft.SharePoint.Client.Field) As String
        Dim schema As New StringBuilder(100)
        schema.Append("<Field ")
        ' InternalName is "maxx_" plus the title with umlauts and ß spelled out, so Title "Größe"
        ' gives 'maxx_Groesse' for both Name and DisplayName.
        schema.Append(String.Format("Name = '{0}' ", field.InternalName))
        schema.Append(String.Format("DisplayName = '{0}' ", field.InternalName))
        ' Boolean.ToString gives "True" or "False", and ToUpper turns that into the TRUE or FALSE
        ' the schema uses.
        schema.Append(String.Format("Required = '{0}' ", field.Required.ToString.ToUpper))
        schema.Append(String.Format("Hidden = '{0}' ", field.Hidden.ToString.ToUpper))
        schema.Append(String.Format("Type = '{0}' ", field.GetTypeXml))
        schema.Append(String.Format("EnforceUniqueValues = '{0}' ", field.EnforceUniqueValues.ToString.ToUpper))
        ' Unique values imply an index, so Indexed False with EnforceUniqueValues True still
        ' writes 'TRUE'.
        schema.Append(String.Format("Indexed = '{0}' ", (field.Indexed Or field.EnforceUniqueValues).ToString.ToUpper))
        schema.Append(String.Format("ShowInEditForm = '{0}' ", field.ShowInEditForm.ToString.ToUpper))
        schema.Append(String.Format("ShowInNewForm = '{0}' ", field.ShowInNewForm.ToString.ToUpper))
        ' Mult is TRUE only for ReferenceMulti and FALSE for every other type, including
        ' Reference.
        schema.Append(String.Format("Mult = '{0}' ", (field.Type = FieldType.ReferenceMulti).ToString.ToUpper))
        schema.Append(GetMaxLengthXml(field))
        schema.Append(GetNumLinesXml(field))
        schema.Append(GetListXml(context, field))
        schema.Append(GetShowFieldXml(field))
        schema.Append(GetUserSelectionModeXml(field))
        ' The referenceField argument is read only when field.ReferenceField is set, so the caller
        ' must pass the resolved server field in that case.
        schema.Append(GetFieldRefXml(field, referenceField))
        schema.Append(GetDecimalsXml(field))
        schema.Append(GetReadOnlyXml(field))
        ' Closes the start tag; everything after this is a child element.
        schema.Append(">")
        schema.Append(GetDefaultXml(field))
        schema.Append(GetChoicesXml(field))
        schema.Append("</Field>")
        Return schema.ToString
    End Function

    Private Shared Function GetUserSelectionModeXml(field As FieldDefinition) As String
        Select Case field.Type
            Case FieldType.PeopleAndGroups
                Return "UserSelectionMode = '1' "
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function GetReadOnlyXml(field As FieldDefinition) As String
        ' A field with a ReferenceField is marked read-only, matching the FieldRef attribute
        ' written for the same condition.
        If field.ReferenceField IsNot Nothing Then
            Return "ReadOnly = 'TRUE' "
        Else
            Return String.Empty
        End If
    End Function

    Private Shared Function GetFieldRefXml(field As FieldDefinition, referenceField As Microsoft.SharePoint.Client.Field) As String
        If field.ReferenceField IsNot Nothing Then
            Return String.Format("FieldRef = '{0}' ", referenceField.Id.ToString())
        Else
            Return String.Empty
        End If
    End Function

    Private Shared Function GetDecimalsXml(field As FieldDefinition) As String
        Select Case field.Type
            Case FieldType.Number, FieldType.Currency
                Dim decimals = 0
                ' And does not short-circuit, but both sides are safe to evaluate. Number with
                ' Decimals 4 gives '4', Number with no Decimals gives '2', and Currency always
                ' gives '0' whatever Decimals holds.
                If field.Type = FieldType.Number And field.Decimals.HasValue Then
                    decimals = field.Decimals.Value
                ElseIf field.Type = FieldType.Number Then
                    decimals = 2
                End If
                Return String.Format("Decimals = '{0}' ", decimals)
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function GetDefaultXml(field As FieldDefinition) As String
        Select Case field.Type
            Case FieldType.Boolean
                ' Boolean fields always get the default 0, whatever else is set on the definition.
                Return "<Default>0</Default>"
            Case FieldType.Choice
                ' Null or empty means no Default element; otherwise the value is escaped, so "A&B"
                ' is written as A&amp;B.
                If Not String.IsNullOrEmpty(field.DefaultChoiceElement) Then
                    Return String.Format("<Default>{0}</Default>", System.Security.SecurityElement.Escape(field.DefaultChoiceElement))
                Else
                    Return String.Empty
                End If
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function GetChoicesXml(field As FieldDefinition) As String
        Select Case field.Type
            Case FieldType.Choice
                ' A Choice field with an empty list is rejected rather than written with an empty
                ' CHOICES element.
                If field.ChoiceElements.Count = 0 Then
                    Throw New InvalidOperationException(String.Format("'ChoiceElements' for Type '{0}' are required.", field.Type))
                End If
                Dim choicesBuilder As New StringBuilder(100)
                choicesBuilder.Append("<CHOICES>")
                For Each choice In field.ChoiceElements
                    ' Each choice is XML-escaped in list order, so "<x>" becomes &lt;x&gt;.
                    choicesBuilder.Append(String.Format("<CHOICE>{0}</CHOICE>", System.Security.SecurityElement.Escape(Convert.ToString(choice))))
                Next
                choicesBuilder.Append("</CHOICES>")
                Return choicesBuilder.ToString
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function GetMaxLengthXml(field As FieldDefinition) As String
        Select Case field.Type
            Case FieldType.Text
                ' Text fields must carry MaxLength; for example, 255 produces MaxLength = '255'.
                If Not field.MaxLength.HasValue Then
                    Throw New InvalidOperationException(String.Format("'MaxLength' for Type '{0}' is required.", field.Type))
                End If
                Return String.Format("MaxLength = '{0}' ", field.MaxLength.Value)
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function GetNumLinesXml(field As FieldDefinition) As String
        Select Case field.Type
            Case FieldType.TextMultipleLines
                ' Multi-line text must carry NumberOfLines; for example, 6 produces NumLines =
                ' '6'.
                If Not field.NumberOfLines.HasValue Then
                    Throw New InvalidOperationException(String.Format("'NumberOfLines' for Type '{0}' is required.", field.Type))
                End If
                Return String.Format("NumLines = '{0}' ", field.NumberOfLines.Value)
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function GetListXml(context As Microsoft.SharePoint.Client.ClientContext, field As FieldDefinition) As String
        Select Case field.Type
            Case FieldType.Reference, FieldType.ReferenceMulti
                If String.IsNullOrEmpty(field.ForeignListTitel) Then
                    Throw New InvalidOperationException(String.Format("'ForeignListTitel' for Type '{0}' is required.", field.Type))
                End If
                ' ExecuteQuery is a blocking round trip and also sends anything else already
                ' queued on this context.
                Dim foreignList = context.Web.Lists.GetByTitle(field.ForeignListTitel)
                context.Load(foreignList, Function(l) l.Id)
                context.ExecuteQuery()
                Return String.Format("List = '{0}' ", foreignList.Id)
            Case FieldType.PeopleAndGroups
                ' People and group fields always point at the fixed 'UserInfo' list, with no
                ' server call.
                Return "List = 'UserInfo' "
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function GetShowFieldXml(field As FieldDefinition) As String
        Select Case field.Type
            Case FieldType.Reference, FieldType.ReferenceMulti
                ' At least one display field is needed, and the system field wins when both are
                ' set.
                If String.IsNullOrEmpty(field.ForeignListSystemField) And String.IsNullOrEmpty(field.ForeignListCustomField) Then
                    Throw New InvalidOperationException(String.Format("'ForeignListSystemField' or 'ForeignListCustomField' for Type '{0}' is required.", field.Type))
                End If
                If Not String.IsNullOrEmpty(field.ForeignListSystemField) Then
                    Return String.Format("ShowField = '{0}' ", field.ForeignListSystemField)
                Else
                    ' The custom field gets the same "maxx_" prefix that FieldDefinition adds, so
                    ' "Name" becomes 'maxx_Name'. Unlike titles, it skips the umlaut replacement.
                    Return String.Format("ShowField = '{0}{1}' ", FieldDefinition.PrefixFieldInternalName, field.ForeignListCustomField)
                End If
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
End Namespace
