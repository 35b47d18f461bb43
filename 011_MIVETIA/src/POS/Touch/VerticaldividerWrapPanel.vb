Imports System.Windows.Controls

Namespace POS.Touch
    ''' <summary>
    ''' Wrap panel for the tablet lists: items of ItemWidth x ItemHeight, each with
    ''' ListViewItemMargin around it, rows of RowHeaderHeight extra height at the top.
    ''' </summary>
    Public Class VerticaldividerWrapPanel
        Inherits WrapPanel

        Public Shared ReadOnly RowHeaderHeightProperty As DependencyProperty =
            DependencyProperty.Register("RowHeaderHeight", GetType(Double), GetType(VerticaldividerWrapPanel), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure))

        Public Shared ReadOnly ListViewItemMarginProperty As DependencyProperty =
            DependencyProperty.Register("ListViewItemMargin", GetType(Thickness), GetType(VerticaldividerWrapPanel), New FrameworkPropertyMetadata(New Thickness(0), FrameworkPropertyMetadataOptions.AffectsMeasure))

        Public Property RowHeaderHeight As Double
            Get
                Return CDbl(GetValue(RowHeaderHeightProperty))
            End Get
            Set(value As Double)
                SetValue(RowHeaderHeightProperty, value)
            End Set
        End Property

        Public Property ListViewItemMargin As Thickness
            Get
                Return CType(GetValue(ListViewItemMarginProperty), Thickness)
            End Get
            Set(value As Thickness)
                SetValue(ListViewItemMarginProperty, value)
            End Set
        End Property

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            ' Every child's own margin is replaced by ListViewItemMargin before measuring, so the
            ' base wrap layout includes the margin in each item's size.
            For Each objChild As UIElement In InternalChildren
                Dim objElement = TryCast(objChild, FrameworkElement)
                If objElement IsNot Nothing Then objElement.Margin = ListViewItemMargin
            Next
            Dim objSize = MyBase.MeasureOverride(constraint)
            ' Adds the header height on top of the wrapped content so the parent reserves room for
            ' it.
            Return New Size(objSize.Width, objSize.Height + RowHeaderHeight)
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            ' The base layout arranges the children in the height left under the header, clamped
            ' at 0. For example, 300 with a header of 20 gives 280.
            MyBase.ArrangeOverride(New Size(finalSize.Width, Math.Max(0, finalSize.Height - RowHeaderHeight)))
            If RowHeaderHeight > 0 Then
                For Each objChild As UIElement In InternalChildren
                    ' Takes the slot the base arrange just gave the child and moves it down by the
                    ' header height. For example, a slot at y 0 moves to y 20.
                    Dim objSlot = System.Windows.Controls.Primitives.LayoutInformation.GetLayoutSlot(CType(objChild, FrameworkElement))
                    objSlot.Offset(0, RowHeaderHeight)
                    objChild.Arrange(objSlot)
                Next
            End If
            Return finalSize
        End Function

    End Class
End Namespace
