Namespace ViewModel
    ''' <summary>
    ''' Raised by <see cref="ViewModelBase.Close"/> once no Closing handler has cancelled.
    ''' </summary>
    Public Class CloseEventArgs
        Inherits EventArgs

        Public Sub New(cancelButton As Boolean)
            Me.CancelButton = cancelButton
        End Sub

        Public ReadOnly Property CancelButton As Boolean
    End Class

    ''' <summary>
    ''' Base of the dialog and list view models: busy state with its text, closing through Close
    ''' (the view closes on CloseEvent), and disposal.
    ''' </summary>
    Public MustInherit Class ViewModelBase
        Inherits BindingObjectBase
        Implements IDisposable

        Public Const DefaultBusyText As String = "Bitte warten..."

        ''' <summary>Asked first; a handler that sets Cancel keeps the view open.</summary>
        Public Event Closing As EventHandler(Of CancelEventArgs)

        ''' <summary>Tells the view to close.</summary>
        Public Event CloseEvent As EventHandler(Of CloseEventArgs)

        Private _isBusy As Boolean = False
        Public Property IsBusy As Boolean
            Get
                Return _isBusy
            End Get
            Set(value As Boolean)
                SetProperty(_isBusy, value)
            End Set
        End Property

        Private _busyText As String = DefaultBusyText
        Public Property BusyText As String
            Get
                Return _busyText
            End Get
            Set(value As String)
                SetProperty(_busyText, value)
            End Set
        End Property

        Public Sub ResetBusyText()
            BusyText = DefaultBusyText
        End Sub

        Private _cancelButton As Boolean = False
        ''' <summary>True when the last Close came from cancelling (Close(True)).</summary>
        Public ReadOnly Property CancelButton As Boolean
            Get
                Return _cancelButton
            End Get
        End Property

        ''' <summary>
        ''' Closes the view: Closing handlers run first and may cancel; otherwise CloseEvent is
        ''' raised. cancelButton tells a cancel (True) from a close after saving (False).
        ''' </summary>
        Public Sub Close(cancelButton As Boolean)
            _cancelButton = cancelButton
            Dim e As New CancelEventArgs()
            RaiseEvent Closing(Me, e)
            If e.Cancel Then Return
            RaiseEvent CloseEvent(Me, New CloseEventArgs(cancelButton))
        End Sub

        ''' <summary>Closes the view as after saving.</summary>
        Public Sub Close()
            Close(False)
        End Sub

        ''' <summary>What Enter in the view's filter fields does, such as running the query.</summary>
        Public Property EnterKeyDown As Action

        ''' <summary>Shows a failure to the user in a message box.</summary>
        Protected Sub ShowException(ex As Exception)
            System.Windows.MessageBox.Show(ex.Message, "maxx", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Sub

        Private _disposed As Boolean = False

        Protected Overridable Sub OnDisposing()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            OnDisposing()
        End Sub
    End Class

    ''' <summary>
    ''' Base of the settings view models that load from and store to the Web API.
    ''' </summary>
    Public MustInherit Class ConfigViewModelBase
        Inherits ViewModelBase

        Protected Sub New(webApiClient As IWebApiClient, programKey As DataContracts.ProgramKey, databaseGuid As Guid)
            Me.WebApiClient = webApiClient
            Me.ProgramKey = programKey
            Me.DatabaseGuid = databaseGuid
        End Sub

        Public ReadOnly Property WebApiClient As IWebApiClient
        Public ReadOnly Property ProgramKey As DataContracts.ProgramKey
        Public ReadOnly Property DatabaseGuid As Guid

        Private _initializeCompleted As Boolean = False
        ''' <summary>True once loading has succeeded.</summary>
        Public Property InitializeCompleted As Boolean
            Get
                Return _initializeCompleted
            End Get
            Protected Set(value As Boolean)
                SetProperty(_initializeCompleted, value)
            End Set
        End Property
    End Class
End Namespace
