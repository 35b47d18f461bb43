' Builds and runs document queries against one SharePoint document library from a set of bindable
' filter properties. GetItemsAsync records the requested QueryType in CurrentQueryType, then
' either sends a full-text keyword search (when IsContentSearch holds) or uses the inherited list
' query, whose overridden hooks here supply sort order, the filter parameter tree chosen by query
' type, the folder scope and extra view fields. Paging state is shared between the first call and
' GetItemsNextPageAsync: the search path keeps its query text and start row in fields, and the
' list path relies on the base class. Filter changes are funnelled into
' RaiseQueryParameterChanged, which recomputes ContentIsEnabled so content search is switched off
' whenever a filter the search text cannot express is active. InitializeChoiceItems must run
' before the AssignedTo, State and Keywords collections exist; ClearQueryParameters and
' SetMaxxBoxxParameterValues iterate over them.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.DataAnnotations
Imports MIVETIA.MehrfachZuordnung
Imports MIVETIA.MaxxClient.Boxx
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.Query
Imports MIVETIA.MaxxClient.Taxonomy
Imports Microsoft.SharePoint.Client.Search.Query
Imports Microsoft.SharePoint.Client


Namespace Document.Query

	''' <summary>
	''' Stellt Funktionalitäten zum Laden von Listenelementen einer SharePoint Dokumentenbibliothek bereit.
	''' </summary>
	Public Class DocumentQueryDefinition
		Inherits DocumentQueryDefinitionBase
		Implements IDocumentQueryDefinition

#Region "Constants"

		''' <summary>
		''' Page size for both paths: handed to SetRowLimit for list queries and used as
		''' KeywordQuery.RowLimit for search, so each page holds at most 50 items.
		''' </summary>
		Private Const RowLimit As Integer = 50
		''' <summary>
		''' Sentinel shown as the first choice in the priority, Belegart, RWErledigt and
		''' BelegeBelegkreis lists; the query code reads it as "no restriction" for priority and as
		''' an IsNotNull test for the other fields.
		''' </summary>
		Private Const ChoiceItemAll As String = "Alle"
		''' <summary>
		''' Belegart choice that turns into an IsNull test, selecting documents without any
		''' Belegart.
		''' </summary>
		Private Const ChoiceItemNothing As String = "Keine"
		''' <summary>
		''' Appended to the state choices in InitializeChoiceItems and mapped to a Status IsNull
		''' test in AddQueryParameterState; DocumentEqualsMaxxBoxxParameterValues substitutes it for
		''' an empty document state so both sides agree.
		''' </summary>
		Friend Const ChoiceItemWithout As String = "Ohne"
		''' <summary>
		''' RWErledigt choices mapped to the Boolean values True and False in
		''' GetQueryParametersDefaultQuery.
		''' </summary>
		Private Const ChoiceItemYes As String = "Ja"
		Private Const ChoiceItemNo As String = "Nein"

#End Region

#Region "Fields"

		''' <summary>
		''' Written by GetItemsAsync and SetMaxxBoxxParameterValues; read by sorting, parameter
		''' selection, IsContentSearch and the two selection validators, so it must be set before
		''' any of these run.
		''' </summary>
		Private Property CurrentQueryType As QueryType = QueryType.Default

		''' <summary>
		''' Index of the first search hit not yet fetched; reset to 0 for a new search and advanced
		''' by the rows each page returns.
		''' </summary>
		Private Property CurrentSearchResultStartRow As Integer

		''' <summary>
		''' Keyword query text built once per search and reused unchanged when later pages are
		''' requested, so paging stays on the same query.
		''' </summary>
		Private Property SearchQueryStringBuilder As New Text.StringBuilder(200)

		''' <summary>
		''' Same as the four-argument overload with no trailing wildcard.
		''' </summary>
		Private Sub AddSearchQueryParameter(Of T)(propertyName As String, propertyOperator As String, propertyValue As T)
			AddSearchQueryParameter(propertyName, propertyOperator, propertyValue, False)
		End Sub

		''' <summary>
		''' Appends one " AND name operator value" clause, so every clause narrows the content text
		''' placed first. Example: ("Filename", ":", "Rech", True) appends " AND Filename:Rech*";
		''' with "Rech*" the asterisk is not doubled.
		''' </summary>
		Private Sub AddSearchQueryParameter(Of T)(propertyName As String, propertyOperator As String, propertyValue As T, appendAsterisk As Boolean)

			Dim value As String

			' T is the static argument type, so only callers passing a Date (the .Value of a
			' nullable) get the ISO-like yyyy-MM-dd form the search syntax compares; CTypeDynamic
			' converts the generic value to Date for formatting.
			If GetType(T) Is GetType(Date) Then
				value = CTypeDynamic(Of Date)(propertyValue).ToString("yyyy-MM-dd")
			Else
				value = propertyValue.ToString()
			End If

			If appendAsterisk AndAlso Not value.EndsWith("*") Then
				SearchQueryStringBuilder.Append($" AND {propertyName}{propertyOperator}{value}*")
			Else
				SearchQueryStringBuilder.Append($" AND {propertyName}{propertyOperator}{value}")
			End If

		End Sub

#End Region

#Region "Constructor"

		''' <summary>
		''' The custom field parameters are built from this library's list definition before
		''' anything else, since the base constructor receives them.
		''' </summary>
		Friend Sub New(documentLibrary As DocumentLibrary)
			MyBase.New(documentLibrary, New CustomFieldParameters(documentLibrary.ListDefinition))

			' Fills the list behind the read-only FileExtensions view offered as extension
			' suggestions.
			FileExtensionList.AddRange({"csv", "bmp", "docx", "eml", "jpeg", "msg", "pdf", "png", "pptx", "txt", "xlsx", "xml"})

			SetRowLimit(RowLimit)

			' The two month/year pickers are objects whose inner values change without touching
			' this class's properties; forwarding their PropertyChanged makes such changes
			' re-evaluate ContentIsEnabled.
			AddHandler RWAnzeigeInMonatJahr.PropertyChanged, Sub() RaiseQueryParameterChanged()
			AddHandler BuchungsMonatJahr.PropertyChanged, Sub() RaiseQueryParameterChanged()

		End Sub

#End Region

