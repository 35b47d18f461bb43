''' <summary>
''' Runs a terminal self-test over the shared ApplicationProtocol and reports the outcome through
''' the base TransactionCompleted event. Start lets the base raise InProgress, then sends a
''' SelfTestAPDU. APDUReceived answers each terminal APDU after the base has done its status
''' reporting. The result is decided in SendSuccessful, once the reply to Completion or to an abort
''' has gone out. An error answer reaches OnError, which completes with the terminal's code and
''' message instead.
''' </summary>
Public Class SelfTestTransaction
    Inherits Transaction

    ''' <summary>
    ''' A single result object is filled and handed to Complete on the success, abort and error
    ''' paths alike.
    ''' </summary>
    Private _objResultData As New SelfTestTransactionResultData

    Public Sub New(ByVal AppProtocol As ApplicationProtocol)
        MyBase.New(TransactionType.SelfTestTransaction, AppProtocol)
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()

        Dim SelfTestAPDU As New SelfTestAPDU
        _objAppProtocol.Send(SelfTestAPDU)
    End Sub

    Public Overrides Sub APDUReceived(ByVal sender As Object, ByVal e As APDUReceivedEventArgs)

        MyBase.APDUReceived(sender, e)

        If Not (_boolToAbort) Then

            If (e.APDUBlock.APDUType = APDUType.Completion) Then
                'response back
                Dim Response As New APDUResponse(128, 0)
                ' Marking the reply as CompletionResponse is what SendSuccessful keys on; without
                ' it the transaction would never report success.
                Response.APDUType = APDUType.CompletionResponse
                _objAppProtocol.SendResponse(Response)

            ElseIf e.APDUBlock.APDUType = APDUType.StatusInformation Then

                Dim Response As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(Response)

            ElseIf e.APDUBlock.APDUType = APDUType.PTAbortAPDU Then

                'response back
                Dim Response As New APDUResponse(128, 0)
                ' Echoing PTAbortAPDU as the reply type lets SendSuccessful report Abort once the
                ' reply is sent.
                Response.APDUType = APDUType.PTAbortAPDU
                _objAppProtocol.SendResponse(Response)

            ElseIf e.APDUBlock.APDUType = APDUType.PrintTextBlock Then

                Dim Response As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(Response)
            End If
        End If
    End Sub

    Public Overrides Sub APDUResponseReceived( _
        ByVal sender As Object, ByVal e As APDUResponseReceivedEventArgs)
    End Sub

    Public Overrides Sub SendSuccessful(ByVal sender As Object, ByVal e As AppSendSuccessfulEventArgs)

        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Diagnosis successful"

            Complete(_objResultData)

        ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Diagnose abgebrochen."

            Complete(_objResultData)
        End If
    End Sub

    Protected Overrides Sub OnError(ByVal Status As TransactionStatus)
        MyBase.OnError(Status)
        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message

        Complete(_objResultData)
    End Sub

End Class
