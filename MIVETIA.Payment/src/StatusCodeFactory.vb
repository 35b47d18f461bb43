''' <summary>
''' Turns terminal result codes and progress codes into TransactionStatus objects. It also maps
''' those statuses to UI event arguments and to numeric completion codes.
''' </summary>
Public Class StatusCodeFactory

    ''' <summary>
    ''' Maps a final result code to a status with an English message. Any code not listed returns
    ''' Nothing. That includes 0, negatives, gaps such as 105 or 109, and anything above 255.
    ''' Callers must check for Nothing before calling GetStatusEventArgs or GetCompletionCode,
    ''' because both dereference the status. Each branch builds a new object, so callers may change
    ''' it.
    ''' </summary>
    Public Shared Function GetStatusCode(ByVal ResultCode As Integer) As TransactionStatus
        ' Starts as Nothing and the chain below has no Else, so an unlisted code falls straight
        ' through to the Return and yields Nothing rather than a generic status.
        Dim tsResultCode As TransactionStatus = Nothing

        ' Every code from 1 to 99 collapses into one status. The exact number is not kept in the
        ' result, so read it before this call if it is needed.
        If ResultCode >= 1 And ResultCode <= 99 Then
            ' Example: 42 and 7 both land here as ErrorFromNetworkOperator. GetStatusEventArgs
            ' reports that as StatusCode.Other with this English message, and GetCompletionCode
            ' turns it into -1.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ErrorFromNetworkOperator
            tsResultCode.Message = "errorcodes from network-operator system/authorisation-system"
        ElseIf ResultCode = 100 Then
            ' CardNotReadable is shared with progress codes &HC and &H4C. GetStatusEventArgs
            ' replaces this English message with its fixed German text, so this Message never
            ' reaches the display.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardNotReadable
            tsResultCode.Message = "card not readable (LRC-/parity-error)"
        ElseIf ResultCode = 101 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardDataNotPresent
            tsResultCode.Message = "card-data not present (neither track-data nor chip found)"
        ElseIf ResultCode = 102 Then
            ' ProcessingError also comes from progress codes &HD and &H4D. As with 100, the UI
            ' shows the German text from GetStatusEventArgs, not this message.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ProcessingError
            tsResultCode.Message = "processing-error (also for problems with card-reader mechanism)"
        ElseIf ResultCode = 103 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FunctionNotPermittedForECAndMaestroCards
            tsResultCode.Message = "function not permitted for ec- and Maestro-cards"
        ElseIf ResultCode = 104 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FunctionNotPermittedForCreditAndTankCards
            tsResultCode.Message = "function not permitted for credit- and tank-cards"
        ElseIf ResultCode = 106 Then
            ' The chain jumps from 104 to 106, so 105 returns Nothing. The same happens for 109,
            ' 112 and 116 to 118, among other gaps further down.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.TurnoverFileFull
            tsResultCode.Message = "turnover-file full"
        ElseIf ResultCode = 107 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FunctionDeactivated
            tsResultCode.Message = "function deactivated (PT not registered)"
        ElseIf ResultCode = 108 Then
            ' This message is German, unlike its neighbours. The status has no branch in
            ' GetStatusEventArgs, so the text is shown unchanged under StatusCode.Other. Its code
            ' is not Abort, so GetCompletionCode returns -1 for it rather than 3.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.AbortViaTimeoutOurAbortKey
            tsResultCode.Message = "Abbruch durch Kunde oder Timeout"
        ElseIf ResultCode = 110 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardInBlockedList
            tsResultCode.Message = "card in blocked-list"
        ElseIf ResultCode = 111 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.WrongCurrency
            tsResultCode.Message = "wrong currency"
        ElseIf ResultCode = 113 Then
            ' CreditNotSufficient is also produced by progress code &H14. Either way
            ' GetStatusEventArgs shows "Nicht genügend Guthaben" and ignores this message.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CreditNotSufficient
            tsResultCode.Message = "credit not sufficient"
        ElseIf ResultCode = 114 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ChipError
            tsResultCode.Message = "chip error"
        ElseIf ResultCode = 115 Then
            ' CardDataIncorrect is shared with progress codes &H19 and &H59 and has no branch in
            ' GetStatusEventArgs. Both sources are therefore shown under StatusCode.Other, each
            ' with its own differently worded message.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardDataIncorrect
            tsResultCode.Message = "card-data incorrect"
        ElseIf ResultCode = 119 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.EndOfDayBatchNotPossible
            tsResultCode.Message = "end-of-day batch not possible"
        ElseIf ResultCode = 120 Then
            ' CardExpired is a different status from ExpiredCard, which progress codes &H9 and
            ' &H49 give. Only ExpiredCard has its own UI branch, so result 120 is shown as
            ' StatusCode.Other with this English text.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardExpired
            tsResultCode.Message = "card expired"
        ElseIf ResultCode = 121 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardNotYetValid
            tsResultCode.Message = "card not yet valid"
        ElseIf ResultCode = 122 Then
            ' CardUnknown is also given by progress codes &H8 and &H48 with the message "Card
            ' unknown / undefined". The status has no UI branch, so the two sources show different
            ' texts under StatusCode.Other.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardUnknown
            tsResultCode.Message = "card unknown"
        ElseIf ResultCode = 123 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FallbackToMagnetictStripeForGirocardNotPossible
            tsResultCode.Message = "fallback to magnetic stripe for girocard not possible"
        ElseIf ResultCode = 124 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FallbackToMagneticStripeNotPossible
            tsResultCode.Message = "fallback to magnetic stripe not possible"
        ElseIf ResultCode = 125 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CommunicationError
            tsResultCode.Message = "communication error (communication module does not answer or is not present)"
        ElseIf ResultCode = 126 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FallbackToMagneticStripeNotPassobleDebitAdvicePossible
            tsResultCode.Message = "fallback to magnetic stripe not possible, debit advice possible"
        ElseIf ResultCode = 131 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FunctionNotPossible
            tsResultCode.Message = "function not possible"
        ElseIf ResultCode = 133 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.KeyMissing
            tsResultCode.Message = "key missing"
        ElseIf ResultCode = 137 Then
            ' Result codes 137 and 237 both produce PINPadDefective with identical messages, so
            ' the returned status alone cannot tell them apart.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.PINPadDefective
            tsResultCode.Message = "PIN-pad defective"
        ElseIf ResultCode = 154 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ZVTProtocolError
            tsResultCode.Message = "ZVT protocol error"
        ElseIf ResultCode = 155 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ErrorFromDialUp
            tsResultCode.Message = "error from dial-up/communication fault"
        ElseIf ResultCode = 156 Then
            ' PleaseWait is shared with progress codes &HE, &H17, &H4E and &H57.
            ' GetStatusEventArgs shows "Bitte warten..." for all of them, so this English message
            ' is not displayed.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.PleaseWait
            tsResultCode.Message = "please wait"
        ElseIf ResultCode = 160 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ReceiverNotReady
            tsResultCode.Message = "receiver not ready"
        ElseIf ResultCode = 161 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.RemoteStationDoesNotRespond
            tsResultCode.Message = "remote station does not respond"
        ElseIf ResultCode = 163 Then
            ' NoConnection is one of the few result statuses with its own StatusCode in
            ' GetStatusEventArgs, which passes this English message through as the display text.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.NoConnection
            tsResultCode.Message = "no connection"
        ElseIf ResultCode = 164 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.SubmissionOfGeldkarteNotPossible
            tsResultCode.Message = "submission of Geldkarte not possible"
        ElseIf ResultCode = 177 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.MemoryFull
            tsResultCode.Message = "memory full"
        ElseIf ResultCode = 178 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.MerchantJournalFull
            tsResultCode.Message = "merchant-journal full"
        ElseIf ResultCode = 180 Then
            ' AlreadyReversed here and ReversalNotPossible from 181 each get their own StatusCode
            ' in GetStatusEventArgs, with these English messages as display text.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.AlreadyReversed
            tsResultCode.Message = "already reversed"
        ElseIf ResultCode = 181 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ReversalNotPossible
            tsResultCode.Message = "reversal not possible"
        ElseIf ResultCode = 183 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.PreAuthorisationIncorrect
            tsResultCode.Message = "pre-authorisation incorrect (amount too high) or amount wrong"
        ElseIf ResultCode = 184 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ErrorPreAuthorisation
            tsResultCode.Message = "error pre-authorisation"
        ElseIf ResultCode = 191 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.VoltageSupplyToLow
            tsResultCode.Message = "voltage supply to low (external power supply)"
        ElseIf ResultCode = 192 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardLockingMechanismDefective
            tsResultCode.Message = "card locking mechanism defective"
        ElseIf ResultCode = 193 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.MerchantCardLocked
            tsResultCode.Message = "merchant-card locked"
        ElseIf ResultCode = 194 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.DiagnosisRequired
            tsResultCode.Message = "diagnosis required"
        ElseIf ResultCode = 195 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.MaximumAmountExceeded
            tsResultCode.Message = "maximum amount exceeded"
        ElseIf ResultCode = 196 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardProfileInvalid
            tsResultCode.Message = "card-profile invalid. New card-profiles must be loaded."
        ElseIf ResultCode = 197 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.PaymentMethodNotSupported
            tsResultCode.Message = "payment method not supported"
        ElseIf ResultCode = 198 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CurrencyNotApplicable
            tsResultCode.Message = "currency not applicable"
        ElseIf ResultCode = 200 Then
            ' AmountTooSmall has its own StatusCode in GetStatusEventArgs and is displayed with
            ' this message.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.AmountTooSmall
            tsResultCode.Message = "amount too small"
        ElseIf ResultCode = 201 Then
            ' Unlike its neighbour 200, MaxTransationAmountTooSmall has no UI branch, so it is
            ' reported as StatusCode.Other.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.MaxTransationAmountTooSmall
            tsResultCode.Message = "max. transaction-amount too small"
        ElseIf ResultCode = 203 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FunctionOnlyAllowedInEURO
            tsResultCode.Message = "function only allowed in EURO"
        ElseIf ResultCode = 204 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.PrinterNotReady
            tsResultCode.Message = "printer not ready"
        ElseIf ResultCode = 205 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CashbackNotPossible
            tsResultCode.Message = "Cashback not possible"
        ElseIf ResultCode = 210 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FunctionNotPermittedForServiceCards
            tsResultCode.Message = "function not permitted for service-cards/bank-customer-cards"
        ElseIf ResultCode = 220 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardInserted
            tsResultCode.Message = "card inserted"
        ElseIf ResultCode = 221 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ErrorDuringCardEject
            tsResultCode.Message = "error during card-eject"
        ElseIf ResultCode = 222 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ErrorDuringCardInsertion
            tsResultCode.Message = "error during card-insertion"
        ElseIf ResultCode = 224 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.RemoteMaintenanceActivated
            tsResultCode.Message = "remote-maintenance activated"
        ElseIf ResultCode = 226 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardReaderDoesNotAnswer
            tsResultCode.Message = "card-reader does not answer / card-reader defective"
        ElseIf ResultCode = 227 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ShutterClosed
            tsResultCode.Message = "shutter closed"
        ElseIf ResultCode = 228 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.TerminalActivationRequired
            tsResultCode.Message = "Terminal activation required"
        ElseIf ResultCode = 231 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.MinOneGoodsGroupNotFoun
            tsResultCode.Message = "min. one goods-group not found"
        ElseIf ResultCode = 232 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.NoGoodsGroupsTableLoaded
            tsResultCode.Message = "no goods-groups-table loaded"
        ElseIf ResultCode = 233 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.RestirctionCodeNotPermitted
            tsResultCode.Message = "restriction-code not permitted"
        ElseIf ResultCode = 234 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.CardCodeNotPermitted
            tsResultCode.Message = "card-code not permitted"
        ElseIf ResultCode = 235 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.FunctionNotExecutable
            tsResultCode.Message = "function not executable"
        ElseIf ResultCode = 236 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.PINProcessingNotPossible
            tsResultCode.Message = "PIN-processing not possible"
        ElseIf ResultCode = 237 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.PINPadDefective
            tsResultCode.Message = "PIN-pad defective"
        ElseIf ResultCode = 240 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.OpenEndOfDayBatchPresent
            tsResultCode.Message = "open end-of-day batch present"
        ElseIf ResultCode = 241 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ECCashMaestroOfflineError
            tsResultCode.Message = "ec-cash/Maestro offline error"
        ElseIf ResultCode = 245 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.OPTError
            tsResultCode.Message = "OPT-error"
        ElseIf ResultCode = 246 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.OPTDataNotAvailable
            tsResultCode.Message = "OPT-data not available (= OPT personalisation required)"
        ElseIf ResultCode = 250 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.ErrorTransmittingOfflineTransactions
            tsResultCode.Message = "error transmitting offline-transactions (clearing error)"
        ElseIf ResultCode = 251 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.TurnoverDataSetDefective
            tsResultCode.Message = "turnover data-set defective"
        ElseIf ResultCode = 252 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.NecessaryDeviceNotPresentOrDefective
            tsResultCode.Message = "necessary device not present or defective"
        ElseIf ResultCode = 253 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.BaudrateNotSupported
            tsResultCode.Message = "baudrate not supported"
        ElseIf ResultCode = 254 Then
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.RegisterUnknown
            tsResultCode.Message = "register unknown"
        ElseIf ResultCode = 255 Then
            ' 255 is the highest listed code and the only result that reaches
            ' StatusCode.SystemError. Progress codes &H12 and &H52 give SystemMalfunction instead,
            ' which is shown as Other.
            tsResultCode = New TransactionStatus
            tsResultCode.CodeNumber = TransactionStatusCode.SystemError
            tsResultCode.Message = "system error"
        End If

        ' No path here assigns OptionalText, unlike GetIntermediateStatus, so event args built
        ' from this result carry an OptionalText this method never set.
        Return tsResultCode
    End Function

    ''' <summary>
    ''' Maps a progress code to a status. Most codes come in pairs that differ by &amp;H40, e.g.
    ''' &amp;H3 and &amp;H43, and both map to the same status. &amp;HA, &amp;HB and &amp;H14 only
    ''' have the lower form. The branches share no value, so their order does not matter.
    ''' </summary>
    Public Shared Function GetIntermediateStatus(ByVal Code As Integer, _
                                                 ByVal OptionalText As String) As TransactionStatus
        ' Stays Nothing until a branch matches. The block after the chain then decides whether a
        ' fallback status replaces it.
        Dim tsCode As TransactionStatus = Nothing

        ' &H1 and &H2 are the one pair not &H40 apart. &H41 and &H42 have no branch and go to the
        ' fallback below.
        If Code = &H1 Or Code = &H2 Then
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.PleaseWatchPINPad
            tsCode.Message = "Please watch PIN-Pad"
        ElseIf Code = &H3 Or Code = &H43 Then
            ' Example: GetIntermediateStatus(&H43, "") gives NotAccepted with OptionalText "".
            ' GetStatusEventArgs then shows it as CardNotAccepted with "Karte wurde abgelehnt".
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.NotAccepted
            tsCode.Message = "Not accepted"
        ElseIf Code = &H7 Or Code = &H47 Then
            ' CardNotAdmitted is merged with NotAccepted in GetStatusEventArgs, so the UI cannot
            ' distinguish &H7 from &H3.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.CardNotAdmitted
            tsCode.Message = "Card not admitted"
        ElseIf Code = &H8 Or Code = &H48 Then
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.CardUnknown
            tsCode.Message = "Card unknown / undefined"
        ElseIf Code = &H9 Or Code = &H49 Then
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.ExpiredCard
            tsCode.Message = "Expired card"
        ElseIf Code = &HA Then
            ' Only the lower form is listed, so &H4A falls through. With text it becomes a None
            ' status, and without text the result is Nothing.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.InsertCard
            tsCode.Message = "Insert card"
        ElseIf Code = &HC Or Code = &H4C Then
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.CardNotReadable
            tsCode.Message = "Card not readable"
        ElseIf Code = &HD Or Code = &H4D Then
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.ProcessingError
            tsCode.Message = "Processing error"
        ElseIf Code = &HE Or Code = &H17 Or Code = &H4E Or Code = &H57 Then
            ' Four codes, forming two &H40 pairs (&HE with &H4E and &H17 with &H57), share the
            ' PleaseWait status.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.PleaseWait
            tsCode.Message = "Please wait..."
        ElseIf Code = &H10 Or Code = &H50 Then
            ' InvalidCard has no branch in GetStatusEventArgs, so "Invalid card" is shown under
            ' StatusCode.Other.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.InvalidCard
            tsCode.Message = "Invalid card"
        ElseIf Code = &H12 Or Code = &H52 Then
            ' SystemMalfunction is distinct from SystemError, so these codes reach the UI as
            ' StatusCode.Other rather than StatusCode.SystemError.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.SystemMalfunction
            tsCode.Message = "System malfunction"
        ElseIf Code = &H13 Or Code = &H53 Then
            ' PaymentNotPossible also lands in the Other branch of GetStatusEventArgs, displayed
            ' with this message.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.PaymentNotPossible
            tsCode.Message = "Payment not possible"
        ElseIf Code = &H14 Then
            ' &H54 has no branch, so only &H14 yields CreditNotSufficient. &H54 goes to the
            ' fallback instead.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.CreditNotSufficient
            tsCode.Message = "Credit not sufficient"
        ElseIf Code = &H15 Or Code = &H55 Then
            ' IncorrectPIN and PINTryLimitExceeded below each get their own StatusCode and German
            ' text in GetStatusEventArgs.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.IncorrectPIN
            tsCode.Message = "Incorrect PIN"
        ElseIf Code = &H18 Or Code = &H58 Then
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.PINTryLimitExceeded
            tsCode.Message = "PIN try limit exceeded"
        ElseIf Code = &H19 Or Code = &H59 Then
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.CardDataIncorrect
            tsCode.Message = "Card-data incorrect"
        ElseIf Code = &H1B Or Code = &H5B Then
            ' ApprovedPleaseFillUp has no branch in GetStatusEventArgs, so it reaches the UI as
            ' StatusCode.Other. ApprovedPleaseTakeGoods is reported as PaymentApproved.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.ApprovedPleaseFillUp
            tsCode.Message = "Approved. Please fill-up"
        ElseIf Code = &H1C Or Code = &H5C Then
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.ApprovedPleaseTakeGoods
            tsCode.Message = "Approved. Please take goods"
        ElseIf Code = &H1D Or Code = &H5D Then
            ' Declined is the only status built in this class that GetCompletionCode maps to
            ' something other than -1, namely 2.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.Declined
            tsCode.Message = "Declined"
        ElseIf Code = &HB Then
            ' As with &HA, only the lower form is handled, so &H4B takes the fallback path.
            tsCode = New TransactionStatus
            tsCode.CodeNumber = TransactionStatusCode.PleaseRemoveCard
            tsCode.Message = "Please remove card"
        End If

        ' An unknown code with text still produces a status with code None and an empty message,
        ' so the terminal's text reaches the display. An unknown code with no text returns
        ' Nothing.
        If tsCode Is Nothing Then
            ' IsNullOrEmpty treats Nothing and "" alike, so an unknown code with either one
            ' returns Nothing.
            If Not String.IsNullOrEmpty(OptionalText) Then
                tsCode = New TransactionStatus
                tsCode.CodeNumber = TransactionStatusCode.None
                tsCode.Message = String.Empty
                tsCode.OptionalText = OptionalText
            End If
        Else
            ' The text is assigned even when it is Nothing or empty, so the caller's value always
            ' replaces the default.
            tsCode.OptionalText = OptionalText
        End If

        ' The result is one of three things: Nothing, a None status carrying only OptionalText, or
        ' a matched status whose OptionalText was set from the argument.
        Return tsCode
    End Function

    ''' <summary>
    ''' Status must not be Nothing. Progress statuses get fixed German texts. The remaining listed
    ''' statuses, and every unlisted one, use Status.Message. Any status produced elsewhere must
    ''' therefore have Message set, or the display text will be empty.
    ''' </summary>
    Public Shared Function GetStatusEventArgs(ByVal Status As TransactionStatus) As StatusEventArgs
        Dim seaArgs As StatusEventArgs

        ' Only OptionalText carries content here. This is the fallback case from
        ' GetIntermediateStatus.
        If Status.CodeNumber = TransactionStatusCode.None Then
            seaArgs = New StatusEventArgs(StatusCode.None, String.Empty, Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.InProgress Then
            ' No method in this class produces InProgress, so this branch serves statuses built
            ' elsewhere.
            seaArgs = New StatusEventArgs(StatusCode.InProgress, "In Arbeit...", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.PleaseWatchPINPad Then
            seaArgs = New StatusEventArgs(StatusCode.WatchPINPad, "Bitte Anzeigen auf dem PIN-Pad beachten", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.NotAccepted Or _
               Status.CodeNumber = TransactionStatusCode.CardNotAdmitted Then
            ' Both "not accepted" and "card not admitted" are shown to the user as one rejection.
            seaArgs = New StatusEventArgs(StatusCode.CardNotAccepted, "Karte wurde abgelehnt", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.ExpiredCard Then
            ' Only ExpiredCard from progress codes &H9 and &H49 arrives here. CardExpired from
            ' result 120 goes to the Else branch.
            seaArgs = New StatusEventArgs(StatusCode.CardExpired, "Karte nicht gültig (Gültigkeitsdatum)", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.InsertCard Then
            seaArgs = New StatusEventArgs(StatusCode.InsertCard, "Karte einstecken", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.CardNotReadable Then
            ' The fixed German text replaces both the English result message from code 100 and the
            ' progress message from &HC or &H4C.
            seaArgs = New StatusEventArgs(StatusCode.CardNotReadable, "Karte kann nicht gelesen werden", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.ProcessingError Then
            seaArgs = New StatusEventArgs(StatusCode.ProcessingError, "Fehler während der Bearbeitung", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.PleaseWait Then
            ' Covers result 156 and progress codes &HE, &H17, &H4E and &H57 alike, all with the
            ' same German text.
            seaArgs = New StatusEventArgs(StatusCode.Wait, "Bitte warten...", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.CreditNotSufficient Then
            seaArgs = New StatusEventArgs(StatusCode.CreditNotSufficient, "Nicht genügend Guthaben", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.IncorrectPIN Then
            seaArgs = New StatusEventArgs(StatusCode.IncorrectPIN, "PIN Code inkorrekt", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.PINTryLimitExceeded Then
            seaArgs = New StatusEventArgs(StatusCode.PINTryLimitExceeded, "PIN-Versuche überschritten", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.ApprovedPleaseTakeGoods Then
            ' Reported as PaymentApproved, yet GetCompletionCode returns -1 for
            ' ApprovedPleaseTakeGoods, because it checks only for Success.
            seaArgs = New StatusEventArgs(StatusCode.PaymentApproved, "Transaktion erfolgt...", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.PleaseRemoveCard Then
            seaArgs = New StatusEventArgs(StatusCode.RemoveCard, "Karte entnehmen", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.Declined Then
            ' A Declined progress code is reported as a failure, matching GetCompletionCode, which
            ' returns 2 for Declined.
            seaArgs = New StatusEventArgs(StatusCode.Failed, "Fehlgeschlagen", Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.NoConnection Then
            ' From here on, display text is the English message set in GetStatusCode.
            seaArgs = New StatusEventArgs(StatusCode.NoConnection, Status.Message, Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.AlreadyReversed Then
            ' Example: GetStatusCode(180) arrives here and is shown as AlreadyReversed with the
            ' text "already reversed".
            seaArgs = New StatusEventArgs(StatusCode.AlreadyReversed, Status.Message, Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.ReversalNotPossible Then
            seaArgs = New StatusEventArgs(StatusCode.ReversalNotPossible, Status.Message, Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.PaymentMethodNotSupported Then
            seaArgs = New StatusEventArgs(StatusCode.PaymentMethodNotSupported, Status.Message, Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.AmountTooSmall Then
            seaArgs = New StatusEventArgs(StatusCode.AmountTooSmall, Status.Message, Status.OptionalText)
        ElseIf Status.CodeNumber = TransactionStatusCode.SystemError Then
            ' Only result code 255 reaches this branch.
            seaArgs = New StatusEventArgs(StatusCode.SystemError, Status.Message, Status.OptionalText)
        Else
            ' Every status without its own branch lands here, including InvalidCard,
            ' PaymentNotPossible and all unlisted result codes.
            seaArgs = New StatusEventArgs(StatusCode.Other, Status.Message, Status.OptionalText)
        End If

        ' Never Nothing, because the Else covers every remaining status. A Nothing argument fails
        ' earlier, at the first CodeNumber access.
        Return seaArgs
    End Function

    ''' <summary>
    ''' Returns 1 for success, 2 for failed or declined, 3 for abort and -1 for anything else.
    ''' GetStatusCode never yields Success, Failed, Declined or Abort, so all of its statuses give
    ''' -1. Declined can only come from intermediate code &amp;H1D or &amp;H5D. Status must not be
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetCompletionCode(ByVal Status As TransactionStatus) As Integer

        ' Example: a status from GetIntermediateStatus(&H5D, "") has CodeNumber Declined and
        ' returns 2, while one from GetIntermediateStatus(&H1C, "") returns -1.
        If Status.CodeNumber = TransactionStatusCode.Success Then
            Return 1
        ElseIf Status.CodeNumber = TransactionStatusCode.Failed Or _
               Status.CodeNumber = TransactionStatusCode.Declined Then
            Return 2
        ElseIf Status.CodeNumber = TransactionStatusCode.Abort Then
            Return 3
        Else
            ' Example: GetStatusCode(108) gives AbortViaTimeoutOurAbortKey, which is not Abort, so
            ' the result is -1 and not 3.
            Return -1
        End If

    End Function

End Class
