' Stand-in for the drawing library's drawing box, written from the calls of BundleDiagram and of
' the EDRDraw stand-in: a Canvas that shows, over its BackColor, the picture that EDRDraw plays and
' what EDRDraw draws straight onto it, in user coordinates set by Scale. Its ZoomableDiagram
' magnifies it as a whole; overlay shapes go into its Children.

Namespace AspenTech.EDR.Drawing

    Public Enum FileType
        Bmp
        PNG
        JPeg
        Gif
        Tiff
        WMP
    End Enum

    Public Class DrawingBox
        Inherits Canvas

        Public Enum DrawingOrientation
            Portrait
            Landscape
        End Enum

        Private ReadOnly m_HorizontalBar, m_VerticalBar As ScrollBar
        Private m_ScrollBarsEnabled As Boolean = True
        Private m_BackColor As Color
        ' The window that Scale set (left, top, right, bottom); Nothing while user units are pixels.
        Private m_Window As Double()
        ' The played picture draws itself into a pixel rectangle: m_Place, or the diagram size
        ' while m_Place is empty.
        Private m_Picture As Action(Of DrawingContext, Rect)
        Private m_Place As Rect
        Private ReadOnly m_Direct As New List(Of Action(Of DrawingContext))

        Friend Sub New(horizontalBar As ScrollBar, verticalBar As ScrollBar)
            ClipToBounds = True
            RenderTransform = New MatrixTransform()
            m_HorizontalBar = horizontalBar
            m_VerticalBar = verticalBar
            AddHandler horizontalBar.Scroll, AddressOf ScrollBar_Scroll
            AddHandler verticalBar.Scroll, AddressOf ScrollBar_Scroll
            EnableScrollBar(True)
        End Sub

        ''' <summary>A Windows colour value &amp;H00BBGGRR, red in the low byte, as a Color.</summary>
        Public Shared Function ToColor(colour As Integer) As Color
            Return Color.FromRgb(CByte(colour And &HFF), CByte((colour >> 8) And &HFF), CByte((colour >> 16) And &HFF))
        End Function

        Public Property BackColor As Color
            Get
                Return m_BackColor
            End Get
            Set(value As Color)
                m_BackColor = value
                Background = New SolidColorBrush(value)
            End Set
        End Property

        Public Property AutoRedraw As Boolean
        Public Property ScaleMode As Integer
        Public Property PreferredAspectRatio As Single
        Public Property IsPrinting As Boolean
        ''' <summary>The pixel size, from the top-left, that a picture played without a size fills.</summary>
        Public Property DiagramWidth As Double
        Public Property DiagramHeight As Double
        Public Property CurrentZoomFactor As Double = 1
        Public Property PreviousZoomFactor As Double = 1

        Public Sub Cls()
            m_Picture = Nothing
            m_Direct.Clear()
            InvalidateVisual()
        End Sub

        ''' <summary>From now on the client area's top-left corner is (x1, y1) and its bottom-right (x2, y2).</summary>
        Public Sub Scale(x1 As Single, y1 As Single, x2 As Single, y2 As Single)
            m_Window = {x1, y1, x2, y2}
        End Sub

        Public ReadOnly Property ClientRectangle As Rect
            Get
                Return New Rect(0, 0, ActualWidth, ActualHeight)
            End Get
        End Property

        ''' <summary>The mouse over the box in user coordinates, at any zoom.</summary>
        Public ReadOnly Property CurrentMousePosition As Point
            Get
                Return UserMapping().ToUser(Mouse.GetPosition(Me))
            End Get
        End Property

        ''' <summary>The box's offset in the canvas that holds overlay shapes: the box itself.</summary>
        Public ReadOnly Property Left As Double
            Get
                Return If(Double.IsNaN(GetLeft(Me)), 0, GetLeft(Me))
            End Get
        End Property

        Public ReadOnly Property Top As Double
            Get
                Return If(Double.IsNaN(GetTop(Me)), 0, GetTop(Me))
            End Get
        End Property

        ''' <summary>Redraws a picture played without a size at DiagramWidth by DiagramHeight.</summary>
        Public Sub RefreshDiagramOnSizeChanged()
            InvalidateVisual()
        End Sub