#Region "Methods"

		''' <summary>
		''' Sort keys are accumulated by AddOrderByElement, so they are cleared first; otherwise
		''' keys from the previous query type would stay ahead of the new ones. Every branch ends
		''' with FileLeafRef (the file name) as the final tie-breaker.
		''' </summary>
		Protected Overrides Sub OnGetListItemCollection()

			ClearOrderByElements()

			Select Case CurrentQueryType

				Case QueryType.Buchungsmaske
					AddOrderByElement("maxx_RWAnzeigenImMonat", False)
					AddOrderByElement("maxx_DokumentenDatum", True)
					AddOrderByElement("FileLeafRef", True)
				Case QueryType.MaxxBoxx
					AddOrderByElement(ListDefinition.GetFieldDefinitionByTitle("Priorität"), False)
					AddOrderByElement("Modified", False)
					AddOrderByElement("FileLeafRef", True)
				Case Else
					AddOrderByElement("Modified", False)
					AddOrderByElement("FileLeafRef", True)
			End Select

			MyBase.OnGetListItemCollection()

		End Sub

		''' <summary>
		''' Dispatches on CurrentQueryType; any value not listed, including Default, gets the
		''' general filter form.
		''' </summary>
		Protected Overrides Function GetQueryParameters() As List(Of QueryParameter)

			Select Case CurrentQueryType
				Case QueryType.Buchungsmaske
					Return GetQueryParametersBuchungsmaske()
				Case QueryType.BelegItemOnly
					Return GetQueryParametersBelegItemOnly()
				Case QueryType.BelegItemsOnly
					Return GetQueryParametersBelegItemsOnly()
				Case QueryType.MaxxBoxx
					Return GetQueryParametersMaxxBoxxQuery()
				Case Else
					Return GetQueryParametersDefaultQuery()
			End Select

		End Function

		''' <summary>
		''' Filter for the booking screen: base parameters, RWErledigt equal to False, and two
		''' grouped parameters built from Belegart, Belegkreis and the booking month and year.
		''' GetItemsAsync has already checked that all four inputs are set before this runs.
		''' </summary>
		Private Function GetQueryParametersBuchungsmaske() As List(Of QueryParameter)

			Dim _
				parameterList As List(Of QueryParameter) = MyBase.GetQueryParameters,
				rwErledigtFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("RWErledigt"),
				belegartFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Belegart"),
				belegkreisFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Belegkreis"),
				rwAnzeigeImMonatFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("RWAnzeigenImMonat"),
				rwAnzeigeImJahrFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("RWAnzeigenImJahr")

			parameterList.Add(New QueryParameter(rwErledigtFieldDefinition) With {
				.[Operator] = QueryOperator.Equal,
				.Value = False
			})

			' The first group holds a subgroup marked Or (Belegart equals the selected value
			' together with an empty Belegkreis) beside a Belegkreis-equals parameter, so
			' documents match through either their Belegkreis or their Belegart without a
			' Belegkreis.
			Dim _
				groupedParameter As New QueryParameter,
				firstSubgroupParameter As New QueryParameter With {
					.Condition = ParameterCondition.Or
				},
				secondSubgroupParameter As New QueryParameter With {.Condition = ParameterCondition.Or}

			parameterList.Add(groupedParameter)

			groupedParameter.ParameterGroup.Add(firstSubgroupParameter)
			firstSubgroupParameter.ParameterGroup.Add(New QueryParameter(belegartFieldDefinition) With {
				.[Operator] = QueryOperator.Equal,
				.Value = Belegart
			})
			firstSubgroupParameter.ParameterGroup.Add(New QueryParameter(belegkreisFieldDefinition) With {
				.[Operator] = QueryOperator.IsNull
			})

			groupedParameter.ParameterGroup.Add(New QueryParameter(belegkreisFieldDefinition) With {
				.[Operator] = QueryOperator.Equal,
				.Value = Belegkreis
			})


			' The variable is reused for a second, independent group appended to the list; the
			' first group stays in the list unchanged.
			groupedParameter = New QueryParameter
			parameterList.Add(groupedParameter)

			' The second group pairs the exact booking month and year (subgroup marked Or) with an
			' empty RWAnzeigenImMonat, letting documents without a display month appear as well.
			groupedParameter.ParameterGroup.Add(secondSubgroupParameter)
			secondSubgroupParameter.ParameterGroup.Add(New QueryParameter(rwAnzeigeImMonatFieldDefinition) With {
				.[Operator] = QueryOperator.Equal,
				.Value = RWAnzeigeInBuchungsMonat.Value
			})
			secondSubgroupParameter.ParameterGroup.Add(New QueryParameter(rwAnzeigeImJahrFieldDefinition) With {
				.[Operator] = QueryOperator.Equal,
				.Value = RWAnzeigeInBuchungsJahr.Value
			})

			groupedParameter.ParameterGroup.Add(New QueryParameter(rwAnzeigeImMonatFieldDefinition) With {
				.[Operator] = QueryOperator.IsNull
			})

			Return parameterList

		End Function

		''' <summary>
		''' Restricts the base parameters to documents whose BelegId equals the selected item's Id;
		''' a missing BelegItem is a caller error and throws before any parameter is added.
		''' </summary>
		Private Function GetQueryParametersBelegItemOnly() As List(Of QueryParameter)

			Dim parameterList As List(Of QueryParameter) = MyBase.GetQueryParameters

			If BelegItem Is Nothing Then Throw New InvalidOperationException("'BelegItem' cannot be null.")

			Dim fieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("BelegId")

			parameterList.Add(New QueryParameter(fieldDefinition) With {
				.[Operator] = QueryOperator.Equal,
				.Value = BelegItem.Id
			})

			Return parameterList

		End Function

		''' <summary>
		''' Adds one BelegId comparison per item, each marked Or, so documents linked to any of the
		''' items match; an empty list throws because no comparison would remain to narrow the
		''' query.
		''' </summary>
		Private Function GetQueryParametersBelegItemsOnly() As List(Of QueryParameter)

			Dim parameterList As List(Of QueryParameter) = MyBase.GetQueryParameters

			If BelegItems.Count = 0 Then Throw New InvalidOperationException("'BelegItems' cannot be empty.")

			Dim fieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("BelegId")

			For Each BelegItem As CustomListItem In BelegItems

				parameterList.Add(New QueryParameter(fieldDefinition) With {
					.[Operator] = QueryOperator.Equal,
					.Value = BelegItem.Id,
					.Condition = ParameterCondition.Or
				})

			Next

			Return parameterList

		End Function

		''' <summary>
		''' Starts from an empty list instead of the base parameters, so only assignee, state and
		''' the optional reminder date filter apply. Both selections are mandatory here and throw
		''' when empty; the validators report the same rule to the UI.
		''' </summary>
		Private Function GetQueryParametersMaxxBoxxQuery() As List(Of QueryParameter)

			Dim parameterList As New List(Of QueryParameter)

			If AssignedToCollection.Count = 0 Then Throw New InvalidOperationException("Assigned to must be selected.")
			If StateCollection.Count = 0 Then Throw New InvalidOperationException("State must be selected.")

			AddQueryParameterAssignedTo(parameterList)
			AddQueryParameterState(parameterList)

			' With CurrentDocumentsOnly, a document passes when its reminder date is today or
			' earlier or has no reminder date at all; two Or-marked parameters in one group
			' express that alternative.
			If CurrentDocumentsOnly Then

				Dim reminderDateFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("WiedervorlageDatum")

				Dim reminderDateGroupedParameter As New QueryParameter()

				reminderDateGroupedParameter.ParameterGroup.Add(
					New QueryParameter(reminderDateFieldDefinition) With {
						.[Operator] = QueryOperator.LowerThanOrEqual,
						.Value = Today.Date,
						.Condition = ParameterCondition.Or
					}
				)

				reminderDateGroupedParameter.ParameterGroup.Add(
					New QueryParameter(reminderDateFieldDefinition) With {
						.[Operator] = QueryOperator.IsNull,
						.Condition = ParameterCondition.Or
					}
				)

				parameterList.Add(reminderDateGroupedParameter)

			End If

			Return parameterList

		End Function

		''' <summary>
		''' Client-side mirror of the MaxxBoxx filter for a single document, with the same assignee,
		''' forwarded, state and reminder rules as the server query. Example: with
		''' CurrentDocumentsOnly set, a reminder date of tomorrow returns False, today returns True.
		''' </summary>
		Public Function DocumentEqualsMaxxBoxxParameterValues(document As DocumentItem) As Boolean

			' A document with no assignee never matches, also not through ForwardedDocuments,
			' mirroring the IsNotNull test on the assignee field in AddQueryParameterAssignedTo.
			If String.IsNullOrEmpty(document.AssignedTo) Then Return False

			If AssignedToCollection.Where(
				Function(a As AssignedToChoiceItem) a.Value.Equals(document.AssignedTo)
			).Count = 0 Then

				' An assignee outside the selection is still accepted when forwarded documents are
				' wanted and the current user created the document, matching the Author clause of
				' the server query.
				If ForwardedDocuments Then

					If Not document.CreatedBy.Equals(ListDefinition.Client.CurrentUserTitle) Then Return False

				Else
					Return False

				End If

			End If

			Dim documentState As String = document.State

			' An empty state is compared as ChoiceItemWithout, just as that choice becomes a
			' Status IsNull test on the server side.
			If String.IsNullOrEmpty(documentState) Then documentState = ChoiceItemWithout

			If StateCollection.Where(
				Function(s As StateChoiceItem) s.Value.Equals(documentState)
			).Count = 0 Then Return False

			If CurrentDocumentsOnly AndAlso (document.ReminderDate.HasValue AndAlso document.ReminderDate.Value > Today.Date) Then Return False

			Return True

		End Function

		''' <summary>
		''' General filter form: starts from the base parameters and appends one parameter or group
		''' per selected and non-empty filter; unselected filters add nothing.
		''' </summary>
		Private Function GetQueryParametersDefaultQuery() As List(Of QueryParameter)

			Dim parameterList As List(Of QueryParameter) = MyBase.GetQueryParameters

			' A FileName containing "*" anywhere becomes a Contains test with every asterisk
			' removed; otherwise it is a prefix test. Example: "*rech*" gives Contains "rech",
			' "Rech" gives BeginsWith "Rech".
			If ParameterIsSelected(NameOf(FileName)) AndAlso Not String.IsNullOrEmpty(FileName) Then

				If FileName.Contains("*") Then
					parameterList.Add(New QueryParameter("FileLeafRef", True) With {
						.[Operator] = QueryOperator.Contains,
						.Value = FileName.Replace("*", String.Empty)
					})
				Else

					parameterList.Add(New QueryParameter("FileLeafRef", True) With {
						.[Operator] = QueryOperator.BeginsWith,
						.Value = FileName
					})

				End If

			End If

			' A leading dot is stripped before comparing with the File Type field, so ".pdf" and
			' "pdf" give the same filter; a lone "." adds no filter.
			If ParameterIsSelected(NameOf(FileExtension)) AndAlso Not String.IsNullOrEmpty(FileExtension) Then

				If FileExtension.StartsWith(".") Then

					If FileExtension.Length > 1 Then
						parameterList.Add(New QueryParameter("File_x0020_Type", True) With {
							.[Operator] = QueryOperator.Equal,
							.Value = FileExtension.Substring(1)
						})
					End If
				Else

					parameterList.Add(New QueryParameter("File_x0020_Type", True) With {
						.[Operator] = QueryOperator.Equal,
						.Value = FileExtension
					})
				End If
			End If

			' The DocumentDateFrom selection flag governs both bounds; either bound may be
			' missing, leaving that side of the range open.
			If ParameterIsSelected(NameOf(DocumentDateFrom)) Then

				If DocumentDateFrom.HasValue Or DocumentDateTo.HasValue Then

					Dim documentDateFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("DokumentenDatum")

					If DocumentDateFrom.HasValue Then

						parameterList.Add(New QueryParameter(documentDateFieldDefinition) With {
							.[Operator] = QueryOperator.GreaterThanOrEqual,
							.Value = DocumentDateFrom.Value
						})

					End If

					If DocumentDateTo.HasValue Then

						parameterList.Add(New QueryParameter(documentDateFieldDefinition) With {
							.[Operator] = QueryOperator.LowerThanOrEqual,
							.Value = DocumentDateTo.Value
						})

					End If

				End If

			End If

			' One grouped parameter holds all selected states; with nothing selected the state
			' filter is skipped.
			If ParameterIsSelected(NameOf(State)) AndAlso StateCollection.Count > 0 Then AddQueryParameterState(parameterList)

			' ChoiceItemAll means no priority filter; any other value must equal the Priorität
			' field exactly.
			If ParameterIsSelected(NameOf(Priority)) AndAlso Not Priority.Equals(ChoiceItemAll) Then

				Dim priorityFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Priorität")

				parameterList.Add(New QueryParameter(priorityFieldDefinition) With {
					.[Operator] = QueryOperator.Equal,
					.Value = Priority
				})

			End If

			' A chosen contact item wins and is matched by id; free text is used only when no item
			' is set, with the same asterisk rule as FileName. The property setters keep at most
			' one of the two filled.
			If ParameterIsSelected(NameOf(Kontakt)) Then

				If KontaktItem IsNot Nothing Then

					Dim kontaktIdFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("KontaktId")

					parameterList.Add(New QueryParameter(kontaktIdFieldDefinition) With {
						.[Operator] = QueryOperator.Equal,
						.Value = KontaktItem.Id
					})

				ElseIf Not String.IsNullOrEmpty(Kontakt) Then

					Dim kontaktFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Kontakt")

					If Kontakt.Contains("*") Then

						parameterList.Add(New QueryParameter(kontaktFieldDefinition) With {
							.[Operator] = QueryOperator.Contains,
							.Value = Kontakt.Replace("*", String.Empty)
						})

					Else

						parameterList.Add(New QueryParameter(kontaktFieldDefinition) With {
							.[Operator] = QueryOperator.BeginsWith,
							.Value = Kontakt
						})
					End If
				End If
			End If

			' Same precedence and wildcard rule as for Kontakt, on the ProduktId and Produkt
			' fields.
			If ParameterIsSelected(NameOf(Produkt)) Then
				If ProduktItem IsNot Nothing Then

					Dim produktIdFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("ProduktId")

					parameterList.Add(New QueryParameter(produktIdFieldDefinition) With {
						.[Operator] = QueryOperator.Equal,
						.Value = ProduktItem.Id
					})

				ElseIf Not String.IsNullOrEmpty(Produkt) Then

					Dim produktFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Produkt")

					If Produkt.Contains("*") Then

						parameterList.Add(New QueryParameter(produktFieldDefinition) With {
							.[Operator] = QueryOperator.Contains,
							.Value = Produkt.Replace("*", String.Empty)
						})

					Else

						parameterList.Add(New QueryParameter(produktFieldDefinition) With {
							.[Operator] = QueryOperator.BeginsWith,
							.Value = Produkt
						})
					End If
				End If
			End If

			If ParameterIsSelected(NameOf(AssignedTo)) AndAlso AssignedToCollection.Count > 0 Then AddQueryParameterAssignedTo(parameterList)

			' AllKeywordsMustMatch adds one TaxKeyword comparison per keyword at list level, each
			' marked And; otherwise the comparisons are collected in one group marked Or, so a
			' single matching keyword suffices.
			If ParameterIsSelected(NameOf(Keywords)) AndAlso KeywordCollection.Count > 0 Then

				If AllKeywordsMustMatch Then

					For Each keyword As KeywordItem In KeywordCollection
						parameterList.Add(New QueryParameter("TaxKeyword", True) With {
							.[Operator] = QueryOperator.Equal,
							.Value = keyword.Name,
							.Condition = ParameterCondition.And
						})
					Next

				Else

					Dim keywordParameter As New QueryParameter

					For Each keyword As KeywordItem In KeywordCollection
						keywordParameter.ParameterGroup.Add(New QueryParameter("TaxKeyword", True) With {
							.[Operator] = QueryOperator.Equal,
							.Value = keyword.Name,
							.Condition = ParameterCondition.Or
						})
					Next
					parameterList.Add(keywordParameter)

				End If

			End If

			' Decides the Belegart test: an explicit Belegart is used as is; if only RWErledigt or
			' Belegkreis is set, ChoiceItemAll is used, so those filters also require documents to
			' have some Belegart.
			Dim hasBelegArtOrBelegkreis As Boolean = False,
				belegArt As String = Nothing

			If (ParameterIsSelected(NameOf(Belegart)) AndAlso Not String.IsNullOrEmpty(Belegart)) Then

				hasBelegArtOrBelegkreis = True
				belegArt = Belegart

			ElseIf (ParameterIsSelected(NameOf(RWErledigt)) AndAlso Not String.IsNullOrEmpty(RWErledigt)) _
					OrElse (ParameterIsSelected(NameOf(Belegkreis)) AndAlso Not String.IsNullOrEmpty(Belegkreis)) Then

				hasBelegArtOrBelegkreis = True
				belegArt = ChoiceItemAll

			End If

			If hasBelegArtOrBelegkreis Then

				Dim belegArtFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Belegart")

				' ChoiceItemAll becomes IsNotNull, ChoiceItemNothing becomes IsNull, and any other
				' value an equality test.
				Select Case belegArt
					Case ChoiceItemAll

						parameterList.Add(New QueryParameter(belegArtFieldDefinition) With {
							.[Operator] = QueryOperator.IsNotNull
						})

					Case ChoiceItemNothing

						parameterList.Add(New QueryParameter(belegArtFieldDefinition) With {
							.[Operator] = QueryOperator.IsNull
						})

					Case Else

						parameterList.Add(New QueryParameter(belegArtFieldDefinition) With {
							.[Operator] = QueryOperator.Equal,
							.Value = belegArt
						})
				End Select

			End If

			If ParameterIsSelected(NameOf(Belegkreis)) AndAlso Not String.IsNullOrEmpty(Belegkreis) Then

				Dim belegkreisFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Belegkreis")

				parameterList.Add(New QueryParameter(belegkreisFieldDefinition) With {
					.[Operator] = QueryOperator.Equal,
					.Value = Belegkreis
				})

			End If

			' Only the three RWErledigt choices add a parameter; any other string is ignored.
			If ParameterIsSelected(NameOf(RWErledigt)) AndAlso Not String.IsNullOrEmpty(RWErledigt) Then

				Dim rwErledigtFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("RWErledigt")

				Select Case RWErledigt
					Case ChoiceItemAll

						parameterList.Add(New QueryParameter(rwErledigtFieldDefinition) With {
							.[Operator] = QueryOperator.IsNotNull
						})

					Case ChoiceItemYes

						parameterList.Add(New QueryParameter(rwErledigtFieldDefinition) With {
							.[Operator] = QueryOperator.Equal,
							.Value = True
						})

					Case ChoiceItemNo

						parameterList.Add(New QueryParameter(rwErledigtFieldDefinition) With {
							.[Operator] = QueryOperator.Equal,
							.Value = False
						})

				End Select

			End If

			' ChoiceItemAll only requires a linked Belegkreis id; any other choice is a title that
			' is resolved to its RefId through the library's BelegkreisItems.
			If ParameterIsSelected(NameOf(BelegeBelegkreis)) AndAlso Not String.IsNullOrEmpty(BelegeBelegkreis) Then

				Dim belegWorxxBelegkreisIdFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("BelegWorxxBelegkreisId")

				Select Case BelegeBelegkreis
					Case ChoiceItemAll

						parameterList.Add(New QueryParameter(belegWorxxBelegkreisIdFieldDefinition) With {
							.[Operator] = QueryOperator.IsNotNull
						})

					Case Else

						Dim belegkreisCustomListItem As CustomListItem = DirectCast(List, DocumentLibrary).BelegkreisItems.
							FirstOrDefault(Function(b As CustomListItem) b.Title.Equals(BelegeBelegkreis))

						If belegkreisCustomListItem IsNot Nothing Then

							parameterList.Add(New QueryParameter(belegWorxxBelegkreisIdFieldDefinition) With {
								.[Operator] = QueryOperator.Equal,
								.Value = belegkreisCustomListItem.RefId
							})

						Else
							' A title with no matching item still adds a parameter, comparing the
							' id with 0 instead of dropping the filter.
							parameterList.Add(New QueryParameter(belegWorxxBelegkreisIdFieldDefinition) With {
								.[Operator] = QueryOperator.Equal,
								.Value = 0
							})

						End If

				End Select

			End If

			' Requires both months and the year; a partial selection adds nothing. The range
			' compares the combined year-month field against YearMonthFrom and YearMonthTo.
			If ParameterIsSelected(NameOf(BuchungsMonatJahr)) Then

				If BuchungsMonatJahr.MonthFrom.HasValue AndAlso BuchungsMonatJahr.MonthTo.HasValue AndAlso BuchungsMonatJahr.Year IsNot Nothing Then

					Dim belegBuchungsJahrMonatFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("BelegBuchungsJahrMonat")

					parameterList.Add(New QueryParameter(belegBuchungsJahrMonatFieldDefinition) With {
						.[Operator] = QueryOperator.GreaterThanOrEqual,
						.Value = BuchungsMonatJahr.YearMonthFrom
					})

					parameterList.Add(New QueryParameter(belegBuchungsJahrMonatFieldDefinition) With {
						.[Operator] = QueryOperator.LowerThanOrEqual,
						.Value = BuchungsMonatJahr.YearMonthTo
					})

				End If
			End If

			' A year is required; the helper then builds the month range from whichever months are
			' set.
			If ParameterIsSelected(NameOf(RWAnzeigeInMonatJahr)) _
					AndAlso RWAnzeigeInMonatJahr.Year IsNot Nothing Then

				AddQueryParameterRWAnzeigeInBuchungsMonatJahr(parameterList)

			End If

			Return parameterList

		End Function

		''' <summary>
		''' Builds the month range filter on the RWAnzeigenImMonat and RWAnzeigenImJahr fields from
		''' RWAnzeigeInMonatJahr, translating fiscal-year months into calendar years. With a year
		''' but neither month set, nothing is added.
		''' </summary>
		Private Sub AddQueryParameterRWAnzeigeInBuchungsMonatJahr(parameterList As List(Of QueryParameter))

			Dim rwAnzeigeImMonatFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("RWAnzeigenImMonat"),
				rwAnzeigeImJahrFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("RWAnzeigenImJahr")

			If RWAnzeigeInMonatJahr.Year IsNot Nothing Then
				Dim yearFrom As Integer?,
					yearTo As Integer?,
					monthFrom As Integer?,
					monthTo As Integer?

				' Year.Year is taken as the calendar year in which the selected fiscal year
				' starts; each month gets that year unless it is shifted below.
				If RWAnzeigeInMonatJahr.MonthFrom.HasValue Then

					monthFrom = RWAnzeigeInMonatJahr.MonthFrom
					yearFrom = RWAnzeigeInMonatJahr.Year.Year

				End If

				If RWAnzeigeInMonatJahr.MonthTo.HasValue Then

					monthTo = RWAnzeigeInMonatJahr.MonthTo
					yearTo = RWAnzeigeInMonatJahr.Year.Year

				End If

				If monthFrom.HasValue OrElse monthTo.HasValue Then

					' Months before the fiscal year's first month fall into the following calendar
					' year. Example: FirstMonth 7, year 2023, months 9 to 3 give yearFrom 2023 and
					' yearTo 2024.
					If RWAnzeigeInMonatJahr.Year.FirstMonth <> 1 Then

						'Das Wirtschaftsjahr hat XXXX/XXXX und geht nicht ab Januar bis zum Dez

						If monthFrom.HasValue AndAlso monthFrom < RWAnzeigeInMonatJahr.Year.FirstMonth Then yearFrom += 1
						If monthTo.HasValue AndAlso monthTo < RWAnzeigeInMonatJahr.Year.FirstMonth Then yearTo += 1

					End If

					If monthFrom.HasValue AndAlso monthTo.HasValue Then

						' Both ends in one calendar year give three plain parameters. Example:
						' year 2023, months 2 to 5 give year = 2023, month >= 2, month <= 5.
						If yearFrom = yearTo Then

							parameterList.Add(New QueryParameter(rwAnzeigeImJahrFieldDefinition) With {
								.[Operator] = QueryOperator.Equal,
								.Value = yearFrom
							})

							parameterList.Add(New QueryParameter(rwAnzeigeImMonatFieldDefinition) With {
								.[Operator] = QueryOperator.GreaterThanOrEqual,
								.Value = monthFrom
							})

							parameterList.Add(New QueryParameter(rwAnzeigeImMonatFieldDefinition) With {
								.[Operator] = QueryOperator.LowerThanOrEqual,
								.Value = monthTo
							})

						Else

							' Ends in different calendar years: two subgroups marked Or, (yearFrom
							' and month >= monthFrom) or (yearTo and month <= monthTo). With the
							' 9-to-3 example: (2023, month >= 9) or (2024, month <= 3).
							Dim groupedParameter As New QueryParameter

							parameterList.Add(groupedParameter)

							Dim subParameterFrom As New QueryParameter With {
								.Condition = ParameterCondition.Or
							}
							groupedParameter.ParameterGroup.Add(subParameterFrom)

							subParameterFrom.ParameterGroup.Add(New QueryParameter(rwAnzeigeImJahrFieldDefinition) With {
								.[Operator] = QueryOperator.Equal,
								.Value = yearFrom
							})

							subParameterFrom.ParameterGroup.Add(New QueryParameter(rwAnzeigeImMonatFieldDefinition) With {
								.[Operator] = QueryOperator.GreaterThanOrEqual,
								.Value = monthFrom
							})

							Dim subParameterTo As New QueryParameter With {
								.Condition = ParameterCondition.Or
							}
							groupedParameter.ParameterGroup.Add(subParameterTo)

							subParameterTo.ParameterGroup.Add(New QueryParameter(rwAnzeigeImJahrFieldDefinition) With {
								.[Operator] = QueryOperator.Equal,
								.Value = yearTo
							})

							subParameterTo.ParameterGroup.Add(New QueryParameter(rwAnzeigeImMonatFieldDefinition) With {
								.[Operator] = QueryOperator.LowerThanOrEqual,
								.Value = monthTo
							})

						End If

					ElseIf monthFrom.HasValue Then

						' Only a start month: (yearFrom and month >= monthFrom) or any later year,
						' leaving the range open towards the future.
						Dim groupedParameter As New QueryParameter

						parameterList.Add(groupedParameter)

						Dim subParameterFrom As New QueryParameter With {
							.Condition = ParameterCondition.Or
						}
						groupedParameter.ParameterGroup.Add(subParameterFrom)

						subParameterFrom.ParameterGroup.Add(New QueryParameter(rwAnzeigeImJahrFieldDefinition) With {
							.[Operator] = QueryOperator.Equal,
							.Value = yearFrom
						})

						subParameterFrom.ParameterGroup.Add(New QueryParameter(rwAnzeigeImMonatFieldDefinition) With {
							.[Operator] = QueryOperator.GreaterThanOrEqual,
							.Value = monthFrom
						})

						Dim subParameterTo As New QueryParameter(rwAnzeigeImJahrFieldDefinition) With {
							.Condition = ParameterCondition.Or,
							.[Operator] = QueryOperator.GreaterThan,
							.Value = yearFrom
						}
						groupedParameter.ParameterGroup.Add(subParameterTo)

					ElseIf monthTo.HasValue Then

						' Only an end month: (yearTo and month <= monthTo) or any earlier year,
						' leaving the range open towards the past.
						Dim groupedParameter As New QueryParameter

						parameterList.Add(groupedParameter)

						Dim subParameter As New QueryParameter With {
							.Condition = ParameterCondition.Or
						}

						groupedParameter.ParameterGroup.Add(subParameter)

						subParameter.ParameterGroup.Add(New QueryParameter(rwAnzeigeImJahrFieldDefinition) With {
							.[Operator] = QueryOperator.Equal,
							.Value = yearTo
						})

						subParameter.ParameterGroup.Add(New QueryParameter(rwAnzeigeImMonatFieldDefinition) With {
							.[Operator] = QueryOperator.LowerThanOrEqual,
							.Value = monthTo
						})

						Dim subParameterTo As New QueryParameter(rwAnzeigeImJahrFieldDefinition) With {
							.Condition = ParameterCondition.Or,
							.[Operator] = QueryOperator.LowerThan,
							.Value = yearTo
						}
						groupedParameter.ParameterGroup.Add(subParameterTo)

					End If

				End If

			End If

		End Sub

		''' <summary>
		''' Collects all selected states in one group, each marked Or; ChoiceItemWithout becomes a
		''' Status IsNull test instead of an equality test.
		''' </summary>
		Private Sub AddQueryParameterState(parameterList As List(Of QueryParameter))

			Dim stateFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Status")

			Dim groupedParameter As New QueryParameter

			For Each stateItem As StateChoiceItem In StateCollection

				If stateItem.Value.Equals(ChoiceItemWithout) Then

					groupedParameter.ParameterGroup.Add(New QueryParameter(stateFieldDefinition) With {
						.[Operator] = QueryOperator.IsNull,
						.Condition = ParameterCondition.Or
					})

				Else
					groupedParameter.ParameterGroup.Add(New QueryParameter(stateFieldDefinition) With {
						.[Operator] = QueryOperator.Equal,
						.Value = stateItem.Value,
						.Condition = ParameterCondition.Or
					})

				End If
			Next

			parameterList.Add(groupedParameter)

		End Sub

		''' <summary>
		''' Selected assignees become Or-marked equality tests on the Zuständig field inside one
		''' group.
		''' </summary>
		Private Sub AddQueryParameterAssignedTo(parameterList As List(Of QueryParameter))

			Dim assignedToFieldDefinition As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Zuständig")

			Dim groupedParameter As New QueryParameter

			For Each assignedTo As AssignedToChoiceItem In AssignedToCollection

				groupedParameter.ParameterGroup.Add(New QueryParameter(assignedToFieldDefinition) With {
					.[Operator] = QueryOperator.Equal,
					.Value = assignedTo.Value,
					.Condition = ParameterCondition.[Or]
				})

			Next

			' With ForwardedDocuments, the assignee group is wrapped with a second Or-marked
			' alternative: author equal to the current user's title and any assignee set. This
			' widens the result to documents the user created and handed to someone else.
			If ForwardedDocuments Then

				Dim parameter As New QueryParameter

				groupedParameter.Condition = ParameterCondition.Or
				parameter.ParameterGroup.Add(groupedParameter)

				Dim forwardedParameter As New QueryParameter With {
					.Condition = ParameterCondition.Or
				}

				forwardedParameter.ParameterGroup.Add(New QueryParameter("Author", True) With {.[Operator] = QueryOperator.Equal, .Value = ListDefinition.Client.CurrentUserTitle})

				forwardedParameter.ParameterGroup.Add(New QueryParameter(assignedToFieldDefinition) With {.[Operator] = QueryOperator.IsNotNull})

				parameter.ParameterGroup.Add(forwardedParameter)

				parameterList.Add(parameter)

			Else
				parameterList.Add(groupedParameter)

			End If

		End Sub


		''' <summary>
		''' Recursive uses the CAML view scope that includes items in all subfolders; otherwise
		''' FilesOnly limits the query to the files of the queried folder.
		''' </summary>
		Protected Overrides Function GetScopeAttribute(document As Xml.XmlDocument) As Xml.XmlAttribute

			Dim xmlAttribute As Xml.XmlAttribute = document.CreateAttribute("Scope")

			If Recursive Then
				xmlAttribute.Value = "Recursive"
			Else
				xmlAttribute.Value = "FilesOnly"
			End If

			Return xmlAttribute

		End Function

		''' <summary>
		''' Copies the base field names into a new list and adds file size, unique id, version,
		''' concurrency number and keywords, so loaded items carry these values without changing the
		''' base result.
		''' </summary>
		Protected Overrides Function GetViewFieldNames(includeCustomFields As Boolean) As IEnumerable(Of String)

			Return New List(Of String)(MyBase.GetViewFieldNames(includeCustomFields)) From {
				"File_x0020_Size",
				"UniqueId",
				"ContentVersion",
				"DocConcurrencyNumber",
				"TaxKeyword"}
		End Function

		''' <summary>
		''' The "all must match" option only makes a difference with two or more selected keywords,
		''' so its visibility follows the selection count.
		''' </summary>
		Private Sub OnKeywordsSelektionChanged(sender As Object, e As SelektionChangedEventArgs(Of KeywordItem))

			SetProperty(_allKeywordsMustMatchOptionIsVisible, KeywordCollection.Count > 1, NameOf(AllKeywordsMustMatchOptionIsVisible))
			RaiseQueryParameterChanged()

		End Sub

		Protected Overrides Sub OnQueryParameterChanged()

			SetContentIsEnabled()

		End Sub

		''' <summary>
		''' Content search is possible only when no active filter lacks a search-text equivalent in
		''' ExecuteSearchAsync: assignees, states, Beleg fields, month pickers, or several keywords
		''' with any-match. Any such filter turns ContentIsEnabled off, and IsContentSearch then
		''' routes to the list query.
		''' </summary>
		Private Sub SetContentIsEnabled()

			Dim isEnabled As Boolean = True

			If ParameterIsSelected(NameOf(AssignedTo)) AndAlso AssignedToCollection.Count > 0 Then isEnabled = False

			If ParameterIsSelected(NameOf(Keywords)) AndAlso KeywordCollection.Count > 1 AndAlso Not AllKeywordsMustMatch Then isEnabled = False

			If ParameterIsSelected(NameOf(State)) AndAlso StateCollection.Count > 0 Then isEnabled = False

			If ParameterIsSelected(NameOf(Belegkreis)) AndAlso Not String.IsNullOrEmpty(Belegkreis) Then isEnabled = False

			If ParameterIsSelected(NameOf(Belegart)) AndAlso Not String.IsNullOrEmpty(Belegart) Then isEnabled = False

			If ParameterIsSelected(NameOf(RWErledigt)) AndAlso Not String.IsNullOrEmpty(RWErledigt) Then isEnabled = False

			If ParameterIsSelected(NameOf(BelegeBelegkreis)) AndAlso Not String.IsNullOrEmpty(BelegeBelegkreis) Then isEnabled = False

			If ParameterIsSelected(NameOf(BuchungsMonatJahr)) Then

				' Any part of a month picker counts as active here, even where the query itself
				' would add nothing for a partial selection.
				If BuchungsMonatJahr.MonthFrom.HasValue OrElse BuchungsMonatJahr.MonthTo.HasValue OrElse BuchungsMonatJahr.Year IsNot Nothing Then isEnabled = False

			End If

			If ParameterIsSelected(NameOf(RWAnzeigeInMonatJahr)) Then

				If RWAnzeigeInMonatJahr.MonthFrom.HasValue OrElse RWAnzeigeInMonatJahr.MonthTo.HasValue OrElse RWAnzeigeInMonatJahr.Year IsNot Nothing Then isEnabled = False

			End If

			SetProperty(_contentIsEnabled, isEnabled, NameOf(ContentIsEnabled))

		End Sub

		''' <summary>
		''' Fills all choice lists and wraps assignees, keywords and states in selection
		''' collections; the private collections passed as second argument are the ones the query
		''' code reads as the current selection. Must run before the selection collections are used.
		''' </summary>
		Public Overloads Sub InitializeChoiceItems(users As UserCollection,
												   folderItems As IEnumerable(Of FolderItem),
												   stateItems As IEnumerable(Of String),
												   priorityItems As IEnumerable(Of String),
												   belegartChoiceItems As IEnumerable(Of String),
												   belegkreisChoiceItems As IEnumerable(Of String),
												   keywordsItems As IEnumerable(Of KeywordItem))

			MyBase.InitializeChoiceItems(users, folderItems)

			SetProperty(_assignedTo,
						New MehrfachZuordnungCollection(Of AssignedToChoiceItem)(
							users.Select(Function(u As UserItemBase) New AssignedToChoiceItem(u.DisplayName, u.ObjectId)),
							AssignedToCollection),
						NameOf(AssignedTo))
			AddHandler AssignedTo.SelektionChanged, Sub() RaiseQueryParameterChanged()

			SetProperty(_keywords, New MehrfachZuordnungCollection(Of KeywordItem)(keywordsItems, KeywordCollection), NameOf(Keywords))
			AddHandler Keywords.SelektionChanged, AddressOf OnKeywordsSelektionChanged

			' ChoiceItemWithout is offered as the last state so documents without any status can
			' be selected.
			Dim stateItemList As New List(Of String)(stateItems)
			stateItemList.Add(ChoiceItemWithout)

			SetProperty(_state,
						New MehrfachZuordnungCollection(Of StateChoiceItem)(
							stateItemList.Select(Function(s As String) New StateChoiceItem(s)),
							StateCollection),
						NameOf(State))
			AddHandler State.SelektionChanged, Sub() RaiseQueryParameterChanged()

			' Each list is cleared before refilling, so repeated initialisation does not duplicate
			' entries; ChoiceItemAll comes first where it is offered.
			PriorityChoiceItemsList.Clear()
			PriorityChoiceItemsList.Add(ChoiceItemAll)
			PriorityChoiceItemsList.AddRange(priorityItems)

			BelegartChoiceItemsList.Clear()
			BelegartChoiceItemsList.Add(ChoiceItemAll)
			BelegartChoiceItemsList.Add(ChoiceItemNothing)
			BelegartChoiceItemsList.AddRange(belegartChoiceItems)

			' Belegkreis has no ChoiceItemAll entry, while BelegeBelegkreis gets it in front of
			' the same values.
			BelegkreisChoiceItemsList.Clear()
			BelegkreisChoiceItemsList.AddRange(belegkreisChoiceItems)

			RWErledigtChoiceItemsList.Clear()
			RWErledigtChoiceItemsList.Add(ChoiceItemAll)
			RWErledigtChoiceItemsList.Add(ChoiceItemYes)
			RWErledigtChoiceItemsList.Add(ChoiceItemNo)

			BelegeBelegkreisChoiceItemsList.Clear()
			BelegeBelegkreisChoiceItemsList.Add(ChoiceItemAll)
			BelegeBelegkreisChoiceItemsList.AddRange(belegkreisChoiceItems)

		End Sub

		''' <summary>
		''' Both month pickers receive the same fiscal-year data, so RW display and booking filters
		''' share one calendar of fiscal years.
		''' </summary>
		Public Sub InitializeChoiceItemsBuchungsJahrMonat(moeglicheWirtschaftsJahre As IEnumerable(Of Integer),
														  wirtschaftsjahrBeginntMitMonat As Integer?,
														  aktuellesBuchungsMonat As Integer?,
														  aktuellesBuchungsJahr As Integer?)

			RWAnzeigeInMonatJahr.Initialize(moeglicheWirtschaftsJahre, wirtschaftsjahrBeginntMitMonat, aktuellesBuchungsMonat, aktuellesBuchungsJahr)
			BuchungsMonatJahr.Initialize(moeglicheWirtschaftsJahre, wirtschaftsjahrBeginntMitMonat, aktuellesBuchungsMonat, aktuellesBuchungsJahr)

		End Sub

		''' <summary>
		''' Applies a saved MaxxBoxx setting: assignees are matched by ObjectId and states by their
		''' value, then the two flags are copied. CurrentQueryType is set so the selection
		''' validators apply from now on.
		''' </summary>
		Public Sub SetMaxxBoxxParameterValues(setting As MaxxBoxxSetting)

			For Each assignedToItem As IMehrfachZuordnung(Of AssignedToChoiceItem) In AssignedTo
				assignedToItem.Selektiert = setting.ParameterValuesAssignedTo.Contains(assignedToItem.Item.ObjectId)
			Next

			For Each stateItem As IMehrfachZuordnung(Of StateChoiceItem) In State
				stateItem.Selektiert = setting.ParameterValuesState.Contains(stateItem.Item.Value)
			Next

			CurrentDocumentsOnly = setting.ParameterValueCurrentDocumentsOnly
			ForwardedDocuments = setting.ParameterValueForwardedDocuments

			CurrentQueryType = QueryType.MaxxBoxx

		End Sub

		Public Sub ClearCustomFieldParameter()

			CustomFieldParameters.ClearCustomFieldParameter()

		End Sub

		Public Sub AddCustomFieldParameter(parameter As QueryParameter)

			CustomFieldParameters.AddCustomFieldParameter(parameter)

		End Sub

		''' <summary>
		''' Fetches only the first page.
		''' </summary>
		Public Function GetItemsAsync(queryType As QueryType) As Task(Of IEnumerable(Of DocumentItem))

			Return GetItemsAsync(queryType, False)

		End Function

		''' <summary>
		''' Fetches without an item cap (0 disables the cap).
		''' </summary>
		Public Function GetItemsAsync(queryType As QueryType, allPages As Boolean) As Task(Of IEnumerable(Of DocumentItem))

			Return GetItemsAsync(queryType, allPages, 0)

		End Function

		''' <summary>
		''' Runs the query for queryType and returns the first page, or all pages when allPages is
		''' set. The Buchungsmaske inputs are checked before CurrentQueryType changes, so a failed
		''' call leaves the previous type in place.
		''' </summary>
		Public Async Function GetItemsAsync(queryType As QueryType, allPages As Boolean, maxCountItems As Integer) As Task(Of IEnumerable(Of DocumentItem))

			If queryType = QueryType.Buchungsmaske Then

				If String.IsNullOrEmpty(Belegart) Or String.IsNullOrEmpty(Belegkreis) Or Not RWAnzeigeInBuchungsMonat.HasValue Or Not RWAnzeigeInBuchungsJahr.HasValue Then
					Throw New InvalidOperationException("Missing required field 'Belegart', 'Belegkreis', 'RWAnzeigeInBuchungsMonat' or 'RWAnzeigeInBuchungsJahr'.")
				End If

			End If

			CurrentQueryType = queryType

			Dim documentItems As New List(Of DocumentItem)

			If IsContentSearch() Then
				documentItems.AddRange((Await ExecuteSearchAsync()).Select(Function(d) ToDocumentItem(d)))
			Else
				documentItems.AddRange((Await GetListItemCollectionAsync()).Select(Function(d) ToDocumentItem(d)))
			End If

			' The cap is checked before each further page, so the result can exceed maxCountItems
			' by up to one page minus one item. Example: cap 1000, page size 50: 980 items plus
			' one page return 1030 when no more pages follow; 1000 items with more pages throw the
			' project's own exception with a German message.
			If allPages Then

				While HasMorePages

					If maxCountItems > 0 AndAlso documentItems.Count >= maxCountItems Then
						Throw New MIVETIAException("Es können max. 1000 Dokumente angezeigt werden. Bitte schränken Sie die Suche im Filter ein.")
					End If

					documentItems.AddRange(Await GetItemsNextPageAsync())

				End While

			End If

			Return documentItems

		End Function

		''' <summary>
		''' Returns Nothing when no further page exists. IsContentSearch is evaluated again here, so
		''' the filters must not change between pages or the wrong paging path is used.
		''' </summary>
		Public Async Function GetItemsNextPageAsync() As Task(Of IEnumerable(Of DocumentItem))

			If Not HasMorePages Then Return Nothing

			If IsContentSearch() Then
				Return (Await GetSearchQueryListItems(True)).Select(Function(d) ToDocumentItem(d))
			End If

			Return (Await GetListItemCollectionNextPageAsync()).Select(Function(d) ToDocumentItem(d))

		End Function

		''' <summary>
		''' Resets every filter to its empty or default state. Suppressing the change event avoids
		''' one notification per setter; the Finally block re-enables it and raises once, even if a
		''' setter throws.
		''' </summary>
		Public Sub ClearQueryParameters()

			Try
				SuppressRaiseEventQueryParameterChanged = True

				DocumentDateFrom = Nothing
				DocumentDateTo = Nothing
				FileName = Nothing
				Folder = Nothing

				For Each keyword As IMehrfachZuordnung(Of KeywordItem) In Keywords
					keyword.Selektiert = False
				Next

				Kontakt = Nothing
				KontaktItem = Nothing
				Produkt = Nothing
				ProduktItem = Nothing

				For Each assignedToItem As IMehrfachZuordnung(Of AssignedToChoiceItem) In AssignedTo
					assignedToItem.Selektiert = False
				Next

				For Each stateItem As IMehrfachZuordnung(Of StateChoiceItem) In State
					stateItem.Selektiert = False
				Next

				Content = Nothing
				FileExtension = Nothing
				' Priority goes back to ChoiceItemAll, its initial value, which the query code
				' reads as no priority filter.
				Priority = ChoiceItemAll
				Belegart = Nothing
				RWErledigt = Nothing
				Belegkreis = Nothing
				RWAnzeigeInMonatJahr.MonthFrom = Nothing
				RWAnzeigeInMonatJahr.MonthTo = Nothing
				RWAnzeigeInMonatJahr.Year = Nothing
				BelegeBelegkreis = Nothing
				BuchungsMonatJahr.MonthFrom = Nothing
				BuchungsMonatJahr.MonthTo = Nothing
				BuchungsMonatJahr.Year = Nothing
				RWAnzeigeInBuchungsMonat = Nothing
				RWAnzeigeInBuchungsJahr = Nothing
				BelegItem = Nothing
				CreatedFrom = Nothing
				CreatedTo = Nothing
				CreatedBy = String.Empty
				ModifiedFrom = Nothing
				ModifiedTo = Nothing
				ModifiedBy = String.Empty

			Finally
				SuppressRaiseEventQueryParameterChanged = False
				RaiseQueryParameterChanged()
			End Try

		End Sub

#Region "Document Search Query"

		''' <summary>
		''' Sucht in einer Dokumentenbbliothek nach Dokumenten. (ohne Metadaten!)
		''' </summary>
		Private Async Function ExecuteSearchAsync() As Task(Of Dictionary(Of ListItem, String))

			' A new search starts from the first hit with a fresh query text; only
			' GetItemsNextPageAsync reuses both.
			SearchQueryStringBuilder.Clear()
			CurrentSearchResultStartRow = 0

			' The user's content text comes first; every further clause is appended with AND.
			SearchQueryStringBuilder.Append(Content)

			' IsContainer:0 leaves folders out of the hits.
			AddSearchQueryParameter("IsContainer", ":", "0")

			Dim path As String = Nothing

			' ParentLink is limited to the library root or the chosen folder; the quoted path with
			' a trailing "*" also takes in everything below it. This restriction also lets the
			' hits be loaded by id from this library's list afterwards.
			If ParameterIsSelected(NameOf(Folder)) AndAlso Folder IsNot Nothing Then

				path = $"{Client.ServerUrl}{List.RootFolderServerRelativeUrl}/{Folder.Name}"

			Else

				path = $"{Client.ServerUrl}{List.RootFolderServerRelativeUrl}"

			End If

			AddSearchQueryParameter("ParentLink", ":", $"""{path}*""")

			' The CreatedFrom flag governs both bounds; each bound is optional and dates are
			' written as yyyy-MM-dd by the helper.
			If ParameterIsSelected(NameOf(CreatedFrom)) Then

				If CreatedFrom.HasValue Then AddSearchQueryParameter("Created", ">=", CreatedFrom.Value)
				If CreatedTo.HasValue Then AddSearchQueryParameter("Created", "<=", CreatedTo.Value)

			End If

			If ParameterIsSelected(NameOf(ModifiedFrom)) Then

				If ModifiedFrom.HasValue Then AddSearchQueryParameter("LastModifiedTime", ">=", ModifiedFrom.Value)
				If ModifiedTo.HasValue Then AddSearchQueryParameter("LastModifiedTime", "<=", ModifiedTo.Value)

			End If

			' Author and editor names and the file name are prefix matches through the appended
			' wildcard.
			If ParameterIsSelected(NameOf(CreatedBy)) AndAlso Not String.IsNullOrEmpty(CreatedBy) Then
				AddSearchQueryParameter("CreatedBy", ":", CreatedBy, True)
			End If

			If ParameterIsSelected(NameOf(ModifiedBy)) AndAlso Not String.IsNullOrEmpty(ModifiedBy) Then
				AddSearchQueryParameter("ModifiedBy", ":", ModifiedBy, True)
			End If

			If ParameterIsSelected(NameOf(FileName)) AndAlso Not String.IsNullOrEmpty(FileName) Then
				AddSearchQueryParameter("Filename", ":", FileName, True)
			End If

			' Same leading-dot rule as the list query: ".pdf" becomes "pdf", a lone "." adds
			' nothing.
			If ParameterIsSelected(NameOf(FileExtension)) AndAlso Not String.IsNullOrEmpty(FileExtension) Then

				If FileExtension.StartsWith(".") Then

					If FileExtension.Length > 1 Then
						AddSearchQueryParameter("FileExtension", ":", FileExtension.Substring(1))
					End If
				Else
					AddSearchQueryParameter("FileExtension", ":", FileExtension)
				End If
			End If

			If ParameterIsSelected(NameOf(DocumentDateFrom)) Then

				If (DocumentDateFrom.HasValue Or DocumentDateTo.HasValue) Then

					If DocumentDateFrom.HasValue Then AddSearchQueryParameter("maxxDokumentenDatum", ">=", DocumentDateFrom.Value)
					If DocumentDateTo.HasValue Then AddSearchQueryParameter("maxxDokumentenDatum", "<=", DocumentDateTo.Value)

				End If

			End If


			' Priority uses "=" with a quoted value for an exact match, unless ChoiceItemAll is
			' chosen.
			If ParameterIsSelected(NameOf(Priority)) AndAlso Not Priority.Equals(ChoiceItemAll) Then
				AddSearchQueryParameter("maxxPrioritaet", "=", $"""{Priority}""")
			End If

			' A selected item is matched by id; free text becomes a prefix match on the title
			' property.
			If ParameterIsSelected(NameOf(Kontakt)) Then

				If KontaktItem IsNot Nothing Then

					AddSearchQueryParameter("maxxKontaktId", ":", KontaktItem.Id)

				ElseIf Not String.IsNullOrEmpty(Kontakt) Then

					AddSearchQueryParameter("maxxKontaktTitel", ":", Kontakt, True)

				End If
			End If

			If ParameterIsSelected(NameOf(Produkt)) Then

				If ProduktItem IsNot Nothing Then

					AddSearchQueryParameter("maxxProduktId", ":", ProduktItem.Id)

				ElseIf Not String.IsNullOrEmpty(Produkt) Then

					AddSearchQueryParameter("maxxProduktTitel", ":", Produkt, True)

				End If
			End If


			' Only one keyword or all-must-match can be expressed as ANDed term-id clauses; with
			' several keywords and any-match ContentIsEnabled is false, so this method is not
			' reached through IsContentSearch.
			If ParameterIsSelected(NameOf(Keywords)) AndAlso KeywordCollection.Count > 0 Then

				If KeywordCollection.Count = 1 OrElse AllKeywordsMustMatch Then

					For Each keyword As KeywordItem In KeywordCollection
						AddSearchQueryParameter("owstaxIdTaxKeyword", ":", keyword.TermGuid)
					Next

				End If

			End If

			'Suchergebniss ermitteln

			Dim searchResultDictionary As Dictionary(Of ListItem, String) = Await GetSearchQueryListItems(False)

			Return searchResultDictionary

		End Function


		''' <summary>
		''' Runs the prepared keyword query for one page and loads the matching list items,
		''' returning each with its highlighted summary. The first call starts at row 0; nextPage
		''' continues from CurrentSearchResultStartRow.
		''' </summary>
		Private Async Function GetSearchQueryListItems(NextPage As Boolean) As Task(Of Dictionary(Of ListItem, String))

			Dim context As SPClientContext = Client.Context

			'Suchfunktion 
			Dim q As New KeywordQuery(context) With
			{
				.QueryText = SearchQueryStringBuilder.ToString(),
				.TrimDuplicates = False,
				.RowLimit = RowLimit
			}

			' Without nextPage StartRow is left at its default, which is the first hit.
			If NextPage Then q.StartRow = CurrentSearchResultStartRow

			' Only the item id and the highlighted summary are requested; all other fields come
			' from loading the list item itself.
			q.SelectProperties.Clear()
			q.SelectProperties.Add("ListItemID")
			q.SelectProperties.Add("HitHighlightedSummary")

			Dim searchExecutor As New SearchExecutor(context),
				searchResults As ClientResult(Of ResultTableCollection) = searchExecutor.ExecuteQuery(q)

			' First round trip executes the search; the rows are not available before it
			' completes.
			Await context.ExecuteQueryAsync()

			Dim searchResultDictionary As New Dictionary(Of ListItem, String)

			With searchResults.Value(0)

				' Each hit is turned into a list item of this library and all of them are loaded
				' together in a second round trip.
				For Each row As IDictionary(Of String, Object) In .ResultRows

					Dim listItem As ListItem = List.SPList.GetItemById(Integer.Parse(row("ListItemID").ToString()))
					context.Load(listItem)
					searchResultDictionary.Add(listItem, row("HitHighlightedSummary").ToString())

				Next
				Await context.ExecuteQueryAsync()

				' Advances by the rows actually returned. Example: 120 total hits give pages of
				' 50, 50 and 20, the start row moving to 50, 100 and 120, after which no more
				' pages are reported.
				CurrentSearchResultStartRow += .ResultRows.Count

				SetHasMorePages(CurrentSearchResultStartRow < .TotalRows)

			End With

			Return searchResultDictionary

		End Function

#End Region

#Region "Content Search helper methods"

		''' <summary>
		''' True only for the Default query type with selected, non-empty content text while
		''' ContentIsEnabled holds; every other case uses the list query.
		''' </summary>
		Private Function IsContentSearch() As Boolean

			Return CurrentQueryType = QueryType.Default _
				AndAlso ParameterIsSelected(NameOf(Content)) _
				AndAlso Not String.IsNullOrEmpty(Content) _
				AndAlso ContentIsEnabled

		End Function

		''' <summary>
		''' Search hits carry their highlighted summary into the resulting DocumentItem.
		''' </summary>
		Private Function ToDocumentItem(item As KeyValuePair(Of ListItem, String)) As DocumentItem

			Dim doc As DocumentItem = DocumentItem.FromSPListItem(item.Key, List.RootFolderServerRelativeUrl, DirectCast(List, DocumentLibrary))

			doc.SetHitHighlightedSummary(item.Value)

			Return doc

		End Function

		Private Function ToDocumentItem(item As ListItem) As DocumentItem

			Return DocumentItem.FromSPListItem(item, List.RootFolderServerRelativeUrl, DirectCast(List, DocumentLibrary))

		End Function

