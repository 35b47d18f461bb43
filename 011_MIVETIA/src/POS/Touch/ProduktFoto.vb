Namespace POS.Touch

    ''' <summary>
    ''' An article photo from the picture directory; Key is its file name.
    ''' </summary>
    Public Class ProduktFoto
        Inherits ObjectBase
        Implements IProduktFoto

        Private ReadOnly _strDateipfad As String
        Private ReadOnly _strKey As String
        ''' <summary>
        ''' Stays Nothing until the file has been read successfully once.
        ''' </summary>
        Private _bytImageData As Byte()

        Public Sub New(Dateipfad As String, Key As String)
            _strDateipfad = Dateipfad
            _strKey = Key
        End Sub

        Public ReadOnly Property Key As String Implements IProduktFoto.Key
            Get
                Return _strKey
            End Get
        End Property

        Public ReadOnly Property Dateipfad_Original As String Implements IProduktFoto.Dateipfad_Original
            Get
                Return _strDateipfad
            End Get
        End Property

        Public ReadOnly Property ImageData As Byte() Implements IImageContent.ImageData
            Get
                ' Reads the whole file on first access and caches the bytes. While the file is
                ' missing it returns Nothing and tries again on the next access. After loading,
                ' later changes to the file are not picked up.
                If _bytImageData Is Nothing AndAlso IO.File.Exists(_strDateipfad) Then _bytImageData = IO.File.ReadAllBytes(_strDateipfad)
                Return _bytImageData
            End Get
        End Property

        Public ReadOnly Property ShowImage As Boolean Implements IImageContent.ShowImage
            Get
                ' Reading this property itself loads the file, so checking whether to show the
                ' image already fills the cache.
                Return ImageData IsNot Nothing
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The result of a product search; ErgebnissUnvollstaendig when more hits exist than are shown.
    ''' </summary>
    Public Class ProduktSuchErgebniss
        Inherits ObjectBase
        Implements IProduktSuchErgebniss

        ''' <summary>
        ''' Plain auto-properties, so assigning a new result raises no change notification.
        ''' </summary>
        Public Property ProduktButtons As IEnumerable(Of IProduktButton) Implements IProduktSuchErgebniss.ProduktButtons
        Public Property ErgebnissUnvollstaendig As Boolean Implements IProduktSuchErgebniss.ErgebnissUnvollstaendig
    End Class

    Public Class KassaBelegkreis
        Implements IKassaBelegkreis

        Public Property ID As Long Implements IKassaBelegkreis.ID
        Public Property KassaNummer As Integer Implements IKassaBelegkreis.KassaNummer
        Public Property FiliallagerID As Long Implements IKassaBelegkreis.FiliallagerID
    End Class

    Public Class Filiallager
        Implements IFiliallager

        Public Property ID As Long Implements IFiliallager.ID
        Public Property Bezeichnung As String Implements IFiliallager.Bezeichnung
    End Class

    ''' <summary>
    ''' A row of POSNavButtonsKassen: on which till or branch a navigation key shows.
    ''' </summary>
    Public Class NavigationsButtonKassaDataItem
        Implements INavigationsButtonKassaDataItem

        Public Property ID As Long Implements INavigationsButtonKassaDataItem.ID
        Public Property NavigationsButtonID As Long Implements INavigationsButtonKassaDataItem.NavigationsButtonID
        Public Property BelegkreisID As Long Implements INavigationsButtonKassaDataItem.BelegkreisID
        Public Property FiliallagerID As Long Implements INavigationsButtonKassaDataItem.FiliallagerID
    End Class

    ''' <summary>
    ''' BewegungenKassa.Kennzeichen of a cash movement (1/4/7 out, 2/5/6/8 in, 3 float, 9 day closed).
    ''' </summary>
    Public Enum POSBelegKennzeichen
        ''' <summary>
        ''' None is the default enum value and lies outside the 1 to 9 codes listed above.
        ''' </summary>
        None = 0
        Ausgabe = 1
        Einnahme = 2
        Wechselgeld = 3
        Barentnahme = 4
        Bareinlage = 5
        Wertgutschein = 6
        KundengeldAuszahlung = 7
        KundengeldEinzahlung = 8
        Tagesabschluss = 9
    End Enum

End Namespace
