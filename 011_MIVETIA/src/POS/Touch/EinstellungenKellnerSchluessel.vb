' Holds the settings for EinstellungenKellnerSchluessel: an AnwendungsArt value set through
' SetProperty, plus a LoginKeyManagerCOMSettings child that carries the serial-port parameters.
Namespace POS.Touch
Public Class EinstellungenKellnerSchluessel
    Inherits ObjectBase
    Implements IEinstellungenKellnerSchluessel

#Region " Private Variables "

    Private _objAnwendungsArt As LoginKeyAnwendungsArt = LoginKeyAnwendungsArt.None
    ''' <summary>
    ''' Created with the instance and only exposed read-only, so COMEinstellungen never returns
    ''' Nothing and starts with the LoginKeyManagerCOMSettings defaults.
    ''' </summary>
    Private _objCOMEinstellungen As LoginKeyManagerCOMSettings = New LoginKeyManagerCOMSettings

#End Region

#Region " Public Properties "

    Public Property AnwendungsArt() As LoginKeyAnwendungsArt Implements IEinstellungenKellnerSchluessel.AnwendungsArt
        Get
            Return Me._objAnwendungsArt
        End Get
        Set(ByVal value As LoginKeyAnwendungsArt)
            SetProperty(Me._objAnwendungsArt, value, "AnwendungsArt")
        End Set
    End Property

    Public ReadOnly Property COMEinstellungen() As ILoginKeyManagerCOMSettings Implements IEinstellungenKellnerSchluessel.COMEinstellungen
        Get
            Return Me._objCOMEinstellungen
        End Get
    End Property

#End Region

End Class
End Namespace
