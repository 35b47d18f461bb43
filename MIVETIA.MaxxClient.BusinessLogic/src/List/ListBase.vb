' Base for wrappers bound to a SharePoint list found by title. The constructor only queues loads
' of the list and its root folder URL on the shared client context. Nothing is sent until
' InitializeAsync calls ExecuteQueryAsync, so Id and RootFolderServerRelativeUrl are only usable
' after that. Two shared helpers test whether a list has items: one reads the item count, the
' other queries for a row whose given column is above zero.
Imports MIVETIA.MaxxClient.Trace
Imports MIVETIA.MaxxClient.Query
Imports Microsoft.SharePoint.Client
Imports MIVETIA.MaxxClient.ErrorHandling
Imports System.Threading.Tasks

Namespace List
    Public MustInherit Class ListBase
        Inherits BindingObjectBase

        Protected Sub New(listDefinition As ListDefinitionBase)
            _ListDefinition = listDefinition

            ' GetByTitle only builds a client-side reference, and no request is sent here.
            _SPList = listDefinition.Client.Context.Web.Lists.GetByTitle(listDefinition.Title)
            listDefinition.Client.Context.Load(SPList)
            ' Only ServerRelativeUrl of the root folder is requested, to keep the load small.
            listDefinition.Client.Context.Load(SPList.RootFolder, Function(f) f.ServerRelativeUrl)
        End Sub


        Protected Overridable Async Function InitializeAsync() As Task
            ' This call sends every request pending on the context, including the loads queued in
            ' the constructor.
            Await ListDefinition.Client.Context.ExecuteQueryAsync()
            ' The loaded URL is copied into the backing field so that later reads do not touch the
            ' client object.
            SetProperty(_rootFolderServerRelativeUrl, SPList.RootFolder.ServerRelativeUrl, NameOf(RootFolderServerRelativeUrl))
        End Function

        Protected Friend ReadOnly Property SPList As Microsoft.SharePoint.Client.List
            Get
                Return _SPList
            End Get
        End Property
        Private _SPList As Microsoft.SharePoint.Client.List = Nothing

        Public ReadOnly Property Id As Guid
            Get
                ' Reading this before InitializeAsync has run would fail, because the list is not
                ' yet loaded.
                Return SPList.Id
            End Get
        End Property

        Protected Friend ReadOnly Property RootFolderServerRelativeUrl As String
            Get
                Return _rootFolderServerRelativeUrl
            End Get
        End Property
        Private _rootFolderServerRelativeUrl As String = Nothing

        Public ReadOnly Property ListDefinition As ListDefinitionBase
            Get
                Return _ListDefinition
            End Get
        End Property
        Private _ListDefinition As ListDefinitionBase = Nothing

        ''' <summary>
        ''' Bestimmt, ob irgendein Listenelement in der Liste <paramref name="listTitle"/> vorhanden ist.
        ''' </summary>
        Public Shared Async Function ListItemsExistsAsync(client As ClientContext, listTitle As String) As Task(Of Boolean)
            Dim list = client.Context.Web.Lists.GetByTitle(listTitle)
            ' Only ItemCount is loaded, so the check costs one round trip.
            client.Context.Load(list, Function(l) l.ItemCount)
            Await client.Context.ExecuteQueryAsync()

            Return list.ItemCount > 0
        End Function

        ''' <summary>
        ''' Bestimmt, ob irgendein Elemente in der Liste <paramref name="listTitle"/> vorhanden ist, das <paramref name="columnTitleReferenceValue"/> größer als 0 hat.
        ''' </summary>
        Public Shared Async Function ListItemsExistsAsync(client As ClientContext, listTitle As String, columnTitleReferenceValue As String) As Task(Of Boolean)
            ' A throwaway definition holds just the tested column, typed as Integer, so the filter
            ' compares numbers.
            Dim listDefinition = New CustomListDefinition(client, listTitle, False)

            Dim fieldReference = New FieldDefinition With {.Title = columnTitleReferenceValue, .Type = FieldType.Integer}
            listDefinition.Fields.Add(fieldReference)

            Dim referenceList = Await CustomList.CreateCustomListAsync(listDefinition)
            ' One row is enough because only the existence of a match matters.
            referenceList.ListQuery.SetRowLimit(1)
            referenceList.ListQuery.AddCustomFieldParameter(New QueryParameter(fieldReference) _
                                                         With {.Operator = QueryOperator.GreaterThan, _
                                                         .Value = 0})
            Await referenceList.ListQuery.ExecuteQueryAsync()

            ' For example, if the only matching row has value 3, one item comes back and the
            ' result is True. If all rows hold 0, the result is False.
            Return referenceList.Items.Count > 0
        End Function
    End Class
End Namespace
