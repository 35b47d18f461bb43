' Builds a vertical stack of label-and-editor rows, one for each selected and visible filter
' parameter, and rebuilds the whole stack whenever FilterSettings is assigned or raises its
' refresh event. Each editor binds two-way to a path on Source. The ParameterAttribute picks the
' editor: a combo box when an ItemsSource path is set, a multi-select drop-down for
' Mehrfachzuordnung, a von/bis picker pair for DateTime types, or a text box for String. Pressing
' Return in an editor invokes EnterKeyDown on the ViewModelBase taken from DataContext at build
' time. MaxxComboBox is the combo box used here. It hooks its DeleteButton and ComboHeader
' template parts in OnApplyTemplate, detaches them on Unloaded and reattaches them on Loaded.
Imports MIVETIA.MaxxClient.ViewModel
Imports MIVETIA.MaxxClient.Filter
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports C1.WPF
Imports System.Windows.Data

Public Class FilterUserControl
    Inherits WrapPanel
    Implements IDisposable

    ' To detect redundant calls
    Private disposedValue As Boolean

    ''' <summary>
    ''' Source is copied into each editor Binding when the rows are generated and has no change
    ''' callback. Assigning a new Source alone leaves existing editors bound to the previous object
    ''' until the next rebuild.
    ''' </summary>
    Public Shared ReadOnly SourceProperty As DependencyProperty = DependencyProperty.Register("Source", GetType(Object), GetType(FilterUserControl), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' The default value is Nothing, and the callback runs on every change, including a change to
    ''' Nothing.
    ''' </summary>
    Public Shared ReadOnly FilterSettingsProperty As DependencyProperty = DependencyProperty.Register("FilterSettings", GetType(FilterSetting), GetType(FilterUserControl), New PropertyMetadata(AddressOf OnFilterSettingsChanged))

    Public Property Source() As Object
        Get
            Return GetValue(SourceProperty)
        End Get
        Set(value As Object)
            SetValue(SourceProperty, value)
        End Set
    End Property
    Public Property FilterSettings() As FilterSetting
        Get
            Return TryCast(GetValue(FilterSettingsProperty), FilterSetting)
        End Get
        Set(value As FilterSetting)
            SetValue(FilterSettingsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Routes the shared dependency-property callback to the owning instance, which does the actual
    ''' work.
    ''' </summary>
    Private Shared Sub OnFilterSettingsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d IsNot Nothing Then
            DirectCast(d, FilterUserControl).FilterChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Moves the refresh subscription from the old settings object to the new one, so an earlier
    ''' FilterSettings can no longer trigger rebuilds of this control. Setting Nothing only
    ''' unsubscribes and leaves the current rows in place. DataContext must be a ViewModelBase or
    ''' Nothing here, because DirectCast throws InvalidCastException for any other type.
    ''' </summary>
    Protected Overridable Sub FilterChanged(e As DependencyPropertyChangedEventArgs)
        If e.OldValue IsNot Nothing Then
            RemoveHandler DirectCast(e.OldValue, FilterSetting).RefreshFilterSettingEvent, AddressOf RefreshFilter
        End If
        If e.NewValue IsNot Nothing Then
            AddHandler DirectCast(e.NewValue, FilterSetting).RefreshFilterSettingEvent, AddressOf RefreshFilter
            GenerateParameters(Me, DirectCast(DataContext, ViewModelBase))
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every row from scratch. Entered values survive because each editor has already
    ''' pushed them to Source through its PropertyChanged-triggered two-way binding.
    ''' </summary>
    Private Sub RefreshFilter(sender As Object, e As EventArgs)
        GenerateParameters(Me, DirectCast(DataContext, ViewModelBase))
    End Sub

    ''' <summary>
    ''' Each parameter gets its own grid: an 85-pixel label column, a 200-pixel editor column and a
    ''' single 30-pixel row.
    ''' </summary>
    Private Shared Function CreateGrid() As Grid
        Dim newGrid = New Grid
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
                .Width = New GridLength(85, GridUnitType.Pixel)
             })
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
                .Width = New GridLength(200, GridUnitType.Pixel)
             })
        newGrid.RowDefinitions.Add(New RowDefinition() With {
                .Height = New GridLength(30, GridUnitType.Pixel)
             })

        Return newGrid
    End Function

    ''' <summary>
    ''' Clears the children and merged dictionaries before adding new ones, so repeated refreshes do
    ''' not accumulate rows or duplicate style dictionaries. FilterSettings must be non-null; the
    ''' only callers run after a non-null settings object has been assigned.
    ''' </summary>
    Private Shared Sub GenerateParameters(ByVal userControl As FilterUserControl, ByVal VM As ViewModelBase)
        userControl.Children.Clear()
        userControl.Orientation = Orientation.Vertical
        userControl.Resources.MergedDictionaries.Clear()
        Dim mergeDictionary As New ResourceDictionary()
        ' The resources loaded from this dictionary are looked up by key in
        ' GenerateDropDownControl: a style, an item template and BooleanToVisibilityConverter.
        mergeDictionary.Source = New Uri("/MIVETIA.MaxxClient;component/Style/Style.xaml", UriKind.RelativeOrAbsolute)
        userControl.Resources.MergedDictionaries.Add(mergeDictionary)
        ' Counts generated parameters and is passed as the Grid.Row of each row's children.
        Dim zaehler As Int32 = 0

        ' Only parameters that are both IsSelected and IsVisible produce a row, in their
        ' collection order. If none qualify, the panel stays empty.
        For Each parameter In userControl.FilterSettings.Parameters.Where(Function(p) p.IsSelected AndAlso p.IsVisible)
            ' A null or empty Enabled path yields Nothing, and the editor then keeps its default
            ' IsEnabled value.
            Dim enabledSourceBinding = GetBindingOneWay(parameter.ParameterAttribute.Enabled, userControl.Source)

            Dim parameterGrid = CreateGrid()
            ' This Binding has no Source, so the command path resolves against the button's
            ' inherited DataContext, not against Source.
            If Not String.IsNullOrEmpty(parameter.ParameterAttribute.HyperlinkCommand) Then

                Dim hyperlinkButton = New MaxxHyperlinkButton With {
                    .Content = parameter.DisplayNameFilter & ":"
                }
                hyperlinkButton.SetBinding(Primitives.ButtonBase.CommandProperty, New Binding(parameter.ParameterAttribute.HyperlinkCommand))

                Grid.SetRow(hyperlinkButton, zaehler)
                parameterGrid.Children.Add(hyperlinkButton)
            Else
                parameterGrid.Children.Add(GenerateHeader(parameter.DisplayNameFilter, zaehler))
            End If

            ' The checks run in this order, so a non-empty ItemsSource wins even for a
            ' Mehrfachzuordnung or DateTime parameter. A parameter that matches none of the
            ' branches gets only its label.
            If Not String.IsNullOrEmpty(parameter.ParameterAttribute.ItemsSource) Then
                Dim parameterComboBox = New MaxxComboBox()

                ' One binding object serves both modes below. It goes either to Text or to
                ' SelectedItem, never to both.
                Dim comboBinding = New Binding(parameter.BindingPath) With {
                    .Mode = BindingMode.TwoWay,
                    .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
                    .ValidatesOnDataErrors = True,
                    .Source = userControl.Source
                }

                ' In editable mode free text is written to the path. Otherwise only a selected
                ' item from the bound list reaches Source.
                If parameter.ParameterAttribute.Sonderfunktion = Sonderfunktion.EditableComboBox Then
                    parameterComboBox.IsEditable = True
                    parameterComboBox.SetBinding(C1.WPF.C1ComboBox.TextProperty, comboBinding)
                Else
                    parameterComboBox.SetBinding(C1.WPF.C1ComboBox.SelectedItemProperty, comboBinding)
                End If

                parameterComboBox.SetBinding(ItemsControl.ItemsSourceProperty, New Binding(parameter.ParameterAttribute.ItemsSource) With {
                    .Source = userControl.Source
                 })
                If enabledSourceBinding IsNot Nothing Then
                    parameterComboBox.SetBinding(UIElement.IsEnabledProperty, enabledSourceBinding)
                End If

                ' Return invokes EnterKeyDown only while the drop-down is closed, so confirming an
                ' item in the open list does not also start the view-model action. VM is captured
                ' here, so a later DataContext change takes effect only after a rebuild.
                AddHandler parameterComboBox.KeyUp,
                    Sub(sender As Object, e As KeyEventArgs)

                        If Not parameterComboBox.IsDropDownOpen Then
                            If e.Key = Key.Return Then
                                VM.EnterKeyDown.Invoke()
                            End If
                        End If
                    End Sub

                ' MaxxComboBox reads this flag in OnApplyTemplate. Setting it here, before the
                ' control is added, lets the template see the value.
                parameterComboBox.ShowDeleteButton = parameter.ParameterAttribute.ShowDeleteButtonListen

                Grid.SetRow(parameterComboBox, zaehler)
                Grid.SetColumn(parameterComboBox, 1)
                parameterGrid.Children.Add(parameterComboBox)
            ElseIf parameter.ParameterAttribute.Sonderfunktion = Sonderfunktion.Mehrfachzuordnung Then

                ' The drop-down resolves its bindings through its DataContext, which
                ' GenerateDropDownControl sets to Source.
                Dim dropdownControl = GenerateDropDownControl(parameter, userControl.Source, mergeDictionary)

                If enabledSourceBinding IsNot Nothing Then
                    dropdownControl.SetBinding(UIElement.IsEnabledProperty, enabledSourceBinding)
                End If

                Grid.SetRow(dropdownControl, zaehler)
                Grid.SetColumn(dropdownControl, 1)
                parameterGrid.Children.Add(dropdownControl)

            ElseIf _
                GetType(DateTime).IsAssignableFrom(parameter.ParameterDataType) Or
                GetType(Nullable(Of DateTime)).IsAssignableFrom(parameter.ParameterDataType) Or
                GetType(DateTime).IsAssignableFrom(parameter.ParameterDataType) Then

                ' DateTime and Nullable(Of DateTime) parameters get two pickers. The first is
                ' bound to BindingPath and the second to the attribute's BisProperty.
                Dim dateTimeFilterVon = New C1.WPF.DateTimeEditors.C1DateTimePicker()

                dateTimeFilterVon.SetBinding(C1.WPF.DateTimeEditors.C1DateTimePicker.DateTimeProperty, New Binding(parameter.BindingPath) With {
                    .Mode = BindingMode.TwoWay,
                    .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
                    .ValidatesOnDataErrors = True,
                    .Source = userControl.Source
                })

                If enabledSourceBinding IsNot Nothing Then
                    dateTimeFilterVon.SetBinding(UIElement.IsEnabledProperty, enabledSourceBinding)
                End If

                ' Allowing null lets either end of the range be left empty.
                dateTimeFilterVon.AllowNull = True

                Dim dateTimeFilterBis = New C1.WPF.DateTimeEditors.C1DateTimePicker()

                dateTimeFilterBis.SetBinding(C1.WPF.DateTimeEditors.C1DateTimePicker.DateTimeProperty, New Binding(parameter.ParameterAttribute.BisProperty) With {
                    .Mode = BindingMode.TwoWay,
                    .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
                    .ValidatesOnDataErrors = True,
                    .Source = userControl.Source
                })
                dateTimeFilterBis.AllowNull = True

                If enabledSourceBinding IsNot Nothing Then
                    dateTimeFilterBis.SetBinding(UIElement.IsEnabledProperty, enabledSourceBinding)
                End If

                Dim vonBisGrid = CreateVonBisGrid(dateTimeFilterVon, dateTimeFilterBis)

                Grid.SetRow(vonBisGrid, zaehler)
                ' WPF places a column index beyond the last defined column into the last column,
                ' so the pair lands in the 200-pixel editor column.
                Grid.SetColumn(vonBisGrid, 2)

                ' Both pickers get the Return handler, so Return in either end triggers the
                ' view-model action.
                HandlerEnterKeyDown(VM, dateTimeFilterVon)
                HandlerEnterKeyDown(VM, dateTimeFilterBis)

                parameterGrid.Children.Add(vonBisGrid)

            ElseIf parameter.ParameterDataType = GetType(String) Then
                Dim parameterTextBox = New MaxxTextBox

                parameterTextBox.SetBinding(TextBox.TextProperty, New Binding(parameter.BindingPath) With {
                    .Mode = BindingMode.TwoWay,
                    .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
                    .ValidatesOnDataErrors = True,
                    .Source = userControl.Source
                  })

                ' Maps the attribute's input category onto the text box's own enum. For example,
                ' Ziffern becomes Integer. Any unlisted value leaves the text box's default
                ' DataType.
                Select Case parameter.ParameterAttribute.DataType
                    Case MIVETIA.ColumnDisplayAttribute.MIVETIADataType.BuchstabenUndZiffern
                        CType(parameterTextBox, MaxxTextBox).DataType = MaxxTextBox.MIVETIADataType.BuchstabenUndZiffern
                    Case MIVETIA.ColumnDisplayAttribute.MIVETIADataType.Ziffern
                        CType(parameterTextBox, MaxxTextBox).DataType = MaxxTextBox.MIVETIADataType.Integer
                    Case MIVETIA.ColumnDisplayAttribute.MIVETIADataType.Buchstaben
                        CType(parameterTextBox, MaxxTextBox).DataType = MaxxTextBox.MIVETIADataType.NurBuchstaben
                End Select

                If enabledSourceBinding IsNot Nothing Then
                    parameterTextBox.SetBinding(UIElement.IsEnabledProperty, enabledSourceBinding)
                End If
                Grid.SetRow(parameterTextBox, zaehler)
                Grid.SetColumn(parameterTextBox, 1)

                HandlerEnterKeyDown(VM, parameterTextBox)
                parameterGrid.Children.Add(parameterTextBox)
            End If

            userControl.Children.Add(parameterGrid)
            ' WPF places a Grid.Row beyond the single defined row into that last row, so every
            ' child still sits in row 0 of its own grid.
            zaehler = zaehler + 1
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null or empty path, which tells each caller to skip the IsEnabled
    ''' binding.
    ''' </summary>
    Private Shared Function GetBindingOneWay(Pfad As String, Source As Object) As Binding
        If Pfad IsNot Nothing AndAlso Not String.IsNullOrEmpty(Pfad) Then
            Return New Binding(Pfad) With {
                .Mode = BindingMode.OneWay,
                .Source = Source
            }
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses PreviewKeyDown, which tunnels, so the view model sees Return before the element handles
    ''' it. The event is not marked handled, so the element still gets the key. Focus is then
    ''' returned to the element, keeping the cursor in the editor after the action.
    ''' </summary>
    Private Shared Sub HandlerEnterKeyDown(VM As ViewModelBase, FrameworkElement As FrameworkElement)
        AddHandler FrameworkElement.PreviewKeyDown,
                Sub(sender As Object, e As KeyEventArgs)
                    Select Case e.Key
                        Case Windows.Input.Key.Return
                            VM.EnterKeyDown.Invoke()
                            FrameworkElement.Focus()
                    End Select
                End Sub
    End Sub


    ''' <summary>
    ''' A DownOnly Viewbox capped at 85 pixels shrinks a long label to fit the label column but
    ''' never enlarges short text. The colon is appended here, so callers pass the bare display
    ''' name.
    ''' </summary>
    Private Shared Function GenerateHeader(text As String, zaehler As Integer) As Viewbox

        Dim headerViewBox = New Viewbox() With {
            .MaxWidth = 85,
            .StretchDirection = StretchDirection.DownOnly,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Center
        }

        Dim headerLabel = New TextBlock() With {
            .Text = text & ":"
        }

        headerLabel.Foreground = New Media.SolidColorBrush(Media.Colors.Black)
        headerLabel.TextWrapping = TextWrapping.Wrap

        headerViewBox.Child = headerLabel

        Grid.SetRow(headerViewBox, zaehler)
        Grid.SetColumn(headerViewBox, 0)

        Return headerViewBox
    End Function

    ''' <summary>
    ''' Every binding created here without a Source resolves against the drop-down's DataContext,
    ''' which is set to source and inherited by the list box and check box. For a BindingPath of
    ''' "X", the header binds to "X.HeaderInfo" and the tooltip to "X.ToolTip", while the list shows
    ''' the items of "X" itself. Tag keeps the raw path.
    ''' </summary>
    Private Shared Function GenerateDropDownControl(parameter As ParameterSetting, source As Object, styleResources As ResourceDictionary) As MaxxDropDown
        Dim dropDown As New MaxxDropDown

        ' The style and item template come by key from the Style.xaml dictionary that
        ' GenerateParameters merged.
        dropDown.Style = styleResources("MehrfachzuordnungDeleteButtonStyle")

        dropDown.SetBinding(C1.WPF.C1HeaderedContentControl.HeaderProperty, New Binding(String.Format("{0}.HeaderInfo", parameter.BindingPath)))
        dropDown.SetBinding(FrameworkElement.ToolTipProperty, New Binding(String.Format("{0}.ToolTip", parameter.BindingPath)))
        dropDown.DataContext = source
        dropDown.Tag = parameter.BindingPath

        Dim itemsListBox = New MaxxDropDownListBox()
        itemsListBox.SetBinding(ItemsControl.ItemsSourceProperty, New Binding(parameter.BindingPath))
        itemsListBox.Background = New Media.SolidColorBrush(System.Windows.Media.Colors.White)
        itemsListBox.ItemTemplate = styleResources("SelektiertItemTemplate")


        ' A non-empty PropertyNameAlleZutreffend adds a check box row under the list. The list
        ' takes the star row and the check box the auto-sized row, so the check box keeps its
        ' natural height.
        If Not String.IsNullOrEmpty(parameter.ParameterAttribute.PropertyNameAlleZutreffend) Then
            Dim contentGrid = New Grid
            contentGrid.RowDefinitions.Add(New RowDefinition() With
                                {
                            .Height = New GridLength(1, GridUnitType.Star)
                                    })
            contentGrid.RowDefinitions.Add(New RowDefinition() With
                                    {
                               .Height = New GridLength(1, GridUnitType.Auto)
                                   })

            contentGrid.Children.Add(itemsListBox)
            Grid.SetRow(itemsListBox, 0)
            Grid.SetColumn(itemsListBox, 0)


            Dim bd As New Border
            bd.BorderBrush = New Media.SolidColorBrush(System.Windows.Media.Colors.Black)
            ' The zero top edge lets the border join the list box above it without a doubled line.
            bd.BorderThickness = New Thickness(1, 0, 1, 1)
            bd.Background = New Media.SolidColorBrush(System.Windows.Media.Colors.White)
            ' The whole check box row is shown or collapsed through a boolean property on the
            ' source, converted by the shared converter.
            bd.SetBinding(UIElement.VisibilityProperty, New Binding(parameter.ParameterAttribute.PropertyNameAlleZutreffendVisibility) With {
                .Mode = BindingMode.OneWay,
                .Converter = styleResources("BooleanToVisibilityConverter")
            })

            Dim alleCheckBox = New CheckBox With {
                .VerticalAlignment = VerticalAlignment.Center,
                .VerticalContentAlignment = VerticalAlignment.Center,
                .Content = "Alle zutreffend",
                .Margin = New Thickness(6, 3, 1, 3)
            }

            alleCheckBox.SetBinding(Primitives.ToggleButton.IsCheckedProperty, New Binding(parameter.ParameterAttribute.PropertyNameAlleZutreffend))

            bd.Child = alleCheckBox

            contentGrid.Children.Add(bd)
            Grid.SetRow(bd, 1)
            Grid.SetColumn(bd, 0)

            dropDown.Content = contentGrid

        Else
            dropDown.Content = itemsListBox
        End If


        Return dropDown
    End Function

    ''' <summary>
    ''' Builds four columns: Auto, Star, Auto, Star. Column 0 stays empty, so its auto width
    ''' collapses to zero. The von element goes into column 1, the "bis" label into column 2 and the
    ''' bis element into column 3. The two star columns split the remaining width equally between
    ''' the pickers.
    ''' </summary>
    Private Shared Function CreateVonBisGrid(vonElement As FrameworkElement, bisElement As FrameworkElement) As Grid
        Dim vonBisGrid = New Grid()
        vonBisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
                    .Width = New GridLength(1, GridUnitType.Auto)
                })
        vonBisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
                    .Width = New GridLength(1, GridUnitType.Star)
                })
        vonBisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
                    .Width = New GridLength(1, GridUnitType.Auto)
                })
        vonBisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
                    .Width = New GridLength(1, GridUnitType.Star)
                })

        Dim bisLabel = New TextBlock() With {.Text = "bis", .Margin = New Thickness(2, 1, 2, 1)}
        bisLabel.Foreground = New Media.SolidColorBrush(Media.Colors.Black)

        vonElement.HorizontalAlignment = HorizontalAlignment.Stretch
        bisElement.HorizontalAlignment = HorizontalAlignment.Stretch

        Grid.SetColumn(vonElement, 1)
        vonBisGrid.Children.Add(vonElement)

        Grid.SetColumn(bisLabel, 2)
        vonBisGrid.Children.Add(bisLabel)

        Grid.SetColumn(bisElement, 3)
        vonBisGrid.Children.Add(bisElement)

        Return vonBisGrid
    End Function

    ''' <summary>
    ''' Only marks the instance as disposed, once. Later calls find the flag set and change nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' Extends the C1 combo box with a delete button and keyboard rules. Typing opens the list, Back or
