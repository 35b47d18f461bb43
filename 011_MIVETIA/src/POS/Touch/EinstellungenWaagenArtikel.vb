' Holds the WaagenArtikel settings: a WaagenArtikelVerwenden flag, an Individuell flag, an EAN
' length, an InhaltWaagenArtikel value, a Gewichtung integer and a Minus flag. Every setter goes
' through the inherited SetProperty helper under its property name, and none of them validates its
' value or relates it to another.
Namespace POS.Touch
''' <summary>
''' EinstellungenKassa and each WaagenArtikelInfoData create their own instance, so changing one
''' does not affect another.
''' </summary>
Public Class EinstellungenWaagenArtikel
    Inherits ObjectBase
    Implements IEinstellungenWaagenArtikel

#Region " Private Variables "

    ''' <summary>
    ''' All three flags start False.
    ''' </summary>
    Private _booWaagenArtikelVerwenden As Boolean = False
    Private _booIndividuell As Boolean = False
    ''' <summary>
    ''' LaengeEAN and Gewichtung have no initializer and read 0 until assigned.
    ''' </summary>
    Private _intLaengeEAN As Integer
    ''' <summary>
    ''' Starts at InhaltWaagenArtikel.None until a value is assigned.
    ''' </summary>
    Private _enuInhalt As InhaltWaagenArtikel = InhaltWaagenArtikel.None
    Private _intGewichtung As Integer
    Private _booMinus As Boolean = False

#End Region

#Region " Public Properties "

    Public Property WaagenArtikelVerwenden() As Boolean Implements IEinstellungenWaagenArtikel.WaagenArtikelVerwenden
        Get
            Return Me._booWaagenArtikelVerwenden
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(Me._booWaagenArtikelVerwenden, Value, "WaagenArtikelVerwenden")
        End Set
    End Property

    Public Property Individuell() As Boolean Implements IEinstellungenWaagenArtikel.Individuell
        Get
            Return Me._booIndividuell
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(Me._booIndividuell, Value, "Individuell")
        End Set
    End Property

    Public Property LaengeEAN() As Integer Implements IEinstellungenWaagenArtikel.LaengeEAN
        Get
            Return Me._intLaengeEAN
        End Get
        Set(ByVal Value As Integer)
            SetProperty(Me._intLaengeEAN, Value, "LaengeEAN")
        End Set
    End Property

    Public Property Inhalt() As InhaltWaagenArtikel Implements IEinstellungenWaagenArtikel.Inhalt
        Get
            Return Me._enuInhalt
        End Get
        Set(ByVal Value As InhaltWaagenArtikel)
            SetProperty(Me._enuInhalt, Value, "Inhalt")
        End Set
    End Property

    Public Property Gewichtung() As Integer Implements IEinstellungenWaagenArtikel.Gewichtung
        Get
            Return Me._intGewichtung
        End Get
        Set(ByVal Value As Integer)
            SetProperty(Me._intGewichtung, Value, "Gewichtung")
        End Set
    End Property

    Public Property Minus() As Boolean Implements IEinstellungenWaagenArtikel.Minus
        Get
            Return Me._booMinus
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(Me._booMinus, Value, "Minus")
        End Set
    End Property

#End Region

End Class
End Namespace
