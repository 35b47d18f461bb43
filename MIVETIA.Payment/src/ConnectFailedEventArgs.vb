''' <summary>
''' Event argument wrapping the exception passed to its constructor, exposed read-only and never
''' replaced after construction.
''' </summary>
Public Class ConnectFailedEventArgs
    Inherits EventArgs

    Private _objEx As Exception

    Public Sub New(ex As Exception)
        _objEx = ex
    End Sub

    Public ReadOnly Property Exception As Exception
        Get
            Return _objEx
        End Get
    End Property
End Class
