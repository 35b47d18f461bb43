' Declares the asynchronous save, delete and search calls for navigation, option, function and
' product buttons, product groups, customer notes and one seller setting. Every member returns a
' Task, so callers must await it to see completion or failure. Only KundenSucheStarten yields a
' value, an IKundenSucheData. Several calls take the IEinstellungenKassa of the current till
' alongside the item being changed.
Imports System.Threading.Tasks

Namespace POS.Client
    Public Interface IPOSDataServiceClient

        ' *** Bearbeiten von Navigationsbuttons ***
        Function NavigationsButtonSpeichern(ByVal NavigationsButton As Touch.INavigationsButton, ByVal Einstellungen As Touch.IEinstellungenKassa) As Task

        Function NavigationsButtonLoeschen(ByVal NavigationsButton As Touch.INavigationsButton, ByVal Einstellungen As Touch.IEinstellungenKassa) As Task

        ''' <summary>
        ''' Receives the whole collection rather than one button, so the order of all buttons
        ''' arrives in a single call.
        ''' </summary>
        Function NavigationsButtonReihenfolgeSpeichern(ByVal NavigationsButtons As Touch.INavigationsButtonsCollection) As Task

        Function OptionsButtonSpeichern(OptionsButton As Touch.IOptionsButton, Einstellungen As Touch.IEinstellungenKassa) As Task

        Function OptionsButtonLoeschen(OptionsButton As Touch.IOptionsButton, Einstellungen As Touch.IEinstellungenKassa) As Task

        Function FunktionsButtonSpeichern(ByVal FunktionsButton As Touch.IFunktionsButton) As Task

        Function FunktionsButtonsSpeichern(ByVal FunktionsButtons As IEnumerable(Of Touch.IFunktionsButton)) As Task

        ''' <summary>
        ''' Unlike the other button calls, this one takes an INavigationsButton named
        ''' FavoritenBereich instead of till settings.
        ''' </summary>
        Function ProduktButtonSpeichern(ByVal ProduktButton As Touch.IProduktButton, FavoritenBereich As Touch.INavigationsButton) As Task

        Function ProduktButtonLoeschen(ByVal ProduktButton As Touch.IProduktButton, Einstellungen As Touch.IEinstellungenKassa) As Task

        Function WarengruppeSpeichern(ByVal Warengruppe As Touch.IWarengruppenAuswahlItem, Einstellungen As Touch.IEinstellungenKassa) As Task

        Function KundenSucheStarten(filterKundeSuchen As Touch.FilterKundeSuchen) As Task(Of Touch.IKundenSucheData)

        Function KundenNotizenSpeichern(KundenID As Long, Notizen As String) As Task

        Function EinstellungNotizblockAufrufSpeichern(ByVal VerkaeuferID As Long, ByVal Value As Boolean) As Task

    End Interface
End Namespace
