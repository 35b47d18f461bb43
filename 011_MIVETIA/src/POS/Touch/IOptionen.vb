' Four settable Boolean flags and an OptionenAusgeklapptChanged event; IEinstellungenKassa exposes
' an instance read-only as Optionen.
Namespace POS.Touch
    ''' <summary>
    ''' Einzeltabelle von Kassenverwendung, ...
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IOptionen
        Inherits IObjectBase

        Event OptionenAusgeklapptChanged As EventHandler(Of EventArgs)

        Property Verwenden As Boolean

        Property AmBonNichtDrucken As Boolean

        Property OhnePreisUebernehmen As Boolean

        Property Ausgeklappt As Boolean

    End Interface
End Namespace
