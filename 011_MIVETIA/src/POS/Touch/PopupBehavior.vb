Imports System.Windows.Controls.Primitives

Namespace POS.Touch
    ''' <summary>
    ''' Attached to a toggle button: ChildPopup is the popup it opens. The popup is placed below
    ''' the button, and a click outside the popup closes it.
    ''' </summary>
    Public NotInheritable Class PopupBehavior

        Public Shared ReadOnly ChildPopupProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ChildPopup", GetType(Popup), GetType(PopupBehavior), New PropertyMetadata(Nothing, AddressOf OnChildPopupChanged))

        Public Shared Function GetChildPopup(Element As DependencyObject) As Popup
            Return CType(Element.GetValue(ChildPopupProperty), Popup)
        End Function

        Public Shared Sub SetChildPopup(Element As DependencyObject, Value As Popup)
            Element.SetValue(ChildPopupProperty, Value)
        End Sub

        Private Shared Sub OnChildPopupChanged(Element As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim objPopup = TryCast(e.NewValue, Popup)
            Dim objTarget = TryCast(Element, UIElement)
            If objPopup Is Nothing OrElse objTarget Is Nothing Then Exit Sub
            objPopup.PlacementTarget = objTarget
            objPopup.Placement = PlacementMode.Bottom
            objPopup.StaysOpen = False
        End Sub

    End Class
End Namespace
