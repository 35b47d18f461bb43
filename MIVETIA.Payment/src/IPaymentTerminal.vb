''' <summary>
''' StartAction begins a terminal action and returns nothing; the outcome, status updates and
''' timeouts arrive only through the three events.
''' </summary>
Public Interface IPaymentTerminal

    Sub StartAction(Data As IActionData)

    Sub AbortAction(DirtyAbort As Boolean)

    ReadOnly Property LoggedOn As Boolean

    Event ActionCompleted As EventHandler(Of IActionCompletedEventArgs)
    Event StatusChanged As EventHandler(Of IStatusEventArgs)
    Event TransactionTimeout As EventHandler(Of ITimeoutEventArgs)

End Interface
