' Holds the EinstellungenKassa settings as one object that reports its changes: flags, IDs and
' counts sit in private fields behind properties that either assign the field and call
' OnPropertyChanged or go through the inherited SetProperty helper. Grouped settings (prices,
' WaagenArtikel, printer, Optionen and the FaktModule) are child objects created with the instance
' and exposed read-only through their interfaces, so callers edit them in place rather than
' replace them. The EinstellungenKellnerSchluessel child is the exception: it stays Nothing until
' KellnerSchluesselVerwenden is switched on, so it is the one child that readers must check for
' Nothing.
Imports System.ComponentModel
Imports MIVETIA.POS.Drucker.Interface

Namespace POS.Touch

    ''' <summary>
    ''' Implements IEinstellungenKassa. The names handed to OnPropertyChanged and SetProperty are
    ''' string literals, so renaming a property means updating its literal as well.
    ''' </summary>
    Public Class EinstellungenKassa
        Inherits ObjectBase
        Implements IEinstellungenKassa

#Region " Private Variablen "

        ''' <summary>
        ''' Starts at ButtonSizeType.None until a size is assigned.
        ''' </summary>
        Private _intButtonSize As ButtonSizeType = ButtonSizeType.None
        Private _booFarbenVerwenden As Boolean = False
        Private _booFotosVerwenden As Boolean = False
        Private _booPreiseAnzeigen As Boolean = False
        Private _booTischeVerwenden As Boolean = False
        ''' <summary>
        ''' PositionsRabattErlaubt and GesamtRabattErlaubt start True, while the other Boolean flags
        ''' that have initializers here start False.
        ''' </summary>
        Private _booPositionsRabattErlaubt As Boolean = True
        Private _booGesamtRabattErlaubt As Boolean = True
        ''' <summary>
        ''' Holds a StammkundenKarte enum value and starts at StammkundenKarte.None.
        ''' </summary>
        Private _booStammkundenKarte As StammkundenKarte = Touch.StammkundenKarte.None
        Private _booADMOfflineModus As Boolean = False
        Private _booADMInVerwendung As Boolean = False
        ''' <summary>
        ''' Has no initializer, so it starts False, like the two ADM flags above it.
        ''' </summary>
        Private _booADMOnlineModus As Boolean
        ''' <summary>
        ''' Assigning Nothing to an Integer yields 0, so FiliallagerID starts at 0, and
        ''' AußendienstMitarbeiterID and BelegkreisID start at 0 the same way.
        ''' </summary>
        Private _intFiliallagerID As Integer = Nothing
        Private _intAußendienstMitarbeiterID As Integer = Nothing
        ''' <summary>
        ''' Created together with the settings and never reassigned in this class, so
        ''' EinstellungenPreise always returns the same object. The WaagenArtikel, printer, Optionen
        ''' and FaktModule fields follow the same pattern.
        ''' </summary>
        Private _objEinstellungenPreise As EinstellungenPreise = New EinstellungenPreise
        ''' <summary>
        ''' AnzahlKommaMenge, AnzahlKommaPreis and KassaGutscheine start at 0 and are stored as
        ''' given, with no range checks in this class.
        ''' </summary>
        Private _intAnzahlKommaMenge As Integer
        Private _intAnzahlKommaPreis As Integer
        Private _intKassaGutscheine As Integer
        Private _booTextMehrzeilig As Boolean = False
        Private _booDBAnzeigen As Boolean = False
        Private _booLagerstandEinblenden As Boolean = False
        ''' <summary>
        ''' TagesendeStunde starts at 0 and is not limited to any range here.
        ''' </summary>
        Private _intTagesendeStunde As Integer
        ''' <summary>
        ''' A fresh WaagenArtikel settings object has every flag False, LaengeEAN and Gewichtung at
        ''' 0, and Inhalt at None.
        ''' </summary>
        Private _objEinstellungenWaagenArtikel As EinstellungenWaagenArtikel = New EinstellungenWaagenArtikel
        Private _intKassaWertGutscheine As Integer
        Private _booShopVerwenden As Boolean = False
        Private _booSchnellAbschluss As Boolean = False
        ''' <summary>
        ''' Starts Nothing, so KontoVorschlag returns Nothing until an item is assigned.
        ''' </summary>
        Private _objKontoVorschlag As IKontoAuswahlItem = Nothing
        ''' <summary>
        ''' Uses the same RundenWert enum as EinstellungenPreise.RundenPreis but is kept separately
        ''' here, starting at None.
        ''' </summary>
        Private _enuRundenBetrag As MIVETIA.POS.Touch.RundenWert = MIVETIA.POS.Touch.RundenWert.None

        Private _booTabletModusHochformat As Boolean = False
        Private _booKassabuchVerwenden As Boolean = False
        ''' <summary>
        ''' A plain Integer stored as given, starting at 0.
        ''' </summary>
        Private _intPOSDeviceSettings As Integer
        Private _booTouchSchnellparken As Boolean = False
        Private _booKellnerSchluesselVerwenden As Boolean = False
        ''' <summary>
        ''' Has no initializer, so it stays Nothing until the KellnerSchluesselVerwenden setter
        ''' creates it.
        ''' </summary>
        Private _objEinstellungenKellnerSchluessel As IEinstellungenKellnerSchluessel
        Private _booTrainingsbuchungen As Boolean = False
        Private _booGutschriftenVerwenden As Boolean = False
        ''' <summary>
        ''' Has no initializer, so it starts False.
        ''' </summary>
        Private _booKartenzahlungenVerwenden As Boolean
        Private _intBelegkreisID As Integer = Nothing
        Private _booFixesWechselgeld As Boolean = False
        Private _booErloesekontoKorrigierbar As Boolean = False
        ''' <summary>
        ''' Printer settings start with a width of 0 and an empty printer name.
        ''' </summary>
        Private _objEinstellungenDrucker As EinstellungenDrucker = New EinstellungenDrucker
        Private _booEigenverbrauch As Boolean = False
        Private _booWerbungskosten As Boolean = False
        ''' <summary>
        ''' Optionen starts with all four of its flags False.
        ''' </summary>
        Private _objOptionen As Optionen = New Optionen
        Private _intArtikelsuche As Integer

        ''' <summary>
        ''' Created with the settings and exposed through FaktModul, typed as IModule.
        ''' </summary>
        Private _objFaktModul As FaktModule = New FaktModule

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' ButtonSize and the four flags after it assign the field and then call OnPropertyChanged,
        ''' so a notification goes out on every set, even when the value does not change. Every
        ''' other settable property in this class uses SetProperty instead.
        ''' </summary>
        Public Property ButtonSize() As ButtonSizeType Implements IEinstellungenKassa.ButtonSize
            Get
                Return _intButtonSize
            End Get
            Set(ByVal value As ButtonSizeType)
                ' The field is updated before OnPropertyChanged is called, so any code that the
                ' notification triggers reads the new value.
                _intButtonSize = value
                OnPropertyChanged("ButtonSize")
            End Set
        End Property

        Public Property FarbenVerwenden() As Boolean Implements IEinstellungenKassa.FarbenVerwenden
            Get
                Return _booFarbenVerwenden
            End Get
            Set(ByVal Value As Boolean)
                _booFarbenVerwenden = Value
                OnPropertyChanged("FarbenVerwenden")
            End Set
        End Property

        Public Property FotosVerwenden() As Boolean Implements IEinstellungenKassa.FotosVerwenden
            Get
                Return _booFotosVerwenden
            End Get
            Set(ByVal Value As Boolean)
                _booFotosVerwenden = Value
                OnPropertyChanged("FotosVerwenden")
            End Set
        End Property

        Public Property PreiseAnzeigen() As Boolean Implements IEinstellungenKassa.PreiseAnzeigen
            Get
                Return _booPreiseAnzeigen
            End Get
            Set(ByVal Value As Boolean)
                _booPreiseAnzeigen = Value
                OnPropertyChanged("PreiseAnzeigen")
            End Set
        End Property

        Public Property TischeVerwenden() As Boolean Implements IEinstellungenKassa.TischeVerwenden
            Get
                Return _booTischeVerwenden
            End Get
            Set(ByVal Value As Boolean)
                _booTischeVerwenden = Value
                OnPropertyChanged("TischeVerwenden")
            End Set
        End Property

        ''' <summary>
        ''' Because both discount permissions start True, a fresh settings object allows discounts
        ''' until they are switched off.
        ''' </summary>
        Public Property PositionsRabattErlaubt() As Boolean Implements IEinstellungenKassa.PositionsRabattErlaubt
            Get
                Return _booPositionsRabattErlaubt
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_booPositionsRabattErlaubt, value, "PositionsRabattErlaubt")
            End Set
        End Property

        Public Property GesamtRabattErlaubt() As Boolean Implements IEinstellungenKassa.GesamtRabattErlaubt
            Get
                Return _booGesamtRabattErlaubt
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_booGesamtRabattErlaubt, value, "GesamtRabattErlaubt")
            End Set
        End Property

        Public Property StammkundenKarte() As StammkundenKarte Implements IEinstellungenKassa.StammkundenKarte
            Get
                Return _booStammkundenKarte
            End Get
            Set(ByVal value As StammkundenKarte)
                SetProperty(_booStammkundenKarte, value, "StammkundenKarte")
            End Set
        End Property

        ''' <summary>
        ''' ADMOfflineModus, ADMInVerwendung and ADMOnlineModus are separate flags. No setter here
        ''' changes one when another is set, so any combination of the three can be stored.
        ''' </summary>
        Public Property ADMOfflineModus() As Boolean Implements IEinstellungenKassa.ADMOfflineModus
            Get
                Return _booADMOfflineModus
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_booADMOfflineModus, Value, "ADMOfflineModus")
            End Set
        End Property

        Public Property ADMInVerwendung() As Boolean Implements IEinstellungenKassa.ADMInVerwendung
            Get
                Return _booADMInVerwendung
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_booADMInVerwendung, Value, "ADMInVerwendung")
            End Set
        End Property

        Public Property ADMOnlineModus() As Boolean Implements IEinstellungenKassa.ADMOnlineModus
            Get
                Return _booADMOnlineModus
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Me._booADMOnlineModus, value, "ADMOnlineModus")
            End Set
        End Property

        Public Property FiliallagerID() As Integer Implements IEinstellungenKassa.FiliallagerID
            Get
                Return _intFiliallagerID
            End Get
            Set(ByVal value As Integer)
                SetProperty(_intFiliallagerID, value, "FiliallagerID")
            End Set
        End Property

        Public Property AußendienstMitarbeiterID() As Integer Implements IEinstellungenKassa.AußendienstMitarbeiterID
            Get
                Return _intAußendienstMitarbeiterID
            End Get
            Set(ByVal value As Integer)
                SetProperty(_intAußendienstMitarbeiterID, value, "AußendienstMitarbeiterID")
            End Set
        End Property

        ''' <summary>
        ''' Read-only: callers change price settings through the returned object. Calling its Clear
        ''' resets that same instance for every holder of the reference.
        ''' </summary>
        Public ReadOnly Property EinstellungenPreise() As IEinstellungenPreise Implements IEinstellungenKassa.EinstellungenPreise
            Get
                Return _objEinstellungenPreise
            End Get
        End Property

        Public Property AnzahlKommaMenge() As Integer Implements IEinstellungenKassa.AnzahlKommaMenge
            Get
                Return _intAnzahlKommaMenge
            End Get
            Set(ByVal Value As Integer)
                SetProperty(Me._intAnzahlKommaMenge, Value, "AnzahlKommaMenge")
            End Set
        End Property

        Public Property AnzahlKommaPreis() As Integer Implements IEinstellungenKassa.AnzahlKommaPreis
            Get
                Return _intAnzahlKommaPreis
            End Get
            Set(ByVal Value As Integer)
                SetProperty(Me._intAnzahlKommaPreis, Value, "AnzahlKommaPreis")
            End Set
        End Property

        Public Property KassaGutscheine() As Integer Implements IEinstellungenKassa.KassaGutscheine
            Get
                Return _intKassaGutscheine
            End Get
            Set(ByVal Value As Integer)
                SetProperty(Me._intKassaGutscheine, Value, "KassaGutscheine")
            End Set
        End Property

        Public Property TextMehrzeilig As Boolean Implements IEinstellungenKassa.TextMehrzeilig
            Get
                Return _booTextMehrzeilig
            End Get
            Set(ByVal value As Boolean)
                Me.SetProperty(Me._booTextMehrzeilig, value, "TextMehrzeilig")
            End Set
        End Property

        Public Property DBAnzeigen As Boolean Implements IEinstellungenKassa.DBAnzeigen
            Get
                Return _booDBAnzeigen
            End Get
            Set(ByVal value As Boolean)
                Me.SetProperty(Me._booDBAnzeigen, value, "DBAnzeigen")
            End Set
        End Property

        Public Property LagerstandEinblenden() As Boolean Implements IEinstellungenKassa.LagerstandEinblenden
            Get
                Return _booLagerstandEinblenden
            End Get
            Set(ByVal value As Boolean)
                Me.SetProperty(Me._booLagerstandEinblenden, value, "LagerstandEinblenden")
            End Set
        End Property

        Public Property TagesendeStunde() As Integer Implements IEinstellungenKassa.TagesendeStunde
            Get
                Return _intTagesendeStunde
            End Get
            Set(ByVal value As Integer)
                Me.SetProperty(Me._intTagesendeStunde, value, "TagesendeStunde")
            End Set
        End Property

        ''' <summary>
        ''' Read-only. This instance is separate from the one that each WaagenArtikelInfoData
        ''' creates for itself.
        ''' </summary>
        Public ReadOnly Property EinstellungenWaagenArtikel() As IEinstellungenWaagenArtikel Implements IEinstellungenKassa.EinstellungenWaagenArtikel
            Get
                Return _objEinstellungenWaagenArtikel
            End Get
        End Property

        ''' <summary>
        ''' KassaWertGutscheine is an Integer separate from KassaGutscheine, and both start at 0.
        ''' </summary>
        Public Property KassaWertGutscheine() As Integer Implements IEinstellungenKassa.KassaWertGutscheine
            Get
                Return _intKassaWertGutscheine
            End Get
            Set(ByVal Value As Integer)
                SetProperty(Me._intKassaWertGutscheine, Value, "KassaWertGutscheine")
            End Set
        End Property

        Public Property ShopVerwenden() As Boolean Implements IEinstellungenKassa.ShopVerwenden
            Get
                Return _booShopVerwenden
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(Me._booShopVerwenden, Value, "ShopVerwenden")
            End Set
        End Property

        Public Property SchnellAbschluss() As Boolean Implements IEinstellungenKassa.SchnellAbschluss
            Get
                Return _booSchnellAbschluss
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_booSchnellAbschluss, value, "SchnellAbschluss")
            End Set
        End Property

        Public Property KontoVorschlag() As IKontoAuswahlItem Implements IEinstellungenKassa.KontoVorschlag
            Get
                Return _objKontoVorschlag
            End Get
            Set(ByVal value As IKontoAuswahlItem)
                SetProperty(Me._objKontoVorschlag, value, "KontoVorschlag")
            End Set
        End Property

        ''' <summary>
        ''' Independent of EinstellungenPreise.RundenPreis: setting one leaves the other unchanged.
        ''' </summary>
        Public Property RundenBetrag() As RundenWert Implements IEinstellungenKassa.RundenBetrag
            Get
                Return _enuRundenBetrag
            End Get
            Set(ByVal value As RundenWert)
                SetProperty(Me._enuRundenBetrag, value, "RundenBetrag")
            End Set
        End Property

        Public Property TabletModusHochformat() As Boolean Implements IEinstellungenKassa.TabletModusHochformat
            Get
                Return _booTabletModusHochformat
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Me._booTabletModusHochformat, value, "TabletModusHochformat")
            End Set
        End Property

        Public Property KassabuchVerwenden() As Boolean Implements IEinstellungenKassa.KassabuchVerwenden
            Get
                Return _booKassabuchVerwenden
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(Me._booKassabuchVerwenden, Value, "KassabuchVerwenden")
            End Set
        End Property

        Public Property POSDeviceSettings() As Integer Implements IEinstellungenKassa.POSDeviceSettings
            Get
                Return _intPOSDeviceSettings
            End Get
            Set(ByVal Value As Integer)
                SetProperty(Me._intPOSDeviceSettings, Value, "POSDeviceSettings")
            End Set
        End Property

        Public Property TouchSchnellparken() As Boolean Implements IEinstellungenKassa.TouchSchnellparken
            Get
                Return _booTouchSchnellparken
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(Me._booTouchSchnellparken, Value, "TouchSchnellparken")
            End Set
        End Property

        ''' <summary>
        ''' Creates the child settings on the first switch to True. A new instance starts with
        ''' EinstellungenKellnerSchluessel as Nothing. Setting True makes SetProperty return True,
        ''' so the child is created and EinstellungenKellnerSchluessel is announced. Switching back
        ''' to False keeps the child, and a later True finds it already there and creates nothing
        ''' new.
        ''' </summary>
        Public Property KellnerSchluesselVerwenden() As Boolean Implements IEinstellungenKassa.KellnerSchluesselVerwenden
            Get
                Return _booKellnerSchluesselVerwenden
            End Get
            Set(ByVal Value As Boolean)
                ' When SetProperty returns False, the child is left exactly as it is.
                If SetProperty(Me._booKellnerSchluesselVerwenden, Value, "KellnerSchluesselVerwenden") Then
                    If Value Then
                        If _objEinstellungenKellnerSchluessel Is Nothing Then
                            ' Created as the concrete EinstellungenKellnerSchluessel, whose
                            ' COMEinstellungen start at COM1 with 115200 baud.
                            _objEinstellungenKellnerSchluessel = New EinstellungenKellnerSchluessel
                            ' Announced separately because EinstellungenKellnerSchluessel is
                            ' read-only and has no setter of its own that could raise this
                            ' notification.
                            OnPropertyChanged("EinstellungenKellnerSchluessel")
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Can return Nothing. Check before use unless KellnerSchluesselVerwenden has been True at
        ''' least once on this instance.
        ''' </summary>
        Public ReadOnly Property EinstellungenKellnerSchluessel() As IEinstellungenKellnerSchluessel Implements IEinstellungenKassa.EinstellungenKellnerSchluessel
            Get
                Return Me._objEinstellungenKellnerSchluessel
            End Get
        End Property

        Public Property Trainingsbuchungen() As Boolean Implements IEinstellungenKassa.Trainingsbuchungen
            Get
                Return _booTrainingsbuchungen
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(Me._booTrainingsbuchungen, Value, "Trainingsbuchungen")
            End Set
        End Property

        Public Property GutschriftenVerwenden() As Boolean Implements IEinstellungenKassa.GutschriftenVerwenden
            Get
                Return _booGutschriftenVerwenden
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(Me._booGutschriftenVerwenden, Value, "GutschriftenVerwenden")
            End Set
        End Property

        Public Property KartenzahlungenVerwenden() As Boolean Implements IEinstellungenKassa.KartenzahlungenVerwenden
            Get
                Return _booKartenzahlungenVerwenden
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(Me._booKartenzahlungenVerwenden, Value, "KartenzahlungenVerwenden")
            End Set
        End Property

        Public Property BelegkreisID() As Integer Implements IEinstellungenKassa.BelegkreisID
            Get
                Return _intBelegkreisID
            End Get
            Set(ByVal Value As Integer)
                SetProperty(Me._intBelegkreisID, Value, "BelegkreisID")
            End Set
        End Property

        Public Property FixesWechselgeld() As Boolean Implements IEinstellungenKassa.FixesWechselgeld
            Get
                Return _booFixesWechselgeld
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Me._booFixesWechselgeld, value, "FixesWechselgeld")
            End Set
        End Property

        Public Property ErloesekontoKorrigierbar() As Boolean Implements IEinstellungenKassa.ErloesekontoKorrigierbar
            Get
                Return _booErloesekontoKorrigierbar
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Me._booErloesekontoKorrigierbar, value, "ErloesekontoKorrigierbar")
            End Set
        End Property

        ''' <summary>
        ''' Read-only access to the EinstellungenDrucker child through IEinstellungenDrucker.
        ''' </summary>
        Public ReadOnly Property EinstellungenDrucker() As IEinstellungenDrucker Implements IEinstellungenKassa.EinstellungenDrucker
            Get
                Return Me._objEinstellungenDrucker
            End Get
        End Property

        Public Property Eigenverbrauch() As Boolean Implements IEinstellungenKassa.Eigenverbrauch
            Get
                Return Me._booEigenverbrauch
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(Me._booEigenverbrauch, Value, "Eigenverbrauch")
            End Set
        End Property

        Public Property Werbungskosten() As Boolean Implements IEinstellungenKassa.Werbungskosten
            Get
                Return Me._booWerbungskosten
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(Me._booWerbungskosten, Value, "Werbungskosten")
            End Set
        End Property

        ''' <summary>
        ''' Returns the same Optionen object each time, so handlers attached to its
        ''' OptionenAusgeklapptChanged event stay attached for as long as these settings exist.
        ''' </summary>
        Public ReadOnly Property Optionen() As IOptionen Implements IEinstellungenKassa.Optionen
            Get
                Return Me._objOptionen
            End Get
        End Property

        Public Property Artikelsuche() As Integer Implements IEinstellungenKassa.Artikelsuche
            Get
                Return Me._intArtikelsuche
            End Get
            Set(ByVal Value As Integer)
                SetProperty(Me._intArtikelsuche, Value, "Artikelsuche")
            End Set
        End Property

        ''' <summary>
        ''' Exposes the FaktModule created with the settings, typed only as IModule.
        ''' </summary>
        Public ReadOnly Property FaktModul As IModule Implements IEinstellungenKassa.FaktModul
            Get
                Return _objFaktModul
            End Get
        End Property

#End Region

    End Class
End Namespace
