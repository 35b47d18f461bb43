Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Interop
Imports MIVETIA.MaxxClient.ViewModel

''' <summary>
''' Shows a view model in a modal MaxxWindow with the view that belongs to it, owned by the host's
''' window, and shows messages. The window closes when the view model raises CloseEvent; the result
''' is False when it closed with Close(True) (cancel).
''' </summary>
Public NotInheritable Class UIFunction

    Private Sub New()
    End Sub

    Public Shared Function ShowDialog(viewModel As ViewModelBase, title As String) As Boolean?
        Return ShowDialog(viewModel, title, False, String.Empty)
    End Function

    Public Shared Function ShowDialog(viewModel As ViewModelBase, title As String, width As Double, height As Double) As Boolean?
        Return ShowDialog(viewModel, title, False, String.Empty, width, height)
    End Function

    ''' <summary>
    ''' A titleBindingPath binds the window title to that path of the view model instead of title.
    ''' Without a size the window sizes to its content.
    ''' </summary>
    Public Shared Function ShowDialog(viewModel As ViewModelBase, title As String, fullScreen As Boolean, titleBindingPath As String,
                                      Optional width As Double? = Nothing, Optional height As Double? = Nothing,
                                      Optional owner As Window = Nothing, Optional ownerHwnd As IntPtr? = Nothing) As Boolean?
        Dim dialog As New MaxxWindow With {.DataContext = viewModel, .Content = CreateView(viewModel), .Title = title,
                                           .ShowInTaskbar = False, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
        ThemeManager.GenerateTheme(dialog)
        dialog.Style = TryCast(dialog.TryFindResource(GetType(MaxxWindow)), Style)
        If Not String.IsNullOrEmpty(titleBindingPath) Then dialog.SetBinding(Window.TitleProperty, New Binding(titleBindingPath))
        If fullScreen Then
            dialog.WindowState = WindowState.Maximized
        ElseIf width.HasValue AndAlso height.HasValue Then
            dialog.Width = width.Value
            dialog.Height = height.Value
        Else
            dialog.SizeToContent = SizeToContent.WidthAndHeight
        End If
        If owner IsNot Nothing Then
            dialog.Owner = owner
        ElseIf ownerHwnd.HasValue AndAlso ownerHwnd.Value <> IntPtr.Zero Then
            Dim helper As New WindowInteropHelper(dialog) With {.Owner = ownerHwnd.Value}
        Else
            dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If

        Dim closedByViewModel As Boolean = False
        Dim closeHandler As EventHandler(Of CloseEventArgs) = Sub(sender, e)
                                                                  closedByViewModel = True
                                                                  dialog.DialogResult = Not viewModel.CancelButton
                                                              End Sub
        AddHandler viewModel.CloseEvent, closeHandler
        ' The window's own close button asks the view model, whose Closing handlers may keep it open.
        AddHandler dialog.Closing, Sub(sender, e)
                                       If Not closedByViewModel Then
                                           e.Cancel = True
                                           dialog.Dispatcher.BeginInvoke(Sub() viewModel.Close(True))
                                       End If
                                   End Sub
        Try
            Return dialog.ShowDialog()
        Finally
            RemoveHandler viewModel.CloseEvent, closeHandler
        End Try
    End Function

    ''' <summary>
    ''' The view of a view model: MIVETIA.MaxxClient.ViewModel.X.NameViewModel is shown by
    ''' MIVETIA.MaxxClient.View.X.NameView; the settings and mail view models have views of other names.
    ''' </summary>
    Friend Shared Function CreateView(viewModel As Object) As FrameworkElement
        Dim viewName As String
        If TypeOf viewModel Is MaxxBoxxSettingViewModel Then
            viewName = GetType(View.BoxxSettingView).FullName
        ElseIf TypeOf viewModel Is EmailViewModel Then
            viewName = GetType(View.Email.EmailMainView).FullName
        Else
            Dim name = viewModel.GetType().FullName
            viewName = name.Replace(".ViewModel.", ".View.")
            If viewName.EndsWith("ViewModel") Then viewName = viewName.Substring(0, viewName.Length - "Model".Length)
        End If
        Dim viewType = GetType(UIFunction).Assembly.GetType(viewName, True)
        Return CType(Activator.CreateInstance(viewType), FrameworkElement)
    End Function

    Public Shared Sub ShowException(ex As Exception)
        System.Windows.MessageBox.Show(ex.Message, "maxx", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Public Shared Sub ShowMessageBoxInfo(message As String)
        System.Windows.MessageBox.Show(message, "maxx", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Public Shared Sub ShowMessageBoxError(message As String)
        System.Windows.MessageBox.Show(message, "maxx", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

End Class
