Namespace ViewModel.Document
Public Class ProduktInfoViewModel
    Inherits ViewModelBase

    Private _ProduktInfo As ProduktPropertiesInfo
    Public ReadOnly Property ProduktInfo As ProduktPropertiesInfo
    Get
        Return _ProduktInfo
    End Get
    End Property

    ''' <summary>
    ''' Keeps the reference without a null check; the read-only property exposes exactly this
    ''' object.
    ''' </summary>
    Public Sub New(ProduktInfo As ProduktPropertiesInfo)
        _ProduktInfo = ProduktInfo
    End Sub

    Public Property CloseCommand As Command = New Command(AddressOf Me.Close)

End Class
End Namespace
