' Numeric keypad models. An abstract base holds the title, the input text (starting at "0"), a
' length limit with its negated counterpart, and four function commands that all route into
' FunktionAusfuehren. The embedded variant passes no title, text or limit and hides the input
' line. The dialog variant has no client, shows the input line and dispatches the function
' commands itself: confirming by button or Enter raises EingabeTextUebernehmen and then closes,
' while cancel or Escape only close.
Namespace POS.Touch
Public Class NumericKeyPadViewModel
    Inherits NumericKeyPadViewModelBase

    Public Sub New(CurrentClient As Client.POSClientBase, WhiteBackground As Boolean, Optional MinusMoeglich As Boolean = True)
        ' Nothing for the Integer MaxLength becomes 0, so MaxLength and NumericMaxMinimumValue are
        ' both 0, and the text stays "0".
        MyBase.New(CurrentClient, Nothing, Nothing, Nothing, WhiteBackground, MinusMoeglich)
    End Sub

    Public Overrides ReadOnly Property EingabeZeileVisibility As Windows.Visibility
        Get
            Return Windows.Visibility.Collapsed
        End Get
    End Property

End Class

Public MustInherit Class NumericKeyPadViewModelBase
    Inherits POSViewModelBase

    ''' <summary>
    ''' VB runs this initializer after MyBase.New in the constructor, so Me.Client is read only once
    ''' the base constructor has run.
    ''' </summary>
    Public Property NumericKeyCommand As New KeyboardCommand(Me.Client, Nothing)
    Public Property EingabeBestaetigenCommand As FunktionsCommand
    Public Property EingabeAbbrechenCommand As FunktionsCommand
    Public Property ZeichenLoeschenCommand As FunktionsCommand
    Public Property EingabeLoeschenCommand As FunktionsCommand

    Public ReadOnly Property EingabeTitel As String
        Get
            Return _strEingabeTitel
        End Get
    End Property

    Public ReadOnly Property WhiteBackground As Boolean
        Get
            Return _booWhiteBackground
        End Get
    End Property

    Public Sub New(CurrentClient As Client.POSClientBase, EingabeTitel As String, EingabeText As String, MaxLength As Integer, WhiteBackground As Boolean, MinusMoeglich As Boolean)
        MyBase.New(CurrentClient)

        Me.Titel = "Eingabe"


        ' A Nothing title or text leaves the field default: Nothing for the title, "0" for the
        ' text.
        If EingabeTitel IsNot Nothing Then
            _strEingabeTitel = EingabeTitel
        End If

        If EingabeText IsNot Nothing Then
            _strEingabeText = EingabeText
        End If

        _intMaxLength = MaxLength
        ' Negates the limit: MaxLength 999 gives -999.
        _intNumericMaxMinimumValue = MaxLength * -1
        _booWhiteBackground = WhiteBackground
        _booMinusMoeglich = MinusMoeglich

        ' Each command carries a FunktionsButton with the Eingabe group and its own FunktionsType;
        ' all four share one handler, so an override tells them apart only by Type.
        Me.EingabeBestaetigenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeBestaetigen, "EINGABE", "Bestätigen"), AddressOf Me.FunktionAusfuehren(Of IFunktionsButton))
        Me.EingabeAbbrechenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeAbbrechen, "EINGABE", "Abbrechen"), AddressOf Me.FunktionAusfuehren(Of IFunktionsButton))
        Me.EingabeLoeschenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeLoeschen, "Eingabe", "Löschen"), AddressOf Me.FunktionAusfuehren(Of IFunktionsButton))
        Me.ZeichenLoeschenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing, "Backspace.png"), AddressOf Me.FunktionAusfuehren(Of IFunktionsButton))
    End Sub


    Private _strEingabeTitel As String
    Private _booWhiteBackground As Boolean = False

    Private _strEingabeText As String = "0"

    Private _intMaxLength As Integer = 0
    Private _intNumericMaxMinimumValue As Integer = 0
    Private _booMinusMoeglich As Boolean = True

    Public Property EingabeText As String
        Get
            Return _strEingabeText
        End Get
        Set(value As String)
            _strEingabeText = value
            OnPropertyChanged("EingabeText")
        End Set
    End Property

    Public ReadOnly Property MaxLength As Integer
        Get
            Return _intMaxLength
        End Get
    End Property

    Public ReadOnly Property NumericMaxMinimumValue As Integer
        Get
            Return _intNumericMaxMinimumValue
        End Get
    End Property

    Public ReadOnly Property MinusMoeglich As Boolean
        Get
            Return _booMinusMoeglich
        End Get
    End Property

    Public MustOverride ReadOnly Property EingabeZeileVisibility As Windows.Visibility

End Class

Public Class NumericKeyPadDialogViewModel
    Inherits NumericKeyPadViewModelBase

    Public Sub New(EingabeTitel As String, EingabeText As String, MaxLength As Integer, WhiteBackground As Boolean, Optional MinusMoeglich As Boolean = True)
        MyBase.New(Nothing, EingabeTitel, EingabeText, MaxLength, WhiteBackground, MinusMoeglich)
    End Sub

    ''' <summary>
    ''' Erlaubt die Eingabe von Minus
    ''' </summary>
    ''' <param name="EingabeTitel"></param>
    ''' <param name="EingabeText"></param>
    ''' <param name="MaxLength"></param>
    ''' <param name="MinusMoeglich"></param>
    Public Sub New(EingabeTitel As String, EingabeText As String, MaxLength As Integer, Optional MinusMoeglich As Boolean = True)
        ' Same as the other constructor, with WhiteBackground fixed to False.
        MyBase.New(Nothing, EingabeTitel, EingabeText, MaxLength, False, MinusMoeglich)
    End Sub

    Public Overrides ReadOnly Property EingabeZeileVisibility As Windows.Visibility
        Get
            Return Windows.Visibility.Visible
        End Get
    End Property

    Public Sub KeyDown_Delegate(sender As Object, e As Windows.Input.KeyEventArgs)

        Select Case e.Key
            Case Windows.Input.Key.Escape
                ' Escape closes without raising EingabeTextUebernehmen, so subscribers never
                ' receive a cancelled input.
                Me.Close(False)

            Case Windows.Input.Key.Enter
                ' The event is raised before Close is called, so handlers read EingabeText first.
                RaiseEvent EingabeTextUebernehmen(Me, New System.EventArgs)
                Me.Close(False)
        End Select

    End Sub

    Protected Overrides Sub FunktionAusfuehren(Of T As {IFunktionsButton})(Funktion As T)

        ' Dispatches on Type: confirm raises the event then closes, cancel only closes, and clear
        ' resets the text to "0" through the property so OnPropertyChanged is called; any other
        ' type, such as ZeichenLoeschen, changes nothing here.
        If Funktion.Type = FunktionsType.EingabeBestaetigen Then
            RaiseEvent EingabeTextUebernehmen(Me, New System.EventArgs)
            Me.Close(False)
        ElseIf Funktion.Type = FunktionsType.EingabeAbbrechen Then
            Me.Close(False)
        ElseIf Funktion.Type = FunktionsType.EingabeLoeschen Then
            Me.EingabeText = "0"
        End If
    End Sub

    Public Event EingabeTextUebernehmen(ByVal sender As Object, ByVal e As EventArgs)

End Class
End Namespace
