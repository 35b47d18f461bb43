' Describes the hidden list named by ListeNameBelege: the constructor hands that name to the base
' definition, adds four integer fields and then marks the list hidden. The public title constants
' let other code address these fields by the same names used here.
Imports MIVETIA.MaxxClient.Trace
Imports MIVETIA.MaxxClient.Query
Imports MIVETIA.MaxxClient.ErrorHandling
Imports MIVETIA.MaxxClient.List.ReferenceTarget
Imports MIVETIA.MaxxClient.List.Kreis

Namespace List.Beleg
    Public Class BelegListDefinition
        Inherits CustomListDefinition

        Public Const ListeNameBelege As String = "maxxBelege"
        ' Feldnamen der Meta-Belege
        Public Const FieldTitleBelegId As String = "worxxBelegId"
        Public Const FieldTitleBelegkreisId As String = "worxxBelegkreisId"
        Public Const FieldTitleBelegartId As String = "worxxBelegartId"
        Public Const FieldTitleBuchungsJahrMonat As String = "BuchungsJahrMonat"


        Public Sub New(client As ClientContext)
            MyBase.New(client, ListeNameBelege, False)

            ' BelegId is the only field that is both unique and indexed, so no two entries may
            ' share an id, and lookups by it can use the index.
            Fields.Add(New FieldDefinition With {
                       .Title = FieldTitleBelegId,
                       .Type = FieldType.Integer,
                       .EnforceUniqueValues = True,
                       .Indexed = True})

            Fields.Add(New FieldDefinition With {
                       .Title = FieldTitleBelegkreisId,
                       .Type = FieldType.Integer})
            Fields.Add(New FieldDefinition With {
                       .Title = FieldTitleBelegartId,
                       .Type = FieldType.Integer})
            Fields.Add(New FieldDefinition With {
                       .Title = FieldTitleBuchungsJahrMonat,
                       .Type = FieldType.Integer})

            Hidden = True
        End Sub
    End Class
End Namespace
