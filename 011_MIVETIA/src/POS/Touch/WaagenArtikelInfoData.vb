' Pairs an ArtikelID and a Waagen_EANNummer, both set through SetProperty, with a WaagenArtikel
' settings object of its own.
Namespace POS.Touch
Public Class WaagenArtikelInfoData
    Inherits ObjectBase
    Implements IWaagenArtikelInfoData

    Private _lngArtikelID As Long
    Private _intWaagen_EANNummer As Integer
    ''' <summary>
    ''' Created per instance and exposed read-only, so each info item carries separate settings that
    ''' start at the EinstellungenWaagenArtikel defaults and are edited in place.
    ''' </summary>
    Private _objEinstellungenWaagenArtikel As EinstellungenWaagenArtikel = New EinstellungenWaagenArtikel

    Public Property ArtikelID As Long Implements IWaagenArtikelInfoData.ArtikelID
        Get
            Return Me._lngArtikelID
        End Get
        Set(ByVal value As Long)
            SetProperty(Me._lngArtikelID, value, "ArtikelID")
        End Set
    End Property

    Public Property Waagen_EANNummer As Integer Implements IWaagenArtikelInfoData.Waagen_EANNummer
        Get
            Return Me._intWaagen_EANNummer
        End Get
        Set(ByVal value As Integer)
            SetProperty(Me._intWaagen_EANNummer, value, "Waagen_EANNummer")
        End Set
    End Property

    Public ReadOnly Property EinstellungenWaagenArtikel As IEinstellungenWaagenArtikel Implements IWaagenArtikelInfoData.EinstellungenWaagenArtikel
        Get
            Return Me._objEinstellungenWaagenArtikel
        End Get
    End Property

End Class
End Namespace
