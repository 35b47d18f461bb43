Namespace POS.Client

    ''' <summary>
    ''' Options (extras) for the current position: its option keys and how a chosen option changes
    ''' the position's text and price.
    ''' </summary>
    Public Class OptionenSteuerung
        Inherits ObjectBase

        Private ReadOnly _objPOSClient As POSClientBase
        Private ReadOnly _objOptionButtonViewer As OptionsButtonViewer
        Private _booVorzeichenMinus As Boolean

        Public Sub New(POSClient As POSClientBase)
            _objPOSClient = POSClient
            _objOptionButtonViewer = New OptionsButtonViewer(POSClient)
        End Sub

        Public ReadOnly Property OptionButtonViewer As OptionsButtonViewer
            Get
                Return _objOptionButtonViewer
            End Get
        End Property

        ''' <summary>
        ''' The position the options go to: the selected one, or the last one while on the input line.
        ''' </summary>
        Public ReadOnly Property AktuelleOptionsPosition As IPOSPosition
            Get
                Dim Position = _objPOSClient.AktuellePosition
                If Position Is Nothing OrElse Position.PlatzhalterNeu Then Position = _objPOSClient.Beleg?.Positionen.LastOrDefault(Function(p) Not p.PlatzhalterNeu)
                Return Position
            End Get
        End Property

        Public Property VorzeichenMinus As Boolean
            Get
                Return _booVorzeichenMinus
            End Get
            Set(value As Boolean)
                SetProperty(_booVorzeichenMinus, value)
            End Set
        End Property

        Public ReadOnly Property DisableOptionenBereich As Boolean
            Get
                Return Not _objPOSClient.AdminModus AndAlso (_objPOSClient.Abschluss OrElse AktuelleOptionsPosition Is Nothing)
            End Get
        End Property

        Public Sub OnCheckDisableOptionenBereich()
            OnPropertyChanged(NameOf(DisableOptionenBereich))
        End Sub

        ''' <summary>
        ''' Adds the option to the position (with or without its price, as the till is set).
        ''' </summary>
        Public Sub SetSelectedOption(Text As String, Preis As Decimal)
            Dim Position = TryCast(AktuelleOptionsPosition, POSPosition)
            If Position Is Nothing OrElse Position.NurText Then Exit Sub
            If _objPOSClient.EinstellungenKassa.Optionen IsNot Nothing AndAlso _objPOSClient.EinstellungenKassa.Optionen.OhnePreisUebernehmen Then Preis = 0D
            Position.SetOption(VorzeichenMinus, Text, Preis)
            VorzeichenMinus = False
            _objPOSClient.OnPositionChanged(Position)
        End Sub

    End Class

End Namespace
