' Paged viewer contract for option buttons. Callers set sizes with SetButtonSize and
' SetActualSize, load buttons with AddOptionsButtons or empty the viewer with Clear, and move
' between pages with NextPage and PreviousPage. Read-only page number, page count, enabled flags
' and button positions report the result.
Imports System.Collections.ObjectModel

Namespace POS.Touch
    Public Interface IOptionsButtonViewer
        Inherits IObjectBase

        Property AdminModus As Boolean

        ReadOnly Property NextPageEnabled As Boolean
        ReadOnly Property PreviousPageEnabled As Boolean

        ReadOnly Property PreviousNextButtonsVisible As Boolean

        ReadOnly Property PrevNextButtonPositionX As Integer
        ReadOnly Property PrevNextButtonPositionY As Integer

        ReadOnly Property ButtonHeight As Integer
        ReadOnly Property ButtonWidth As Integer

        ReadOnly Property PageNumber As Integer
        ReadOnly Property PageCount As Integer

        ''' <summary>
        ''' Buttons is a ReadOnlyCollection of all buttons, while ButtonsCurrentPage is a
        ''' ReadOnlyObservableCollection, so bindings can follow page changes.
        ''' </summary>
        ReadOnly Property Buttons As System.Collections.ObjectModel.ReadOnlyCollection(Of IOptionsButton)
        ReadOnly Property ButtonsCurrentPage As ReadOnlyObservableCollection(Of IOptionsButton)

        Sub NextPage()

        Sub PreviousPage()

        Sub SetButtonSize(ByVal Width As Integer, ByVal Height As Integer)

        Sub SetActualSize(ByVal Width As Integer, ByVal Height As Integer)

        Sub Clear()

        Sub AddOptionsButtons(ByVal Buttons As IEnumerable(Of IOptionsButton))

        Sub RefreshOptionenAuswahl(ByVal Position As IPOSPosition)

    End Interface
End Namespace
