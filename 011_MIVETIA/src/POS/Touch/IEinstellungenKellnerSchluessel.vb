' Login-key settings: a read-write AnwendungsArt and read-only serial-port settings from
' ILoginKeyManagerCOMSettings.
Namespace POS.Touch
    ''' <summary>
    ''' Kellnerschlüsselverwender - Einstellungen
    ''' </summary>
    Public Interface IEinstellungenKellnerSchluessel
        Inherits IObjectBase

        Property AnwendungsArt As LoginKeyAnwendungsArt

        ReadOnly Property COMEinstellungen As ILoginKeyManagerCOMSettings

    End Interface
End Namespace
