' Holds one payment line: an amount, a display text and the payment type. The amount can be
' changed afterwards and raises a change notice each time. The text changes only through
' CheckAnzeigeText, which relabels change-due lines according to the document type.
Namespace POS.Touch
Public Class Zahlungsdaten
    Inherits ObjectBase
    Implements IZahlungsdaten

#Region "Fields"

    Private _decBetrag As Decimal = Nothing
    Private _strText As String = Nothing
    Private _intZahlungsmittelType As ZahlungsmittelType = ZahlungsmittelType.None

#End Region 'Fields

#Region "Constructors"

    Public Sub New(Betrag As Decimal, Text As String, Type As ZahlungsmittelType)
        Me._decBetrag = Betrag
        Me._strText = Text
        Me._intZahlungsmittelType = Type
    End Sub

#End Region 'Constructors

#Region "Properties"

    Public Property Betrag As Decimal Implements IZahlungsdaten.Betrag
        Get
            Return _decBetrag
        End Get
        Set(value As Decimal)
            ' Raises the notice on every assignment, with no check against the old value.
            _decBetrag = value
            OnPropertyChanged("Betrag")
        End Set
    End Property

    Public ReadOnly Property Text As String Implements IZahlungsdaten.Text
        Get
            Return _strText
        End Get
    End Property

    Public ReadOnly Property ZahlungsmittelType As ZahlungsmittelType Implements IZahlungsdaten.ZahlungsmittelType
        Get
            Return _intZahlungsmittelType
        End Get
    End Property

#End Region 'Properties

#Region "Public Functions"

    Public Sub CheckAnzeigeText(Belegart As BelegArtType) Implements IZahlungsdaten.CheckAnzeigeText
        ' Only Retourgeld lines are relabeled: a credit note document shows "Gutschrift
        ' ausstellen" and any other shows "Retourgeld", while other payment types keep the text
        ' from the constructor.
        If Me.ZahlungsmittelType = ZahlungsmittelType.Retourgeld Then
            If Belegart = BelegArtType.Gutschrift Then
                Me.SetProperty(_strText, "Gutschrift ausstellen", "Text")
            Else
                Me.SetProperty(_strText, "Retourgeld", "Text")
            End If
        End If
    End Sub

#End Region 'Public Functions

End Class
End Namespace
