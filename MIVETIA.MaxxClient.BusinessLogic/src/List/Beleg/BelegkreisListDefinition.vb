' Defines the hidden worxxBelegkreise list used by BelegkreisLibrary, with an integer OrderNumber
' field that the library sorts by and a Kürzel text field of at most 5 characters.
Namespace List.Beleg
Public Class BelegkreisListDefinition
    Inherits CustomListDefinition
    Public Const ListeNameBelegkreise As String = "worxxBelegkreise"
    Public Const FieldTitleOrderNumber = "OrderNumber"
    Public Const FieldTitleKuerzel = "Kürzel"

    Public Sub New(client As ClientContext)
        MyBase.New(client, ListeNameBelegkreise, True)
        Fields.Add(New FieldDefinition With {.Title = FieldTitleOrderNumber, .Type = FieldType.Integer})
        Fields.Add(New FieldDefinition With {.Title = FieldTitleKuerzel, .Type = FieldType.Text, .MaxLength = 5})
        MyBase.Hidden = True
    End Sub
End Class
End Namespace
