' Lets the user move a parked receipt: a receipt or table is picked in a paged table viewer,
' optionally relabelled with an on-screen keyboard, and the move is then committed or reverted
' through Client.ParkFunktion. The current pick is held in ParkFunktion.UmparkenSelectedBon, which
' both the selection handler and the keyboard dialog use. Back and save close the dialog with
' different results.
Imports System

Namespace POS.Touch
Public Class UmparkenViewModel
    Inherits POSViewModelBase

    Public Sub New(CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)

        Me.ZurueckCommand = New Command(AddressOf ZurueckDelegate)
        Me.SpeichernCommand = New Command(AddressOf SpeichernDelegate)
        Me.BonAuswahlCommand = New Command(Of Object)(AddressOf GeparkterBonGewaehlt)
        Me.TastaturCommand = New Command(AddressOf Tastatur)
        Me.TischeViewerPreviousPageCommand = New Command(AddressOf PreviousPage)
        Me.TischeViewerNextPageCommand = New Command(AddressOf NextPage)
        Me.InfoCommand = New Command(AddressOf InfoDelegate)
        Me.Titel = "Umparken"

    End Sub

    Public Property ZurueckCommand As Command
    Public Property SpeichernCommand As Command
    Public Property BonAuswahlCommand As Command(Of Object)
    Public Property TastaturCommand As Command
    Public Property TischeViewerPreviousPageCommand As Command
    Public Property TischeViewerNextPageCommand As Command
    Public Property InfoCommand As Command

    ''' <summary>
    ''' The move is reverted before closing, and the dialog closes with True, unlike the successful
    ''' save path.
    ''' </summary>
    Private Sub ZurueckDelegate()
        Me.Client.ParkFunktion.UmparkenZurueck()
        MyBase.Close(True)
    End Sub

    ''' <summary>
    ''' erfolgreich starts as False; the dialog closes only when UmparkenFertigstellen sets it to
    ''' True, otherwise it stays open for correction.
    ''' </summary>
    Private Sub SpeichernDelegate()
        Dim erfolgreich As Boolean
        Me.Client.ParkFunktion.UmparkenFertigstellen(erfolgreich)
        If erfolgreich Then
            MyBase.Close(False)
        End If
    End Sub

    ''' <summary>
    ''' A table resolves to the receipt parked on it, and a parked receipt is taken directly; any
    ''' other type leaves the selection unchanged. value must not be Nothing because GetType is
    ''' called on it.
    ''' </summary>
    Private Sub GeparkterBonGewaehlt(value As Object)
        If GetType(ITisch).IsAssignableFrom(value.GetType()) Then
            Dim Tisch As ITisch = CType(value, ITisch)
            Me.Client.ParkFunktion.UmparkenSelectedBon = Tisch.GeparkterBon
        ElseIf GetType(IGeparkterBon).IsAssignableFrom(value.GetType()) Then
            Dim geparkterBon As IGeparkterBon = CType(value, IGeparkterBon)
            Me.Client.ParkFunktion.UmparkenSelectedBon = geparkterBon
        End If
    End Sub

    Private Sub NextPage()
        Me.Client.ParkFunktion.UmparkenTischeViewer.NextPage()
    End Sub
    Private Sub PreviousPage()
        Me.Client.ParkFunktion.UmparkenTischeViewer.PreviousPage()
    End Sub


    ''' <summary>
    ''' Async Sub: the command returns at once while the dialog listing parked positions is shown.
    ''' </summary>
    Private Async Sub InfoDelegate()
        Await DialogWindow.ShowDialogWindow(New GeparktePositionenViewModel(Me.Client, True) With {.Titel = "Geparkte Positionen"}, New GeparktePositionenView)
    End Sub

    ''' <summary>
    ''' Reads UmparkenSelectedBon.Text immediately, so a receipt must be selected first. Input is
    ''' limited to Client.String_Max_Length characters.
    ''' </summary>
    Private Async Sub Tastatur()
        Dim bezeichnungDialog As New KeyboardDialogViewModel("Bezeichnung:", Client.ParkFunktion.UmparkenSelectedBon.Text,
                                       Client.String_Max_Length, Client)
        bezeichnungDialog.Titel = "Bezeichnung für geparkte Positionen / Bon:"
        ' The label is written back only when the keyboard dialog raises EingabeTextUebernehmen,
        ' so closing it otherwise keeps the old text.
        AddHandler bezeichnungDialog.EingabeTextUebernehmen, Sub(sender, e)
                                                                 Client.ParkFunktion.UmparkenSelectedBon.Text = bezeichnungDialog.EingabeText
                                                             End Sub

        Await KeyboardWindow.ShowKeyboardWindow(bezeichnungDialog)
    End Sub

End Class
End Namespace
