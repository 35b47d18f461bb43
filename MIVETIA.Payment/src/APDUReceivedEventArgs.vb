''' <summary>
''' Event argument that carries one APDU, stored by the constructor through the property setter; the
''' property can later replace it.
''' </summary>
Public Class APDUReceivedEventArgs
    Inherits EventArgs

    Private _objAPDUBlock As APDU

    Public Property APDUBlock As APDU
        Get
            Return _objAPDUBlock
        End Get
        Set(value As APDU)
            _objAPDUBlock = value
        End Set
    End Property

    Public Sub New(APDUBlock As APDU)
        Me.APDUBlock = APDUBlock
    End Sub

End Class