#End Region

#End Region

#Region "Properties"

#Region "Document Parameters"
		''' <summary>
		''' The same validator is attached to both dates and the setter notifies the partner
		''' property, so the From &gt; To error is re-checked on both fields when either changes.
		''' </summary>
		<CustomValidation(GetType(DocumentQueryDefinition), "DocumentDateValidiation")>
		Public Property DocumentDateFrom As Date? Implements IDocumentQueryDefinition.DocumentDateFrom
			Get
				Return _documentDateFrom
			End Get
			Set
				If SetProperty(_documentDateFrom, Value) Then OnPropertyChanged(NameOf(DocumentDateTo))
			End Set
		End Property
		Private _documentDateFrom As Date?

		<CustomValidation(GetType(DocumentQueryDefinition), "DocumentDateValidiation")>
		Public Property DocumentDateTo As Date? Implements IDocumentQueryDefinition.DocumentDateTo

			Get
				Return _documentDateTo
			End Get
			Set
				If SetProperty(_documentDateTo, Value) Then OnPropertyChanged(NameOf(DocumentDateFrom))
			End Set
		End Property
		Private _documentDateTo As Date?

		''' <summary>
		''' Delegates to FileNameHelper; a changed value re-evaluates ContentIsEnabled.
		''' </summary>
		<CustomValidation(GetType(DocumentQueryDefinition), "FileNameValidiation")>
		Public Property FileName As String Implements IDocumentQueryDefinition.FileName
			Get
				Return _fileName
			End Get
			Set
				If SetProperty(_fileName, Value) Then RaiseQueryParameterChanged()
			End Set
		End Property
		Private _fileName As String = Nothing

		<CustomValidation(GetType(DocumentQueryDefinition), "FileExtensionValidiation")>
		Public Property FileExtension As String Implements IDocumentQueryDefinition.FileExtension
			Get
				Return _fileExtension
			End Get
			Set
				If SetProperty(_fileExtension, Value) Then RaiseQueryParameterChanged()
			End Set
		End Property
		Private _fileExtension As String = Nothing


		Public ReadOnly Property FileExtensions As ReadOnlyCollection(Of String) Implements IDocumentQueryDefinition.FileExtensions
			Get
				Return _FileExtensions
			End Get
		End Property
		''' <summary>
		''' Field initializers run in declaration order, so the backing list exists before the
		''' read-only wrapper is created around it; the same pairing holds for the other choice
		''' lists below.
		''' </summary>
		Private ReadOnly FileExtensionList As New List(Of String)
		Private ReadOnly _FileExtensions As New ReadOnlyCollection(Of String)(FileExtensionList)

