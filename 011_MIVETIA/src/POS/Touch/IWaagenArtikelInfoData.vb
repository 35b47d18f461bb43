Imports MIVETIA.POS.Touch

Namespace POS.Touch

    ''' <summary>
    ''' Contract for an IObjectBase object that carries an article ID, an Integer EAN number and
    ''' read-only settings.
    ''' </summary>
    Public Interface IWaagenArtikelInfoData
        Inherits IObjectBase

        Property ArtikelID As Long


        ''' <summary>
        ''' Integer, not String.
        ''' </summary>
        Property Waagen_EANNummer As Integer

        ''' <summary>
        ''' Callers can read these settings through the interface but cannot replace them.
        ''' </summary>
        ReadOnly Property EinstellungenWaagenArtikel As IEinstellungenWaagenArtikel

    End Interface

End Namespace
