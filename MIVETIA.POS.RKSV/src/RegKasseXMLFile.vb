Imports System.Xml
Imports System.Xml.Serialization

Namespace RegistrierungKasseFile

''' <summary>
''' Speichert Anmeldung in XML File (RKTDaten)
''' </summary>
''' <remarks></remarks>
Public Class RegKasseXMLFile

    ''' <summary>
    ''' Erstellt XML File fur Kassenregistrierung
    ''' </summary>
    ''' <param name="FileName">Dateiname mit Pfad des XML Files</param>
    ''' <param name="Kassenidentifikationsnummer">freie Konzeptionell Nummer zur identifizieren der Kasse</param>
    ''' <param name="AESKey">Solle der zufällig erzeugte AES Key sein</param>
    ''' <remarks></remarks>
    Public Sub CreateAnmeldungKassa(ByVal FileName As String, ByVal Kassenidentifikationsnummer As String, ByVal AESKey As String, ByVal FASTNR As String)

        ' StreamWriter overwrites an existing file. Because the XmlWriter writes to this
        ' TextWriter, the declared encoding comes from the StreamWriter, which is UTF-8 by
        ' default, and not from xmlSettings.Encoding.
        Using writer As New IO.StreamWriter(FileName)
            Dim ser As New XmlSerializer(GetType(rkdb))
            Dim xmlSettings As New XmlWriterSettings()
            xmlSettings.Encoding = System.Text.Encoding.UTF8
            xmlSettings.Indent = True

            'Die drei Formen der Anmeldung Signaturerstellungseinheit, AES, Globaler GebuehrenServer einzeln aufrufbar, fuer die Enunziation daher eine Auflistung
            Dim xmlitems As rkdb = Me.GetRKDP(FASTNR)
            ' One record per file. Its satznr is set in GetRegistrierung_Registrierkasse.
            Dim objList As New List(Of Object)

            objList.Add(GetRegistrierung_Registrierkasse(Kassenidentifikationsnummer, AESKey))
            ' Items may only hold the types listed on rkdb.Items. Any other type makes
            ' Serialize throw InvalidOperationException.
            xmlitems.Items = objList.ToArray

            ' The inner writer is disposed first, so the XML is flushed before the
            ' StreamWriter closes the file.
            Using writerx As XmlWriter = XmlWriter.Create(writer, xmlSettings)
                ser.Serialize(writerx, xmlitems)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Erstellt XML File fur 2-Monitor
    ''' </summary>
    ''' <param name="FileName">Dateiname mit Pfad des XML Files</param>
    ''' <param name="Seriennummer">2-Monitor Zertifikats Seriennummer</param>
    ''' <param name="Webservice">Durch diese Sicherheitseinrichtung angemeldete Kassen nutzen den Webservice des BMF zur Verarbeitung der Belege</param>
    ''' <remarks></remarks>
    Public Sub CreateAnmeldungSicherheitseinrichtung(ByVal FileName As String, ByVal Seriennummer As String, ByVal Webservice As Boolean, ByVal FASTNR As String)

        Using writer As New IO.StreamWriter(FileName)
            Dim ser As New XmlSerializer(GetType(rkdb))
            Dim xmlSettings As New XmlWriterSettings()
            xmlSettings.Encoding = System.Text.Encoding.UTF8
            xmlSettings.Indent = True

            'Die drei Formen der Anmeldung Signaturerstellungseinheit, AES, Globaler GebuehrenServer einzeln aufrufbar, fuer die Enunziation daher eine Auflistung
            Dim xmlitems As rkdb = Me.GetRKDP(FASTNR)
            Dim objList As New List(Of Object)

            objList.Add(GetRegistrierung_Signaturerstellungseinheit(Seriennummer, Webservice))
            xmlitems.Items = objList.ToArray

            Using writerx As XmlWriter = XmlWriter.Create(writer, xmlSettings)
                ser.Serialize(writerx, xmlitems)

            End Using

        End Using

        ' This runs only after the Using blocks have closed the file. It reloads the file to
        ' add hex="true", which the generated classes cannot express. XDocument.ToString omits
        ' the XML declaration, so the rewritten file has none.
        Dim xmlDoc As New System.Xml.Linq.XDocument
        xmlDoc = System.Xml.Linq.XDocument.Load(FileName)
        Dim xmlContent As String = xmlDoc.ToString()
        ' This matches only the exact start tag without attributes or prefix. Every occurrence
        ' is changed.
        xmlContent = xmlContent.Replace("<zertifikatsseriennummer>", "<zertifikatsseriennummer hex=""true"">")
        IO.File.WriteAllText(FileName, xmlContent)

    End Sub

    ''' <summary>
    ''' Erstellt XML File um den Jahresbeleg zu prüfen
    ''' </summary>
    ''' <param name="FileName">Dateiname mit Pfad des XML Files</param>
    ''' <param name="MaschinenlesbarerCode">Text for QR Code vom Jahresbeleg</param>
    ''' <remarks></remarks>
    Public Sub CreateStartJahresbelegPruefung(ByVal FileName As String, ByVal MaschinenlesbarerCode As String, ByVal FASTNR As String)

        Using writer As New IO.StreamWriter(FileName)
            Dim ser As New XmlSerializer(GetType(rkdb))
            Dim xmlSettings As New XmlWriterSettings()
            xmlSettings.Encoding = System.Text.Encoding.UTF8
            xmlSettings.Indent = True

            'Die drei Formen der Anmeldung Signaturerstellungseinheit, AES, Globaler GebuehrenServer einzeln aufrufbar, fuer die Enunziation daher eine Auflistung
            Dim xmlitems As rkdb = Me.GetRKDP(FASTNR)
            Dim objList As New List(Of Object)

            objList.Add(GetStartJahresbeleg(MaschinenlesbarerCode))
            xmlitems.Items = objList.ToArray

            Using writerx As XmlWriter = XmlWriter.Create(writer, xmlSettings)
                ser.Serialize(writerx, xmlitems)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' XML File einen Paket Head mitgeben..
    ''' </summary>
    ''' <param name="FASTNR">FAST-Nummer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRKDP(ByVal FASTNR As String) As rkdb

        ' The package header. paket_nr is always "1" and ts_erstellung is local time. An empty
        ' FASTNR leaves fastnr Nothing, so the serializer omits that element.
        Dim retVal As New rkdb

        retVal.paket_nr = "1"
        retVal.ts_erstellung = Date.Now
        If Not String.IsNullOrEmpty(FASTNR) Then retVal.fastnr = FASTNR

        Return retVal

    End Function

    ' new 20140801
    Private Function GetRegistrierung_Signaturerstellungseinheit(ByVal Seriennummer As String, ByVal Webservice As Boolean) As registrierung_se

        ' Webservice True selects HSM_DIENSTLEISTER, otherwise SIGNATURKARTE.
        Dim retVal As New registrierung_se
        If Webservice Then
            retVal.art_se = art_se.HSM_DIENSTLEISTER
        Else
            retVal.art_se = art_se.SIGNATURKARTE
        End If
        retVal.satznr = "1" 'fortlaufende Nummer des Satzes als positive Ganzzahl
        retVal.vda_id = "AT1"


        ' ItemElementName picks the element name Item is written under. It must be set
        ' together with Item.
        retVal.ItemElementName = ItemChoiceType.zertifikatsseriennummer
        retVal.Item = Seriennummer

        Return retVal

    End Function

    ' new 20140801
    Private Function GetRegistrierung_Registrierkasse(ByVal Kassenidentifikationsnummer As String, ByVal AESKey As String) As registrierung_kasse

        ' kundeninfo and anmerkung stay Nothing and are therefore left out of the XML.
        Dim retVal As New registrierung_kasse

        retVal.satznr = "1" 'fortlaufende Nummer des Satzes als positive Ganzzahl
        retVal.kassenidentifikationsnummer = Kassenidentifikationsnummer
        retVal.benutzerschluessel = AESKey

        Return retVal

    End Function

    ''' <summary>
    ''' Beleg pruefen
    ''' </summary>
    ''' <param name="MaschinenlesbarerCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetStartJahresbeleg(ByVal MaschinenlesbarerCode As String) As belegpruefung

        ' beleg holds the machine-readable code text exactly as passed in.
        Dim retVal As New belegpruefung

        retVal.satznr = "1" 'fortlaufende Nummer des Satzes als positive Ganzzahl
        retVal.beleg = MaschinenlesbarerCode

        Return retVal

    End Function

End Class

End Namespace