#Region "Zoom"

        ''' <summary>The box point in the middle of what is in view.</summary>
        Public ReadOnly Property ScreenCenter As Point
            Get
                Return RenderTransform.Inverse.Transform(New Point(ActualWidth / 2, ActualHeight / 2))
            End Get
        End Property

        ''' <summary>Magnifies the box to factor (1 = unzoomed) with center in the middle of the view.</summary>
        Public Sub Zoom(factor As Double, center As Point)
            ZoomAt(factor, center, New Point(ActualWidth / 2, ActualHeight / 2))
        End Sub

        ''' <summary>Magnifies the box to factor with boxPoint at viewPoint, as far as the box reaches.</summary>
        Friend Sub ZoomAt(factor As Double, boxPoint As Point, viewPoint As Point)
            CurrentZoomFactor = factor
            Dim offsetX As Double = Clamp(boxPoint.X * factor - viewPoint.X, ActualWidth * (factor - 1))
            Dim offsetY As Double = Clamp(boxPoint.Y * factor - viewPoint.Y, ActualHeight * (factor - 1))
            RenderTransform = New MatrixTransform(factor, 0, 0, factor, -offsetX, -offsetY)
        End Sub

        Public Sub ResetZoom()
            Zoom(1, New Point())
            EnableScrollBar(m_ScrollBarsEnabled)
        End Sub

        Public Sub UpdateHorizontalScrollbarInfo()
            UpdateBar(m_HorizontalBar, ActualWidth, -RenderTransform.Value.OffsetX)
        End Sub

        Public Sub UpdateVerticalScrollbarInfo()
            UpdateBar(m_VerticalBar, ActualHeight, -RenderTransform.Value.OffsetY)
        End Sub

        ''' <summary>Shows the scroll bars while the box is zoomed, or hides them.</summary>
        Public Sub EnableScrollBar(enabled As Boolean)
            m_ScrollBarsEnabled = enabled
            UpdateHorizontalScrollbarInfo()
            UpdateVerticalScrollbarInfo()
        End Sub

        Private Sub UpdateBar(bar As ScrollBar, size As Double, offset As Double)
            bar.Maximum = Math.Max(0, size * (RenderTransform.Value.M11 - 1))
            bar.ViewportSize = size
            bar.Value = offset
            bar.Visibility = If(m_ScrollBarsEnabled And bar.Maximum > 0, Visibility.Visible, Visibility.Collapsed)
        End Sub

        Private Sub ScrollBar_Scroll(sender As Object, e As ScrollEventArgs)
            Dim factor As Double = RenderTransform.Value.M11
            RenderTransform = New MatrixTransform(factor, 0, 0, factor, -m_HorizontalBar.Value, -m_VerticalBar.Value)
        End Sub

        Private Shared Function Clamp(offset As Double, largest As Double) As Double
            Return Math.Max(0, Math.Min(offset, largest))
        End Function

#End Region

#Region "Drawing"

        ''' <summary>Maps user coordinates onto the client area.</summary>
        Friend Function UserMapping() As Mapping
            If m_Window Is Nothing Then Return New Mapping(0, 0, 1, 1, New Rect(0, 0, 1, 1))
            Return New Mapping(m_Window(0), m_Window(1), m_Window(2), m_Window(3), ClientRectangle)
        End Function

        ''' <summary>Shows picture in place of the one shown before, drawn into place, or into the diagram size where place is empty.</summary>
        Friend Sub ShowPicture(picture As Action(Of DrawingContext, Rect), place As Rect)
            m_Picture = picture
            m_Place = place
            InvalidateVisual()
        End Sub

        Friend Sub DrawDirect(drawing As Action(Of DrawingContext))
            m_Direct.Add(drawing)
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnRender(dc As DrawingContext)
            MyBase.OnRender(dc)
            DrawContent(dc)
        End Sub

        Private Sub DrawContent(dc As DrawingContext)
            If m_Picture IsNot Nothing Then
                If m_Place.IsEmpty Then
                    m_Picture(dc, If(DiagramWidth > 0 And DiagramHeight > 0, New Rect(0, 0, DiagramWidth, DiagramHeight), ClientRectangle))
                Else
                    m_Picture(dc, m_Place)
                End If
            End If
            For Each drawing As Action(Of DrawingContext) In m_Direct
                drawing(dc)
            Next
        End Sub

