' Mostly read-only record of IDs, TischNummer, AnzahlPositionen and Betrag; only IsSelected and
' Text are settable.
Imports System.Collections.ObjectModel

Namespace POS.Touch
    Public Interface IGeparkterBon
        Inherits IObjectBase

        ReadOnly Property ID As Long

        ReadOnly Property AdressenID As Long

        ReadOnly Property TischBereichID As Long

        ReadOnly Property TischNummer As Integer

        ReadOnly Property BenutzerID As Long

        ReadOnly Property TischBezeichnungID As Long

        ReadOnly Property AnzahlPositionen As Integer

        ReadOnly Property Betrag As Decimal

        Property IsSelected As Boolean

        Property Text As String

        ReadOnly Property AnzeigeText As String

        ReadOnly Property NeuerBon As Boolean

        ''' <summary>
        ''' Positionen is an ObservableCollection, so bindings see adds and removes without the
        ''' property being replaced.
        ''' </summary>
        ReadOnly Property Positionen As ObservableCollection(Of IGeparktePosition)

        Function Clone() As IGeparkterBon

    End Interface
End Namespace
