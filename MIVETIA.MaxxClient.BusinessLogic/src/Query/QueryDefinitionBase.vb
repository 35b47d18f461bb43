' Keeps the filter, sort and paging state for a query over one SharePoint list and turns it into a
' CAML view that is sent through the client object model. Date-range and author/editor properties
' feed GetQueryParameters, which lists the filter conditions. GetViewXml then assembles the View
' element from those conditions, the OrderBy entries, the view fields and an optional row limit.
' GetListItemCollectionAsync starts a query, and GetListItemCollectionNextPageAsync continues it
' from the position that ExecuteGetListItemCollectionAsync stored in CurrentCamlQuery. Each change
' made through SetProperty or the order-by methods goes through RaiseQueryParameterChanged, which
' derived classes and event listeners can react to.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports Microsoft.SharePoint.Client

Namespace Query

    Public MustInherit Class QueryDefinitionBase
        Inherits ObjectBase
        Implements IQueryDefinitionBase

#Region "IQueryDefinitionBase"

        ''' <summary>
        ''' Both date bounds use the same validator, which reads the two values from the instance,
        ''' so a bound's validity depends on its partner.
        ''' </summary>
        <CustomValidation(GetType(QueryDefinitionBase), "CreatedDateValidiation")>
        Public Property CreatedFrom As Date? Implements IQueryDefinitionBase.CreatedFrom
            Get
                Return _createdFrom
            End Get
            Set
                ' When the value actually changes, a change notification is also raised for
                ' CreatedTo, because a new lower bound can make the upper bound valid or invalid.
                If SetProperty(_createdFrom, Value) Then
                    OnPropertyChanged(NameOf(CreatedTo))
                End If
            End Set
        End Property
        Private _createdFrom As Date?

        <CustomValidation(GetType(QueryDefinitionBase), "CreatedDateValidiation")>
        Public Property CreatedTo As Date? Implements IQueryDefinitionBase.CreatedTo
            Get
                Return _createdTo
            End Get
            Set
                ' Raises a notification for CreatedFrom as well, so both ends of the range are
                ' re-checked after either one changes.
                If SetProperty(_createdTo, Value) Then
                    OnPropertyChanged(NameOf(CreatedFrom))
                End If
            End Set
        End Property
        Private _createdTo As Date?

        Public Property CreatedBy As String Implements IQueryDefinitionBase.CreatedBy
            Get
                Return _createdBy
            End Get
            Set
                SetProperty(_createdBy, Value)
            End Set
        End Property
        Private _createdBy As String

        <CustomValidation(GetType(QueryDefinitionBase), "ModifiedDateValidiation")>
        Public Property ModifiedFrom As Date? Implements IQueryDefinitionBase.ModifiedFrom
            Get
                Return _modifiedFrom
            End Get
            Set
                ' Same pairing as for the created range: a change to ModifiedFrom also notifies
                ' ModifiedTo.
                If SetProperty(_modifiedFrom, Value) Then
                    OnPropertyChanged(NameOf(ModifiedTo))
                End If
            End Set
        End Property
        Private _modifiedFrom As Date?

        <CustomValidation(GetType(QueryDefinitionBase), "ModifiedDateValidiation")>
        Public Property ModifiedTo As Date? Implements IQueryDefinitionBase.ModifiedTo
            Get
                Return _modifiedTo
            End Get
            Set
                ' A change to ModifiedTo also notifies ModifiedFrom, since the validator compares
                ' the two.
                If SetProperty(_modifiedTo, Value) Then
                    OnPropertyChanged(NameOf(ModifiedFrom))
                End If
            End Set
        End Property
        Private _modifiedTo As Date?

        Public Property ModifiedBy As String Implements IQueryDefinitionBase.ModifiedBy
            Get
                Return _modifiedBy
            End Get
            Set
                SetProperty(_modifiedBy, Value)
            End Set
        End Property
        Private _modifiedBy As String

        ''' <summary>
        ''' This is the writable store behind UserItems, and only this class fills it.
        ''' </summary>
        Private ReadOnly UserCollection As New ObservableCollection(Of String)
        ''' <summary>
        ''' A read-only wrapper around UserCollection, so callers see every Clear and Add without
        ''' being able to change the list.
        ''' </summary>
        Private ReadOnly _UserItems As New ReadOnlyObservableCollection(Of String)(UserCollection)

        Public ReadOnly Property UserItems As ReadOnlyObservableCollection(Of String) Implements IQueryDefinitionBase.UserItems
            Get
                Return _UserItems
            End Get
        End Property

        ''' <summary>
        ''' When users is Nothing the current list is kept unchanged. Otherwise it is rebuilt from
        ''' the display names of entries whose ItemType is User; entries of any other type are
        ''' skipped.
        ''' </summary>
        Public Overridable Sub InitializeChoiceItems(users As UserCollection)

            If users IsNot Nothing Then
                UserCollection.Clear()
                For Each User In users.Where(Function(u) u.ItemType = UserItemType.User).Select(Function(u) u.DisplayName)
                    UserCollection.Add(User)
                Next
            End If

        End Sub

