''' <summary>
''' Event argument holding one block typed as the IAPDU interface, so any implementation of it can
''' be stored, read back or replaced.
''' </summary>
Public Class AppSendSuccessfulEventArgs

    Inherits EventArgs

    Private _objAPDUBlock As IAPDU

    Public Property APDUBlock As IAPDU
        Get
            Return _objAPDUBlock
        End Get
        Set(value As IAPDU)
            _objAPDUBlock = value
        End Set
    End Property

    Public Sub New(APDUBlock As IAPDU)
        Me.APDUBlock = APDUBlock
    End Sub

End Class