#End Region

#Region "State"

		''' <summary>
		''' Holds the states currently selected; the query code reads its Count and values, and
		''' InitializeChoiceItems hands it to the selection wrapper.
		''' </summary>
		Private ReadOnly Property StateCollection As New Collection(Of StateChoiceItem)
		''' <summary>
		''' Nothing until InitializeChoiceItems has run.
		''' </summary>
		<CustomValidation(GetType(DocumentQueryDefinition), "StateValidiation")>
		Public ReadOnly Property State As IMehrfachZuordnungCollection(Of StateChoiceItem) Implements IDocumentQueryDefinition.State
			Get
				Return _state
			End Get
		End Property
		Private _state As IMehrfachZuordnungCollection(Of StateChoiceItem) = Nothing
#End Region

#Region "Priority"
		Public Property Priority As String Implements IDocumentQueryDefinition.Priority
			Get
				Return _priority
			End Get
			Set
				SetProperty(_priority, Value)
			End Set
		End Property
		''' <summary>
		''' Starts at ChoiceItemAll, meaning no priority filter.
		''' </summary>
		Private _priority As String = ChoiceItemAll

		Public ReadOnly Property PriorityChoiceItems As ReadOnlyCollection(Of String) Implements IDocumentQueryDefinition.PriorityChoiceItems
			Get
				Return _PriorityChoiceItems
			End Get
		End Property
		Private ReadOnly PriorityChoiceItemsList As New List(Of String)
		Private ReadOnly _PriorityChoiceItems As New ReadOnlyCollection(Of String)(PriorityChoiceItemsList)
