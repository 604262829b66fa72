' Stand-in for the drawing library's shell zoom interface and its event, written from
' BundleDiagram's calls: BundleDiagram implements IShellZoomable and a host calls it.

Namespace AspenTech.EDR.Infrastructure.Interfaces

    Public Interface IShellZoomable
        Event ShellZoomChanged(Sender As Object, e As ShellZoomChangedEventArgs)
        ReadOnly Property SupportsZoom As Boolean
        Sub Zoom(oldValue As Double, newValue As Double)
        Sub ZoomToFit()
        Function GetCurrentZoomFactor() As Double
    End Interface

End Namespace

Namespace AspenTech.EDR.Infrastructure.Events

    Public Class ShellZoomChangedEventArgs
        Inherits EventArgs

        Public Sub New(newZoomFactor As Double)
            Me.NewZoomFactor = newZoomFactor
        End Sub

        Public ReadOnly Property NewZoomFactor As Double
    End Class

End Namespace
