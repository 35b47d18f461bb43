' Backs a tablet dialog, with an on-screen keyboard, for entering the text of the client's current
' position. The constructor saves the current text and opens an edit on the position, unless
' PositionsEdit says the caller already holds one. TABLETPositionEditViewModel is one such caller
' and passes True. Fertig validates and commits its own edit, and may finish a new text-only
' position. Abbrechen undoes the change, either through CancelEdit or by writing the saved text
' back. The TextMehrzeilig setting controls the box height, the wrapping and what Enter does.
Imports System.Windows
Imports System.Windows.Input
Imports MIVETIA.Caching.Client

Namespace POS.Touch
Public Class TABLETEingabeTextViewModel
    Inherits POSViewModelBase

    ''' <summary>
    ''' True when the caller already holds an edit on AktuellePosition; the dialog then never
    ''' begins, ends or cancels one itself.
    ''' </summary>
    Private _booPositionsEdit As Boolean = False
    ''' <summary>
    ''' Text as it was when the dialog opened. It is only used to restore the text on cancel when
    ''' this dialog holds no edit of its own.
    ''' </summary>
    Private _strTempText As String = String.Empty
    Private _KeyboardViewModel As TabletKeyboardViewModel
    Private _AbbrechenCommand As Command = New Command(AddressOf Abbrechen)
    Private _FertigCommand As Command = New Command(AddressOf Fertig)
    Private _intMaxLength As Integer = 0

    Public Sub New(ByVal CurrentClient As Client.POSClientBase, ByVal PositionsEdit As Boolean)
        MyBase.New(CurrentClient)
        Titel = "Text/Bezeichnung"
        _booPositionsEdit = PositionsEdit
        _strTempText = Me.Client.AktuellePosition.Text
        If _booPositionsEdit = False Then
            Me.Client.AktuellePosition.BeginEdit()
        End If
        Me.KeyboardViewModel = New TabletKeyboardViewModel(Me.Client)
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

    Public ReadOnly Property TextboxHeight() As Decimal
        Get
            ' Multiline text gets a 115.38-unit box, and single-line text a 30-unit box.
            If Me.Client.EinstellungenKassa.TextMehrzeilig Then
                Return 115.38D
            Else
                Return 30
            End If
        End Get
    End Property

    Public ReadOnly Property TextWrap() As TextWrapping
        Get
            If Me.Client.EinstellungenKassa.TextMehrzeilig Then
                Return TextWrapping.Wrap
            Else
                Return TextWrapping.NoWrap
            End If
        End Get
    End Property

    Public ReadOnly Property MaxLength() As Integer
        Get
            Return _intMaxLength
        End Get
    End Property


    Public Sub KeyDown_Delegate(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                If Me.Client.EinstellungenKassa.TextMehrzeilig Then 'Bei mehrzeiligem Text Enter eingeben, ansonsten Fertig
                    e.Handled = True
                Else
                    Fertig()
                End If
        End Select
    End Sub

    Private Sub Fertig()
        Try
            If _booPositionsEdit = False Then
                ' Validation runs before EndEdit, so invalid text throws into the catch. The edit
                ' then stays open and the dialog shows the message.
                Me.Client.AktuellePosition.ValidateObject()
                If Me.Client.AktuellePosition.EditInProgress Then
                    Me.Client.AktuellePosition.EndEdit()
                End If
                Me.Client.OnPositionChanged(Me.Client.AktuellePosition)
                ' A new placeholder that holds only text needs no further input, so it is
                ' completed right away.
                If Me.Client.AktuellePosition.PlatzhalterNeu AndAlso Me.Client.AktuellePosition.NurText Then
                    Me.Client.PositionAbschliessen()
                End If
            End If
            Me.Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Private Sub Abbrechen()
        Try
            If _booPositionsEdit = False Then
                ' CancelEdit undoes the edit that the constructor began.
                Me.Client.AktuellePosition.CancelEdit()
            Else
                ' With an outer edit in progress, only the text is put back, and the outer screen
                ' decides whether to commit.
                Me.Client.AktuellePosition.Text = _strTempText
            End If
            Me.Close(True)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

End Class
End Namespace
