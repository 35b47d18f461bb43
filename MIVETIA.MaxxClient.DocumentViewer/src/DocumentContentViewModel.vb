''' <summary>
''' Provides a base for document content view models: subclasses set an async refresh delegate that
''' RefreshContentAsync awaits, and with no delegate the refresh finishes at once.
''' ExceptionViewModel is such content made from an error or a plain message; each constructor sets
''' exactly one of its two visibility flags, and it never sets a refresh delegate.
''' </summary>
Public MustInherit Class DocumentContentViewModelBase
    Inherits MIVETIA.BindingObjectBase

    Public Delegate Function RefreshTask() As Task

    Protected Property RefreshDelegate As RefreshTask = Nothing

    Protected Friend Async Overridable Function RefreshContentAsync() As Task
        If (RefreshDelegate Is Nothing) Then Exit Function
        Await RefreshDelegate.Invoke
    End Function

End Class

Public Class ExceptionViewModel
    Inherits MIVETIA.MaxxClient.DocumentViewer.ViewModel.DocumentContentViewModelBase

    Friend Sub New(ex As Exception)
        ' Application exceptions, including their subclasses, show only their own message as
        ' information rather than as a warning.
        If GetType(MIVETIA.MIVETIAException).IsAssignableFrom(ex.GetType()) _
            OrElse GetType(MIVETIA.MaxxClient.Exceptions.MaxxExceptionBase).IsAssignableFrom(ex.GetType()) Then
            _Message = ex.Message
            Me._InformationIsVisible = True
        ElseIf GetType(Threading.Tasks.TaskCanceledException).IsAssignableFrom(ex.GetType()) Then
            _Message = "Timeout bei der Erstellung der Dokumenten-Anzeige."
            Me._WarningIsVisible = True
        Else
            ' Any other exception shows its message, full type name and stack trace, so the
            ' maintainer can tell the cause from the screen.
            _Message = $"Unvorhergesehener Fehler: {ex.Message} ({ex.GetType().FullName}){Environment.NewLine}{ex.StackTrace}"
            Me._WarningIsVisible = True
        End If
    End Sub

    ''' <summary>
    ''' Used for plain notices, which always show as information.
    ''' </summary>
    Friend Sub New(message As String)
        _Message = message
        Me._InformationIsVisible = True
    End Sub

    Private _Message As String = Nothing
    Public ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property


    Dim _WarningIsVisible As Boolean = False
    Public ReadOnly Property WarningIsVisible As Boolean
        Get
            Return _WarningIsVisible
        End Get
    End Property

    Dim _InformationIsVisible As Boolean = False
    Public ReadOnly Property InformationIsVisible As Boolean
        Get
            Return _InformationIsVisible
        End Get
    End Property

End Class
