' Implements the deposit/withdrawal dialog on top of the client's BarEinlageEntnahme object. Save
' and save-and-print validate that object, await the client's save call and close only on a True
' result, while cancel tells the client to abort and closes at once.
Namespace POS.Touch
Public Class BareinlageBarentnahmeViewModel
  Inherits BareinlageBarentnahmeBaseViewModel
    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.POSClientBase)
        MyBase.New(CurrentClient)
        ' The keyboard view model shares this dialog's client.
        KeyboardViewModel = New KeyboardDialogViewModel(Me.Client)
        Titel = "Einlage/Entnahme"
    End Sub

    Public Overrides Sub Abbrechen()
        Me.Client.BarEinlageEntnahme.BarEinlageEntnahmeAbbrechen()
        Me.Close(True)
    End Sub

    Private _KeyboardViewModel As KeyboardDialogViewModel
    Public Property KeyboardViewModel() As KeyboardDialogViewModel
        Get
            Return _KeyboardViewModel
        End Get
        Set(value As KeyboardDialogViewModel)
            _KeyboardViewModel = value
        End Set
    End Property


    Public Overrides Async Sub Speichern()
        Try
            ' Validation runs first, so a failing check skips the save. An exception from either
            ' call is shown as an error message and the dialog stays open; a False result also
            ' leaves it open, with no message.
            Me.Client.BarEinlageEntnahme.ValidateObject()
            If Await Me.Client.BarEinlageEntnahme.BarEinlageEntnahmeSpeichern() Then
                Me.Close(False)
            End If
        Catch ex As Exception
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Public Overrides Async Sub SpeichernDrucken()
        Try
            Me.Client.BarEinlageEntnahme.ValidateObject()
            If Await Me.Client.BarEinlageEntnahme.BarEinlageEntnahmeSpeichernDrucken() Then
                Me.Close(False)
            End If
        Catch ex As Exception
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

End Class
End Namespace
