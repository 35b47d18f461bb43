' Stand-in for ComponentOne C1.WPF.4: numeric box, a standard WPF Control whose template holds
' a C1TextBoxBase part named "Text" bound two-way to Value.

Public Class C1NumericBox
    Inherits Control

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(C1NumericBox), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Shared ReadOnly SelectOnFocusProperty As DependencyProperty = DependencyProperty.Register("SelectOnFocus", GetType(SelectOnFocusCondition), GetType(C1NumericBox), New PropertyMetadata(SelectOnFocusCondition.Never))

    Shared Sub New()
        Dim objText As New FrameworkElementFactory(GetType(C1TextBoxBase), "Text")
        objText.SetBinding(TextBox.TextProperty, New Binding("Value") With {.RelativeSource = RelativeSource.TemplatedParent, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
        ' The template is a bare text box bound to Value, with no spin buttons and no Minimum or
        ' Maximum, unlike ComponentOne's numeric box.
        TemplateProperty.OverrideMetadata(GetType(C1NumericBox), New FrameworkPropertyMetadata(New ControlTemplate(GetType(C1NumericBox)) With {.VisualTree = objText}))
    End Sub

    Public Property Value As Double
        Get
            Return CDbl(GetValue(ValueProperty))
        End Get
        Set(value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>When the text is selected as the box gets the focus.</summary>
    Public Property SelectOnFocus As SelectOnFocusCondition
        Get
            Return CType(GetValue(SelectOnFocusProperty), SelectOnFocusCondition)
        End Get
        Set(value As SelectOnFocusCondition)
            SetValue(SelectOnFocusProperty, value)
        End Set
    End Property

    Private ReadOnly Property TextPart As TextBox
        Get
            ApplyTemplate()
            Return TryCast(GetTemplateChild("Text"), TextBox)
        End Get
    End Property

    Public Property SelectionStart As Integer
        Get
            Return If(TextPart Is Nothing, 0, TextPart.SelectionStart)
        End Get
        Set(value As Integer)
            If TextPart IsNot Nothing Then TextPart.SelectionStart = Math.Min(value, TextPart.Text.Length)
        End Set
    End Property

    Public Property SelectionLength As Integer
        Get
            Return If(TextPart Is Nothing, 0, TextPart.SelectionLength)
        End Get
        Set(value As Integer)
            If TextPart IsNot Nothing Then TextPart.SelectionLength = value
        End Set
    End Property

    ''' <summary>Selects length characters from start (clipped to the text).</summary>
    Public Sub [Select](start As Integer, length As Integer)
        If TextPart Is Nothing Then Return
        Dim intStart = Math.Min(start, TextPart.Text.Length)
        TextPart.Select(intStart, Math.Min(length, TextPart.Text.Length - intStart))
    End Sub

    Protected Overrides Sub OnGotKeyboardFocus(e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        MyBase.OnGotKeyboardFocus(e)
        If TextPart Is Nothing Then Return
        If e.NewFocus Is Me Then TextPart.Focus()
        If SelectOnFocus = SelectOnFocusCondition.Always Then TextPart.SelectAll()
    End Sub
End Class

''' <summary>When a box selects its text on getting the focus.</summary>
Public Enum SelectOnFocusCondition
    Never
    Always
End Enum
