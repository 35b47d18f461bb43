' Defines the hidden maxxKontakte list with two integer fields, worxxKontaktId and faktAdressenId,
' each indexed and required to hold unique values.
Namespace List.Kontakt
Public Class KontaktListDefinition
    Inherits CustomListDefinition
    Public Const ListeNameKontakte As String = "maxxKontakte"
    Public Const FieldTitleKontaktId = "worxxKontaktId"
    Public Const FieldTitleAdressenId As String = "faktAdressenId"
    Public Sub New(client As ClientContext)
        ' Unlike the two Beleg list definitions, this one passes False as the third base
        ' constructor argument.
        MyBase.New(client, ListeNameKontakte, False)
        Fields.Add(New FieldDefinition With {.Title = FieldTitleKontaktId, .Type = FieldType.Integer, .EnforceUniqueValues = True, .Indexed = True})
        Fields.Add(New FieldDefinition With {.Title = FieldTitleAdressenId, .Type = FieldType.Integer, .EnforceUniqueValues = True, .Indexed = True})
        MyBase.Hidden = True
    End Sub
End Class
End Namespace
