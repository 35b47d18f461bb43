Namespace POS.Touch

    ''' <summary>
    ''' A function key of the till: the built-in keys (Gruppe, Type, texts, optional picture or tablet
    ''' flag) and the user-defined keys read from POSUserButtons (Type, texts, Konten, Flag).
    ''' </summary>
    Public Class FunktionsButton
        Inherits ImageContent
        Implements IFunktionsButton

        Private _lngID As Long
        Private _enmType As FunktionsType
        Private _enmGruppe As FunktionsGruppe
        Private _strText As String
        Private _strHeaderText As String
        ''' <summary>
        ''' Keys start visible and enabled; no constructor changes these two, so only the setters
        ''' do.
        ''' </summary>
        Private _booVisible As Boolean = True
        Private _booEnabled As Boolean = True
        ''' <summary>
        ''' Set only by constructors, so a key cannot switch between user-defined and built-in, or
        ''' become a tablet key, after it is created.
        ''' </summary>
        Private ReadOnly _booBenutzerDefiniert As Boolean
        Private ReadOnly _booTabletButton As Boolean
        ''' <summary>
        ''' Nullable, so having no value stays distinct from zero.
        ''' </summary>
        Private _decUserDataDecimalValue As Decimal?
        Private _lngUserDataLongValue As Long?
        Private _intButtonIndex As Integer
        Private _intFlag As Integer
        ''' <summary>
        ''' Stays Nothing for keys made by any constructor other than the user-defined one.
        ''' </summary>
        Private ReadOnly _objKonten As IEnumerable(Of IKontoAuswahlItem)

        Public Sub New(Gruppe As FunktionsGruppe, Type As FunktionsType, HeaderText As String, Text As String)
            ' CStr(Nothing) selects the image-name overload rather than the TabletButton one; with
            ' no name, ShowImage is False.
            Me.New(Gruppe, Type, HeaderText, Text, CStr(Nothing))
        End Sub

        Public Sub New(Gruppe As FunktionsGruppe, Type As FunktionsType, HeaderText As String, Text As String, ImageResourceName As String)
            ' ImageContent keeps only the name here; the picture bytes are read on the first
            ' ImageData access.
            MyBase.New(ImageResourceName)
            _enmGruppe = Gruppe
            _enmType = Type
            _strHeaderText = HeaderText
            _strText = Text
        End Sub

        Public Sub New(Gruppe As FunktionsGruppe, Type As FunktionsType, HeaderText As String, Text As String, TabletButton As Boolean)
            ' Tablet keys never carry a picture, because the name passed on is Nothing.
            Me.New(Gruppe, Type, HeaderText, Text, CStr(Nothing))
            _booTabletButton = TabletButton
        End Sub

        ''' <summary>
        ''' A user-defined key; Konten are the revenue accounts a VAT or account key chooses from.
        ''' </summary>
        Public Sub New(Type As FunktionsType, HeaderText As String, Text As String, BenutzerDefiniert As Boolean, Konten As IEnumerable(Of IKontoAuswahlItem), Flag As Integer)
            ' User-defined keys always belong to FunktionsGruppe.Funktion and show no picture.
            Me.New(FunktionsGruppe.Funktion, Type, HeaderText, Text, CStr(Nothing))
            _booBenutzerDefiniert = BenutzerDefiniert
            _objKonten = Konten
            _intFlag = Flag
        End Sub

        Public ReadOnly Property Konten As IEnumerable(Of IKontoAuswahlItem)
            Get
                ' Nothing unless the key came from the user-defined constructor.
                Return _objKonten
            End Get
        End Property

        Public Property ID As Long Implements IFunktionsButton.ID
            Get
                Return _lngID
            End Get
            Set(value As Long)
                ' The ID, Type, Gruppe, text, visibility, index and Flag setters all go through
                ' the base class's SetProperty.
                SetProperty(_lngID, value)
            End Set
        End Property

        Public Property Type As FunktionsType Implements IFunktionsButton.Type
            Get
                Return _enmType
            End Get
            Set(value As FunktionsType)
                SetProperty(_enmType, value)
            End Set
        End Property

        Public Property Gruppe As FunktionsGruppe Implements IFunktionsButton.Gruppe
            Get
                Return _enmGruppe
            End Get
            Set(value As FunktionsGruppe)
                SetProperty(_enmGruppe, value)
            End Set
        End Property

        Public Property Text As String Implements IFunktionsButton.Text
            Get
                Return _strText
            End Get
            Set(value As String)
                SetProperty(_strText, value)
            End Set
        End Property

        Public Property HeaderText As String Implements IFunktionsButton.HeaderText
            Get
                Return _strHeaderText
            End Get
            Set(value As String)
                SetProperty(_strHeaderText, value)
            End Set
        End Property

        Public Property Visible As Boolean Implements IFunktionsButton.Visible
            Get
                Return _booVisible
            End Get
            Set(value As Boolean)
                SetProperty(_booVisible, value)
            End Set
        End Property

        Public Property Enabled As Boolean Implements IFunktionsButton.Enabled
            Get
                Return _booEnabled
            End Get
            Set(value As Boolean)
                SetProperty(_booEnabled, value)
            End Set
        End Property

        Public ReadOnly Property BenutzerDefiniert As Boolean Implements IFunktionsButton.BenutzerDefiniert
            Get
                ' True only when the user-defined constructor was given True; False for every
                ' built-in key.
                Return _booBenutzerDefiniert
            End Get
        End Property

        Public Property UserDataDecimalValue As Decimal? Implements IFunktionsButton.UserDataDecimalValue
            Get
                Return _decUserDataDecimalValue
            End Get
            Set(value As Decimal?)
                ' Unlike the other setters, this assigns directly and always calls
                ' OnPropertyChanged, so writing the same value again still notifies.
                _decUserDataDecimalValue = value
                OnPropertyChanged()
            End Set
        End Property

        Public Property UserDataLongValue As Long? Implements IFunktionsButton.UserDataLongValue
            Get
                Return _lngUserDataLongValue
            End Get
            Set(value As Long?)
                ' Same as UserDataDecimalValue: it notifies even when the value does not change.
                _lngUserDataLongValue = value
                OnPropertyChanged()
            End Set
        End Property

        Public Property ButtonIndex As Integer Implements IFunktionsButton.ButtonIndex
            Get
                Return _intButtonIndex
            End Get
            Set(value As Integer)
                SetProperty(_intButtonIndex, value)
            End Set
        End Property

        Public Property Flag As Integer Implements IFunktionsButton.Flag
            Get
                Return _intFlag
            End Get
            Set(value As Integer)
                SetProperty(_intFlag, value)
            End Set
        End Property

        Public ReadOnly Property TabletButton As Boolean Implements IFunktionsButton.TabletButton
            Get
                ' False for every key not built by the TabletButton constructor.
                Return _booTabletButton
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A receipt-kind key of the closing (delivery note, training, credit note, …).
    ''' </summary>
    Public Class FunktionsButton_BelegArt_AbschlussAuswahl
        Inherits FunktionsButton
        Implements IFunktionsButton_BelegArt_AbschlussAuswahl

        ''' <summary>
        ''' Fixed at construction; there is no setter.
        ''' </summary>
        Private ReadOnly _enmBelegArtType As BelegArtType

        Public Sub New(Gruppe As FunktionsGruppe, Type As FunktionsType, HeaderText As String, Text As String, ImageResourceName As String, BelegArtType As BelegArtType)
            ' An empty name is turned into Nothing. In both cases ShowImage is False and LoadImage
            ' returns Nothing without looking up a resource.
            MyBase.New(Gruppe, Type, HeaderText, Text, If(String.IsNullOrEmpty(ImageResourceName), Nothing, ImageResourceName))
            _enmBelegArtType = BelegArtType
        End Sub

        Public ReadOnly Property BelegArtType As BelegArtType Implements IFunktionsButton_BelegArt_AbschlussAuswahl.BelegArtType
            Get
                Return _enmBelegArtType
            End Get
        End Property

    End Class

End Namespace
