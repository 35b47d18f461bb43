' Wraps a CustomListItem so contact fields are read and written through typed properties, with
' saving handed on to the wrapped item; also defines the error for contacts that cannot be
' deleted.
Imports Microsoft.SharePoint.Client
Imports System.Threading.Tasks

Namespace List.Kontakt

    Public Class KontaktListItem

        Private _ListItem As CustomListItem

        Public Sub New(listItem As CustomListItem)
            _ListItem = listItem
        End Sub

        ''' <summary>
        ''' Friend, so code in this assembly can reach the raw item while outside callers only see
        ''' the typed properties.
        ''' </summary>
        Friend ReadOnly Property ListItem As CustomListItem
            Get
                Return _ListItem
            End Get
        End Property

        Public Property Title As String
            Get
                Return ListItem.Title
            End Get
            Set
                ListItem.Title = Value
            End Set
        End Property

        Public Property WorxxKontaktId As Integer?
            Get
                ' Getter and setter use the same key string, so both must stay identical.
                Return ListItem.GetValue(Of Integer?)("worxxKontaktId")
            End Get
            Set
                ListItem.SetValue(Of Integer?)("worxxKontaktId", Value)
            End Set
        End Property

        Public Property FaktAdressenId As Integer?
            Get
                Return ListItem.GetValue(Of Integer?)("faktAdressenId")
            End Get
            Set
                ListItem.SetValue(Of Integer?)("faktAdressenId", Value)
            End Set
        End Property

        ''' <summary>
        ''' Lets callers set several properties first, then save them with one awaited call.
        ''' </summary>
        Public Async Function ExecuteUpdateAsync() As Task
            Await ListItem.ExecuteUpdateAsync()
        End Function
    End Class

    Public Class KontaktDeleteException
        Inherits MIVETIAException

        Public Sub New()
            ' The message says deletion is refused because the contact is linked to at least one
            ' document.
            MyBase.New("Löschen nicht möglich, da der Kontakt mit zumindest einem Dokument verknüpft ist.")
        End Sub
    End Class

End Namespace