#End Region

#Region "Pictures"

        ''' <summary>Writes what the box shows, at its size, as that image type.</summary>
        Public Sub Save(fileName As String, type As FileType)
            Dim encoder As BitmapEncoder
            Select Case type
                Case FileType.Bmp
                    encoder = New BmpBitmapEncoder()
                Case FileType.JPeg
                    encoder = New JpegBitmapEncoder()
                Case FileType.Gif
                    encoder = New GifBitmapEncoder()
                Case FileType.Tiff
                    encoder = New TiffBitmapEncoder()
                Case FileType.WMP
                    encoder = New WmpBitmapEncoder()
                Case Else
                    encoder = New PngBitmapEncoder()
            End Select
            encoder.Frames.Add(BitmapFrame.Create(ToBitmap()))
            Using stream As New FileStream(fileName, FileMode.Create)
                encoder.Save(stream)
            End Using
        End Sub

        Public Sub PutIntoClipboard()
            Clipboard.SetImage(ToBitmap())
        End Sub

        ''' <summary>Asks for a printer, then prints the box on one page in that orientation.</summary>
        Public Sub Print(orientation As DrawingOrientation)
            Dim dialog As New PrintDialog()
            If Not dialog.ShowDialog().GetValueOrDefault() Then Return
            Dim landscape As Boolean = orientation = DrawingOrientation.Landscape
            dialog.PrintTicket.PageOrientation = If(landscape, PageOrientation.Landscape, PageOrientation.Portrait)
            Dim pageWidth As Double = dialog.PrintableAreaWidth
            Dim pageHeight As Double = dialog.PrintableAreaHeight
            If landscape <> (pageWidth > pageHeight) Then
                pageWidth = dialog.PrintableAreaHeight
                pageHeight = dialog.PrintableAreaWidth
            End If
            dialog.PrintVisual(Snapshot(Math.Min(pageWidth / ActualWidth, pageHeight / ActualHeight)), "Bundle diagram")
        End Sub

        ' What the box shows, unzoomed and without overlay shapes, magnified by magnification.
        Private Function Snapshot(magnification As Double) As DrawingVisual
            Dim visual As New DrawingVisual()
            Using dc As DrawingContext = visual.RenderOpen()
                dc.PushTransform(New ScaleTransform(magnification, magnification))
                dc.PushClip(New RectangleGeometry(ClientRectangle))
                dc.DrawRectangle(Background, Nothing, ClientRectangle)
                DrawContent(dc)
            End Using
            Return visual
        End Function

        Private Function ToBitmap() As BitmapSource
            Dim bitmap As New RenderTargetBitmap(CInt(Math.Ceiling(ActualWidth)), CInt(Math.Ceiling(ActualHeight)), 96, 96, PixelFormats.Pbgra32)
            bitmap.Render(Snapshot(1))
            Return bitmap
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Maps a window of user or drawing coordinates onto a pixel rectangle; y runs upward where the
    ''' window's bottom is below its top.
    ''' </summary>
    Friend Class Mapping
        Private ReadOnly m_Left, m_Top As Double
        Private ReadOnly m_Target As Rect
        Public ReadOnly ScaleX, ScaleY As Double

        Public Sub New(left As Double, top As Double, right As Double, bottom As Double, target As Rect)
            m_Left = left
            m_Top = top
            m_Target = target
            ScaleX = target.Width / (right - left)
            ScaleY = target.Height / (bottom - top)
        End Sub

        Public Function ToPixel(x As Double, y As Double) As Point
            Return New Point(m_Target.X + (x - m_Left) * ScaleX, m_Target.Y + (y - m_Top) * ScaleY)
        End Function

        Public Function ToUser(pixel As Point) As Point
            Return New Point(m_Left + (pixel.X - m_Target.X) / ScaleX, m_Top + (pixel.Y - m_Target.Y) / ScaleY)
        End Function
    End Class

End Namespace
