' Dialog that collects a reason for cancelling a receipt and then cancels it through the
' POSBelegInfoClient it is given. The reason is read from the client's StornoNotiz. Both OKCommand
' and the embedded keyboard's confirm lead to OKBestaetigen, which warns about a missing or short
' reason before it calls BelegStornieren and closes.
Imports MIVETIA.Caching.Client
Namespace POS.Touch
Public Class BonStornoNotizViewModel
    Inherits ViewModelBase

    Public Sub New(CurrentClient As MIVETIA.POS.Client.POSBelegInfoClient)
        MyBase.New()
        _objClient = CurrentClient
        Me.Titel = "STORNO-Grund"
        Me.KeyboardBereich = New POS.Touch.KeyboardDialogViewModel(CurrentClient.POSClient)
        ' The keyboard's confirm is the dialog's OK.
        AddHandler Me.KeyboardBereich.EingabeTextUebernehmen, Sub() OKBestaetigen()
    End Sub


    Public Property OKCommand As New Command(AddressOf OKBestaetigen)
    Public Property KeyboardBereich As POS.Touch.KeyboardDialogViewModel
    Private _objClient As POS.Client.POSBelegInfoClient = Nothing

    Public ReadOnly Property Client As POS.Client.POSBelegInfoClient
        Get
            Return _objClient
        End Get
    End Property
    ''' <summary>
    ''' OKCommand and the keyboard's confirm both run this. Declining either warning returns without
    ''' cancelling, so the dialog stays open for further input.
    ''' </summary>
    Private Async Sub OKBestaetigen()
        Dim objViewModel As BonStornoNotizViewModel = Me

        Dim booFortfahren As Boolean

        If objViewModel.Client.StornoNotiz Is String.Empty Then

            booFortfahren = CacheContainer.UIFunctions.ShowMessageBoxYesNo("Sie haben keinen Storno-Grund eingegeben. Möchten Sie dennoch fortfahren?")
            If booFortfahren = False Then
                Exit Sub
            End If

        ElseIf objViewModel.Client.StornoNotiz.Length < 5 Then

            ' A reason of one to four characters, e.g. "abc" (length 3), triggers this prompt.
            ' Five or more characters go straight to cancellation.
            booFortfahren = CacheContainer.UIFunctions.ShowMessageBoxYesNo("Der Storno-Grund sollte mind. fünf Zeichen lang sein. Möchten Sie dennoch fortfahren?")
            If booFortfahren = False Then
                Exit Sub
            End If

        End If

        ' The dialog closes only after BelegStornieren completes. If it throws, the exception is
        ' shown and the dialog stays open.
        Try
            Await objViewModel.Client.BelegStornieren()
            objViewModel.Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowException(ex)
        End Try


    End Sub

End Class
End Namespace
