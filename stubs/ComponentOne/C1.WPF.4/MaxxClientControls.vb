' Stand-in for ComponentOne C1.WPF.4: the headered control, drop-down, combo box, editable header text
' and tab control the MaxxClient screens use, derived from the standard WPF controls. The templates
' with the parts the screens look up (ArrowToggle, ComboHeader) come with the screens' styles.
Imports System.Windows.Input

<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.DataGrid")>
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.DateTimeEditors")>

''' <summary>A content control with a header, the standard HeaderedContentControl.</summary>
Public Class C1HeaderedContentControl
    Inherits HeaderedContentControl
End Class

''' <summary>Shows its header and, while IsDropDownOpen, its content in a popup.</summary>
Public Class C1DropDown
    Inherits C1HeaderedContentControl

    Public Shared ReadOnly IsDropDownOpenProperty As DependencyProperty = DependencyProperty.Register("IsDropDownOpen", GetType(Boolean), GetType(C1DropDown),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property IsDropDownOpen As Boolean
        Get
            Return CBool(GetValue(IsDropDownOpenProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsDropDownOpenProperty, value)
        End Set
    End Property
End Class

''' <summary>The standard ComboBox (Text, SelectedItem, IsEditable, IsDropDownOpen).</summary>
Public Class C1ComboBox
    Inherits ComboBox
End Class

''' <summary>
''' The editable header text of a combo box; raises TextBoxKeyDown before it handles a key itself.
''' </summary>
Public Class C1TextEditableContentControl
    Inherits TextBox

    Public Event TextBoxKeyDown As KeyEventHandler

    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        RaiseEvent TextBoxKeyDown(Me, e)
        If Not e.Handled Then MyBase.OnPreviewKeyDown(e)
    End Sub
End Class

Public Class C1TabControl
    Inherits TabControl
End Class

Public Class C1TabItem
    Inherits TabItem
End Class

Namespace DateTimeEditors
    ''' <summary>A date picker whose DateTime is the standard SelectedDate.</summary>
    Public Class C1DateTimePicker
        Inherits DatePicker

        Public Shared ReadOnly DateTimeProperty As DependencyProperty = SelectedDateProperty

        Public Property DateTime As Date?
            Get
                Return SelectedDate
            End Get
            Set(value As Date?)
                SelectedDate = value
            End Set
        End Property

        ''' <summary>An empty date is allowed (the standard picker always allows it).</summary>
        Public Property AllowNull As Boolean = True
    End Class
End Namespace
