Imports System.Runtime.InteropServices

Namespace POS.Fakt32.Data
    ''' <summary>
    ''' Liefert die Objekt - Getter / Setter, so wie Methoden.
    ''' Haupt - Interface ist ein eingebetteter Windows Dienst und ist Creatable und Exposed => Kapselt somit die Interfaces
    ''' </summary>
    ''' <remarks>Symguid: {B2AB2404-F05A-4435-BC29-9F0EDC20F516}</remarks>
    <ComVisible(True)>
    Public Interface ISettings32
        Property FaktVersionKontrollID As Integer

        ''' <summary>
        ''' This is one of two database setups: server credentials here, a JET file in
        ''' InitialzeJETDatabase. Both also take the picture directory.
        ''' </summary>
        Sub InitialzeSQLDatabase(ByVal ServerName As String, ByVal UserName As String,
                           ByVal Password As String, ByVal DatabaseName As String,
                           ByVal DatabaseNameBenutzer As String,
                           ByVal PictureDirectory As String)

        Sub InitialzeJETDatabase(ByVal FileName As String, ByVal PictureDirectory As String)

        ''' <summary>
        ''' IDs are Integer here, so Long IDs used in other contracts must fit in 32 bits.
        ''' </summary>
        Sub InitialzeKassa(ByVal KassaID As Integer, ByVal BenutzerID As Integer, ByVal BelegkreisID As Integer)

    End Interface
End Namespace
