' View model behind the card-terminal screen that turns the OK and Cancel buttons into commands,
' each forwarding a button code to the client's ButtonBankomatTerminal method. OK first starts the
' terminal's timer when the terminal is not active yet. Cancel asks for confirmation only when the
' terminal reports AbbruchNachTimeout.
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class BankomatTerminalViewModel
    Inherits POSViewModelBase
    Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)

        MyBase.New(CurrentClient)

        OKButtonCommand = New Command(AddressOf OKButton)
        CancelButtonCommand = New Command(AddressOf CancelButton)

    End Sub

#Region "Commands"
    Private _OKButtonCommand As Command
    Public Property OKButtonCommand() As Command
        Get
            Return _OKButtonCommand
        End Get
        Set(ByVal value As Command)
            _OKButtonCommand = value
        End Set
    End Property
    Private _CancelButtonCommand As Command
    Public Property CancelButtonCommand() As Command
        Get
            Return _CancelButtonCommand
        End Get
        Set(ByVal value As Command)
            _CancelButtonCommand = value
        End Set
    End Property

#End Region

#Region "Functions"

    Private Sub OKButton()
        ' The timer is started before the OK code is forwarded, so the first OK press arms it.
        ' While Aktiv is True, later presses only forward the code.
        If Not Me.Client.BankomatTerminal.Aktiv Then Me.Client.BankomatTerminal.StartTimer()

        Me.Client.ButtonBankomatTerminal(BankomatTerminal.OKButton)
    End Sub

    Private Sub CancelButton()
        ' When AbbruchNachTimeout is set, the cancel code is sent only if the user answers Yes to
        ' the warning, and No drops the press. Otherwise the cancel is forwarded without a
        ' question.
        If Me.Client.BankomatTerminal.AbbruchNachTimeout Then
            If MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Achtung: Ein Abbruch eines laufenden Vorgangs soll nur in bestimmten Ausnahmefällen vorgenommen werden (z. B. wenn das Bankomat-Terminal nicht mehr reagiert)." & vbCrLf & "Vorgang wirklich abbrechen?") Then
                Me.Client.ButtonBankomatTerminal(BankomatTerminal.CancelButton)
            End If
        Else
            Me.Client.ButtonBankomatTerminal(BankomatTerminal.CancelButton)
        End If
    End Sub
#End Region

End Class
End Namespace