#End Region

#Region "SelectedParameters"

        ''' <summary>
        ''' Replaces the whole selection rather than adding to it, and raises no
        ''' QueryParameterChanged. The clear runs first, so a Nothing argument leaves the selection
        ''' empty before AddRange throws.
        ''' </summary>
        Public Sub SetSelectedParameter(parameterPropertyNames As IEnumerable(Of String)) Implements IQueryDefinitionBase.SetSelectedParameter
            ResetSelectedParameter()
            SelectedParameterPropertyNames.AddRange(parameterPropertyNames)
        End Sub
        Public Sub ResetSelectedParameter() Implements IQueryDefinitionBase.ResetSelectedParameter
            SelectedParameterPropertyNames.Clear()
        End Sub

        Public ReadOnly Property HasMorePages As Boolean
            Get
                Return _hasMorePages
            End Get
        End Property
        Private _hasMorePages As Boolean = False
        ''' <summary>
        ''' Passes False, so a paging-state change notifies HasMorePages but is never reported as a
        ''' query parameter change.
        ''' </summary>
        Protected Sub SetHasMorePages(value As Boolean)
            SetProperty(_hasMorePages, value, False, NameOf(HasMorePages))
        End Sub

        Public Event QueryParameterChanged As EventHandler(Of EventArgs)

        ''' <summary>
        ''' Sort keys are kept in call order, and that order becomes the order of FieldRef entries
        ''' in the OrderBy element.
        ''' </summary>
        Public Sub AddOrderByElement(field As MIVETIA.MaxxClient.List.FieldDefinition, ascending As Boolean)
            OrderByElements.Add(New OrderByElement(field, ascending))
            RaiseQueryParameterChanged()
        End Sub

        Public Sub AddOrderByElement(name As String, ascending As Boolean)
            OrderByElements.Add(New OrderByElement(name, ascending))
            RaiseQueryParameterChanged()
        End Sub

        ''' <summary>
        ''' Raises the change event even if the list was already empty.
        ''' </summary>
        Public Sub ClearOrderByElements()
            OrderByElements.Clear()
            RaiseQueryParameterChanged()
        End Sub

        ''' <summary>
        ''' Sets RowLimit without raising QueryParameterChanged. The value only takes effect in the
        ''' next GetViewXml call.
        ''' </summary>
        Public Sub SetRowLimit(value As Integer)
            RowLimit = value
        End Sub

        ''' <summary>
        ''' Validation of start and end date. 
        ''' </summary>
        Public Shared Function CreatedDateValidiation(ByVal Value As Date?, ByVal context As ValidationContext) As ValidationResult

            ' A Nothing value passes. If this bound is empty, the pair cannot be out of order.
            If Not Value.HasValue Then Return ValidationResult.Success

            Dim qdb As QueryDefinitionBase = CType(context.ObjectInstance, QueryDefinitionBase)

            ' For example, CreatedFrom 10 March with CreatedTo 5 March gives
            ' ValidationTextInvalidPeriod, and equal dates pass because only From > To fails.
            If qdb.CreatedFrom.HasValue And qdb.CreatedTo.HasValue Then
                If qdb.CreatedFrom > qdb.CreatedTo Then
                    Return New ValidationResult(ValidationTextInvalidPeriod)
                End If
            End If

            Return ValidationResult.Success

        End Function

        Public Shared Function ModifiedDateValidiation(ByVal Value As Date?, ByVal context As ValidationContext) As ValidationResult

            ' Same rule as CreatedDateValidiation, applied to the modified range.
            If Not Value.HasValue Then Return ValidationResult.Success

            Dim qdb As QueryDefinitionBase = CType(context.ObjectInstance, QueryDefinitionBase)

            If qdb.ModifiedFrom.HasValue And qdb.ModifiedTo.HasValue Then
                If qdb.ModifiedFrom > qdb.ModifiedTo Then
                    Return New ValidationResult(ValidationTextInvalidPeriod)
                End If
            End If

            Return ValidationResult.Success

        End Function

        Friend Const ValidationTextInvalidPeriod As String = "Zeitraum ungültig."

        ''' <summary>
        ''' Holds the query that is running so that next-page calls can reuse its ViewXml together
        ''' with the stored ListItemCollectionPosition.
        ''' </summary>
        Private Property CurrentCamlQuery As CamlQuery = Nothing
        ''' <summary>
        ''' When this is Nothing, no RowLimit element is written and the server's default page size
        ''' applies.
        ''' </summary>
        Private Property RowLimit As Integer? = Nothing
        Protected ReadOnly Property SelectedParameterPropertyNames As New List(Of String)
        Private ReadOnly Property OrderByElements As New List(Of OrderByElement)
        ''' <summary>
        '''  If no parameters selcted, all parameters will be returned.
        ''' </summary>
        Protected Function ParameterIsSelected(ByVal propertyName As String) As Boolean
            If SelectedParameterPropertyNames.Count = 0 Then
                Return True
            Else
                Return SelectedParameterPropertyNames.Contains(propertyName, StringComparer.InvariantCultureIgnoreCase)
            End If
        End Function

