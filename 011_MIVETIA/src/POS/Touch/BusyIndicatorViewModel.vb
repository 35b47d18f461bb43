' Busy indicator model holding only the client given to its base.
Namespace POS.Touch
Public Class BusyIndicatorViewModel
    Inherits POSViewModelBase

    Public Sub New(CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)
    End Sub

End Class
End Namespace
