' Shows a view model and its content in a borderless, topmost modal WPF window, and returns a task
' with the user's answer. Every open dialog's content is kept in a shared list, and the main
' window is dimmed while that list is not empty. The window is closed from the view model's
' WindowClosed event. That handler completes the task and then sets DialogResult, which ends the
' blocking ShowDialog call.
Imports System
Imports System.Windows
Imports System.Windows.Markup
Imports System.Threading.Tasks

Namespace POS.Touch
    Public Class DialogWindow
        ''' <summary>
        ''' Acts as a stack across all dialogs: each call pushes its content, and each WindowClosed
        ''' pops the last entry. Nested dialogs therefore have to close in reverse order of opening
        ''' for the count to stay matched.
        ''' </summary>
        Private Shared _genOpenWindows As New List(Of FrameworkElement)

#Region "ShowDialogWindow"
        Public Shared Function ShowDialogWindow(DataContext As ViewModelBase, Content As FrameworkElement) As Task(Of Boolean)
            Return ShowDialogWindow(DataContext, Content, False)
        End Function

        ''' <summary>
        ''' Uses the resource key "WindowStyle" from the content's own resources.
        ''' </summary>
        Public Shared Function ShowDialogWindow(DataContext As ViewModelBase, Content As FrameworkElement, FullScreen As Boolean) As Task(Of Boolean)
            Return ShowDialogWindow(DataContext, Content, FullScreen, "WindowStyle")
        End Function

        Public Shared Function ShowDialogWindow(DataContext As ViewModelBase, Content As FrameworkElement, FullScreen As Boolean, StyleName As String) As Task(Of Boolean)

            ' Completed only inside the WindowClosed handler. The result is True unless the view
            ' model's AbbrechenButton flag is set.
            Dim _genTaskCompletionSource As New TaskCompletionSource(Of Boolean)

            Dim _objControl As Window = New Window()
            _objControl.ShowInTaskbar = False

            _objControl.Topmost = True

            ' For example, with two dialogs open the count is 2, so the first close leaves it at 1
            ' and the main window stays at 0.5 opacity.
            _genOpenWindows.Add(Content)

            If ParentWindow.MainWindow IsNot Nothing Then
                ParentWindow.MainWindow.Opacity = 0.5
            End If

            _objControl.ResizeMode = ResizeMode.NoResize
            _objControl.Title = DataContext.Titel
            _objControl.DataContext = DataContext
            _objControl.WindowStyle = WindowStyle.None
            _objControl.Content = Content
            _objControl.Language = XmlLanguage.GetLanguage("de-DE")
            ' Caps the size to the desktop work area, so a SizeToContent window can't grow past
            ' the screen.
            _objControl.MaxHeight = SystemParameters.WorkArea.Height
            _objControl.MaxWidth = SystemParameters.WorkArea.Width
            ' Window style.
            If FullScreen Then
                _objControl.WindowState = WindowState.Maximized
                _objControl.SizeToContent = SizeToContent.Manual
            Else
                _objControl.SizeToContent = SizeToContent.WidthAndHeight
            End If
            ' A missing key makes the ResourceDictionary lookup return Nothing, and the window
            ' then has no explicit style.
            _objControl.Style = CType(Content.Resources(StyleName), Style)

            AddHandler DataContext.WindowClosed, Sub(Sender, Args)
                                                     ' Removes the last entry, not necessarily this
                                                     ' call's Content.
                                                     If _genOpenWindows.Count > 0 Then _genOpenWindows.Remove(_genOpenWindows.Last)
                                                     If ParentWindow.MainWindow IsNot Nothing AndAlso _genOpenWindows.Count = 0 Then ParentWindow.MainWindow.Opacity = 1
                                                     If DataContext.AbbrechenButton = False Then
                                                         _genTaskCompletionSource.TrySetResult(True)
                                                     Else
                                                         _genTaskCompletionSource.TrySetResult(False)
                                                     End If
                                                     ' Setting DialogResult on a window shown with
                                                     ' ShowDialog closes it. The HasValue check makes
                                                     ' sure it is set only once.
                                                     If Not _objControl.DialogResult.HasValue Then _objControl.DialogResult = True
                                                 End Sub

            _objControl.WindowStartupLocation = WindowStartupLocation.CenterScreen
            ' Blocks until the window closes. When the close comes through WindowClosed, the task
            ' below has already completed by the time it is returned.
            _objControl.ShowDialog()

            Return _genTaskCompletionSource.Task

        End Function

#End Region

    End Class
End Namespace
