Imports Microsoft.SharePoint.Client

Namespace List
Public Class CustomListDefinition
    Inherits ListDefinitionBase

    Private ReadOnly _useReferenceId As Boolean

    ''' <summary>
    ''' Erstellt ein ListenDefinition für den generischen Connector und für eigene Listen
    ''' mittels Refenz zu einem Element des AdapterModuls
    ''' </summary>
    Public Sub New(ByVal client As ClientContext, ByVal title As String)
        ' This constructor always turns the reference id on.
        MyBase.New(client, ListType.CustomList, title)
        _useReferenceId = True
    End Sub

    ''' <summary>
    ''' Erstellt ein ListenDefinition für den generischen Connector mit der Möglichkeit einen Indexspalte für die RefenzId
    ''' bei Fremdlisten zu erstellen
    ''' </summary>
    Public Sub New(ByVal client As ClientContext, ByVal title As String, useReferenceId As Boolean)
        ' Chains to the two-argument constructor, then overrides its default with the given flag.
        Me.New(client, title)
        _useReferenceId = useReferenceId
    End Sub

    Public Overrides ReadOnly Property UseReferenceId As Boolean
        Get
            Return _useReferenceId
        End Get
    End Property

End Class
End Namespace
