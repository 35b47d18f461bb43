' Stand-in for SharePoint search (Microsoft.SharePoint.Client.Search.Query, not the product): a KQL subset over the
' files of the site store's document libraries - free text (file text and name), IsContainer, ParentLink, Filename,
' FileExtension, Created, LastModifiedTime, CreatedBy, ModifiedBy, owstaxIdTaxKeyword and the maxx... columns.

Namespace Global.Microsoft.SharePoint.Client.Search.Query

    Public Class KeywordQuery
        Inherits ClientObject
        Public Property QueryText As String
        ''' <summary>
        ''' TrimDuplicates is never read by ExecuteQuery in this stub, so no duplicate results are
        ''' removed, unlike SharePoint search, which uses it to trim duplicate results.
        ''' </summary>
        Public Property TrimDuplicates As Boolean
        Public Property RowLimit As Integer
        Public Property StartRow As Integer
        ''' <summary>
        ''' SelectProperties is ignored here: each row carries only ListItemID, Path and
        ''' HitHighlightedSummary, whereas SharePoint search returns the managed properties that
        ''' were asked for.
        ''' </summary>
        Public ReadOnly Property SelectProperties As New List(Of String)
        Public Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
    End Class

    Public Class ResultTable
        Public Property ResultRows As IEnumerable(Of IDictionary(Of String, Object))
        Public Property TotalRows As Integer
    End Class

    Public Class ResultTableCollection
        Inherits List(Of ResultTable)
    End Class

    Public Class SearchExecutor
        Inherits ClientObject
        Public Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub

        Public Function ExecuteQuery(query As KeywordQuery) As ClientResult(Of ResultTableCollection)
            Dim result As New ClientResult(Of ResultTableCollection)
            Dim text = query.QueryText, start = query.StartRow, limit = If(query.RowLimit > 0, query.RowLimit, 500)
            Context.Queue(Sub(site)
                              ' Only " AND " is taken as a joiner, and the first part is always
                              ' read as free text; KQL's OR, NOT and parentheses are not
                              ' recognised, so "OR" just becomes a search word.
                              Dim parts = text.Split({" AND "}, StringSplitOptions.RemoveEmptyEntries)
                              Dim terms = parts(0).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) t.Trim(""""c, "*"c)).ToList()
                              Dim hits As New List(Of Dictionary(Of String, Object))
                              For Each list In site.Lists.Where(Function(l) l.BaseType = BaseType.DocumentLibrary)
                                  For Each item In list.LiveItems.OrderBy(Function(i) i.Id)
                                      Dim body = If(item.IsFolder, "", System.Text.Encoding.UTF8.GetString(SiteStore.ReadContent(site, item)))
                                      If Not terms.All(Function(t) body.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0 OrElse item.Leaf.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0) Then Continue For
                                      If Not parts.Skip(1).All(Function(p) Matches(site, list, item, p)) Then Continue For
                                      hits.Add(New Dictionary(Of String, Object) From {{"ListItemID", item.Id.ToString(CultureInfo.InvariantCulture)},
                                                                                     {"Path", New Uri(site.Url).GetLeftPart(UriPartial.Authority) & item.Path},
                                                                                     {"HitHighlightedSummary", Summary(body, terms)}})
                                  Next
                              Next
                              Dim page = hits.Skip(start).Take(limit).Cast(Of IDictionary(Of String, Object)).ToList()
                              result.Value = New ResultTableCollection From {New ResultTable With {.ResultRows = page, .TotalRows = hits.Count}}
                          End Sub)
            Return result
        End Function

        Private Shared Function Summary(body As String, terms As List(Of String)) As String
            Dim first = terms.Select(Function(t) body.IndexOf(t, StringComparison.OrdinalIgnoreCase)).Where(Function(i) i >= 0).DefaultIfEmpty(0).Min()
            Dim snippet = body.Substring(Math.Max(0, first - 60), Math.Min(body.Length - Math.Max(0, first - 60), 160))
            For Each term In terms
                snippet = Regex.Replace(snippet, Regex.Escape(term), "<c0>$0</c0>", RegexOptions.IgnoreCase)
            Next
            Return snippet
        End Function

        Private Shared Function Matches(site As SiteData, list As ListData, item As ItemData, part As String) As Boolean
            Dim m = Regex.Match(part.Trim(), "^(\w+)(>=|<=|:|=)(.*)$")
            If Not m.Success Then Throw New ServerException($"Unsupported query part '{part}'.", "Microsoft.Office.Server.Search.Query.InvalidQueryException")
            Dim name = m.Groups(1).Value, op = m.Groups(2).Value, value = m.Groups(3).Value.Trim(""""c)
            Dim prefix = value.EndsWith("*")
            value = value.TrimEnd("*"c)
            Dim candidates As IEnumerable(Of Object)
            Select Case name
                Case "IsContainer" : Return If(item.IsFolder, "1", "0") = value OrElse item.IsFolder.ToString().Equals(value, StringComparison.OrdinalIgnoreCase)
                Case "ParentLink" : candidates = {New Uri(site.Url).GetLeftPart(UriPartial.Authority) & item.Dir}
                Case "Filename" : candidates = {item.Leaf}
                Case "FileExtension" : candidates = {IO.Path.GetExtension(item.Leaf).TrimStart("."c)}
                Case "Created" : candidates = {item.Created}
                Case "LastModifiedTime" : candidates = {item.Modified}
                Case "CreatedBy" : candidates = SiteStore.Comparables(site, list, item, "Author")
                Case "ModifiedBy" : candidates = SiteStore.Comparables(site, list, item, "Editor")
                Case "owstaxIdTaxKeyword"
                    candidates = DirectCast(If(SiteStore.GetValue(site, list, item, "TaxKeyword"), New Taxonomy.TaxonomyFieldValueCollection({})), Taxonomy.TaxonomyFieldValueCollection).Select(Function(v) CObj(v.TermGuid))
                Case Else
                    ' A property outside this fixed set throws here, while SharePoint search
                    ' accepts any managed property of its schema.
                    If Not name.StartsWith("maxx") Then Throw New ServerException($"Unsupported search property '{name}'.", "Microsoft.Office.Server.Search.Query.InvalidQueryException")
                    Dim field = "maxx_" & name.Substring(4)
                    If list.FindField(field) Is Nothing AndAlso field.EndsWith("Titel") Then field = field.Substring(0, field.Length - 5)
                    candidates = SiteStore.Comparables(site, list, item, field)
            End Select
            Return candidates.Any(Function(c) Test(c, op, value, prefix))
        End Function

        Private Shared Function Test(candidate As Object, op As String, value As String, prefix As Boolean) As Boolean
            If TypeOf candidate Is Date Then
                Dim other = Date.Parse(value, CultureInfo.InvariantCulture)
                Dim mine = CDate(candidate).Date
                Return If(op = ">=", mine >= other, If(op = "<=", mine <= other, mine = other))
            End If
            Dim text = Convert.ToString(candidate, CultureInfo.InvariantCulture)
            If op = ">=" OrElse op = "<=" Then
                Dim cmp = String.Compare(text, value, StringComparison.OrdinalIgnoreCase)
                Return If(op = ">=", cmp >= 0, cmp <= 0)
            End If
            If prefix Then Return text.StartsWith(value, StringComparison.OrdinalIgnoreCase)
            Return String.Equals(text, value, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
