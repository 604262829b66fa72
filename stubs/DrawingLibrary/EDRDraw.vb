' Stand-in for the drawing library's GDI-style drawing engine, written from the calls of
' BundleDiagram and DrawBundle: it hands out whole-number handles for brushes, fonts and recorded
' pictures, records drawing calls into a picture, and plays a picture onto a DrawingBox. Drawing
' calls made while no picture records go straight onto the box, in its user coordinates.

Namespace ATVDrawUtils

    Public Class EDRDraw

        Private Const SYSTEM_FONT As Short = 13
        Private Const TA_RIGHT As Short = 2
        Private Const TA_CENTER As Short = 6
        Private Const TA_BOTTOM As Short = 8
        ' Text height in pixels of the system font, and of a font of height 0.
        Private Const SystemFontSize As Double = 12
        Private Const HatchSpacing As Double = 8

        Private Shared ReadOnly OutlinePen As New Pen(Brushes.Black, 1)

        Private ReadOnly m_Box As DrawingBox
        Private ReadOnly m_Objects As New Dictionary(Of Integer, Object)
        Private ReadOnly m_Pictures As New Dictionary(Of Integer, Picture)
        Private m_LastHandle As Integer
        Private m_SystemFont As Integer
        Private m_Brush As Brush
        Private m_FontHeight As Single
        Private m_Recording As Picture

        Public Sub New(box As DrawingBox)
            m_Box = box
        End Sub

        ''' <summary>Kept as set: DXF output is not supported.</summary>
        Public Property DXF As Integer
        Public Property DXFTextHeight As Single

#Region "Objects"

        ''' <summary>A font: the height of its characters in drawing units, 0 for the system font.</summary>
        Private Class CharacterSize
            Public ReadOnly Height As Single

            Public Sub New(height As Single)
                Me.Height = height
            End Sub
        End Class

        Private Function Add(drawingObject As Object) As Integer
            m_LastHandle += 1
            m_Objects(m_LastHandle) = drawingObject
            Return m_LastHandle
        End Function

        Public Function BrushCreate(colour As Integer) As Integer
            Return Add(New SolidColorBrush(DrawingBox.ToColor(colour)))
        End Function

        ''' <summary>A brush of diagonal lines in that colour, by the GDI hatch style: 3 back diagonal (/), 2 forward (\).</summary>
        Public Function DrawingBrushCreate(style As Integer, colour As Integer) As Integer
            Dim line As New LineGeometry(New Point(0, If(style = 3, HatchSpacing, 0)), New Point(HatchSpacing, If(style = 3, 0, HatchSpacing)))
            Dim tile As New Rect(0, 0, HatchSpacing, HatchSpacing)
            Return Add(New DrawingBrush(New GeometryDrawing(Nothing, New Pen(New SolidColorBrush(DrawingBox.ToColor(colour)), 1), line)) With {
                .TileMode = TileMode.Tile, .Viewport = tile, .ViewportUnits = BrushMappingMode.Absolute, .Viewbox = tile, .ViewboxUnits = BrushMappingMode.Absolute})
        End Function

        ''' <summary>A font whose characters are height drawing units high; width 0 is the default width.</summary>
        Public Function CharSize(height As Short, width As Short) As Integer
            Return Add(New CharacterSize(height))
        End Function

        ''' <summary>The handle of a stock object; the system font (13) is the only one held.</summary>
        Public Function StockObjectSelect(index As Short) As Integer
            If index <> SYSTEM_FONT Then Return 0
            If m_SystemFont = 0 Then m_SystemFont = Add(New CharacterSize(0))
            Return m_SystemFont
        End Function

        ''' <summary>Makes a brush or a font the current one; 0 or an unknown handle selects no brush.</summary>
        Public Sub ObjectSelect(handle As Integer)
            Dim selected As Object = Nothing
            m_Objects.TryGetValue(handle, selected)
            If TypeOf selected Is CharacterSize Then
                m_FontHeight = DirectCast(selected, CharacterSize).Height
            Else
                m_Brush = TryCast(selected, Brush)
            End If
        End Sub

        Public Sub ObjectDelete(handle As Integer)
            m_Objects.Remove(handle)
        End Sub

#End Region

