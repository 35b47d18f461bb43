' Abstract base for the cash deposit/withdrawal dialog. It creates three commands bound to the
' abstract save, save-and-print and cancel methods, so a derived class only supplies those methods
' and the view binds to the commands.
Namespace POS.Touch
Public MustInherit Class BareinlageBarentnahmeBaseViewModel
    Inherits POSViewModelBase

    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.POSClientBase)
        MyBase.New(CurrentClient)
        ' AddressOf on a MustOverride method dispatches to the derived override, so each command
        ' runs the subclass's implementation.
        SpeichernCommand = New Command(AddressOf Speichern)
        SpeichernDruckenCommand = New Command(AddressOf SpeichernDrucken)
        AbbrechenCommand = New Command(AddressOf Abbrechen)
    End Sub

    Public MustOverride Sub Speichern()
    Public MustOverride Sub SpeichernDrucken()
    Public MustOverride Sub Abbrechen()

    Private _SpeichernCommand As Command
    Public Property SpeichernCommand() As Command
        Get
            Return _SpeichernCommand
        End Get
        Set(ByVal value As Command)
            _SpeichernCommand = value
        End Set
    End Property

    Private _SpeichernDruckenCommand As Command
    Public Property SpeichernDruckenCommand() As Command
        Get
            Return _SpeichernDruckenCommand
        End Get
        Set(ByVal value As Command)
            _SpeichernDruckenCommand = value
        End Set
    End Property

    Private _AbbrechenCommand As Command
    Public Property AbbrechenCommand() As Command
        Get
            Return _AbbrechenCommand
        End Get
        Set(ByVal value As Command)
            _AbbrechenCommand = value
        End Set
    End Property

End Class
End Namespace
