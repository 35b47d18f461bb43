''' <summary>
''' Base for one terminal exchange over an ApplicationProtocol; it turns protocol events into
''' TransactionStatusChanged and TransactionCompleted. The constructor subscribes to the protocol's
''' APDU, response and send-success events. APDUs and send-success go straight to Overridable
''' methods, while responses pass through ResponseReceived, which diverts error answers to OnError.
''' Subclasses call MyBase.Start first so InProgress is raised before their request goes out, and
''' MyBase.APDUReceived first so status reporting comes before their own handling. A subclass ends
''' the exchange by calling Complete.
''' </summary>
Public Class Transaction

    Public Event TransactionCompleted As EventHandler(Of TransactionCompletedEventArgs)
    Public Event TransactionStatusChanged As EventHandler(Of TransactionStatusChangedEventArgs)

    ''' <summary>
    ''' Set by Abort; while it is True, the base and the shown subclasses ignore every incoming
    ''' APDU, sending no reply.
    ''' </summary>
    Protected _boolToAbort As Boolean = False

    Private _enumTransactionType As TransactionType

    Protected _objAppProtocol As ApplicationProtocol

    Public ReadOnly Property TransactionType() As TransactionType
        Get
            Return _enumTransactionType
        End Get
    End Property

    Public Sub New(ByVal TransactionType As TransactionType, ByVal AppProtocol As ApplicationProtocol)
        _objAppProtocol = AppProtocol
        _enumTransactionType = TransactionType

        ' AddressOf Me.APDUReceived binds to the overriding method, so subclasses get protocol
        ' events without subscribing themselves.
        AddHandler AppProtocol.APDUReceived, AddressOf Me.APDUReceived
        AddHandler AppProtocol.APDUResponseReceived, AddressOf Me.ResponseReceived
        AddHandler AppProtocol.AppSendSuccessful, AddressOf Me.SendSuccessful
    End Sub

    ''' <summary>
    ''' While subscribed, the protocol holds references to this instance and passes it every APDU.
    ''' Without this call, a finished transaction stays alive and answers APDUs meant for a later
    ''' transaction on the same protocol.
    ''' </summary>
    Public Sub Destroy()
        RemoveHandler _objAppProtocol.APDUReceived, AddressOf Me.APDUReceived
        RemoveHandler _objAppProtocol.APDUResponseReceived, AddressOf Me.ResponseReceived
        RemoveHandler _objAppProtocol.AppSendSuccessful, AddressOf Me.SendSuccessful
    End Sub

    Public Overridable Sub Start()

        Dim st As New TransactionStatus

        st.CodeNumber = TransactionStatusCode.InProgress
        st.Message = "In progress"

        RaiseStatusChanged(st)
    End Sub

    Protected Sub Complete(ByVal ResultData As TransactionStatus)

        RaiseEvent TransactionCompleted(Me, New TransactionCompletedEventArgs(Me, ResultData))

    End Sub

    Public Overridable Sub APDUReceived(ByVal sender As Object, ByVal e As APDUReceivedEventArgs)

        If Not (_boolToAbort) Then

            If e.APDUBlock.APDUType = APDUType.IntermediateStatusInformation Then

                Dim APDU As IntermediateStatusInformation = CType(e.APDUBlock, IntermediateStatusInformation)
                Dim Status As TransactionStatus = StatusCodeFactory.GetIntermediateStatus(APDU.StatusCode, APDU.DisplayText)

                If Not Status Is Nothing Then
                    RaiseStatusChanged(Status)
                End If

                ' The reply goes out whether or not a status was found, so an intermediate code
                ' the factory does not know is still answered.
                Dim Response As New APDUResponse(128, 0)

                _objAppProtocol.SendResponse(Response)

                If Not (Status Is Nothing) Then

                    If ( _
                        Status.CodeNumber = TransactionStatusCode.Declined Or _
                        Status.CodeNumber = TransactionStatusCode.Failed Or _
                        Status.CodeNumber = TransactionStatusCode.ProcessingError) _
                    Then
                        ' This Return leaves only the base method; overrides carry on after their
                        ' MyBase call.
                        Return
                    End If
                End If

            ElseIf e.APDUBlock.APDUType = APDUType.StatusInformation Then

                Dim StatusInformationAPDU As StatusInformationAPDU = CType(e.APDUBlock, StatusInformationAPDU)
                Dim objStatus As TransactionStatus = StatusCodeFactory.GetStatusCode(StatusInformationAPDU.ResultCode)

                RaiseStatusChanged(objStatus)

            End If

        End If

    End Sub

    Protected Overridable Sub OnError(ByVal Status As TransactionStatus)

    End Sub


    ''' <summary>
    ''' The terminal's error answer (84 xx) ends the transaction through OnError; any other
    ''' response goes on to APDUResponseReceived.
    ''' </summary>
    Private Sub ResponseReceived(ByVal sender As Object, ByVal e As APDUResponseReceivedEventArgs)
        ' A Nothing block falls through to APDUResponseReceived. When the factory has no status
        ' for APRC, a Failed status is built instead: APRC 255 gives the message "Terminal error
        ' 84 FF".
        If e.APDUResponseBlock IsNot Nothing AndAlso e.APDUResponseBlock.CCRC = &H84 Then
            OnError(If(StatusCodeFactory.GetStatusCode(e.APDUResponseBlock.APRC),
                       New TransactionStatus With {.CodeNumber = TransactionStatusCode.Failed, .Message = "Terminal error 84 " & Hex(e.APDUResponseBlock.APRC)}))
        Else
            APDUResponseReceived(sender, e)
        End If
    End Sub

    Public Overridable Sub APDUResponseReceived( _
        ByVal sender As Object, ByVal e As APDUResponseReceivedEventArgs)
    End Sub

    Public Overridable Sub SendSuccessful(ByVal sender As Object, ByVal e As AppSendSuccessfulEventArgs)
    End Sub

    Protected Sub RaiseStatusChanged(ByVal Status As TransactionStatus)

        RaiseEvent TransactionStatusChanged(Me, New TransactionStatusChangedEventArgs(Status))

    End Sub

    ''' <summary>
    ''' Only sets the flag; nothing is sent to the terminal from here.
    ''' </summary>
    Public Sub Abort()
        _boolToAbort = True
    End Sub

    Private Function CheckToAbort() As Boolean
        If (_boolToAbort AndAlso _objAppProtocol._boolIsMaster) Then

            Dim a As New AbortAPDU
            _objAppProtocol.Send(a)

            Return True
        Else
            Return False
        End If
    End Function


End Class