''' Delete clear the selection when the box is not editable, and Tab with a selection moves focus
''' on.
''' </summary>
Public Class MaxxComboBox
    Inherits C1.WPF.C1ComboBox

    ''' <summary>
    ''' Both template-part fields stay Nothing until OnApplyTemplate finds the named parts.
    ''' </summary>
    Private _deleteButton As Button
    Private _textBox As C1.WPF.C1TextEditableContentControl

    Public Sub New()
        ' Although the handler's name says KeyUp, it is attached to PreviewKeyDown and runs as the
        ' key goes down, before the template parts react.
        AddHandler Me.PreviewKeyDown, AddressOf MIVETIAComboBox_KeyUp
        AddHandler Me.Unloaded, AddressOf maxxComboBox_Unloaded
        AddHandler Me.Loaded, AddressOf maxxComboBox_Loaded
        _deleteButton = Nothing
        _textBox = Nothing
    End Sub

    ''' <summary>
    ''' ShowDeleteButton is read only here, so changing it after the template is applied does not
    ''' collapse or restore the button. The template is expected to supply a ComboHeader part,
    ''' because its handlers are attached without a null check.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        _deleteButton = CType(Me.GetTemplateChild("DeleteButton"), Button)
        _textBox = CType(Me.GetTemplateChild("ComboHeader"), C1.WPF.C1TextEditableContentControl)


        If (Not _deleteButton Is Nothing) Then
            If (Not _deleteButton Is Nothing) AndAlso ShowDeleteButton = False Then
                _deleteButton.Visibility = Visibility.Collapsed
            End If
            AddHandler _deleteButton.Click, AddressOf ButtonClick
        End If

        AddHandler _textBox.TextBoxKeyDown, AddressOf TextBoxKeyDown
        AddHandler _textBox.GotKeyboardFocus, AddressOf GotKeyboardFocusTextBox
        MyBase.OnApplyTemplate()
    End Sub

    ''' <summary>
    ''' Suppresses the dashed focus rectangle on the header text whenever it receives keyboard
    ''' focus.
    ''' </summary>
    Private Sub GotKeyboardFocusTextBox(sender As Object, e As EventArgs)
        _textBox.FocusVisualStyle = Nothing
    End Sub
    ''' <summary>
    ''' Performs exactly one of two actions. With SetSelectedItemNothing True (the default), it
    ''' clears the selection. Otherwise it raises DeleteButtonPressed and leaves the clearing to
    ''' subscribers.
    ''' </summary>
    Private Sub ButtonClick(sender As Object, e As EventArgs)
        If SetSelectedItemNothing Then
            SelectedItem = Nothing
            Return
        End If

        RaiseEvent DeleteButtonPressed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' When the box is not editable, Delete and Back are marked handled so the header text cannot
    ''' be altered; clearing the selection is left to the PreviewKeyDown handler. Tab with a
    ''' selection closes the list and moves focus to the next element. Without a selection, Tab
    ''' keeps its default behavior.
    ''' </summary>
    Private Sub TextBoxKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Delete Or e.Key = Key.Back Then
            If Not Me.IsEditable Then
                e.Handled = True
            End If
        End If

        If e.Key = System.Windows.Input.Key.Tab Then
            If Not SelectedItem Is Nothing Then
                Me.IsDropDownOpen = False
                Dim requestNext As New TraversalRequest(FocusNavigationDirection.Next)
                DirectCast(Me, UIElement).MoveFocus(requestNext)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any key except Back, Delete, Return, Escape and Tab opens the list, so typing starts a
    ''' search in it. Back and Delete clear the selection only in non-editable mode with
    ''' SetSelectedItemNothing True. In editable mode they edit the text normally.
    ''' </summary>
    Private Sub MIVETIAComboBox_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Back, Key.Delete
                If Not Me.IsEditable Then
                    If SetSelectedItemNothing Then
                        SelectedItem = Nothing
                        Return
                    End If
                End If
            Case Key.Return, Key.Escape, Key.Tab
                'do Nothing
            Case Else
                If Not IsDropDownOpen Then
                    IsDropDownOpen = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Detaching on Unloaded keeps the template parts from holding handlers while the box is out of
    ''' the tree. The Loaded handler restores them.
    ''' </summary>
    Private Sub maxxComboBox_Unloaded(sender As Object, e As RoutedEventArgs)
        If Not _deleteButton Is Nothing Then
            RemoveHandler _deleteButton.Click, AddressOf ButtonClick
        End If

        If Not _textBox Is Nothing Then
            RemoveHandler _textBox.TextBoxKeyDown, AddressOf TextBoxKeyDown
            RemoveHandler _textBox.GotKeyboardFocus, AddressOf GotKeyboardFocusTextBox
        End If
    End Sub

    ''' <summary>
    ''' Reattaches the template part handlers after a reload; each is removed first so it is
    ''' attached only once.
    ''' </summary>
    Private Sub maxxComboBox_Loaded(sender As Object, e As RoutedEventArgs)
        If Not _deleteButton Is Nothing Then
            RemoveHandler _deleteButton.Click, AddressOf ButtonClick
            AddHandler _deleteButton.Click, AddressOf ButtonClick
        End If

        If Not _textBox Is Nothing Then
            RemoveHandler _textBox.TextBoxKeyDown, AddressOf TextBoxKeyDown
            AddHandler _textBox.TextBoxKeyDown, AddressOf TextBoxKeyDown
            RemoveHandler _textBox.GotKeyboardFocus, AddressOf GotKeyboardFocusTextBox
            AddHandler _textBox.GotKeyboardFocus, AddressOf GotKeyboardFocusTextBox
        End If
    End Sub

    ''' <summary>
    ''' The default is False, so the delete button is hidden unless a caller enables it before the
    ''' template is applied.
    ''' </summary>
    Public Shared ReadOnly ShowDeleteButtonProperty As DependencyProperty = DependencyProperty.Register("ShowDeleteButton", GetType(Boolean), GetType(MaxxComboBox), New PropertyMetadata(False))
    Public Property ShowDeleteButton() As Boolean
        Get
            Return GetValue(ShowDeleteButtonProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowDeleteButtonProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Raised only when SetSelectedItemNothing is False and the delete button is clicked.
    ''' </summary>
    Public Event DeleteButtonPressed As EventHandler(Of EventArgs)

    ''' <summary>
    ''' The default is True, so the delete button and the Back and Delete keys clear SelectedItem
    ''' directly.
    ''' </summary>
    Public Shared ReadOnly SetSelectedItemNothingProperty As DependencyProperty = DependencyProperty.Register("SetSelectedItemNothing", GetType(Boolean), GetType(MaxxComboBox), New PropertyMetadata(True))
    Public Property SetSelectedItemNothing() As Boolean
        Get
            Return GetValue(SetSelectedItemNothingProperty)
        End Get
        Set(value As Boolean)
            SetValue(SetSelectedItemNothingProperty, value)
        End Set
    End Property
End Class
