''' <summary>
''' Sets the terminal's date and time. Start sends a SetDateAPDU built from the password and
''' DateTimeVal given to the constructor. APDUReceived answers the terminal's Completion with a
''' CompletionResponse, and SendSuccessful raises a Success completion once that reply has been
''' sent. There is no OnError override, so terminal error answers go to the empty base method.
''' </summary>
Public Class SetDateTransaction
    Inherits Transaction

    Private _strPassword As String
    Private _objDateTimeVal As DateTime

    Public ReadOnly Property Password() As String
        Get
            Return _strPassword
        End Get
    End Property

    Public ReadOnly Property DateTimeVal() As DateTime
        Get
            Return _objDateTimeVal
        End Get
    End Property

    Public Sub New(ByVal AppProtocol As ApplicationProtocol, ByVal Password As String, ByVal DateTimeVal As DateTime)
        MyBase.New(TransactionType.SetDate, AppProtocol)

        _strPassword = Password
        _objDateTimeVal = DateTimeVal
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()

        Dim SetDateAPDU As New SetDateAPDU(Me.Password, Me.DateTimeVal)
        _objAppProtocol.Send(SetDateAPDU)

    End Sub

    Public Overrides Sub APDUReceived(ByVal sender As Object, ByVal e As APDUReceivedEventArgs)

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

    Public Overrides Sub SendSuccessful(ByVal sender As Object, ByVal e As AppSendSuccessfulEventArgs)
        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            ' A fresh status object is built at completion, because this class keeps no result
            ' field of its own.
            Complete(New TransactionStatus With {.CodeNumber = TransactionStatusCode.Success, .Message = "Set date successful"})
        End If
    End Sub

End Class
