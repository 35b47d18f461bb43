' Reads and writes the TaxKeyword managed-metadata field of SharePoint list items, and maintains
' the terms of the default keywords term set through the client object model. Shared helpers
' accept the field value either as a typed taxonomy object or as a dictionary tagged with its
' object type, and write selected keywords back as a label|guid string. An instance comes only
' from CreateKeywordManagerAsync, which loads every keyword term into Items. DeleteItem, AddItem
' and UpdateItem then queue changes on the shared ClientContext, and UpdateItemsAsync sends them
' in one ExecuteQueryAsync and moves the added terms into Items.
Imports Microsoft.SharePoint.Client
Imports Microsoft.SharePoint.Client.Taxonomy
Imports MIVETIA.MaxxClient.DataContracts
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization.CultureInfo
Imports System.Linq
Imports System.Threading.Tasks


Namespace Taxonomy
  Public Class KeywordManager

#Region "Constants"
    Public Const TaxKeywordFieldName As String = "TaxKeyword"

    Private Const ChildItems As String = "_Child_Items_"
    Private Const ObjectType As String = "_ObjectType_"
    ''' <summary>
    ''' Language id passed to CreateTerm for every term created by AddItem.
    ''' </summary>
    Private Const DefaultLanguage As Int32 = 1031
    Private Const TaxonomyGuidLabelDelimiter As String = "|"
#End Region

#Region "Initialization"
    Private _Client As ClientContext = Nothing
    Private _ItemsList As List(Of Term) = New List(Of Term)
    Private ReadOnly _AddedItemsList As New List(Of Term)
    ''' <summary>
    ''' Wraps ItemsList rather than copying it, so later AddRange and Remove calls on ItemsList show
    ''' through Items without rebuilding this view.
    ''' </summary>
    Private _Items As ReadOnlyCollection(Of Term) = New ReadOnlyCollection(Of Term)(ItemsList)

    ''' <summary>
    ''' Private so that callers go through CreateKeywordManagerAsync, which guarantees TermStore and
    ''' Items are loaded before any other method runs.
    ''' </summary>
    Private Sub New(client As ClientContext)
      _Client = client
    End Sub

    Public Shared Function GetTaxonomyFieldValue(item As ListItem) As TaxonomyFieldValue
      Dim fieldValue = item(TaxKeywordFieldName)
      If fieldValue Is Nothing Then Return Nothing

      '   Case 1: We have already the term field value
      Dim fieldValueInstance = TryCast(fieldValue, TaxonomyFieldValue)
      If fieldValueInstance IsNot Nothing Then Return fieldValueInstance

      '   Case 2: We have a dictionary representing the taxonomy term field value
      Dim fieldValueDictionary = TryCast(fieldValue, Dictionary(Of String, Object))
      If fieldValueDictionary IsNot Nothing Then Return ConvertDictionaryToTaxonomyFieldValue(fieldValueDictionary)

      '   Case 3: Throw exception
      Throw New InvalidOperationException(String.Format("Could not convert value of field '{0}' to a taxonomy vield value. Value is neither a TaxonomyFieldValue nor a Dictionary", TaxKeywordFieldName))
    End Function

    Public Shared Function GetTaxonomyFieldValues(item As ListItem) As IEnumerable(Of TaxonomyFieldValue)
      Dim fieldValue = item(TaxKeywordFieldName)
      If fieldValue Is Nothing Then Return New List(Of TaxonomyFieldValue)()

      '   Case 1: We have already the term field value
      Dim fieldValueInstance = TryCast(fieldValue, TaxonomyFieldValueCollection)
      If fieldValueInstance IsNot Nothing Then Return fieldValueInstance

      '   Case 2: We have a dictionary representing the taxonomy term field value
      Dim fieldValueDictionary = TryCast(fieldValue, Dictionary(Of String, Object))
      If fieldValueDictionary IsNot Nothing Then Return ConvertDictionaryToTaxonomyFieldValues(fieldValueDictionary)

      '   Case 3: Throw exception
      Throw New InvalidOperationException(String.Format("Could not convert value of field '{0}' to a taxonomy vield value. Value is neither a TaxonomyFieldValue nor a Dictionary", TaxKeywordFieldName))
    End Function

    Private Shared Function ConvertDictionaryToTaxonomyFieldValue(dictionary As Dictionary(Of String, Object)) As TaxonomyFieldValue
      ' Beyond the type tag, the Label, TermGuid and WssId keys must all be present, since the
      ' dictionary indexer throws on a missing key; WssId is parsed with the invariant culture, so
      ' the text must be a plain integer.
      If Not dictionary.ContainsKey(ObjectType) OrElse Not dictionary(ObjectType).Equals("SP.Taxonomy.TaxonomyFieldValue") Then Throw New InvalidOperationException("Dictionary value represents no TaxonomyFieldValue.")
      Dim fieldValue = New TaxonomyFieldValue()
      fieldValue.Label = dictionary("Label").ToString()
      fieldValue.TermGuid = dictionary("TermGuid").ToString()
      fieldValue.WssId = Int32.Parse(dictionary("WssId").ToString(), InvariantCulture)
      Return fieldValue
    End Function

    Private Shared Function ConvertDictionaryToTaxonomyFieldValues(dictionary As Dictionary(Of String, Object)) As IEnumerable(Of TaxonomyFieldValue)
      If Not dictionary.ContainsKey(ObjectType) OrElse Not dictionary(ObjectType).Equals("SP.Taxonomy.TaxonomyFieldValueCollection") Then Throw New InvalidOperationException("Dictionary value represents no TaxonomyFieldValueCollection.")
      If Not dictionary.ContainsKey(ChildItems) Then Throw New InvalidOperationException(String.Format("Missing '{0}' key in TaxonomyFieldValueCollection field.", ChildItems))

      Dim fieldValues = New List(Of TaxonomyFieldValue)()
      ' The child entry must be an Object array whose elements are dictionaries; the casts throw
      ' otherwise. One malformed child makes the whole call fail, and an empty array yields an
      ' empty list.
      Dim childValues As Object() = DirectCast(dictionary(ChildItems), Object())
      For Each childItem As Object In childValues
        Dim childDictionary = DirectCast(childItem, Dictionary(Of String, Object))
        fieldValues.Add(ConvertDictionaryToTaxonomyFieldValue(childDictionary))
      Next
      Return fieldValues
    End Function

    Public Shared Sub SetTaxonomyFieldValues(item As ListItem, client As ClientContext, selectedKeywords As IEnumerable(Of KeywordItem), availableKeywords As IEnumerable(Of KeywordItem))
      Dim fieldName As Field = item.ParentList.Fields.GetByInternalNameOrTitle(TaxKeywordFieldName)
      Dim field As TaxonomyField = item.Context.CastTo(Of TaxonomyField)(fieldName)

      ' Keeps only the selected keywords whose TermGuid also appears among the available ones, so
      ' selecting A and B with B and C available writes only B.
      Dim terms = selectedKeywords.Where(Function(k) availableKeywords.Select(Function(k2) k2.TermGuid).Contains(k.TermGuid))
      ' Two keywords named Red and Blue give "-1;#Red|g1;#-1;#Blue|g2", and an empty selection
      ' gives an empty string.
      Dim taxValues = New TaxonomyFieldValueCollection(client.Context, GetTermsString(terms), field)

      ' This only queues the change on the context; no query is executed here, so the caller must
      ' send it.
      field.SetFieldValueByValueCollection(item, taxValues)
    End Sub
#End Region

#Region "Properties"
    Private ReadOnly Property ItemsList As List(Of Term)
      Get
        Return _ItemsList
      End Get
    End Property

    Public ReadOnly Property Items As ReadOnlyCollection(Of Term)
      Get
        Return _Items
      End Get
    End Property

    Private ReadOnly Property Client As ClientContext
      Get
        Return _Client
      End Get
    End Property

    Private Property TermStore As TermStore
#End Region

#Region "Methods"
    Private Function GetTerm(id As Guid) As Term
      ' SingleOrDefault throws if two loaded terms share an id, and a missing id is turned into an
      ' InvalidOperationException.
      Dim term = Items.Where(Function(i) i.Id.Equals(id)).SingleOrDefault()
      If term Is Nothing Then Throw New InvalidOperationException(String.Format("Term {0} not found.", id))
      Return term
    End Function

    Private Shared Function GetTermString(keyword As KeywordItem) As String
      ' Builds one entry such as "-1;#Red|g", where the label and the GUID are split by the pipe
      ' delimiter.
      Return String.Format("-1;#{0}{1}{2}", keyword.Name, TaxonomyGuidLabelDelimiter, keyword.TermGuid)
    End Function

    Private Shared Function GetTermsString(terms As IEnumerable(Of KeywordItem)) As String
      Dim termStrings = terms.Select(Function(t) GetTermString(t)).ToList()
      Return String.Join(";#", termStrings)
    End Function
#End Region

    Public Shared Async Function GetKeywordsAsync(client As ClientContext) As Task(Of IEnumerable(Of Keyword))
      ' Does the same load as InitializeAsync in a single round trip, but keeps no state and
      ' returns plain Keyword objects sorted by name.
      Dim terms = TaxonomySession.GetTaxonomySession(client.Context).GetDefaultKeywordsTermStore().KeywordsTermSet.GetAllTerms()
      Dim loadedTerms = client.Context.LoadQuery(terms)
      Await client.Context.ExecuteQueryAsync()
      Return loadedTerms.OrderBy(Function(k) k.Name).Select(Function(k) New Keyword() With {.TermGuid = k.Id, .Name = k.Name})
    End Function

    Public Shared Async Function CreateKeywordManagerAsync(client As ClientContext) As Task(Of KeywordManager)
      Dim manager = New KeywordManager(client)
      Await manager.InitializeAsync()
      Return manager
    End Function

    Private Async Function InitializeAsync() As Task
      Dim taxonomySession = Microsoft.SharePoint.Client.Taxonomy.TaxonomySession.GetTaxonomySession(Client.Context)
      ' TermStore is kept because AddItem needs it to create terms after initialization.
      TermStore = taxonomySession.GetDefaultKeywordsTermStore()
      Dim terms = TermStore.KeywordsTermSet.GetAllTerms()
      Dim loadedTerms = Client.Context.LoadQuery(terms)
      Await Client.Context.ExecuteQueryAsync()
      ' Items is filled only after the query has run, so it never shows terms whose properties are
      ' not yet loaded.
      ItemsList.AddRange(loadedTerms)
    End Function

    Public Sub DeleteItem(id As Guid)
      Dim term = GetTerm(id)
      ' The server delete is only queued until the next UpdateItemsAsync, but the term leaves
      ' Items at once.
      term.DeleteObject()
      ItemsList.Remove(term)
    End Sub

    Public Sub AddItem(name As String)
      ' Each new term gets a fresh GUID, so adding the same name twice queues two distinct terms.
      Dim term = TermStore.KeywordsTermSet.CreateTerm(name, DefaultLanguage, Guid.NewGuid())
      Client.Context.Load(term)
      ' The term joins Items once UpdateItemsAsync has created and loaded it.
      _AddedItemsList.Add(term)
    End Sub

    Public Sub UpdateItem(id As Guid, name As String)
      If String.IsNullOrEmpty(name) Then Throw New InvalidOperationException("'Name' cannot be empty.")

      Dim term = GetTerm(id)

      ' String.Equals is ordinal and case-sensitive, so a name that differs only by case still
      ' counts as a change; an identical name queues nothing.
      If name.Equals(term.Name) Then Return

      ' Setting Name on a loaded client object queues the rename, which UpdateItemsAsync sends.
      term.Name = name
    End Sub

    Public Async Function UpdateItemsAsync() As Task
      ' If this throws, the lines below do not run, so pending added terms stay out of Items and
      ' stay pending.
      Await Client.Context.ExecuteQueryAsync()
      ItemsList.AddRange(_AddedItemsList)
      _AddedItemsList.Clear()
    End Function
  End Class
End Namespace
