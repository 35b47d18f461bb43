' Describes a payment method for the touch screen: its type, a display name and the image file
' used for it. The one-argument constructor fills the name from GetBezeichnung, while the
' two-argument one takes whatever name the caller supplies. ImageResourceName is worked out from
' the type on each read and does not depend on the name.
Namespace POS.Touch
Public Class Zahlungsmittel
    Inherits ObjectBase
    Implements IZahlungsmittel

#Region "Fields"

    Private _strBezeichnung As String = Nothing
    Private _intType As ZahlungsmittelType = ZahlungsmittelType.None

#End Region 'Fields

#Region "Constructors"

    ''' <summary>
    ''' The name is looked up once here; the stored value never changes afterwards.
    ''' </summary>
    Public Sub New(Type As ZahlungsmittelType)
        Me.New(Type, GetBezeichnung(Type))
    End Sub

    ''' <summary>
    ''' Bezeichnung is stored as given, so a caller-supplied name overrides the standard one for
    ''' that type.
    ''' </summary>
    Public Sub New(Type As ZahlungsmittelType, Bezeichnung As String)
        Me._intType = Type
        Me._strBezeichnung = Bezeichnung
    End Sub

#End Region 'Constructors

#Region "Properties"

    Public ReadOnly Property Bezeichnung As String Implements IZahlungsmittel.Bezeichnung
        Get
            Return _strBezeichnung
        End Get
    End Property

    Public ReadOnly Property Type As ZahlungsmittelType Implements IZahlungsmittel.Type
        Get
            Return _intType
        End Get
    End Property

    ''' <summary>
    ''' Maps each listed type to a fixed German display name; FreiDefinierbar1 to 9 become
    ''' "Sonstiges 1" to "Sonstiges 9". A type with no case, such as Retourgeld, yields Nothing, so
    ''' Bezeichnung is Nothing for it when built with the one-argument constructor.
    ''' </summary>
    Private Shared Function GetBezeichnung(Type As ZahlungsmittelType) As String
        Select Case Type
            Case ZahlungsmittelType.VISA
                Return "VISA"
            Case ZahlungsmittelType.MasterCard
                Return "MasterCard"
            Case ZahlungsmittelType.DinersClub
                Return "Diners Club"
            Case ZahlungsmittelType.AmericanExpress
                Return "American Express"
            Case ZahlungsmittelType.Maestro
                Return "Maestro"
            Case ZahlungsmittelType.Verschiedene
                Return "Bankomat-/Kreditkarte"
            Case ZahlungsmittelType.FreiDefinierbar1
                Return "Sonstiges 1"
            Case ZahlungsmittelType.FreiDefinierbar2
                Return "Sonstiges 2"
            Case ZahlungsmittelType.FreiDefinierbar3
                Return "Sonstiges 3"
            Case ZahlungsmittelType.FreiDefinierbar4
                Return "Sonstiges 4"
            Case ZahlungsmittelType.FreiDefinierbar5
                Return "Sonstiges 5"
            Case ZahlungsmittelType.FreiDefinierbar6
                Return "Sonstiges 6"
            Case ZahlungsmittelType.FreiDefinierbar7
                Return "Sonstiges 7"
            Case ZahlungsmittelType.FreiDefinierbar8
                Return "Sonstiges 8"
            Case ZahlungsmittelType.FreiDefinierbar9
                Return "Sonstiges 9"
            Case ZahlungsmittelType.Quick
                Return "Quick"
            Case ZahlungsmittelType.BKasse
                Return "Bankomat-Kasse"
            Case ZahlungsmittelType.Bargeld
                Return "Bar"
            Case ZahlungsmittelType.Gutschein
                Return "Warengutschein"
            Case ZahlungsmittelType.WertGutschein

                Return "Wertgutschein"
            Case ZahlungsmittelType.Gutschrift
                Return "Gutschrift rückrechnen"
            ' None has a name of its own instead of falling through to Nothing.
            Case ZahlungsmittelType.None
                Return "(kein Logo)"
            Case ZahlungsmittelType.PaymentTerminal
                Return "Bankomat-Terminal"
            Case Else 'Default
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Recomputed on every read from Type alone. BKasse and PaymentTerminal share one image,
    ''' Gutschein maps to Warengutschein.png and WertGutschein maps to Gutschein.png.
    ''' </summary>
    Public ReadOnly Property ImageResourceName As String Implements IZahlungsmittel.ImageResourceName
        Get
            Select Case Me.Type
                Case ZahlungsmittelType.AmericanExpress
                    Return "AmericanExpress.png"
                Case ZahlungsmittelType.BKasse, ZahlungsmittelType.PaymentTerminal
                    Return "Bankomat.png" 'BKasse
                Case ZahlungsmittelType.Bargeld
                    Return "Bargeld.png"
                Case ZahlungsmittelType.DinersClub
                    Return "DinersClub.png"
                Case ZahlungsmittelType.Gutschein
                    Return "Warengutschein.png"
                Case ZahlungsmittelType.WertGutschein
                    Return "Gutschein.png"
                Case ZahlungsmittelType.Maestro
                    Return "Maestro.png"
                Case ZahlungsmittelType.MasterCard
                    Return "MasterCard.png"
                Case ZahlungsmittelType.Quick
                    Return "Quick.png"
                Case ZahlungsmittelType.Verschiedene
                    Return "SonstigeKarten.png"
                Case ZahlungsmittelType.VISA
                    Return "Visa.png"
                Case ZahlungsmittelType.Gutschrift
                    Return "Gutschrift_retour.png"
                ' Every type without its own image, such as None, Retourgeld and FreiDefinierbar1
                ' to 9, gets the generic Zahnrad.png.
                Case Else 'Default
                    Return "Zahnrad.png"
            End Select
        End Get
    End Property

#End Region 'Properties

End Class
End Namespace
