' Wraps one ProduktPropertiesInfo, given at construction, for a product info view: it exposes the
' object read-only, builds a display text from its title, short text and net and gross sales
' prices, and offers a close command that runs this view model's Close.
Namespace ViewModel.Document
Public Class ProduktInfoViewModel
    Inherits ViewModelBase

    Private _ProduktInfo As ProduktPropertiesInfo
    Public ReadOnly Property ProduktInfo As ProduktPropertiesInfo
    Get
        Return _ProduktInfo
    End Get
    End Property

    Public Sub New(ProduktInfo As ProduktPropertiesInfo)
        _ProduktInfo = ProduktInfo
    End Sub

    ''' <summary>
    ''' The product as text: title, short text and sales prices, one a line.
    ''' </summary>
    Public ReadOnly Property ProduktCollection As String
        Get
            ' Rebuilt on every read, so later changes to the product show up; N2 gives two
            ' decimals in the current culture, e.g. 12.5 gives "VK netto: 12.50".
            Return String.Join(Environment.NewLine, _ProduktInfo.Title, _ProduktInfo.Kurztext,
                               String.Format("VK netto: {0:N2}", _ProduktInfo.VKNetto), String.Format("VK brutto: {0:N2}", _ProduktInfo.VKBrutto))
        End Get
    End Property

    Public Property CloseCommand As Command = New Command(AddressOf Me.Close)

End Class
End Namespace
