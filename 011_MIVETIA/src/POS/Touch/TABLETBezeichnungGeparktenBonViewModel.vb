' Backs a tablet dialog for naming a parked receipt. The constructor opens an edit on the passed
' IGeparkterBon and creates the on-screen keyboard model. Abbrechen rolls the edit back with
' CancelEdit, while Fertig, reached from FertigCommand or the Enter key, commits it with EndEdit;
' both then close the dialog with Close(False).
Imports System.Windows.Input
Imports MIVETIA.Caching.Client

Namespace POS.Touch
Public Class TABLETBezeichnungGeparktenBonViewModel
    Inherits POSViewModelBase

    Private _objGeparkterBon As IGeparkterBon = Nothing
    Private _KeyboardViewModel As TabletKeyboardViewModel
    Private _AbbrechenCommand As Command = New Command(AddressOf Abbrechen)
    Private _FertigCommand As Command = New Command(AddressOf Fertig)
    Public Sub New(ByVal CurrentClient As Client.POSClientBase, ByVal GeparkterBon As IGeparkterBon)
        MyBase.New(CurrentClient)
        _objGeparkterBon = GeparkterBon
        ' This BeginEdit pairs with exactly one of CancelEdit in Abbrechen or EndEdit in Fertig. A
        ' null GeparkterBon fails right here.
        _objGeparkterBon.BeginEdit()
        Titel = "Bezeichnung für geparkten Bon"
        Me.KeyboardViewModel = New TabletKeyboardViewModel(Me.Client)
    End Sub

    Private Sub Abbrechen()
        _objGeparkterBon.CancelEdit()
        Me.Close(False)
    End Sub

    Private Sub Fertig()
        ' If EndEdit throws, its message is shown and the dialog stays open, so the user can
        ' correct the name or cancel.
        Try
            _objGeparkterBon.EndEdit()
            Me.Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Public Sub KeyDown_Delegate(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                ' Enter acts like the Fertig button, and every other key is left unhandled.
                Fertig()
        End Select
    End Sub

    Public Property KeyboardViewModel() As TabletKeyboardViewModel
        Get
            Return _KeyboardViewModel
        End Get
        Set(ByVal value As TabletKeyboardViewModel)
            _KeyboardViewModel = value
        End Set
    End Property

    Public Property AbbrechenCommand() As Command
        Get
            Return _AbbrechenCommand
        End Get
        Set(ByVal value As Command)
            _AbbrechenCommand = value
        End Set
    End Property

    Public Property FertigCommand() As Command
        Get
            Return _FertigCommand
        End Get
        Set(ByVal value As Command)
            _FertigCommand = value
        End Set
    End Property

End Class
End Namespace
