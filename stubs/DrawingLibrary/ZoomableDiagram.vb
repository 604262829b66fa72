' Stand-in for the drawing library's zoomable diagram, written from BundleDiagram's calls: one
' DrawingBox that fills the control, with scroll bars over it for a zoomed drawing. Ctrl + mouse
' wheel zooms the box about the mouse.

Namespace AspenTech.EDR.Drawing

    Public Class ZoomableDiagram
        Inherits UserControl

        Private Const WheelStep As Double = 1.25

        ''' <summary>Raised after Ctrl + mouse wheel has zoomed the box.</summary>
        Public Event ZoomChangedEvent(oldZoomFactor As Double, newZoomFactor As Double)

        Public Sub New()
            Dim horizontal As New ScrollBar With {.Orientation = Orientation.Horizontal, .VerticalAlignment = VerticalAlignment.Bottom}
            Dim vertical As New ScrollBar With {.Orientation = Orientation.Vertical, .HorizontalAlignment = HorizontalAlignment.Right}
            Drawing_Box = New DrawingBox(horizontal, vertical)
            Dim area As New Grid With {.ClipToBounds = True}
            area.Children.Add(Drawing_Box)
            area.Children.Add(horizontal)
            area.Children.Add(vertical)
            Content = area
        End Sub

        Public ReadOnly Property Drawing_Box As DrawingBox

        Protected Overrides Sub OnPreviewMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnPreviewMouseWheel(e)
            If (Keyboard.Modifiers And ModifierKeys.Control) = 0 Then Return

            Dim oldFactor As Double = Drawing_Box.CurrentZoomFactor
            Dim newFactor As Double = Math.Max(1, If(e.Delta > 0, oldFactor * WheelStep, oldFactor / WheelStep))
            Drawing_Box.PreviousZoomFactor = oldFactor
            ' The box point under the mouse stays under the mouse.
            Drawing_Box.ZoomAt(newFactor, e.GetPosition(Drawing_Box), e.GetPosition(Me))
            Drawing_Box.UpdateHorizontalScrollbarInfo()
            Drawing_Box.UpdateVerticalScrollbarInfo()
            e.Handled = True
            RaiseEvent ZoomChangedEvent(oldFactor, newFactor)
        End Sub

    End Class

End Namespace
