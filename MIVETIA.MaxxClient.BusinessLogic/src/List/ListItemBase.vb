Imports Microsoft.SharePoint.Client
Imports MIVETIA.MaxxClient.DataContracts

Namespace List

    ''' <summary>
    ''' Objekt einer Liste. Dies ist meist ein Projekt-Dokument (ProjectDocumentationItem), aber kann auch
    '''   ein Datensatz aus einer "Stammliste" sein (zB. CustomerList).
    ''' </summary>
    Public MustInherit Class ListItemBase
        Inherits ObjectBase
        Implements IListItemBase

#Region "Public Properties"

        Private _id As Integer = Nothing
        ''' <summary>
        ''' Id des SharePoint ListItems (Spalte SPListItem/ListItem.Id)
        ''' </summary>
        Public ReadOnly Property Id As Integer Implements IListItemBase.Id
            Get
                Return _id
            End Get
        End Property

        Private _created As DateTime? = Nothing
        ''' <summary>
        ''' SharePoint-Spalte: Erstelldatum
        ''' </summary>
        Public ReadOnly Property Created As DateTime? Implements IListItemBase.Created
            Get
                Return _created
            End Get
        End Property

        Private _modified As DateTime? = Nothing
        ''' <summary>
        ''' SharePoint-Spalte: Modifiziert am
        ''' </summary>
        Public ReadOnly Property Modified As DateTime? Implements IListItemBase.Modified
            Get
                Return _modified
            End Get
        End Property

        Private _createdBy As String = Nothing
        ''' <summary>
        ''' SharePoint-Spalte: Erstellt von
        ''' </summary>
        Public ReadOnly Property CreatedBy As String Implements IListItemBase.CreatedBy
            Get
                Return _createdBy
            End Get
        End Property

        Private _modifiedBy As String = Nothing
        ''' <summary>
        ''' SharePoint-Spalte: Geändert von
        ''' </summary>
        Public ReadOnly Property ModifiedBy As String Implements IListItemBase.ModifiedBy
            Get
                Return _modifiedBy
            End Get
        End Property

#End Region


#Region "Public Methods"

        Friend Sub New(listDefinition As ListDefinitionBase)
            _ListDefinition = listDefinition
        End Sub

        Friend Sub New(listItem As ListItem, listDefinition As ListDefinitionBase)
            Me.New(listItem, listDefinition, True)
        End Sub

        Friend Sub New(listItem As ListItem, listDefinition As ListDefinitionBase, setCustomValues As Boolean)
            Me.New(listDefinition)
            ' Setze das Base-Objekt auf die gegebene SPListe
            SPListItem = listItem

            ' Setze Eigenschaften (Id, Created, CreatedBy, Modified, ModifiedBy)
            '   - Die Eigenschaften werden als LookupValue gespeichert. 
            '     Warum sollte man alle abrufen wenn sie sowieso nicht gebraucht werden
            SetBaseProperties()

            ' Setze Eigenschaften (benutzerdefinierte Spalten)
            If setCustomValues Then
                For Each fieldDefinition In listDefinition.Fields
                    Dim fieldValue = SPListItem(fieldDefinition.Name)
                    ' Empty fields never get an entry in _values. GetValue returns Nothing for
                    ' them either way.
                    If fieldValue Is Nothing Then Continue For
                    Select Case fieldDefinition.Type
                        Case FieldType.Reference
                            Dim referenceValue = TryCast(fieldValue, FieldLookupValue)
                            ' A value that is not a FieldLookupValue is skipped and left unset.
                            If referenceValue Is Nothing Then Continue For

                            SetValue(fieldDefinition, New ReferenceValue(referenceValue.LookupId, referenceValue.LookupValue))

                        Case FieldType.ReferenceMulti
                            Dim referenceValues = TryCast(fieldValue, FieldLookupValue())
                            If referenceValues Is Nothing Then Continue For

                            SetValue(fieldDefinition, New ReferenceValues(referenceValues.Select(
                                                                          Function(v) New ReferenceValue(v.LookupId, v.LookupValue))))

                        Case FieldType.DateTime
                            ' Datumswerte als lokale Zeit (weil es eine lokale Anwendung ist)
                            '   Datumswerte in SharePoint sind immer UTC
                            SetValue(fieldDefinition, Convert.ToDateTime(fieldValue).ToLocalTime)

                        Case Else
                            SetValue(fieldDefinition, fieldValue)
                    End Select
                Next
            End If
        End Sub

        Protected Overridable Sub UpdateSPListItemFieldValues()
            If SPListItem Is Nothing Then SPListItem = CreateNewSPListItem()

            ' Fields with a ReferenceField are never written back here. ToReferenceValue also
            ' refuses them.
            For Each fieldDefinition In ListDefinition.Fields.Where(Function(f) f.ReferenceField Is Nothing)

                ' A title that was never set also comes back as Nothing. Every such field is
                ' cleared on write, not left as it was in SharePoint.
                Dim value = GetValue(fieldDefinition.Title)
                ' Wenn Wert gegeben -> setze Wert in SharePoint-Liste (andernfalls lasse Wert auf null)
                If value Is Nothing Then
                    SPListItem(fieldDefinition.Name) = Nothing
                    Continue For
                End If

                Select Case fieldDefinition.Type
                    Case FieldType.Reference
                        Dim reference = TryCast(value, ReferenceValue)
                        ' A value of the wrong type leaves the SharePoint field untouched instead
                        ' of clearing it.
                        If reference Is Nothing Then Continue For
                        ' Only the lookup id is sent, and the display text comes from the foreign
                        ' list.
                        SPListItem(fieldDefinition.Name) = reference.InternalId

                    Case FieldType.ReferenceMulti
                        Dim references = TryCast(value, ReferenceValues)
                        If references Is Nothing Then Continue For

                        SPListItem(fieldDefinition.Name) = references.Select(
                                                            Function(v) New FieldLookupValue With {.LookupId = v.InternalId}).ToArray

                    Case FieldType.DateTime
                        ' Datumswerte als UTC (weil es in SharePoint so sein sollte; Lokale Zeit -> UTC)
                        SPListItem(fieldDefinition.Name) = CDate(value).ToUniversalTime

                    Case FieldType.Text, FieldType.TextMultipleLines, FieldType.Boolean, FieldType.Guid,
                             FieldType.Number, FieldType.Integer, FieldType.Choice, FieldType.PeopleAndGroups
                        SPListItem(fieldDefinition.Name) = value

                    Case Else
                        ' Fields earlier in the loop are already assigned on SPListItem when this
                        ' throws.
                        Throw New InvalidOperationException($"Update-Method for field-type '{fieldDefinition.Type}' not supported.")
                End Select
            Next
        End Sub

        ''' <summary>
        ''' "Synchronisiert" ein SPListItem mit dem zugehörigen ListItem und führt ein Update aus.
        ''' </summary>
        Friend Sub UpdateSPListItem()
            ' Synchronisiere ProjectDocument-Objekt mit der SharePoint-Liste
            UpdateSPListItemFieldValues()
            ' Update SharePoint-Liste
            SPListItem.Update()
        End Sub

        ''' <summary>
        ''' Setzt die "statischen" Eigenschaften (Id, Erstelldatum, Erstellt von, Modifikationsdatum, Geändert von).
        ''' </summary>
        Friend Sub SetBaseProperties()
            ' Id, Created and Author are read once, while Id is still 0, and kept after that.
            ' Modified and Editor are read again on every call because each update changes them.
            If _id = Nothing Then
                SetProperty(_id, Convert.ToInt32(SPListItem("ID")), NameOf(Id))
                SetProperty(_created, Convert.ToDateTime(SPListItem("Created")).ToLocalTime, NameOf(Created))
                SetProperty(_createdBy, CType(SPListItem("Author"), FieldUserValue).LookupValue, NameOf(CreatedBy))
            End If
            SetProperty(_modified, Convert.ToDateTime(SPListItem("Modified")).ToLocalTime, NameOf(Modified))
            SetProperty(_modifiedBy, CType(SPListItem("Editor"), FieldUserValue).LookupValue, NameOf(ModifiedBy))
        End Sub

        ''' <summary>
        ''' Ladet im SPListItem die Basis-Eigenschaften (ID, Created, CreatedBy, Modified, ModifiedBy)
        ''' </summary>
        ''' <remarks>
        ''' Eine "weiter-Austauschung" der in SPListItemn vorhandenen Listen-Felder ist nicht notwendig.
        ''' Die Basis-Eigenschaften (gehostet im Base-Property "Item") überleben nämlich eine 
        '''   Client Query-Ausführung!
        ''' </remarks>
        Friend Sub LoadBaseProperties()
            ' Context.Load only queues the request, and nothing arrives until ExecuteQueryAsync.
            ' An Id of 0 means the system fields were never read, so ID, Created and Author are
            ' requested only once.
            If Id = Nothing Then
                ' Falls Eigenschaft zuvor nicht geladen wurden, lade Id (sowie assozierte Werte)
                ListDefinition.Client.Context.Load(SPListItem,
                    Function(i) i("ID"),
                    Function(i) i("Created"),
                    Function(i) i("Author"))
            End If

            ' Lade immer "Modified" und "Editor"
            '   Nötig, da ein Client-Query immer eine Aktualisierung von "Modified" und "Editor" bewirkt
            '   Siehe hierzu: http://sharepoint.stackexchange.com/questions/121404/csom-update-listitem-and-get-updated-lastmodified
            ListDefinition.Client.Context.Load(SPListItem,
                Function(i) i("Modified"),
                Function(i) i("Editor"))
        End Sub

#End Region

#Region "Protected, Internal Properties"

        ''' <summary>
        ''' This is Nothing until an item is loaded or UpdateSPListItemFieldValues creates one
        ''' through CreateNewSPListItem.
        ''' </summary>
        Friend Property SPListItem As ListItem

        Dim _ListDefinition As ListDefinitionBase = Nothing
        Protected ReadOnly Property ListDefinition As ListDefinitionBase
            Get
                Return _ListDefinition
            End Get
        End Property

        ''' <summary>
        ''' Keyed by field title, not by internal name. A stored Nothing still counts as a key, so
        ''' setting Nothing again returns False.
        ''' </summary>
        Private ReadOnly _values As New Dictionary(Of String, Object)

        Private Function GetValue(title As String) As Object
            Dim value As Object = Nothing
            If _values.TryGetValue(title, value) Then
                Return value
            Else
                Return Nothing
            End If
        End Function

        Public Function GetValue(Of T)(title As String) As T
            Dim value = GetValue(title)
            If value IsNot Nothing Then
                Return DirectCast(value, T)
            Else
                ' For a value type this gives its default, for example 0 for Integer, not Nothing.
                Return Nothing
            End If
        End Function

        Public Function SetValue(Of T)(title As String, value As T) As Boolean
            Return SetValue(ListDefinition.GetFieldDefinitionByTitle(title), value)
        End Function

        Public Function SetValue(Of T)(field As FieldDefinition, value As T) As Boolean
            Dim storedValue As Object = value
            ' Falls eigentlicher "Wert" = Null-Datum -> setze auf Null
            If field.Type = FieldType.DateTime AndAlso value IsNot Nothing AndAlso
                value.GetType Is GetType(DateTime) Then
                ' DateTime.MinValue, the Nothing of a Date, converts to OA date 0, so it is stored
                ' as Nothing (on the Object: Nothing assigned to a Date is MinValue again).
                If Convert.ToDateTime(value).ToOADate = 0 Then
                    value = Nothing
                    storedValue = Nothing
                End If
            End If
            ' Wenn Wert identisch zu vorhandenem Wert -> Abbruch 
            If _values.ContainsKey(field.Title) AndAlso EqualityComparer(Of T).Default.Equals(GetValue(Of T)(field.Title), value) Then Return False

            ' Wert setzen (Note: auch Null-Werte werden hinzugefügt)
            _values(field.Title) = storedValue
            Return True
        End Function

        Public Sub AddReferenceValue(fieldTitle As String, item As ListItemBase)
            Dim fieldDefinition = ListDefinition.GetFieldDefinitionByTitle(fieldTitle)
            SetValue(fieldDefinition, item.ToReferenceValue(fieldDefinition))
        End Sub

        Public Sub AddReferenceValues(fieldTitle As String, items As IEnumerable(Of ListItemBase))
            Dim fieldDefinition = ListDefinition.GetFieldDefinitionByTitle(fieldTitle)
            SetValue(fieldDefinition, New ReferenceValues(items.Select(
                                                          Function(i) i.ToReferenceValue(fieldDefinition))))
        End Sub

        Public Function ToReferenceValue(fieldDefinitionReferenceValue As FieldDefinition) As ReferenceValue
            ' An Id of 0 means the item has not been saved yet, so there is nothing to point to.
            If Me.Id = 0 Then Throw New InvalidOperationException("Id of list item can not be null!")
            If fieldDefinitionReferenceValue.ReferenceField IsNot Nothing Then Throw New InvalidOperationException("Reference value for referenced field not allowed!")

            If Not String.IsNullOrEmpty(fieldDefinitionReferenceValue.ForeignListCustomField) Then
                Return New ReferenceValue(Me.Id, Convert.ToString(SPListItem(fieldDefinitionReferenceValue.ForeignListCustomField)))
            Else
                ' The comparison ignores case, and "ID" also takes the Id property instead of an
                ' indexer lookup.
                If fieldDefinitionReferenceValue.ForeignListSystemField.ToLower.Equals("id") Then
                    Return New ReferenceValue(Me.Id, SPListItem.Id.ToString)
                Else
                    Return New ReferenceValue(Me.Id, SPListItem(fieldDefinitionReferenceValue.ForeignListSystemField).ToString)
                End If
            End If
        End Function

#End Region

#Region "Abstract Methods"

        Friend MustOverride Function CreateNewSPListItem() As ListItem

#End Region

#Region "Update-Methods"

        Public Overridable Async Function ExecuteUpdateAsync() As Task
            ' Field values must be queued before the loads, so that the query returns the values
            ' SharePoint holds after the update.
            UpdateSPListItem()          ' Speichere die Anwenderdaten des Data-Entity in der SharePoint-Liste
            LoadBaseProperties()       ' Load-Statements für die Basis-Objekte ausführen (ID, Created, ...)
            Await ListDefinition.Client.Context.ExecuteQueryAsync

            ' This runs only after the query, because the queued loads fill the fields only then.
            ' On a new item it also sets Id for the first time.
            SetBaseProperties()         ' Die Basis-Eigenschaften zurücksetzen (ID, Created, CreatedBy, ...)
        End Function

        Public Async Function DeleteItemAsync() As Task
            ' DeleteObject removes the item for good, unlike Recycle. The query also sends any
            ' other requests pending on the shared context.
            SPListItem.DeleteObject()
            Await ListDefinition.Client.Context.ExecuteQueryAsync
        End Function

        Friend Async Function RecycleItemAsync() As Task
            ' The item goes to the recycle bin and can be restored there.
            SPListItem.Recycle()
            Await ListDefinition.Client.Context.ExecuteQueryAsync
        End Function

#End Region

    End Class

End Namespace
