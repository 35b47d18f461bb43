' Backs the park options menu on the tablet checkout with two commands. One deletes the parked
' positions after a yes/no question and starts over. The other hands re-parking to the client's
' park function.
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client
Namespace POS.Touch
Public Class TABLETAbrechnenMenueOptionenViewModel
    Inherits POSViewModelBase

#Region "Konstruktor"
    Public Sub New(CurrentClient As POSClientBase)
        MyBase.New(CurrentClient)


        AuswahlLoeschenCommand = New Command(AddressOf AuswahlLoeschen)
        UmparkenCommand = New Command(AddressOf Umparken)

    End Sub


#End Region

#Region "Properties"
    Private _AuswahlLoeschenCommand As Command
    Public Property AuswahlLoeschenCommand As Command
        Get
            Return _AuswahlLoeschenCommand
        End Get
        Set(value As Command)
            _AuswahlLoeschenCommand = value
        End Set
    End Property

    Private _UmparkenCommand As Command
    Public Property UmparkenCommand As Command
        Get
            Return _UmparkenCommand
        End Get
        Set(value As Command)
            _UmparkenCommand = value
        End Set
    End Property

#End Region


#Region "Methoden"

    ''' <summary>
    ''' Nothing happens unless the user answers Yes. Then the parked positions are deleted first,
    ''' the view returns to the entry screen, and a new cash sale is started on the same client.
    ''' </summary>
    Private Sub AuswahlLoeschen()
        If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Wollen Sie diese geparkten Positionen löschen?") Then
            Me.Client.GeparktePositionenLoeschen()
            TABLETMainViewModel.Current.ZurueckZuEinstieg()
            Me.Client.NeuerBarverkauf()
        End If
    End Sub

    Private Sub Umparken()
        Me.Client.ParkFunktion.Umparken()

    End Sub

#End Region
End Class
End Namespace
