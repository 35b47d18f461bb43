''' <summary>
''' Event data holding one Boolean NewStatus, fixed at construction and used by
''' IChangeTrackingNode.InvokeChange.
''' </summary>
Public Class InvokeChangeEventArgs
    Inherits EventArgs

    Private _booNewStatus As Boolean

    Public Sub New(newStatus As Boolean)
        _booNewStatus = newStatus
    End Sub
    Public ReadOnly Property NewStatus As Boolean
        Get
            Return _booNewStatus
        End Get
    End Property

End Class
