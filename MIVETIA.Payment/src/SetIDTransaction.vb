''' <summary>
''' Asks the terminal to set its terminal ID and reports the outcome as a
''' SetTerminalIDTransactionResultData, a TransactionStatus subclass with no members of its own.
''' Start sends a parameterless SetTerminalIDAPDU. The terminal's Completion is answered with a
''' CompletionResponse, and SendSuccessful completes with Success once that reply is out. Error
''' answers reach OnError, which copies the code and message into the same object and completes.
''' </summary>
Public Class SetTerminalIDTransactionResultData
    Inherits TransactionStatus

    Public Sub New()

    End Sub
End Class

Public Class SetTerminalIDTransaction
    Inherits Transaction

    Private _objResultData As New SetTerminalIDTransactionResultData


    Public Sub New(ByVal AppProtocol As ApplicationProtocol)
        MyBase.New(TransactionType.SetTerminalIDTransaction, AppProtocol)
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()

        Dim SetTermID As New SetTerminalIDAPDU()
        _objAppProtocol.Send(SetTermID)

    End Sub


    Public Overrides Sub APDUReceived( _
        ByVal sender As Object, ByVal e As APDUReceivedEventArgs)

        MyBase.APDUReceived(sender, e)

        If Not (_boolToAbort) Then

            If (e.APDUBlock.APDUType = APDUType.Completion) Then
                'response back
                Dim Response As New APDUResponse(128, 0)
                Response.APDUType = APDUType.CompletionResponse

                _objAppProtocol.SendResponse(Response)

            End If

        End If
    End Sub

    Public Overrides Sub APDUResponseReceived( _
        ByVal sender As Object, ByVal e As APDUResponseReceivedEventArgs)

    End Sub


    Public Overrides Sub SendSuccessful( _
        ByVal sender As Object, ByVal e As AppSendSuccessfulEventArgs)

        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Set TerminalID successful"

            Complete(_objResultData)


        End If
    End Sub

    ''' <summary>
    ''' The status is copied, not passed on, so handlers always receive the
    ''' SetTerminalIDTransactionResultData type, even for errors.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal Status As TransactionStatus)
        MyBase.OnError(Status)
        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message

        Complete(_objResultData)
    End Sub
End Class