#End Region

#Region "Belegart"
		Public Property Belegart As String Implements IDocumentQueryDefinition.Belegart
			Get
				Return _belegArt
			End Get
			Set
				SetProperty(_belegArt, Value)
			End Set
		End Property
		Private _belegArt As String = Nothing

		Public ReadOnly Property BelegartChoiceItems As ReadOnlyCollection(Of String) Implements IDocumentQueryDefinition.BelegartChoiceItems
			Get
				Return _BelegartChoiceItems
			End Get
		End Property
		Private ReadOnly BelegartChoiceItemsList As New List(Of String)
		Private ReadOnly _BelegartChoiceItems As New ReadOnlyCollection(Of String)(BelegartChoiceItemsList)

#End Region

#Region "Belegkreis"

		Public Property Belegkreis As String Implements IDocumentQueryDefinition.Belegkreis
			Get
				Return _belegkreis
			End Get
			Set
				SetProperty(_belegkreis, Value)
			End Set
		End Property
		Private _belegkreis As String = Nothing

		Public ReadOnly Property BelegkreisChoiceItems As ReadOnlyCollection(Of String) Implements IDocumentQueryDefinition.BelegkreisChoiceItems
			Get
				Return _BelegkreisChoiceItems
			End Get
		End Property
		Private ReadOnly BelegkreisChoiceItemsList As New List(Of String)
		Private ReadOnly _BelegkreisChoiceItems As New ReadOnlyCollection(Of String)(BelegkreisChoiceItemsList)


