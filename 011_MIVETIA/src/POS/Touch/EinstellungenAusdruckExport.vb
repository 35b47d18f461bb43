Namespace POS.Touch
    ''' <summary>
    ''' Selects which parts go into the closing report's print and export. Every flag starts False,
    ''' so a new instance selects nothing.
    ''' </summary>
    Public Class EinstellungenAusdruckExport
        Inherits ObjectBase
        Implements IEinstellungenAusdruckExport

        ''' <summary>
        ''' Each setter goes through SetProperty, so views are notified only on a real change and
        ''' repeating a value is silent.
        ''' </summary>
        Public Property Erloeseuebersicht As Boolean Implements IEinstellungenAusdruckExport.Erloeseuebersicht
            Get
                ' The getter returns the stored field directly, so reading a flag has no side
                ' effect and never calls SetProperty.
                Return _booErloeseuebersicht
            End Get
            Set(value As Boolean)
                ' The backing field is handed to SetProperty instead of being assigned here, so
                ' every write made through this property is routed through ObjectBase.
                SetProperty(_booErloeseuebersicht, value)
            End Set
        End Property
        ''' <summary>
        ''' Because the field is private, only this class could assign it without SetProperty, and
        ''' code in this class never does.
        ''' </summary>
        Private _booErloeseuebersicht As Boolean = False

        ''' <summary>
        ''' The flags are independent; setting one never changes another.
        ''' </summary>
        Public Property Geldliste As Boolean Implements IEinstellungenAusdruckExport.Geldliste
            Get
                ' The same pattern as the first flag applies: the value is read straight from the
                ' field and written only through SetProperty.
                Return _booGeldliste
            End Get
            Set(value As Boolean)
                SetProperty(_booGeldliste, value)
            End Set
        End Property
        Private _booGeldliste As Boolean = False

        ''' <summary>
        ''' Because this property implements the interface member, code holding only an
        ''' IEinstellungenAusdruckExport reference reaches this same field, so both paths see one
        ''' value.
        ''' </summary>
        Public Property KartenZahlungen As Boolean Implements IEinstellungenAusdruckExport.KartenZahlungen
            Get
                Return _booKartenZahlungen
            End Get
            Set(value As Boolean)
                SetProperty(_booKartenZahlungen, value)
            End Set
        End Property
        Private _booKartenZahlungen As Boolean = False

        ''' <summary>
        ''' Like every flag here, this is a plain Boolean and the setter does no validation, so True
        ''' and False are both accepted as given.
        ''' </summary>
        Public Property SonstigeEinAusgaben As Boolean Implements IEinstellungenAusdruckExport.SonstigeEinAusgaben
            Get
                Return _booSonstigeEinAusgaben
            End Get
            Set(value As Boolean)
                SetProperty(_booSonstigeEinAusgaben, value)
            End Set
        End Property
        Private _booSonstigeEinAusgaben As Boolean = False

        Public Property UmsaetzeVerkaeufer As Boolean Implements IEinstellungenAusdruckExport.UmsaetzeVerkaeufer
            Get
                Return _booUmsaetzeVerkaeufer
            End Get
            Set(value As Boolean)
                SetProperty(_booUmsaetzeVerkaeufer, value)
            End Set
        End Property
        Private _booUmsaetzeVerkaeufer As Boolean = False

        Public Property Verkaeufe As Boolean Implements IEinstellungenAusdruckExport.Verkaeufe
            Get
                Return _booVerkaeufe
            End Get
            Set(value As Boolean)
                SetProperty(_booVerkaeufe, value)
            End Set
        End Property
        Private _booVerkaeufe As Boolean = False


        ''' <summary>
        ''' No property here reads another flag, so a caller wanting every part selected must set
        ''' all ten properties to True one by one.
        ''' </summary>
        Public Property Zusammenfassung As Boolean Implements IEinstellungenAusdruckExport.Zusammenfassung
            Get
                Return _booZusammenfassung
            End Get
            Set(value As Boolean)
                SetProperty(_booZusammenfassung, value)
            End Set
        End Property
        Private _booZusammenfassung As Boolean = False


        Public Property Gutschriften As Boolean Implements IEinstellungenAusdruckExport.Gutschriften
            Get
                Return _booGutschriften
            End Get
            Set(value As Boolean)
                SetProperty(_booGutschriften, value)
            End Set
        End Property
        Private _booGutschriften As Boolean = False


        ''' <summary>
        ''' Reads and writes of this flag touch only its own backing field.
        ''' </summary>
        Public Property Eigenverbrauch As Boolean Implements IEinstellungenAusdruckExport.Eigenverbrauch
            Get
                Return _booEigenverbrauch
            End Get
            Set(value As Boolean)
                SetProperty(_booEigenverbrauch, value)
            End Set
        End Property
        Private _booEigenverbrauch As Boolean = False


        ''' <summary>
        ''' The getter and setter follow the same pattern as the others, even though the backing
        ''' field's name uses a different prefix.
        ''' </summary>
        Public Property Werbungskosten As Boolean Implements IEinstellungenAusdruckExport.Werbungskosten
            Get
                Return _objWerbungskosten
            End Get
            Set(value As Boolean)
                SetProperty(_objWerbungskosten, value)
            End Set
        End Property
        ''' <summary>
        ''' This field holds a Boolean like every other backing field, and it is private, so
        ''' renaming it would affect only this property.
        ''' </summary>
        Private _objWerbungskosten As Boolean = False


    End Class
End Namespace
