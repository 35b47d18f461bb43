' View model for entering a cancellation reason on the tablet. It wraps a receipt client and
' supplies an on-screen keyboard built from that client's POSClient. On completion it cancels the
' receipt. The client is stored before the keyboard is created because the keyboard reads
' Client.POSClient.
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client

Namespace POS.Touch
Public Class TABLETBonStornoNotizViewModel
    Inherits ViewModelBase


    Public Property FertigCommand As Command = New Command(AddressOf Fertig)

    Private _KeyboardViewModel As TabletKeyboardViewModel
    Public Property KeyboardViewModel() As TabletKeyboardViewModel
        Get
            Return _KeyboardViewModel
        End Get
        Set(value As TabletKeyboardViewModel)
            _KeyboardViewModel = value
        End Set
    End Property

    Private _objClient As POSBelegInfoClient = Nothing
    Public ReadOnly Property Client() As POSBelegInfoClient
        Get
            Return _objClient
        End Get
    End Property
    Public Sub New(CurrentClient As POSBelegInfoClient)
        MyBase.New()
        _objClient = CurrentClient
        Titel = "STORNO-Grund"
        KeyboardViewModel = New TabletKeyboardViewModel(Client.POSClient)
    End Sub

    Private Async Sub Fertig()
        If Client.StornoNotiz Is String.Empty Then
            If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Sie haben keinen Storno-Grund eingegeben. Möchten Sie dennoch fortfahren?") = False Then
                Exit Sub
            End If
        Else
            ' A note shorter than five characters only triggers a warning. The user may still
            ' proceed, and answering No aborts without cancelling.
            If Client.StornoNotiz.Length < 5 Then
                If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Der Storno-Grund sollte mind. fünf Zeichen lang sein. Möchten Sie dennoch fortfahren?") = False Then
                    Exit Sub
                End If
            End If
        End If
        ' Close runs only after BelegStornieren completes. If it throws, the exception is shown
        ' and the dialog stays open.
        Try
            Await Client.BelegStornieren

            Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowException(ex)
        End Try
    End Sub
End Class
End Namespace