#End Region

#Region "RWErledigt"
		Public Property RWErledigt As String Implements IDocumentQueryDefinition.RWErledigt
			Get
				Return _rwErledigt
			End Get
			Set
				SetProperty(_rwErledigt, Value)
			End Set
		End Property
		Private _rwErledigt As String = Nothing

		Public ReadOnly Property RWErledigtChoiceItems As ReadOnlyCollection(Of String) Implements IDocumentQueryDefinition.RWErledigtChoiceItems
			Get
				Return _RWErledigtChoiceItems
			End Get
		End Property
		Private ReadOnly RWErledigtChoiceItemsList As New List(Of String)
		Private ReadOnly _RWErledigtChoiceItems As New ReadOnlyCollection(Of String)(RWErledigtChoiceItemsList)
#End Region

#Region "RWAnzeigeInMonatJahr"
		Public ReadOnly Property RWAnzeigeInMonatJahr As QueryParameterMonth Implements IDocumentQueryDefinition.RWAnzeigeInMonatJahr
			Get
				Return _RWAnzeigeInMonatJahr
			End Get
		End Property
		''' <summary>
		''' Picker for the RW display month and year; its changes are forwarded by the constructor.
		''' </summary>
		Private ReadOnly _RWAnzeigeInMonatJahr As QueryParameterMonth = New QueryParameterMonth(QueryParameterMonth.MonthParameterType.RWAnzeigenIn)

		''' <summary>
		''' Required together with RWAnzeigeInBuchungsJahr, Belegart and Belegkreis for the
		''' Buchungsmaske query.
		''' </summary>
		Public Property RWAnzeigeInBuchungsMonat As Integer? Implements IDocumentQueryDefinition.RWAnzeigeInBuchungsMonat
			Get
				Return _rwAnzeigeInBuchungsMonat
			End Get
			Set(value As Integer?)
				SetProperty(_rwAnzeigeInBuchungsMonat, value)
			End Set
		End Property
		Private _rwAnzeigeInBuchungsMonat As Integer? = Nothing

		Public Property RWAnzeigeInBuchungsJahr As Integer? Implements IDocumentQueryDefinition.RWAnzeigeInBuchungsJahr
			Get
				Return _rwAnzeigeInBuchungsJahr
			End Get
			Set(value As Integer?)
				SetProperty(_rwAnzeigeInBuchungsJahr, value)
			End Set
		End Property
		Private _rwAnzeigeInBuchungsJahr As Integer? = Nothing

#End Region

#Region "Keywords"
		''' <summary>
		''' Holds the keywords currently selected, read by both the list and the search query.
		''' </summary>
		Private ReadOnly Property KeywordCollection As New Collection(Of KeywordItem)

		Public ReadOnly Property Keywords As IMehrfachZuordnungCollection(Of KeywordItem) Implements IDocumentQueryDefinition.Keywords
			Get
				Return _keywords
			End Get
		End Property
		Private _keywords As IMehrfachZuordnungCollection(Of KeywordItem) = Nothing

		''' <summary>
		''' Chooses between And-combined and Or-grouped keyword filters; with one keyword both give
		''' the same result.
		''' </summary>
		Public Property AllKeywordsMustMatch As Boolean Implements IDocumentQueryDefinition.AllKeywordsMustMatch
			Get
				Return _allKeywordsMustMatch
			End Get
			Set
				SetProperty(_allKeywordsMustMatch, Value)
			End Set
		End Property
		Private _allKeywordsMustMatch As Boolean = False

		''' <summary>
		''' Updated from OnKeywordsSelektionChanged: true only with more than one selected keyword.
		''' </summary>
		Public ReadOnly Property AllKeywordsMustMatchOptionIsVisible As Boolean Implements IDocumentQueryDefinition.AllKeywordsMustMatchOptionIsVisible
			Get
				Return _allKeywordsMustMatchOptionIsVisible
			End Get
		End Property
		Private _allKeywordsMustMatchOptionIsVisible As Boolean = False

#End Region

#Region "Assigned To"
		''' <summary>
		''' Holds the selected assignees, read by the MaxxBoxx and default queries and by
		''' DocumentEqualsMaxxBoxxParameterValues.
		''' </summary>
		Private ReadOnly Property AssignedToCollection As New Collection(Of AssignedToChoiceItem)
		<CustomValidation(GetType(DocumentQueryDefinition), "AssignedToValidiation")>
		Public ReadOnly Property AssignedTo As IMehrfachZuordnungCollection(Of AssignedToChoiceItem) Implements IDocumentQueryDefinition.AssignedTo
			Get
				Return _assignedTo
			End Get
		End Property
		Private _assignedTo As IMehrfachZuordnungCollection(Of AssignedToChoiceItem) = Nothing

#End Region

#Region "Kontakt"

		Public Property Kontakt As String Implements IDocumentQueryDefinition.Kontakt
			Get
				Return _kontakt
			End Get
			Set
				' Free text and a chosen item exclude each other: non-empty text clears the item,
				' and a non-null item resets the text to empty. Setting the text to empty does not
				' clear the item again, so the two setters do not loop.
				If SetProperty(_kontakt, Value) AndAlso Not String.IsNullOrEmpty(Value) Then

					If KontaktItem IsNot Nothing Then KontaktItem = Nothing

				End If
			End Set
		End Property
		Private _kontakt As String = Nothing

		Public Property KontaktItem As CustomListItem Implements IDocumentQueryDefinition.KontaktItem
			Get
				Return _kontaktItem
			End Get
			Set
				If SetProperty(_kontaktItem, Value) AndAlso Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(Kontakt) Then

					Kontakt = String.Empty

				End If
			End Set
		End Property
		Private _kontaktItem As CustomListItem = Nothing

#End Region

#Region "Produkt"

		Public Property Produkt As String Implements IDocumentQueryDefinition.Produkt
			Get
				Return _produkt
			End Get
			Set
				' Same mutual exclusion as Kontakt and KontaktItem.
				If SetProperty(_produkt, Value) AndAlso Not String.IsNullOrEmpty(Value) Then

					If ProduktItem IsNot Nothing Then ProduktItem = Nothing

				End If
			End Set
		End Property
		Private _produkt As String = Nothing


		Public Property ProduktItem As CustomListItem Implements IDocumentQueryDefinition.ProduktItem
			Get
				Return _produktItem
			End Get
			Set
				If SetProperty(_produktItem, Value) AndAlso Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(Produkt) Then

					Produkt = String.Empty

				End If
			End Set
		End Property
		Private _produktItem As CustomListItem = Nothing


#End Region


#Region "Content Search"

		''' <summary>
		''' Search text placed at the start of the keyword query; it is used only while
		''' ContentIsEnabled holds.
		''' </summary>
		Public Property Content As String Implements IDocumentQueryDefinition.Content
			Get
				Return _content
			End Get
			Set
				SetProperty(_content, Value)
			End Set
		End Property
		Private _content As String = Nothing

		Public ReadOnly Property ContentIsEnabled As Boolean Implements IDocumentQueryDefinition.ContentIsEnabled
			Get
				Return _contentIsEnabled
			End Get
		End Property
		''' <summary>
		''' Starts enabled and is recomputed by SetContentIsEnabled on each parameter change.
		''' </summary>
		Private _contentIsEnabled As Boolean = True

