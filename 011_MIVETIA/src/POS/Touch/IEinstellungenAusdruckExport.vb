' Ten independent read-write Boolean flags, from Verkaeufe to Werbungskosten, with no dependency
' declared between them. IEinstellungenTagesabschluss exposes an instance of this interface
' read-only.
Namespace POS.Touch
    Public Interface IEinstellungenAusdruckExport
        Inherits IObjectBase

        Property Verkaeufe As Boolean

        Property SonstigeEinAusgaben As Boolean

        Property Zusammenfassung As Boolean

        Property Erloeseuebersicht As Boolean

        Property UmsaetzeVerkaeufer As Boolean

        Property KartenZahlungen As Boolean

        Property Geldliste As Boolean

        Property Gutschriften As Boolean

        Property Eigenverbrauch As Boolean

        Property Werbungskosten As Boolean

    End Interface
End NameSpace
