' Stand-in for the SharePoint taxonomy client (Microsoft.SharePoint.Client.Taxonomy, not the product): the site's
' keyword term set in the site store, and keyword values of list items.

Namespace Global.Microsoft.SharePoint.Client.Taxonomy

    Public Class TaxonomySession
        Inherits ClientObject
        Private Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
        Public Shared Function GetTaxonomySession(context As ClientContext) As TaxonomySession
            Return New TaxonomySession(context)
        End Function
        Public Function GetDefaultKeywordsTermStore() As TermStore
            Return New TermStore(Context)
        End Function
    End Class

    Public Class TermStore
        Inherits ClientObject
        Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
        Public ReadOnly Property KeywordsTermSet As TermSet
            Get
                Return New TermSet(Context)
            End Get
        End Property
    End Class

    Public Class TermSet
        Inherits ClientObject
        Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
        Public Function GetAllTerms() As TermCollection
            Return New TermCollection(Context)
        End Function
        ''' <summary>
        ''' The lcid argument is ignored in this stub, which keeps only one name per term, while
        ''' SharePoint uses it as the language of the new term's label.
        ''' </summary>
        Public Function CreateTerm(name As String, lcid As Integer, newTermId As Guid) As Term
            Context.Queue(Sub(site)
                              If site.Terms.Any(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                                  Throw New ServerException($"There is already a term with the same default label and parent term: {name}.", "Microsoft.SharePoint.Taxonomy.TermStoreOperationException")
                              End If
                              site.Terms.Add(New TermData With {.Id = newTermId, .Name = name})
                          End Sub)
            Return New Term(Context, newTermId, name)
        End Function
    End Class

    Public Class TermCollection
        Inherits ClientObjectCollection(Of Term)
        Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
        Friend Overrides Sub Refresh(site As SiteData)
            Items.Clear()
            Items.AddRange(site.Terms.Select(Function(t) New Term(Context, t.Id, t.Name)))
        End Sub
    End Class

    Public Class Term
        Inherits ClientObject
        Public ReadOnly Property Id As Guid
        Private _name As String
        Friend Sub New(context As ClientContext, id As Guid, name As String)
            MyBase.New(context)
            Me.Id = id
            _name = name
        End Sub
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
                Context.Queue(Sub(site) Find(site).Name = value)
            End Set
        End Property
        Private Function Find(site As SiteData) As TermData
            Dim term = site.Terms.FirstOrDefault(Function(t) t.Id = Id)
            If term Is Nothing Then Throw New ServerException($"Term {Id} not found.", "System.ArgumentException")
            Return term
        End Function
        Public Sub DeleteObject()
            Context.Queue(Sub(site) site.Terms.Remove(Find(site)))
        End Sub
    End Class

    Public Class TaxonomyField
        Inherits Field
        Protected Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
        Public Sub SetFieldValueByValueCollection(item As ListItem, value As TaxonomyFieldValueCollection)
            item(Key) = value
        End Sub
    End Class

    Public Class TaxonomyFieldValue
        Public Property Label As String
        Public Property TermGuid As String
        Public Property WssId As Integer = -1
    End Class

    Public Class TaxonomyFieldValueCollection
        Implements IEnumerable(Of TaxonomyFieldValue)
        Private ReadOnly Values As New List(Of TaxonomyFieldValue)

        ''' <summary>Reads "-1;#Label|TermGuid;#-1;#Label2|TermGuid2".</summary>
        Public Sub New(context As ClientContext, fieldValue As String, creatingField As Field)
            Me.New(fieldValue.Split({";#"}, StringSplitOptions.RemoveEmptyEntries).Where(Function(p) p.Contains("|")))
        End Sub

        Friend Sub New(labelGuidPairs As IEnumerable(Of String))
            For Each pair In labelGuidPairs
                Dim cut = pair.LastIndexOf("|"c)
                Values.Add(New TaxonomyFieldValue With {.Label = pair.Substring(0, cut), .TermGuid = pair.Substring(cut + 1)})
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TaxonomyFieldValue) Implements IEnumerable(Of TaxonomyFieldValue).GetEnumerator
            Return Values.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
