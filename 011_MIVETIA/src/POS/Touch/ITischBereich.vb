' A table area with its name, table count, start number and read-only table list. Only IsEnabled
' can be set, and Clone returns an ITischBereich.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ITischBereich
        Inherits IObjectBase

        ReadOnly Property ID As Long
        ReadOnly Property Bezeichnung As String

        ReadOnly Property AnzahlTische As Integer

        ReadOnly Property StartNummer As Integer

        ReadOnly Property FreiDefinierbar As Boolean

        ReadOnly Property NeuerBarverkauf As Boolean


        ReadOnly Property Tische As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of ITisch)

        Property IsEnabled As Boolean


        Function Clone() As ITischBereich

    End Interface

End Namespace