#End Region

#Region "Belegkreis vom Beleg"
		''' <summary>
		''' A Belegkreis title or ChoiceItemAll; the default query resolves the title to its RefId.
		''' </summary>
		Public Property BelegeBelegkreis As String Implements IDocumentQueryDefinition.BelegeBelegkreis
			Get
				Return _belegeBelegkreis
			End Get
			Set
				SetProperty(_belegeBelegkreis, Value)
			End Set
		End Property
		Private _belegeBelegkreis As String = Nothing

		Public ReadOnly Property BelegeBelegkreisChoiceItems As ReadOnlyCollection(Of String) Implements IDocumentQueryDefinition.BelegeBelegkreisChoiceItems
			Get
				Return _BelegeBelegkreisChoiceItems
			End Get
		End Property
		Private ReadOnly BelegeBelegkreisChoiceItemsList As New List(Of String)
		Private ReadOnly _BelegeBelegkreisChoiceItems As New ReadOnlyCollection(Of String)(BelegeBelegkreisChoiceItemsList)

#End Region

#Region "BuchungsMonatJahr"
		Public ReadOnly Property BuchungsMonatJahr As QueryParameterMonth Implements IDocumentQueryDefinition.BuchungsMonatJahr
			Get
				Return _BuchungsMonatJahr
			End Get
		End Property
		Private ReadOnly _BuchungsMonatJahr As QueryParameterMonth = New QueryParameterMonth(QueryParameterMonth.MonthParameterType.Gebucht)

#End Region

#Region "BelegItem"
		''' <summary>
		''' Required for the BelegItemOnly query, which filters on its Id.
		''' </summary>
		Public Property BelegItem As CustomListItem Implements IDocumentQueryDefinition.BelegItem
			Get
				Return _belegItem
			End Get
			Set
				SetProperty(_belegItem, Value)
			End Set
		End Property
		Private _belegItem As CustomListItem = Nothing

