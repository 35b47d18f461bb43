''' <summary>
''' Resets the terminal. Only the completion message is answered, and the result carries only
''' the status.
''' </summary>
Public Class ResetTransaction
    Inherits Transaction

    ''' <summary>
    ''' Takes no request data besides the protocol the reset is sent over.
    ''' </summary>
    Public Sub New(ByVal AppProtocol As ApplicationProtocol)
        MyBase.New(TransactionType.Reset, AppProtocol)
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()

        Dim objData As New ResetAPDU
        _objAppProtocol.Send(objData)
    End Sub

    Public Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)

        If (Not _boolToAbort) Then
            ' Other blocks get no answer from this class.
            If (e.APDUBlock.APDUType = APDUType.Completion) Then
                Dim objResponse As New APDUResponse(128, 0)
                objResponse.APDUType = APDUType.CompletionResponse
                _objAppProtocol.SendResponse(objResponse)
            End If
        End If
    End Sub

    Public Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)

    End Sub

    Public Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            ' Completes with a fresh status object built here, since this class keeps no result
            ' field.
            Complete(New TransactionStatus With {.CodeNumber = TransactionStatusCode.Success, .Message = "Reset successful"})
        End If
    End Sub

End Class