#End Region

#Region "Constructor"

        ''' <summary>
        ''' list must not be Nothing, because its ListDefinition and Client are read here and cached
        ''' for the lifetime of the query.
        ''' </summary>
        Friend Sub New(list As MIVETIA.MaxxClient.List.ListBase)
            MyBase.New()
            _List = list
            _ListDefinition = list.ListDefinition
            _Client = list.ListDefinition.Client
        End Sub

        Friend Sub New(list As MIVETIA.MaxxClient.List.ListBase, customFieldParameters As CustomFieldParameters)
            Me.New(list)
            Me._CustomFieldParameters = customFieldParameters
        End Sub

#End Region

        Protected Friend ReadOnly Property List As MIVETIA.MaxxClient.List.ListBase = Nothing
        Protected Friend ReadOnly Property ListDefinition As MIVETIA.MaxxClient.List.ListDefinitionBase = Nothing
        Protected Friend ReadOnly Property Client As ClientContext = Nothing

        Friend ReadOnly Property CustomFieldParameters As CustomFieldParameters = Nothing

        ''' <summary>
        ''' Custom-field conditions come first and are added whether or not they appear in the
        ''' selection. For example, if only "CreatedBy" is selected with CreatedBy = "Meier", the
        ''' result is the custom-field conditions plus one Author Contains "Meier" condition.
        ''' </summary>
        Protected Overridable Function GetQueryParameters() As List(Of QueryParameter)


            Dim result As New List(Of QueryParameter)

            If CustomFieldParameters IsNot Nothing Then
                ' Add the parameters that a defined in the CustomFields
                result.AddRange(CustomFieldParameters.GetQueryParameters)
            End If

            ' CreatedFrom.
            If ParameterIsSelected(NameOf(CreatedFrom)) Then
                If CreatedFrom.HasValue Then result.Add(New QueryParameter("Created", True) With {.Operator = QueryOperator.GreaterThanOrEqual, .Value = CreatedFrom.Value})
                If CreatedTo.HasValue Then result.Add(New QueryParameter("Created", True) With {.Operator = QueryOperator.LowerThanOrEqual, .Value = CreatedTo.Value})
            End If

            ' ModifiedFrom.
            If ParameterIsSelected(NameOf(ModifiedFrom)) Then
                If ModifiedFrom.HasValue Then result.Add(New QueryParameter("Modified", True) With {.Operator = QueryOperator.GreaterThanOrEqual, .Value = ModifiedFrom.Value})
                If ModifiedTo.HasValue Then result.Add(New QueryParameter("Modified", True) With {.Operator = QueryOperator.LowerThanOrEqual, .Value = ModifiedTo.Value})
            End If

            ' CreatedBy.
            If ParameterIsSelected(NameOf(CreatedBy)) Then
                ' An empty or Nothing name adds no condition, so an unfilled author field does not
                ' restrict the result.
                If Not String.IsNullOrEmpty(CreatedBy) Then
                    result.Add(New QueryParameter("Author", True) With {.Operator = QueryOperator.Contains, .Value = CreatedBy})
                End If
            End If

            ' ModifiedBy.
            If ParameterIsSelected(NameOf(ModifiedBy)) Then
                If Not String.IsNullOrEmpty(ModifiedBy) Then
                    result.Add(New QueryParameter("Editor", True) With {.Operator = QueryOperator.Contains, .Value = ModifiedBy})
                End If
            End If

            Return result

        End Function

        ''' <summary>
        ''' Every setter that uses the default form raises QueryParameterChanged when its value
        ''' changes.
        ''' </summary>
        Protected Overrides Function SetProperty(Of T)(ByRef Item As T, Value As T, <CallerMemberName> Optional PropertyName As String = Nothing) As Boolean
            Return SetProperty(Item, Value, True, PropertyName)
        End Function

        Protected Overloads Function SetProperty(Of T)(ByRef item As T, value As T, executeRaiseQueryParameterChanged As Boolean, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
            Dim result As Boolean = MyBase.SetProperty(item, value, propertyName)
            ' Notifies only when the base call reports a change and the caller asked for it.
            ' Setting a property to its current value raises nothing.
            If result And executeRaiseQueryParameterChanged Then RaiseQueryParameterChanged()
            Return result
        End Function

        ''' <summary>
        ''' Abgeleitet Klassen können so informiert werden, dass sich die 
        ''' ProperyValue geändert hat
        ''' </summary>
        Protected Overridable Sub OnQueryParameterChanged()
        End Sub

        ''' <summary>
        ''' OnQueryParameterChanged runs even while the event is suppressed, so derived classes are
        ''' always informed and only outside subscribers are silenced.
        ''' </summary>
        Protected Sub RaiseQueryParameterChanged()
            OnQueryParameterChanged()
            If Not SuppressRaiseEventQueryParameterChanged Then
                RaiseEvent QueryParameterChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Protected Property SuppressRaiseEventQueryParameterChanged As Boolean = False

#Region "CAML"

        Protected Function GetViewXml() As String

            ' InnerXml of a document with only the View element yields just that element's markup,
            ' with no XML declaration.
            Dim xmlDoc As New XmlDocument
            xmlDoc.AppendChild(CreateViewElement(xmlDoc, GetQueryParameters))
            Return xmlDoc.InnerXml

        End Function

        ''' <summary>
        ''' Baut das XML auf
        ''' a) Scope property
        ''' b) Query element
        ''' c) RowLimit element
        ''' </summary>
        Private Function CreateViewElement(document As XmlDocument, queryParameters As IEnumerable(Of QueryParameter)) As XmlElement

            ' Children are appended in the order Query, ViewFields and then RowLimit. The Query
            ' element is skipped entirely when there are neither conditions nor sort keys.
            Dim result As XmlElement = document.CreateElement("View")

            Dim scopeAttribute As XmlAttribute = GetScopeAttribute(document)
            If scopeAttribute IsNot Nothing Then result.Attributes.Append(scopeAttribute)

            Dim orderByElement As XmlElement = GetOrderByElement(document)
            If queryParameters.Count > 0 Or orderByElement IsNot Nothing Then result.AppendChild(CreateQueryElement(document, queryParameters, orderByElement))
            ' ViewFields is always written, including the custom list fields.
            result.AppendChild(CreateViewFieldsElement(document))

            If RowLimit.HasValue Then
                Dim rowLimitElement As XmlElement = document.CreateElement("RowLimit")
                rowLimitElement.InnerText = RowLimit.Value.ToString
                result.AppendChild(rowLimitElement)
            End If

            Return result

        End Function

        Private Function GetOrderByElement(document As XmlDocument) As XmlElement


            If OrderByElements.Count > 0 Then

                Dim orderBy As XmlElement = document.CreateElement("OrderBy")

                For Each orderByElement In OrderByElements

                    Dim fieldRef As XmlElement = document.CreateElement("FieldRef")
                    fieldRef.Attributes.Append(CreateAttributeElement(document, "Name", orderByElement.Name))
                    ' IIf returns Object, so ToString gives the literal "True" or "False" that
                    ' CAML expects.
                    fieldRef.Attributes.Append(CreateAttributeElement(document, "Ascending", IIf(orderByElement.Ascending, "True", "False").ToString))
                    orderBy.AppendChild(fieldRef)

                Next

                Return orderBy

            Else
                Return Nothing
            End If

        End Function

        Private Function CreateAttributeElement(document As XmlDocument, name As String, value As String) As XmlAttribute

            Dim result As XmlAttribute = document.CreateAttribute(name)
            result.Value = value
            Return result

        End Function


        ''' <summary>
        ''' Fügt ggf eine SharePoint Query, Methode überschreiben.
        ''' </summary>
        ''' <returns>null für keine Query.
        ''' Für Query z.B. document.CreateAttribute("Scope")
        '''    .Value = "SiteCollection"
        ''' </returns>
        Protected Overridable Function GetScopeAttribute(document As XmlDocument) As XmlAttribute
            ' The default adds no Scope attribute, so the query keeps the server's default scope.
            Return Nothing
        End Function

        Protected Overridable Function GetViewFieldNames(includeCustomFields As Boolean) As IEnumerable(Of String)

            ' The four system fields are always requested. With includeCustomFields, every field
            ' name from ListDefinition.Fields is appended after them.
            Dim result As New List(Of String) From {"Created", "Modified", "Author", "Editor"}
            If includeCustomFields Then
                result.AddRange(ListDefinition.Fields.Select(Function(c) c.Name))
            End If

            Return result

        End Function

        Private Function CreateViewFieldsElement(document As XmlDocument) As XmlElement

            Dim viewFields As XmlElement = document.CreateElement("ViewFields")

            For Each fieldName In GetViewFieldNames(True)
                Dim fieldRef As XmlElement = document.CreateElement("FieldRef")
                Dim nameAttribute As XmlAttribute = document.CreateAttribute("Name")
                nameAttribute.Value = fieldName
                fieldRef.Attributes.Append(nameAttribute)
                viewFields.AppendChild(fieldRef)
            Next

            Return viewFields

        End Function

        ''' <summary>
        ''' Baut das Where Element auf.
        ''' Mehrer Parameters in verschiedene Typen Gruppieren (And, Or)
        ''' </summary>
        Private Function CreateQueryElement(document As XmlDocument, queryParameters As IEnumerable(Of QueryParameter), orderByElement As XmlElement) As XmlElement

            Dim queryElement As XmlElement = document.CreateElement("Query")

            ' Where Element nur hinzufügen, wenn Parameters angegeben sind.
            ' Z.B. wenn KeyWord nicht belegt, macht es kein Sinn.
            If queryParameters.Count > 0 Then

                Dim whereElement As XmlElement = document.CreateElement("Where")

                ' Copies the parameters into a list so the first two can be taken by index; the
                ' full list is passed along as well.
                Dim parameters As New List(Of QueryParameter)(queryParameters)

                Dim leftParameter As QueryParameter = parameters.Item(0)
                Dim rightParameter As QueryParameter = Nothing
                ' With a single parameter, rightParameter stays Nothing.
                If parameters.Count > 1 Then rightParameter = parameters.Item(1)

                whereElement.AppendChild(QueryParameter.CreateOperatorsXmlElement(document, leftParameter, rightParameter, parameters))

                queryElement.AppendChild(whereElement)

            End If

            ' OrderBy goes inside Query after Where, or on its own when there are no conditions.
            If orderByElement IsNot Nothing Then queryElement.AppendChild(orderByElement)

            Return queryElement

        End Function

        ''' <summary>
        ''' Runs the query without a folder restriction.
        ''' </summary>
        Protected Overridable Async Function GetListItemCollectionAsync() As Task(Of ListItemCollection)
            Return Await GetListItemCollectionAsync(Nothing)
        End Function

        Protected Async Function GetListItemCollectionAsync(folderServerRelativeUrl As String) As Task(Of ListItemCollection)

            ' Each call builds a new CamlQuery with no paging position, so it starts again from
            ' the first page and picks up the current parameters.
            CurrentCamlQuery = New CamlQuery With {.ViewXml = GetViewXml}

            ' An empty or Nothing URL leaves FolderServerRelativeUrl unset.
            If Not String.IsNullOrEmpty(folderServerRelativeUrl) Then
                CurrentCamlQuery.FolderServerRelativeUrl = folderServerRelativeUrl
            End If

            Return Await ExecuteGetListItemCollectionAsync()

        End Function

        ''' <summary>
        ''' Returns Nothing when no query has run yet or the last page has been reached. Otherwise
        ''' it reuses CurrentCamlQuery, including its ViewXml from the start, so parameters changed
        ''' since then do not apply.
        ''' </summary>
        Protected Async Function GetListItemCollectionNextPageAsync() As Task(Of ListItemCollection)

            If HasMorePages Then
                Return Await ExecuteGetListItemCollectionAsync()
            Else
                Return Nothing
            End If

        End Function

        Private Async Function ExecuteGetListItemCollectionAsync() As Task(Of ListItemCollection)

            ' Items are only populated after the following Load and ExecuteQueryAsync round trip,
            ' so the order of these three steps matters.
            Dim lic As ListItemCollection = List.SPList.GetItems(CurrentCamlQuery)
            ListDefinition.Client.Context.Load(lic)
            Await ListDefinition.Client.Context.ExecuteQueryAsync()
            ' The server returns a position only when more rows remain, so a Nothing position ends
            ' paging.
            SetHasMorePages(lic.ListItemCollectionPosition IsNot Nothing)
            ' Storing the position in the shared query makes the next execution continue where
            ' this page ended.
            CurrentCamlQuery.ListItemCollectionPosition = lic.ListItemCollectionPosition
            Return lic

        End Function

#End Region

    End Class

End Namespace