#End Region

#Region "BelegItems"

		''' <summary>
		''' Filled by callers before a BelegItemsOnly query; an empty list makes that query throw.
		''' </summary>
		Public ReadOnly Property BelegItems As New List(Of CustomListItem)

#End Region

#Region "CurrentDocumentsOnly"
		Public Property CurrentDocumentsOnly As Boolean
			Get
				Return _currentDocumentsOnly
			End Get
			Set
				SetProperty(_currentDocumentsOnly, Value)
			End Set
		End Property
		''' <summary>
		''' Starts true, so MaxxBoxx queries hide documents whose reminder date lies in the future
		''' unless a setting turns it off.
		''' </summary>
		Private _currentDocumentsOnly As Boolean = True

#End Region

#Region "ForwardedDocuments"
		Public Property ForwardedDocuments As Boolean
			Get
				Return _forwardedDocuments
			End Get
			Set
				SetProperty(_forwardedDocuments, Value)
			End Set
		End Property
		Private _forwardedDocuments As Boolean = False

#End Region

#End Region

#Region "Validation"

		''' <summary>
		''' A missing value always passes; with both dates set, From later than To fails and equal
		''' dates pass.
		''' </summary>
		Public Shared Function DocumentDateValidiation(Value As Date?, context As ValidationContext) As ValidationResult

			If Not Value.HasValue Then Return ValidationResult.Success

			Dim queryDefinition As DocumentQueryDefinition = DirectCast(context.ObjectInstance, DocumentQueryDefinition)

			If queryDefinition.DocumentDateFrom.HasValue And queryDefinition.DocumentDateTo.HasValue Then
				If queryDefinition.DocumentDateFrom.Value > queryDefinition.DocumentDateTo.Value Then Return New ValidationResult(ValidationTextInvalidPeriod)
			End If

			Return ValidationResult.Success

		End Function

		Public Shared Function FileNameValidiation(value As String, context As ValidationContext) As ValidationResult

			Return FileNameHelper.FileNameValidation(value, True, "Dateiname")

		End Function

		Public Shared Function FileExtensionValidiation(value As String, context As ValidationContext) As ValidationResult

			Return FileNameHelper.FileNameValidation(value, False, "Dateiendung")

		End Function

		''' <summary>
		''' The selection rule applies only to the MaxxBoxx query type; other types always pass,
		''' even with nothing selected.
		''' </summary>
		Public Shared Function AssignedToValidiation(value As IMehrfachZuordnungCollection(Of AssignedToChoiceItem), context As ValidationContext) As ValidationResult

			If DirectCast(context.ObjectInstance, DocumentQueryDefinition).CurrentQueryType <> QueryType.MaxxBoxx Then

				Return ValidationResult.Success

			Else

				If value.Where(Function(a) a.Selektiert).Count = 0 Then

					Return New ValidationResult("Bei Zuständigkeit muss zumindest ein Element ausgewählt werden!")

				End If
			End If

			Return ValidationResult.Success

		End Function

		''' <summary>
		''' Same rule as AssignedToValidiation, for the state selection.
		''' </summary>
		Public Shared Function StateValidiation(value As IMehrfachZuordnungCollection(Of StateChoiceItem), context As ValidationContext) As ValidationResult

			If DirectCast(context.ObjectInstance, DocumentQueryDefinition).CurrentQueryType <> QueryType.MaxxBoxx Then
				Return ValidationResult.Success
			Else
				If value.Where(Function(a) a.Selektiert).Count = 0 Then
					Return New ValidationResult("Beim Status muss zumindest ein Element ausgewählt werden!")
				End If
			End If

			Return ValidationResult.Success

		End Function

#End Region

		''' <summary>
		''' Selects sorting, filter form and whether content search is possible; Default is the only
		''' type that may use the keyword search.
		''' </summary>
		Public Enum QueryType
			[Default]
			Buchungsmaske
			BelegItemOnly
			BelegItemsOnly
			MaxxBoxx
		End Enum

	End Class

End Namespace
