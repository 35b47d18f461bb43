Public Class C1NumericBox
    Inherits C1.WPF.C1NumericBox

    Private _objTextBox As C1TextBoxBase

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Looks up the template part named "Text" each time the template is applied. SelectAll does nothing
    ''' until it is found.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        _objTextBox = Me.GetTemplateChild("Text")

        MyBase.OnApplyTemplate()

    End Sub

    Public Sub SelectAll()
        If _objTextBox IsNot Nothing Then
            _objTextBox.SelectAll()
        End If
    End Sub
End Class