#Region "Pictures"

        ''' <summary>Recorded drawing calls in drawing coordinates, and the window that playing maps.</summary>
        Private Class Picture
            Public ReadOnly Calls As New List(Of Action(Of DrawingContext, Mapping))
            Public Window, Extent As Double()

            ''' <summary>Draws the picture with its full extent filling target.</summary>
            Public Sub Render(dc As DrawingContext, target As Rect)
                If Extent Is Nothing Then Return
                Dim map As New Mapping(Extent(0), Extent(1), Extent(2), Extent(3), target)
                For Each drawingCall As Action(Of DrawingContext, Mapping) In Calls
                    drawingCall(dc, map)
                Next
            End Sub
        End Class

        ''' <summary>Starts recording a new picture; the drawing calls that follow go into it.</summary>
        Public Function CreateFile() As Integer
            m_Recording = New Picture()
            m_LastHandle += 1
            m_Pictures(m_LastHandle) = m_Recording
            Return m_LastHandle
        End Function

        ''' <summary>As CreateFile(): pictures are kept in memory, so the name is not used.</summary>
        Public Function CreateFile(fileName As String) As Integer
            Return CreateFile()
        End Function

        ''' <summary>The recording picture's window: the drawing coordinates at its corners.</summary>
        Public Sub Define_Mapping(left As Single, top As Single, right As Single, bottom As Single)
            If m_Recording IsNot Nothing Then m_Recording.Window = {left, top, right, bottom}
        End Sub

        ''' <summary>Keeps the recording picture's window as the full extent that playing maps.</summary>
        Public Sub RecordFullDiagramSize()
            If m_Recording IsNot Nothing Then m_Recording.Extent = m_Recording.Window
        End Sub

        ''' <summary>
        ''' Ends the picture's recording and shows it on the box in place of the picture shown
        ''' before: its extent fills width by height pixels from (left, top), or the box's diagram
        ''' size where no size is given.
        ''' </summary>
        Public Sub PlayRectangularPicture(box As DrawingBox, picture As Integer, Optional width As Single = 0, Optional height As Single = 0, Optional left As Single = 0, Optional top As Single = 0)
            Dim played As Picture = Nothing
            If Not m_Pictures.TryGetValue(picture, played) Then Return
            If played Is m_Recording Then m_Recording = Nothing
            box.ShowPicture(AddressOf played.Render, If(width > 0 And height > 0, New Rect(left, top, width, height), Rect.Empty))
        End Sub

        Public Sub DeleteFile(picture As Integer)
            Dim deleted As Picture = Nothing
            If m_Pictures.Remove(picture, deleted) AndAlso deleted Is m_Recording Then m_Recording = Nothing
        End Sub

        ''' <summary>
        ''' Draws the picture onto a Windows device context, inside the rectangle, as large as fits
        ''' at widthOverHeight. Returns -1 when drawn, 0 for an unknown picture.
        ''' </summary>
        Public Function PrintToDeviceContext(hdc As Integer, x As Single, y As Single, width As Single, height As Single, picture As Integer, widthOverHeight As Single) As Integer
            Dim printed As Picture = Nothing
            If Not m_Pictures.TryGetValue(picture, printed) Then Return 0
            Dim fitWidth As Double = Math.Min(width, height * widthOverHeight)
            Dim fitHeight As Double = fitWidth / widthOverHeight

            Dim visual As New DrawingVisual()
            Using dc As DrawingContext = visual.RenderOpen()
                printed.Render(dc, New Rect(0, 0, fitWidth, fitHeight))
            End Using
            Dim bitmap As New RenderTargetBitmap(CInt(Math.Ceiling(fitWidth)), CInt(Math.Ceiling(fitHeight)), 96, 96, PixelFormats.Pbgra32)
            bitmap.Render(visual)
            Dim encoder As New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(bitmap))
            Using stream As New MemoryStream()
                encoder.Save(stream)
                stream.Position = 0
                Using image As System.Drawing.Image = System.Drawing.Image.FromStream(stream),
                      graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromHdc(New IntPtr(hdc))
                    graphics.DrawImage(image, x, y, CSng(fitWidth), CSng(fitHeight))
                End Using
            End Using
            Return -1
        End Function

#End Region

#Region "Drawing"

        ' Records a drawing call, or draws it straight onto the box where no picture records.
        Private Sub Draw(drawingCall As Action(Of DrawingContext, Mapping))
            If m_Recording IsNot Nothing Then
                m_Recording.Calls.Add(drawingCall)
            Else
                Dim map As Mapping = m_Box.UserMapping()
                m_Box.DrawDirect(Sub(dc) drawingCall(dc, map))
            End If
        End Sub

        ''' <summary>An ellipse filled with the current brush and outlined in black; the files draw whole ones only.</summary>
        Public Sub DrawEllipse(style As Short, radiusX As Single, radiusY As Single, startAngle As Single, endAngle As Single, centreX As Single, centreY As Single)
            Dim fill As Brush = m_Brush
            Draw(Sub(dc, map) dc.DrawEllipse(fill, OutlinePen, map.ToPixel(centreX, centreY), radiusX * Math.Abs(map.ScaleX), radiusY * Math.Abs(map.ScaleY)))
        End Sub

        Public Sub DrawLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single)
            Draw(Sub(dc, map) dc.DrawLine(OutlinePen, map.ToPixel(x1, y1), map.ToPixel(x2, y2)))
        End Sub

        ''' <summary>
        ''' Text in the current font at (x1, y1), upright, aligned by the GDI values: horizontal 0
        ''' left, 2 right, 6 centre; vertical 0 top, 8 bottom.
        ''' </summary>
        Public Sub WriteTextAlign(hAlign As Short, vAlign As Short, x1 As Single, y1 As Single, x2 As Single, y2 As Single, text As String)
            Dim fontHeight As Single = m_FontHeight
            Draw(Sub(dc, map)
                     Dim size As Double = If(fontHeight > 0, fontHeight * Math.Abs(map.ScaleY), SystemFontSize)
                     If Not size > 0 Then Return
                     Dim formatted As New FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), size, Brushes.Black, 1.0)
                     Dim origin As Point = map.ToPixel(x1, y1)
                     If hAlign = TA_RIGHT Then origin.X -= formatted.Width
                     If hAlign = TA_CENTER Then origin.X -= formatted.Width / 2
                     If vAlign = TA_BOTTOM Then origin.Y -= formatted.Height
                     dc.DrawText(formatted, origin)
                 End Sub)
        End Sub

#End Region

    End Class

End Namespace
