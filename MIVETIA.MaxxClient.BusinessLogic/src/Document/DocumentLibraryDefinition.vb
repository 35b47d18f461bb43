' Defines the field layout of a document library list. The constructor passes the client, the
' DocumentLibrary list type and the title to ListDefinitionBase, then adds field definitions to
' the inherited Fields collection. The public title constants are used both when fields are
' created and when they are looked up, as the two getters do through GetFieldDefinitionByTitle.
' Several reference fields point back to a primary reference field through ReferenceField, so each
' primary is built first and passed in. UseReferenceId is overridden to return False.
Imports MIVETIA.MaxxClient.List

Namespace Document
Public Class DocumentLibraryDefinition
    Inherits ListDefinitionBase

    ''' <summary>
    ''' Each constant is the exact title a field is created under. Renaming one also changes the
    ''' lookups that use the same constant.
    ''' </summary>
    Public Const FieldTitleDocumentDate As String = "DokumentenDatum"

    ''' <summary>
    ''' State and Priority are added later in the constructor as Choice fields, because their
    ''' element lists are filled separately.
    ''' </summary>
    Public Const FieldTitleState As String = "Status"
    Public Const FieldTitlePriority As String = "Priorität"
    Public Const FieldTitleAssignedTo As String = "Zuständig"
    Public Const FieldTitleComment As String = "Notizen"
    Public Const FieldTitleReminderDate As String = "WiedervorlageDatum"

    Public Const FieldTitleBelegkreis As String = "Belegkreis"
    Public Const FieldTitleBelegart As String = "Belegart"

    Public Const FieldTitleKontakt As String = "Kontakt"
    Public Const FieldTitleKontaktId As String = "KontaktId"

    Public Const FieldTitleProdukt As String = "Produkt"
    Public Const FieldTitleProduktId As String = "ProduktId"

    Public Const FieldTitleRWAnzeigenImMonat As String = "RWAnzeigenImMonat"
    Public Const FieldTitleRWAnzeigenImJahr As String = "RWAnzeigenImJahr"
    Public Const FieldTitleRWErledigt As String = "RWErledigt"

    Public Const FieldTitleBeleg As String = "Beleg"
    Public Const FieldTitleBelegId As String = "BelegId"
    Public Const FieldTitleBelegBuchungsJahrMonat As String = "BelegBuchungsJahrMonat"
    Public Const FieldTitleBelegWorxxBelegkreisId As String = "BelegWorxxBelegkreisId"

    Public Sub New(client As ClientContext, title As String)
        MyBase.New(client, List.ListType.DocumentLibrary, title)

        Fields.Add(New FieldDefinition With {.Title = FieldTitleDocumentDate, .Type = FieldType.DateTime})

        ' NumberOfLines is set only on this multi-line text field. The other fields leave it at
        ' its default.
        Fields.Add(New FieldDefinition With {.Title = FieldTitleComment, .Type = FieldType.TextMultipleLines, .NumberOfLines = 10})
        Fields.Add(New FieldDefinition With {.Title = FieldTitleAssignedTo, .Type = FieldType.PeopleAndGroups})
        Fields.Add(New FieldDefinition With {.Title = FieldTitleReminderDate, .Type = FieldType.DateTime})

        Fields.Add(New FieldDefinition With {.Title = FieldTitleRWAnzeigenImMonat, .Type = FieldType.Integer})
        Fields.Add(New FieldDefinition With {.Title = FieldTitleRWAnzeigenImJahr, .Type = FieldType.Integer})
        Fields.Add(New FieldDefinition With {.Title = FieldTitleRWErledigt, .Type = FieldType.Boolean})

        ' The Choice definition is held in a local variable because ChoiceElements is filled with
        ' AddRange, which an object initializer cannot do.
        Dim choiceElementsState = New FieldDefinition With {.Title = FieldTitleState, .Type = FieldType.Choice}
        ' Unlike Priority, State sets no default element and is not marked Required.
        choiceElementsState.ChoiceElements.AddRange({"1 - Offen", "2 - In Bearbeitung", "3 - Erledigt"})
        Fields.Add(choiceElementsState)

        ' The default string is identical to the first element added on the next line. Keep the
        ' two in step if either is renamed.
        Dim choiceElementPriority = New FieldDefinition With {.Title = FieldTitlePriority, .Type = FieldType.Choice, .DefaultChoiceElement = "0 - Keine", .Required = True}
        choiceElementPriority.ChoiceElements.AddRange({"0 - Keine", "1 - Niedrig", "2 - Normal", "3 - Hoch", "4 - Sofort"})
        Fields.Add(choiceElementPriority)


        ' ForeignListTitel names the list being referenced, and ForeignListSystemField names the
        ' column taken from it.
        Fields.Add(New FieldDefinition With {.Title = FieldTitleBelegkreis, .Type = FieldType.Reference, .ForeignListTitel = "worxxBelegkreise", .ForeignListSystemField = "Title"})

        Fields.Add(New FieldDefinition With {.Title = FieldTitleBelegart, .Type = FieldType.Reference, .ForeignListTitel = "worxxBelegarten", .ForeignListSystemField = "Title"})

        ' Kontakt is kept in a variable so that KontaktId can be linked to it through
        ' ReferenceField. The primary field is added before its dependent field.
        Dim fieldDefinitionKontakt = New FieldDefinition() With {.Title = FieldTitleKontakt, .Type = FieldType.ReferenceMulti, .ForeignListTitel = "maxxKontakte", .ForeignListSystemField = "Title"}
        Fields.Add(fieldDefinitionKontakt)
        ' KontaktId reads the ID column of the same foreign list and stays visible, whereas
        ' BelegId below is hidden.
        Fields.Add(New FieldDefinition() With {.Title = FieldTitleKontaktId, .Type = FieldType.ReferenceMulti, .ForeignListTitel = "maxxKontakte", .ForeignListSystemField = "ID", .Hidden = False, .ReferenceField = fieldDefinitionKontakt})
        Dim fieldDefinitionProdukt = New FieldDefinition() With {.Title = FieldTitleProdukt, .Type = FieldType.ReferenceMulti, .ForeignListTitel = "maxxProdukte", .ForeignListSystemField = "Title"}
        Fields.Add(fieldDefinitionProdukt)
        Fields.Add(New FieldDefinition() With {.Title = FieldTitleProduktId, .Type = FieldType.ReferenceMulti, .ForeignListTitel = "maxxProdukte", .ForeignListSystemField = "ID", .Hidden = False, .ReferenceField = fieldDefinitionProdukt})

        Dim fieldDefinitionBeleg = New FieldDefinition() With {.Title = FieldTitleBeleg, .Type = FieldType.ReferenceMulti, .ForeignListTitel = "maxxBelege", .ForeignListSystemField = "Title"}
        Fields.Add(fieldDefinitionBeleg)
        Fields.Add(New FieldDefinition() With {.Title = FieldTitleBelegId, .Type = FieldType.ReferenceMulti, .ForeignListTitel = "maxxBelege", .ForeignListSystemField = "ID", .Hidden = True, .ReferenceField = fieldDefinitionBeleg})
        ' This field uses ForeignListCustomField instead of a system column. It leaves Hidden at
        ' its default, while the ID field and the other custom field set Hidden to True.
        Fields.Add(New FieldDefinition() With {.Title = FieldTitleBelegBuchungsJahrMonat, .Type = FieldType.ReferenceMulti, .ForeignListTitel = "maxxBelege", .ForeignListCustomField = "BuchungsJahrMonat", .ReferenceField = fieldDefinitionBeleg})
        Fields.Add(New FieldDefinition() With {.Title = FieldTitleBelegWorxxBelegkreisId, .Type = FieldType.ReferenceMulti, .ForeignListTitel = "maxxBelege", .ForeignListCustomField = "worxxBelegkreisId", .Hidden = True, .ReferenceField = fieldDefinitionBeleg})
    End Sub

    ''' <summary>
    ''' Both getters delegate to the base lookup with a fixed title. What they return for a missing
    ''' field depends on GetFieldDefinitionByTitle.
    ''' </summary>
    Public Function GetFieldDefinitionKontakt() As FieldDefinition
        Return GetFieldDefinitionByTitle(FieldTitleKontakt)
    End Function

    Public Function GetFieldDefinitionProdukt() As FieldDefinition
        Return GetFieldDefinitionByTitle(FieldTitleProdukt)
    End Function

    Public Overrides ReadOnly Property UseReferenceId As Boolean
        Get
            Return False
        End Get
    End Property
End Class
End Namespace
