' A WPF user control that shows a tube bundle cross-section, lets the user give tubes to tube
' passes by right-clicking or right-dragging, zooms by left-dragging a rectangle, and lists how
' many tubes each pass holds. The host sets geometry properties, then DisplayBundleDiagram hands
' the m_Gst and m_dimx arrays to DrawBundle.DrawBundleDiagram and keeps the returned picture
' handle in ghmf, which BundleDiagram_Paint replays into the ZDiagram drawing box. Mouse handlers
' write pass numbers into m_dimx(row, tube, 2) and redraw through ReDisplayBundleDiagram. Apply
' then folds m_dimx into the m_GeomData run list that the host reads back. Zoom requests from the
' shell are forwarded to the same drawing box.
#Region "Imports"

Imports System.ComponentModel
Imports ATVDrawUtils
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports System.Collections.Generic
Imports System.Windows.Input
Imports AspenTech.EDR.Infrastructure.Interfaces
Imports AspenTech.EDR.Infrastructure.Events
Imports System.Runtime.InteropServices

#End Region

Partial Public Class BundleDiagram
    Inherits UserControl
    Implements IShellZoomable
    Implements INotifyPropertyChanged
#Region "Private Members"

        ''' <summary>
        ''' When True, BundleDiagram_Paint replays nothing, even though ghmf holds a picture.
        ''' </summary>
        Private m_InhibitDrawing As Boolean
        ''' <summary>
        ''' Set by a left-drag release and cleared by ZoomToFit; Paint uses it to pick the zoomed
        ''' replay, and the arrow buttons act only while it is set.
        ''' </summary>
        Private Zoomed As Boolean
        ''' <summary>
        ''' fScale is the full drawing width divided by the zoom window width. lPos and tPos are the
        ''' pixel offsets of the enlarged picture, and the Saved copies are the ones Paint replays
        ''' with.
        ''' </summary>
        Private Y_Scale, tPos, lPos, X_Scale, fScale, SavedlPos, SavedtPos, fOffSetY, fOffSetX As Single

        Private Drawing As EDRDraw ' Drawing engine

        ''' <summary>
        ''' Zoom window in drawing coordinates. The y axis runs upward, so ZoomedTop is always the
        ''' larger of the two y bounds.
        ''' </summary>
        Private ZoomedRight, ZoomedLeft, ZoomedTop, ZoomedBottom As Single
        ''' <summary>
        ''' XS and YS are the left-press point and XL and YL the left-release point, both read from
        ''' TubeLayout.CurrentMousePosition in drawing coordinates.
        ''' </summary>
        Private XL, XS, YS, YL As Single
        Private bBox As Boolean
        ''' <summary>
        ''' Passed with the arrays to DrawBundleDiagram. Paint maps the unzoomed box onto gsLeft,
        ''' gsTop, gsXSize and gsYSize, and every tube hit test adds gsGap to a row's y position.
        ''' </summary>
        Private gsXSize, gsLeft, gsTop, gsYSize, gsGap As Single

        ''' <summary>
        ''' The NumberOfRows setter caps this at the first upper bound of m_Gst, 1000.
        ''' </summary>
        Private m_NumberOfRows As Short
        Private m_BundleRepeatFeature As Boolean
        Private m_NumberOfRepeats As Short
        Private m_NumTubesInRepeat As Short
        Private m_TypeOfBundle As Short
        Private m_TubesPerRow As Short
        Private m_MinimumNumberOfTubesPerRow As Single
        Private m_NumberOfPasses As Short
        Private m_NumberOfTubes As Short
        Private m_NumberOfTubesLong As Integer
        Private m_MinimumTubeCount As Short
        Private m_TubesideFlowOrientation As Short
        Private m_RowsPerPass As Short
        Private m_TubesPerRowPerPass As Short
        Private m_BundleWidth As Single
        Private m_BundleHeight As Single
        Private m_NumberOfFinTypes As Short
        ''' <summary>
        ''' Entries 1 to 3 hold the last row of fin-type bands 1 to 3, as the hover label reads
        ''' them; entry 0 is not read here.
        ''' </summary>
        Private m_LastRowForFin(3) As Short

        ''' <summary>
        ''' Run list built by UpdateGeomData from m_dimx: each item is a row, the tube position
        ''' where a pass run ends, and that run's pass.
        ''' </summary>
        Private m_GeomData As List(Of TubeGeometry)


        ''' <summary>
        ''' Rows are indexed from 1. Column 2 is read as the row's tube count by every loop in this
        ''' class.
        ''' </summary>
        Private m_Gst(1000, 3) As Single
        ''' <summary>
        ''' Indexed (row, tube, k). In the hit tests, k = 1 is the tube's x position compared with
        ''' mouse x / 1000, and k = 2 is the tube's pass number. Its 1001 × 1001 × 3 Singles take
        ''' about 12 MB for each control.
        ''' </summary>
        Private m_dimx(1000, 1000, 2) As Single
        ''' <summary>
        ''' Entries 1 to 14 colour the pass buttons; pass i + 1 uses entry (i Mod 14) + 1. Entry 0
        ''' is never used for a pass, and entry 15 is never set.
        ''' </summary>
        Private m_PassColours(15) As Integer
        ''' <summary>
        ''' m_PassNumber is the value that clicks write into m_dimx. m_PassColour is the chosen pass
        ''' wrapped into the 1 to 14 colour range.
        ''' </summary>
        Private m_PassColour, m_PassNumber As Short
        Private m_Symmetrical As Boolean
        Private m_FirstTime As Boolean
        'Passes Row Tube
        Dim MDrow, MDtube As Short

        Private m_HideButtons As Boolean
        Private m_Editable As Boolean

''' <summary>
''' Hit tests use only m_FinTipDiameter(1) as the width of every tube, whichever fin type a row has.
''' </summary>
Private m_TubeOD(4), m_FinTipDiameter(4), m_TubeODPerRow(1000), m_FinTipDiameterPerRow(1000), m_TransversePitch, m_LongitudinalPitch,
            m_AspectRatio As Single

        ''' <summary>
        ''' Unit text appended to the width and height labels.
        ''' </summary>
        Private m_Uom As String
        Private m_ignoreShellZoom As Boolean
        ''' <summary>
        ''' While True, every mouse handler returns at once.
        ''' </summary>
        Private m_bPrinting As Boolean = False

#End Region

#Region "Constants"

        Const HORZRES As Short = 8
        Const VERTRES As Short = 10
        Const LOGPIXELSX As Short = 88
        Const LOGPIXELSY As Short = 90

#End Region

#Region "Operations"

    ''' <summary>
    ''' One radio button per pass, rebuilt by PassIndicators each time the diagram is fully
    ''' displayed.
    ''' </summary>
    Private Pass_Chosen As List(Of RadioButton)
        Private moved As Boolean
        Private firstPosition As Point
        Private panFirstPosition As Point
        Private Const def_Margin As Double = 30
        Private zoomRectangle As Rectangle
        ''' <summary>
        ''' Dash pattern for the rubber-band rectangle: one unit drawn, then one unit of gap.
        ''' </summary>
        Private zoomRectangleStrokeDashArray As Double() = {1, 1}

        'Excel Enabled?
        Private bExcel As Boolean

#End Region

        ''' <summary>
        ''' InitializeComponent must run first, because UserControl_Initialize builds the drawing
        ''' engine on TubeLayout, which comes from the XAML-created ZDiagram.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            UserControl_Initialize()
        End Sub

#Region "Public Properties"

        Public Event HelpButtonClick(ByVal Sender As Object, ByVal e As System.EventArgs)

        Public Event CancelButtonClick(ByVal Sender As Object, ByVal e As System.EventArgs)

        Public Event ApplyButtonClick(ByVal Sender As Object, ByVal e As System.EventArgs)

        Public Event OKButtonClick(ByVal Sender As Object, ByVal e As System.EventArgs)

        Public Event MouseClick(ByVal Sender As Object, ByVal e As MouseClickEventArgs)

        Public Event ExcelEnabled(ByVal Sender As Object, ByVal e As ExcelEnabledEventArgs)

        Public Event ShellZoomChanged(Sender As Object, e As ShellZoomChangedEventArgs) Implements IShellZoomable.ShellZoomChanged

        ''' <summary>
        ''' Every drawing, scaling, saving and printing call in this class goes through this box.
        ''' </summary>
        ReadOnly Property TubeLayout() As AspenTech.EDR.Drawing.DrawingBox
            Get
                Return ZDiagram.Drawing_Box
            End Get
        End Property
        ''' <summary>
        ''' Prints the current picture and passes the inverse of the default aspect ratio. With 6.8
        ''' / 9.2 that is about 1.353.
        ''' </summary>
        Function PrintToDeviceContext(ByRef hdcPrint As Integer, ByRef XStart As Single, ByRef yStart As Single, ByRef XSize As Single, ByRef YSize As Single) As Integer

            Drawing.PrintToDeviceContext(hdcPrint, XStart, yStart, XSize, YSize, MetaFileHandle, 1 / m_AspectRatio)

        End Function

#End Region

        ' Event Sender Procedures

#Region "Operational Procedures"

        ''' <summary>
        ''' The geometry list is rebuilt before the event is raised, so handlers that read
        ''' GetTubeGeomItem see the current assignment. The disable is queued on the dispatcher, so
        ''' DataChanged still reads True while those handlers run.
        ''' </summary>
        Private Sub ApplyButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ApplyButton.Click
            UpdateGeomData()


            RaiseEvent ApplyButtonClick(Me, Nothing)
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     Me.ApplyButton.IsEnabled = False

                                                 End Sub))

        End Sub

        ''' <summary>
        ''' Raises the event only; m_dimx keeps the user's edits.
        ''' </summary>
        Private Sub CancelButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelButton.Click
            RaiseEvent CancelButtonClick(Me, Nothing)

        End Sub

        ''' <summary>
        ''' Each arrow's Tag text, "0" to "3", shifts the zoom window by one whole window height or
        ''' width. For example, top 14 and bottom 10 moved up become top 18 and bottom 14. Any other
        ''' tag, such as the "4" sent by a left-drag release, redraws the window where it is.
        ''' Nothing happens without a picture or outside zoom.
        ''' </summary>
        Private Sub cmdArrow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdArrow0.Click, cmdArrow1.Click, cmdArrow2.Click, cmdArrow3.Click

            Dim Index As Short = CShort(DirectCast(CType(eventSender, Button).Tag, String))

            If ghmf <> 0 And Zoomed Then
                TubeLayout.Cls()
                TubeLayout.ScaleMode = 5
                Select Case Index
                    Case 0 ' uparrow
                        Dim AP As Single = ZoomedTop - ZoomedBottom
                        ZoomedBottom = ZoomedTop
                        ZoomedTop = ZoomedBottom + AP
                    Case 1 ' down arrow
                        Dim AP As Single = ZoomedTop - ZoomedBottom
                        ZoomedTop = ZoomedBottom
                        ZoomedBottom = ZoomedTop - AP
                    Case 2 ' right arrow
                        Dim AP As Single = ZoomedRight - ZoomedLeft
                        ZoomedLeft = ZoomedRight
                        ZoomedRight = ZoomedLeft + AP
                    Case 3 ' left arrow
                        Dim AP As Single = ZoomedRight - ZoomedLeft
                        ZoomedRight = ZoomedLeft
                        ZoomedLeft = ZoomedRight - AP
                    Case Else
                End Select
                ' Offsets are fractions of the full drawing. For example, with gsLeft 0, gsXSize
                ' 100, ZoomedLeft 25, a client width of 400 and fScale 4, fOffSetX is 0.25 and
                ' lPos is -0.25 × 400 × 4 = -400 pixels.
                fOffSetX = (ZoomedLeft - gsLeft) / gsXSize
                fOffSetY = -(ZoomedTop - gsTop) / Math.Abs(gsYSize)
                lPos = CSng(-fOffSetX * TubeLayout.ClientRectangle.Width * fScale)
                tPos = CSng(-fOffSetY * TubeLayout.ClientRectangle.Height * fScale)
                SavedlPos = lPos
                SavedtPos = tPos
                ' The picture is played fScale times larger than the box and shifted, so the zoom
                ' window fills the box. The Scale call then makes CurrentMousePosition report
                ' drawing coordinates inside that window.
                Drawing.PlayRectangularPicture(TubeLayout, ghmf, fScale * TubeLayout.ClientRectangle.Width, fScale * TubeLayout.ClientRectangle.Height, lPos, tPos)
                TubeLayout.Scale(ZoomedLeft, ZoomedTop, ZoomedRight, ZoomedBottom)
                ' These values are computed again after the scale change, but Paint replays with
                ' SavedlPos and SavedtPos, which were saved before it.
                lPos = CSng(-fOffSetX * TubeLayout.ClientRectangle.Width * fScale)
                tPos = CSng(-fOffSetY * TubeLayout.ClientRectangle.Height * fScale)
            End If

        End Sub

        ''' <summary>
        ''' Puts every tube of every row back into pass 1, redraws, refreshes the pass counts, and
        ''' applies at once. So it also raises ApplyButtonClick and rebuilds m_GeomData.
        ''' </summary>
        Private Sub cmdClear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClear.Click
            Dim I As Short
            Dim J As Short

            For I = 1 To m_NumberOfRows
                For J = 1 To CType(m_Gst(I, 2), Short)
                    m_dimx(I, J, 2) = 1
                Next
            Next

            ReDisplayBundleDiagram()
            SetPassNumbers()
            ApplyButton_Click(ApplyButton, New System.EventArgs)

        End Sub

        ''' <summary>
        ''' Tags are zero-based and pass numbers one-based. The colour index wraps by 14 twice, so
        ''' passes 1 to 42 map into 1 to 14; pass 30, for example, becomes 16 and then 2. Unchecking
        ''' a button changes nothing.
        ''' </summary>
        Private Sub Pass_Chosen_CheckedChanged(eventSender As Object, eventArgs As EventArgs)
            Dim radioButton As RadioButton = CType(eventSender, RadioButton)
            If radioButton.IsChecked Then
                Dim passNumber As Short = Short.Parse(DirectCast(radioButton.Tag, String))
                m_PassColour = CType(passNumber + 1, Short)
                m_PassNumber = CType(passNumber + 1, Short)
                If m_PassColour > 14 Then
                    m_PassColour = CType(m_PassColour - 14, Short)
                End If
                If m_PassColour > 14 Then
                    m_PassColour = CType(m_PassColour - 14, Short)
                End If
            End If
        End Sub

#End Region

#Region "Drawing Control Procedures"

        ''' <summary>
        ''' Sets the default state. The pass colours fill indices 1 to 14. The fallback
        ''' height-to-width ratio 6.8 / 9.2 is about 0.739 and is used when the box has no usable
        ''' size.
        ''' </summary>
        Private Sub UserControl_Initialize()
            'Set heights and widths etc.
            Pass_Chosen = New List(Of RadioButton)
            Me.Zoomed = False
            Me.m_InhibitDrawing = False
            Me.Drawing = New EDRDraw(Me.TubeLayout)
            m_GeomData = New List(Of TubeGeometry)
            TubeLayout.BackColor = Colors.White
            Me.ApplyButton.IsEnabled = False
            m_PassColours(0) = 0
            m_PassColours(1) = 14745599
            m_PassColours(2) = 65535
            m_PassColours(3) = 16748799
            m_PassColours(4) = 7368959
            m_PassColours(5) = 20735
            m_PassColours(6) = 12583104
            m_PassColours(7) = 16711680
            m_PassColours(8) = 16777120
            m_PassColours(9) = 10551040
            m_PassColours(10) = 16744576
            m_PassColours(11) = 12543
            m_PassColours(12) = 3178496
            m_PassColours(13) = 192
            m_PassColours(14) = 8388608
            m_HideButtons = False
            m_Editable = True

            m_AspectRatio = 6.8! / 9.2!

            m_ignoreShellZoom = False
        End Sub

        ''' <summary>
        ''' This is not wired to a WPF event; it is called straight after each redraw and from
        ''' ZoomToFit. Unzoomed, the full picture is replayed and the box is mapped to the drawing
        ''' extents, except when both extents are within 0.0001 of zero.
        ''' </summary>
        Private Sub BundleDiagram_Paint(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
            'If not cancelled or hidden redraw
            If ghmf <> 0 Then
                If Not m_InhibitDrawing Then
                    If Zoomed Then
                        TubeLayout.ScaleMode = 5
                        lPos = SavedlPos
                        tPos = SavedtPos
                        Drawing.PlayRectangularPicture(TubeLayout, ghmf, fScale * TubeLayout.ClientRectangle.Width, fScale * TubeLayout.ClientRectangle.Height, lPos, tPos)

                        TubeLayout.Scale(ZoomedLeft, ZoomedTop, ZoomedRight, ZoomedBottom)
                    Else
                        Drawing.PlayRectangularPicture(TubeLayout, ghmf)
                        If Math.Abs(gsXSize) > 0.0001 Or Math.Abs(gsYSize) > 0.0001 Then
                            TubeLayout.Scale(gsLeft, gsTop, gsLeft + gsXSize, gsTop + gsYSize)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Full redraw. It resets the pass buttons to pass 1, rewrites the size labels, drops the
        ''' old picture (only for the metafile type), draws with the final flag True, refreshes the
        ''' pass counts and refits the diagram. It returns 0 on success or the drawing routine's
        ''' error code. SizeChanged calls it, so each resize also resets the chosen pass.
        ''' </summary>
        Function DisplayBundleDiagram() As Integer
            Dim NewMetaFile As Integer
            Dim ErrorCode As Integer

            PassIndicators()

            ' F1 keeps one decimal, so a width of 1234.56 with "mm" shows as "Bundle Width =
            ' 1234.6 mm". The height text is padded with spaces to line up under it.
            lblBundleWidth.Content = String.Format("Bundle Width = {0:F1} {1}", m_BundleWidth, m_Uom)
            lblBundleHeight.Content = String.Format("           Height = {0:F1} {1}", m_BundleHeight, m_Uom)
            'deleting the Old MetaFile
            If m_DrawingType = eDrawingType.dtMetaFile Then
                If ghmf <> 0 Then Drawing.DeleteFile(ghmf)
            End If

            'Clear the Screen.
            TubeLayout.Cls()

            'Draw the New Diagram. And Create the MetaFile

            NewMetaFile = DrawBundle.DrawBundleDiagram(ErrorCode, Drawing, gsMetaFileName, Me, m_Gst, m_dimx, gsLeft, gsTop, gsXSize, gsYSize, gsGap, m_PassColours, m_GeomData, True)

            'Set Pass Numbers for the Shown Passes.
            SetPassNumbers()

            ' A non-zero error code from the drawing call is returned to the caller and ghmf is
            ' cleared, so Paint replays nothing; otherwise the new picture becomes ghmf and is
            ' replayed straight away.
            If ErrorCode <> 0 Then
                DisplayBundleDiagram = ErrorCode
                ghmf = 0
            Else
                ghmf = NewMetaFile
                'added this code to refresh the screen and help speed up the execution
                BundleDiagram_Paint(Me, New EventArgs())
                TubeLayout.AutoRedraw = True
                DisplayBundleDiagram = 0
            End If

            ' Runs after failed draws as well as successful ones.
            RestoreDiagram()
        End Function

#End Region

        Private Sub RestoreDiagram()
            If TubeLayout IsNot Nothing Then
                TubeLayout.RefreshDiagramOnSizeChanged()
            End If
        End Sub

        ''' <summary>
        ''' Forwarded to the drawing box. While it is True, the mouse handlers ignore input, and
        ''' EnableScrollBar turns the box's scroll bars off.
        ''' </summary>
        Public WriteOnly Property IsPrinting() As Boolean
            Set(ByVal value As Boolean)
                m_bPrinting = value
                If TubeLayout IsNot Nothing Then
                    TubeLayout.IsPrinting = value
                End If
            End Set
        End Property

        Private m_bEnableScrollBar As Boolean = True
        Private displayed As Boolean = False

        ''' <summary>
        ''' The value is stored and announced. The drawing box is only told anything while printing,
        ''' and then only to disable its scroll bars, whatever the value.
        ''' </summary>
        Public Property EnableScrollBar() As Boolean
            Get
                Return m_bEnableScrollBar
            End Get
            Set(ByVal value As Boolean)
                m_bEnableScrollBar = value
                OnPropertyChanged("EnableScrollBar")
                If m_bPrinting Then
                    TubeLayout.EnableScrollBar(False)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Values above 1000 are clamped to 1000, so 1200 becomes 1000. Zero or negative values are
        ''' stored as given and make every row loop empty.
        ''' </summary>
        Public Property NumberOfRows() As Short
            Get
                Return m_NumberOfRows
            End Get
            Set(ByVal value As Short)
                If value > UBound(m_Gst, 1) Then
                    m_NumberOfRows = CShort(UBound(m_Gst, 1))
                Else
                    m_NumberOfRows = value
                End If
            End Set
        End Property

        Public Property NumberOfRepeats() As Short
            Get
                Return m_NumberOfRepeats
            End Get
            Set(ByVal value As Short)
                m_NumberOfRepeats = value
            End Set
        End Property


        ''' <summary>
        ''' When the repeat feature is on, this is the tube count of one repeat. The mouse handlers
        ''' and UpdateGeomData limit editing and encoding to that many tubes.
        ''' </summary>
        Public Property NumberOfTubesInRepeat() As Short
            Get
                Return m_NumTubesInRepeat
            End Get
            Set(ByVal value As Short)
                m_NumTubesInRepeat = value
            End Set
        End Property

        ''' <summary>
        ''' With this on, right-click edits are confined to the first repeat, and the release
        ''' handler copies them into every later repeat.
        ''' </summary>
        Public Property BundleRepeatFeature() As Boolean
            Get
                Return m_BundleRepeatFeature
            End Get
            Set(ByVal value As Boolean)
                m_BundleRepeatFeature = value
            End Set
        End Property

        ''' <summary>
        ''' UpdateGeomData uses the repeat tube count only when this is 3 or less and the repeat
        ''' feature is on.
        ''' </summary>
        Public Property TypeOfBundle() As Short
            Get
                Return m_TypeOfBundle
            End Get
            Set(ByVal value As Short)
                m_TypeOfBundle = value
            End Set
        End Property

        Public Property TubesPerRow() As Short
            Get
                Return m_TubesPerRow
            End Get
            Set(ByVal value As Short)
                m_TubesPerRow = value
            End Set
        End Property

        Public Property MinimumNumberOfTubesPerRow() As Single
            Get
                Return m_MinimumNumberOfTubesPerRow
            End Get
            Set(ByVal value As Single)
                m_MinimumNumberOfTubesPerRow = value
            End Set
        End Property

        Public Property NumberOfPasses() As Short
            Get
                Return m_NumberOfPasses
            End Get
            Set(ByVal value As Short)
                m_NumberOfPasses = value
            End Set
        End Property

        ''' <summary>
        ''' When True, right-click editing is off: a press only raises MouseClick, and a release
        ''' changes no tube.
        ''' </summary>
        Public Property Symmetrical() As Boolean
            Get
                Return m_Symmetrical
            End Get
            Set(ByVal value As Boolean)
                m_Symmetrical = value
            End Set
        End Property

        Public Property NumberOfTubes() As Short
            Get
                Return m_NumberOfTubes
            End Get
            Set(ByVal value As Short)
                m_NumberOfTubes = value
            End Set
        End Property

        Public Property MinimumTubeCount() As Short
            Get
                Return m_MinimumTubeCount
            End Get
            Set(ByVal value As Short)
                m_MinimumTubeCount = value
            End Set
        End Property

        Public Property TubesideFlowOrientation() As Short
            Get
                Return m_TubesideFlowOrientation
            End Get
            Set(ByVal value As Short)
                m_TubesideFlowOrientation = value
            End Set
        End Property

        Public Property RowsPerPass() As Short
            Get
                Return m_RowsPerPass
            End Get
            Set(ByVal value As Short)
                m_RowsPerPass = value
            End Set
        End Property

        Public Property TubesPerRowPerPass() As Short
            Get
                Return m_TubesPerRowPerPass
            End Get
            Set(ByVal value As Short)
                m_TubesPerRowPerPass = value
            End Set
        End Property

        ''' <summary>
        ''' The narrowing to Short throws if the list holds more than 32767 items.
        ''' </summary>
        ReadOnly Property TubeGeomCount() As Short
            Get
                TubeGeomCount = CType(m_GeomData.Count, Short)
            End Get
        End Property

        Public Property BundleWidth() As Single
            Get
                Return m_BundleWidth
            End Get
            Set(ByVal value As Single)
                m_BundleWidth = value
            End Set
        End Property

        Public Property BundleHeight() As Single
            Get
                Return m_BundleHeight
            End Get
            Set(ByVal value As Single)
                m_BundleHeight = value
            End Set
        End Property

        Public Property NumberOfFinTypes() As Short
            Get
                Return m_NumberOfFinTypes
            End Get
            Set(ByVal value As Short)
                m_NumberOfFinTypes = value
            End Set
        End Property

        ''' <summary>
        ''' Default indexed property. Valid indexes are 0 to 3; other indexes throw. Hovering over a
        ''' tube may overwrite entries 1 to 3.
        ''' </summary>
        Default Public Property LastRowForFin(ByVal Index As Short) As Short
            Get
                LastRowForFin = m_LastRowForFin(Index)
            End Get
            Set(ByVal value As Short)
                m_LastRowForFin(Index) = value
            End Set
        End Property

        ''' <summary>
        ''' True from a tube edit until Apply's queued disable has run.
        ''' </summary>
        ReadOnly Property DataChanged() As Boolean
            Get
                DataChanged = ApplyButton.IsEnabled
            End Get
        End Property

        ''' <summary>
        ''' Indexes at or past the end give 0. Negative indexes reach the list and throw.
        ''' </summary>
        ReadOnly Property GetRowNumber(ByVal Index As Short) As Short
            Get

                If Index < m_GeomData.Count Then
                    GetRowNumber = m_GeomData(Index).RowNumber
                Else
                    GetRowNumber = 0
                End If
            End Get

        End Property

        ReadOnly Property GetNumberOfTubes(ByVal Index As Short) As Short
            Get
                If Index >= m_GeomData.Count Then
                    GetNumberOfTubes = 0
                Else
                    GetNumberOfTubes = m_GeomData(Index).NumberOfTubes
                End If
            End Get
        End Property

        ReadOnly Property GetPassNumber(ByVal Index As Short) As Short
            Get
                If Index >= m_GeomData.Count Then
                    GetPassNumber = 0
                Else
                    GetPassNumber = m_GeomData(Index).PassNumber
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gives Nothing for an index at or past the end.
        ''' </summary>
        ReadOnly Property GetTubeGeomItem(ByVal Index As Short) As TubeGeometry
            Get
                If Index < m_GeomData.Count Then

                    GetTubeGeomItem = m_GeomData(Index)

                End If
            End Get
        End Property

        ''' <summary>
        ''' Only the clear, cancel and apply buttons are affected. A later Editable = True makes
        ''' them visible again.
        ''' </summary>
        Public Property HideButtons() As Boolean
            Get
                HideButtons = m_HideButtons
            End Get
            Set(ByVal value As Boolean)
                m_HideButtons = value
                If m_HideButtons Then
                    cmdClear.Visibility = Visibility.Collapsed
                    CancelButton.Visibility = Visibility.Collapsed
                    ApplyButton.Visibility = Visibility.Collapsed
                Else
                    cmdClear.Visibility = Visibility.Visible
                    CancelButton.Visibility = Visibility.Visible
                    ApplyButton.Visibility = Visibility.Visible
                End If
            End Set
        End Property

        ''' <summary>
        ''' Setting False hides the pass chooser and one panel but leaves the three buttons as they
        ''' were. Setting True shows all of them again and undoes HideButtons.
        ''' </summary>
        Public Property Editable() As Boolean
            Get
                Editable = m_Editable
            End Get
            Set(ByVal value As Boolean)
                m_Editable = value
                If m_Editable Then
                    SSPanel2.Visibility = Visibility.Visible
                    SSPanel3.Visibility = Visibility.Visible
                    Pass_Choice.Visibility = Visibility.Visible
                    cmdClear.Visibility = Visibility.Visible
                    CancelButton.Visibility = Visibility.Visible
                    ApplyButton.Visibility = Visibility.Visible
                Else
                    SSPanel2.Visibility = Visibility.Visible
                    SSPanel3.Visibility = Visibility.Collapsed
                    Pass_Choice.Visibility = Visibility.Collapsed
                End If
            End Set

        End Property

        ''' <summary>
        ''' Handle of the current picture. 0 means none, and Paint, the arrow buttons and a left
        ''' press then do nothing.
        ''' </summary>
        Dim ghmf As Integer
        ReadOnly Property MetaFileHandle() As Integer
            Get
                MetaFileHandle = ghmf
            End Get
        End Property

        ''' <summary>
        ''' The index must be 0 to 4 for TubeOD and FinTipDiameter, and 0 to 1000 for the per-row
        ''' properties below.
        ''' </summary>
        Property TubeOD(ByVal Index As Short) As Single
            Get
                TubeOD = m_TubeOD(Index)
            End Get
            Set(ByVal value As Single)
                m_TubeOD(Index) = value
            End Set
        End Property

        Property FinTipDiameter(ByVal Index As Short) As Single
            Get
                FinTipDiameter = m_FinTipDiameter(Index)
            End Get
            Set(ByVal value As Single)
                m_FinTipDiameter(Index) = value
            End Set
        End Property
        Property TubeODPerRow(ByVal Index As Short) As Single
            Get
                TubeODPerRow = m_TubeODPerRow(Index)
            End Get
            Set(ByVal value As Single)
                m_TubeODPerRow(Index) = value
            End Set
        End Property

        Property FinTipDiameterPerRow(ByVal Index As Short) As Single
            Get
                FinTipDiameterPerRow = m_FinTipDiameterPerRow(Index)
            End Get
            Set(ByVal value As Single)
                m_FinTipDiameterPerRow(Index) = value
            End Set
        End Property


        Public Property TransversePitch() As Single
            Get
                Return m_TransversePitch
            End Get
            Set(ByVal value As Single)
                m_TransversePitch = value
            End Set
        End Property

        Public Property LongitudinalPitch() As Single
            Get
                Return m_LongitudinalPitch
            End Get
            Set(ByVal value As Single)
                m_LongitudinalPitch = value
            End Set
        End Property

        ''' <summary>
        ''' Height over width of the drawing box, so 600 high by 800 wide gives 0.75. The 6.8 / 9.2
        ''' fallback is used when either size is NaN or zero; the division runs first, and its
        ''' infinite or NaN result is then replaced.
        ''' </summary>
        Public ReadOnly Property PreferredAspectRatio() As Single
            Get
                If Not Double.IsNaN(TubeLayout.ActualHeight) And Not Double.IsNaN(TubeLayout.ActualWidth) Then
                    PreferredAspectRatio = CType(TubeLayout.ActualHeight / TubeLayout.ActualWidth, Single)
                    If TubeLayout.ActualHeight = 0 Or TubeLayout.ActualWidth = 0 Then PreferredAspectRatio = m_AspectRatio
                Else
                    PreferredAspectRatio = m_AspectRatio
                End If
            End Get
        End Property

        Public Property Uom() As String
            Get
                Return m_Uom

            End Get
            Set(ByVal value As String)
                m_Uom = value
            End Set
        End Property

        ''' <summary>
        ''' Only the metafile type makes a redraw delete the previous picture handle first.
        ''' </summary>
        Public Property DrawingType() As eDrawingType
            Get
                Return m_DrawingType
            End Get
            Set(ByVal value As eDrawingType)
                m_DrawingType = value
            End Set
        End Property

        Public Property NumberOfTubesLong() As Integer
            Get
                Return m_NumberOfTubesLong
            End Get
            Set(ByVal value As Integer)
                m_NumberOfTubesLong = value
            End Set
        End Property

        Public Property InhibitDrawing() As Boolean
            Get
                Return m_InhibitDrawing
            End Get
            Set(ByVal value As Boolean)
                m_InhibitDrawing = value
            End Set
        End Property

        ''' <summary>
        ''' SavePictureAs handles DXF, BMP, PNG, JPEG, GIF, WMP and TIFF. Any other value saves
        ''' nothing.
        ''' </summary>
        Enum eDrawingType
            dtMetaFile = 0
            <Obsolete("DXF not supported yet. ")>
            dtDXF = 1
            <Obsolete("SVG not supported yet. ")>
            dtSVG = 2
            <Obsolete("VML not supported yet. ")>
            dtVML = 3
            dtBMP = 4
            <Obsolete("MetaFile not supported yet. ")>
            dtPlaceableMetafile = 5
            dtPNG = 6
            dtJPEG = 7
            dtGIF = 8
            dtTIFF = 9
            dtWMP = 10
        End Enum

        Dim m_DrawingType As eDrawingType
        Dim DXFFilename, gsMetaFileName As String
        Dim m_FileName As String
        ''' <summary>
        ''' Rebuilds one coloured radio button per pass. Colours repeat every 14 passes, so pass 15
        ''' shares pass 1's colour. Checking the first button in code raises its Checked handler,
        ''' which already selects pass 1 before the explicit reset below. With zero passes the panel
        ''' is left empty.
        ''' </summary>
        Private Function PassIndicators() As Integer
            Pass_Choice_Panel.Children.Clear()
            Pass_Chosen.Clear()
            Dim i As Short
            For i = 0 To Me.m_NumberOfPasses - 1
                Dim rbButton As New RadioButton()
                With rbButton
                    .Content = (i + 1).ToString()
                    .Tag = i.ToString()
                    .Width = 50
                    .Foreground = New SolidColorBrush(AspenTech.EDR.Drawing.DrawingBox.ToColor(Me.m_PassColours((i Mod 14) + 1)))
                End With
                AddHandler rbButton.Checked, AddressOf Pass_Chosen_CheckedChanged
                Pass_Chosen.Add(rbButton)
                Pass_Choice_Panel.Children.Add(rbButton)
            Next
            If Me.m_NumberOfPasses > 0 Then
                Me.Pass_Chosen(0).IsChecked = True
                For i = 1 To Me.m_NumberOfPasses - 1
                    Me.Pass_Chosen(i).IsChecked = False
                Next
            End If

            m_PassNumber = 1
            m_PassColour = 1
        End Function

        ''' <summary>
        ''' Same redraw as DisplayBundleDiagram, but with the final flag False. It leaves the pass
        ''' buttons, labels, counts and fit alone, so the user's chosen pass survives an edit.
        ''' </summary>
        Private Function ReDisplayBundleDiagram() As Integer
            Dim NewMetaFile As Integer
            Dim ErrorCode As Integer

            'deleting the Old MetaFile
            If m_DrawingType = eDrawingType.dtMetaFile Then
                If ghmf <> 0 Then Drawing.DeleteFile(ghmf)
            End If

            'Clear the Screen.
            TubeLayout.Cls()

            'Draw the New Diagram. And Create the MetaFile

            NewMetaFile = DrawBundle.DrawBundleDiagram(ErrorCode, Drawing, gsMetaFileName, Me, m_Gst, m_dimx, gsLeft, gsTop, gsXSize, gsYSize, gsGap, m_PassColours, m_GeomData, False)


            If ErrorCode <> 0 Then
                ReDisplayBundleDiagram = ErrorCode
                ghmf = 0
            Else
                ghmf = NewMetaFile
                'added this code to refresh the screen and help speed up the execution
                BundleDiagram_Paint(Me, New EventArgs())
                TubeLayout.AutoRedraw = True
                ReDisplayBundleDiagram = 0
            End If
        End Function


        ''' <summary>
        ''' Run-length encodes m_dimx. Within a row, an item is added at each tube whose next tube
        ''' has another pass, and at the row's last tube when the next row starts with another pass
        ''' or it is the last row. NumberOfTubes is the tube position J, not the run length.
        ''' Example: row 1 with passes 1,1,2,2,2 and row 2 starting with pass 2 gives (row 1, 2,
        ''' pass 1), and the pass-2 run carries into row 2.
        ''' </summary>
        Private Function UpdateGeomData() As Integer

            m_GeomData.Clear()

            Dim I As Short
            Dim J As Short
            Dim TG As TubeGeometry

            If m_NumberOfRows <> 0 Then
                For I = 1 To NumberOfRows
                    Dim NumberOfTubesPerRow As Short
                    ' With repeats on for bundle types up to 3, only the first repeat's tubes are
                    ' encoded, because the release handler keeps later repeats as copies of it.
                    If BundleRepeatFeature And TypeOfBundle <= 3 Then
                        NumberOfTubesPerRow = m_NumTubesInRepeat
                    Else
                        NumberOfTubesPerRow = CType(m_Gst(I, 2), Short)
                    End If

                    ' A row with zero tubes adds nothing and leaves the previous row's run open.
                    For J = 1 To NumberOfTubesPerRow
                        If J < NumberOfTubesPerRow Then
                            If m_dimx(I, J, 2) <> m_dimx(I, J + 1, 2) Then
                                'Add New Item
                                TG = New TubeGeometry()
                                TG.NumberOfTubes = J
                                TG.PassNumber = CType(m_dimx(I, J, 2), Short)
                                TG.RowNumber = I
                                m_GeomData.Add(TG)
                            End If
                        ElseIf J = NumberOfTubesPerRow Then
                            If I < m_NumberOfRows Then
                                If m_dimx(I + 1, 1, 2) <> m_dimx(I, J, 2) Then
                                    'Add New Item
                                    TG = New TubeGeometry()
                                    TG.NumberOfTubes = J
                                    TG.PassNumber = CType(m_dimx(I, J, 2), Short)
                                    TG.RowNumber = I
                                    m_GeomData.Add(TG)
                                End If
                            ElseIf I = m_NumberOfRows Then
                                'Add New Item
                                TG = New TubeGeometry()
                                TG.NumberOfTubes = J
                                TG.PassNumber = CType(m_dimx(I, J, 2), Short)
                                TG.RowNumber = I
                                m_GeomData.Add(TG)
                            End If
                        End If
                    Next
                Next
            End If

        End Function

        ''' <summary>
        ''' Appends without checking order, duplicates or ranges. The ByRef arguments are only read.
        ''' </summary>
        Function AddTubeGeomItem(ByRef RowNumber As Short, ByRef NumberOfTubes As Short, ByRef PassNumber As Short) As Integer
            Dim TG As New TubeGeometry
            TG.RowNumber = RowNumber
            TG.NumberOfTubes = NumberOfTubes
            TG.PassNumber = PassNumber
            m_GeomData.Add(TG)
        End Function

        ''' <summary>
        ''' An index outside the list throws.
        ''' </summary>
        Function RemoveTubeGeomItem(ByRef Index As Short) As Integer
            m_GeomData.RemoveAt(Index)

        End Function

        ''' <summary>
        ''' Returns -1, VB True, when the outputs were filled. It returns 0 past the end and leaves
        ''' the outputs unchanged.
        ''' </summary>
        Function TubeGeomItem(ByRef Index As Short, ByRef RowNumber As Short, ByRef NumberOfTubes As Short, ByRef PassNumber As Short) As Integer
            If Index >= m_GeomData.Count Then
                TubeGeomItem = 0
            Else
                Dim TG As TubeGeometry
                TG = m_GeomData(Index)
                RowNumber = TG.RowNumber
                NumberOfTubes = TG.NumberOfTubes
                PassNumber = TG.PassNumber
                TubeGeomItem = -1
            End If
        End Function


        ''' <summary>
        ''' Builds a label such as "Pass(Tubes) 1(12) 2(12)   Total tubes = 24" for two passes of 12
        ''' tubes. The total is kept as an Integer, so it can pass the Short range even though each
        ''' pass count cannot.
        ''' </summary>
        Friend Function SetPassNumbers() As Integer
            Dim I As Short
            Dim TPP As Short
            lblTubesPerPass.Content = "Pass(Tubes)"
            Dim TT As Integer = 0

            For I = 1 To m_NumberOfPasses
                TPP = GetTubesPerPass(I)
                TT = TT + TPP
                lblTubesPerPass.Content = lblTubesPerPass.Content.ToString() & " " & I & "(" & TPP & ")"

            Next

            lblTubesPerPass.Content = lblTubesPerPass.Content.ToString() & "   Total tubes = " & TT

        End Function

        ''' <summary>
        ''' Counts every tube in each row's m_Gst count that carries the pass, repeat copies
        ''' included. The count starts at 0, and it throws if it passes 32767.
        ''' </summary>
        Private Function GetTubesPerPass(ByRef Pass As Short) As Short
            Dim I As Short
            Dim J As Short
            Dim PRs As Short

            For I = 1 To m_NumberOfRows
                For J = 1 To CType(m_Gst(I, 2), Short)
                    If m_dimx(I, J, 2) = Pass Then PRs = CType(PRs + 1, Short)
                Next
            Next

            GetTubesPerPass = PRs
        End Function

#Region "Events"

        ''' <summary>
        ''' Drops the engine and the geometry list. Any later redraw, Apply or geometry getter then
        ''' meets Nothing.
        ''' </summary>
        Private Sub UserControl_Terminate()
            Drawing = Nothing
            m_GeomData = Nothing
        End Sub

        ''' <summary>
        ''' Goes through the Apply path, so m_GeomData is rebuilt and ApplyButtonClick is raised.
        ''' </summary>
        Public Function SaveData() As Integer
            ApplyButton_Click(ApplyButton, New EventArgs())
        End Function

        ''' <summary>
        ''' The handle is not used; the drawing box copies its own contents to the clipboard.
        ''' </summary>
        Public Function Copy(ByRef hWnd As Integer) As Integer

            TubeLayout.PutIntoClipboard()

        End Function

        ''' <summary>
        ''' The margin arguments are not used; the page always prints in landscape.
        ''' </summary>
        Public Function PrintPicture(Optional ByRef LMarg As Object = Nothing, Optional ByRef RMarg As Object = Nothing, Optional ByRef TMarg As Object = Nothing, Optional ByRef BMarg As Object = Nothing) As Integer
            TubeLayout.Print(AspenTech.EDR.Drawing.DrawingBox.DrawingOrientation.Landscape)
        End Function

        'SaveAsPicture SavePictureAs(eDrawingType, filename%)
        Public Function SavePictureAs(ByRef iPictureType As eDrawingType, ByRef sFilename As String) As Integer
            Select Case iPictureType
                Case eDrawingType.dtDXF
                    SaveAsDXF(sFilename)
                    Exit Select
                Case eDrawingType.dtBMP
                    TubeLayout.Save(sFilename, AspenTech.EDR.Drawing.FileType.Bmp)
                    Exit Select
                Case eDrawingType.dtPNG
                    TubeLayout.Save(sFilename, AspenTech.EDR.Drawing.FileType.PNG)
                    Exit Select
                Case eDrawingType.dtJPEG
                    TubeLayout.Save(sFilename, AspenTech.EDR.Drawing.FileType.JPeg)
                    Exit Select
                Case eDrawingType.dtGIF
                    TubeLayout.Save(sFilename, AspenTech.EDR.Drawing.FileType.Gif)
                    Exit Select
                Case eDrawingType.dtWMP
                    TubeLayout.Save(sFilename, AspenTech.EDR.Drawing.FileType.WMP)
                    Exit Select
                Case eDrawingType.dtTIFF
                    TubeLayout.Save(sFilename, AspenTech.EDR.Drawing.FileType.Tiff)
            End Select
        End Function

#End Region


        ''' <summary>
        ''' Sets Drawing.DXF to -1, VB True, then draws. The local gsLeft and gsTop hide the fields,
        ''' so the on-screen extents are neither passed nor changed here, and the returned handle is
        ''' not kept in ghmf.
        ''' </summary>
        Private Function SaveAsDXF(ByRef sDXFFilename As String) As Integer
            Dim NewMetaFile As Integer
            Dim ErrorCode As Integer
            Dim t_Width, t_Height, gsLeft, gsTop As Single

            Drawing.DXF = -1
            'Draw the New Diagram. And Create the MetaFile

            NewMetaFile = DrawBundle.DrawBundleDiagram(ErrorCode, Drawing, gsMetaFileName, Me, m_Gst, m_dimx, gsLeft, gsTop, t_Width, t_Height, gsGap, m_PassColours, m_GeomData, True)

        End Function

        ''' <summary>
        ''' During a left drag, this grows the rubber band. Its Canvas position uses the mouse point
        ''' shifted by the box's Left and Top, to match firstPosition. Otherwise, in editable mode,
        ''' it hit-tests the tube under the cursor and shows its row, tube, pass and tube type.
        ''' </summary>
        Private Sub TubeLayout_MouseMove(sender As Object, e As MouseEventArgs) Handles ZDiagram.MouseMove
            If m_bPrinting Then Return
            Dim CurrentPosition As Point = Mouse.GetPosition(TubeLayout)
            CurrentPosition.X = CurrentPosition.X + TubeLayout.Left
            CurrentPosition.Y = CurrentPosition.Y + TubeLayout.Top
            Dim MouseX As Single = CSng(CurrentPosition.X)
            Dim MouseY As Single = CSng(CurrentPosition.Y)
            If e.LeftButton = MouseButtonState.Pressed And zoomRectangle IsNot Nothing Then
                With zoomRectangle
                    .Width = Math.Abs((CurrentPosition.X - firstPosition.X))
                    .Height = Math.Abs((CurrentPosition.Y - firstPosition.Y))
                End With
                Dim ZR_NewXPos, ZR_NewYPos As Double
                ' When the cursor is left of or above the anchor, the rectangle's left or top edge
                ' follows the cursor, and the width and height stay absolute distances.
                ZR_NewXPos = CDbl(IIf(CurrentPosition.X < firstPosition.X, CurrentPosition.X, Canvas.GetLeft(zoomRectangle)))
                ZR_NewYPos = CDbl(IIf(CurrentPosition.Y < firstPosition.Y, CurrentPosition.Y, Canvas.GetTop(zoomRectangle)))
                Canvas.SetLeft(zoomRectangle, ZR_NewXPos)
                Canvas.SetTop(zoomRectangle, ZR_NewYPos)
            Else
                If m_Editable Then
                    CurrentPosition = TubeLayout.CurrentMousePosition
                    MouseX = CSng(CurrentPosition.X)
                    MouseY = CSng(CurrentPosition.Y)


                    Dim FinTipDiameter As Single = m_FinTipDiameter(1)
                    Dim Row, Tube As Short
                    Dim YLoc As Single

                    For Row = 1 To m_NumberOfRows
                        ' Same tube test as the right-button handlers. With longitudinal pitch 50,
                        ' gap 10 and fin tip diameter 40, row 2 is centred at 110 and accepts
                        ' (gsTop - mouse y) / 1000 from 90 to 130. The GoTo leaves both loops with
                        ' Row and Tube still pointing at the hit.
                        YLoc = Row * m_LongitudinalPitch + gsGap
                        If (gsTop - MouseY) / 1000 >= YLoc - 0.5 * FinTipDiameter And (gsTop - MouseY) / 1000 <= YLoc + 0.5 * FinTipDiameter Then
                            For Tube = 1 To CType(m_Gst(Row, 2), Short)
                                If (MouseX / 1000 >= m_dimx(Row, Tube, 1) - 0.5 * FinTipDiameter And MouseX / 1000 <= m_dimx(Row, Tube, 1) + 0.5 * FinTipDiameter) Then GoTo DisplayInfo
                            Next
                        End If
                    Next
                    'if out of Tubes
                    'Clear Displays,prevent error
                    lblRow.Content = ""
                    lblTube.Content = ""
                    lblPass.Content = ""
                    FinLabel.Content = ""
                    Exit Sub
DisplayInfo:
                    'Display info
                    lblRow.Content = "Row = " & Str(Row)
                    lblTube.Content = "Tube = " & Str(Tube)
                    ' Str puts a leading space before non-negative numbers, so the labels read
                    ' like "Row =  3".
                    lblPass.Content = "Pass = " & Str(m_dimx(Row, Tube, 2))
                    If m_NumberOfFinTypes > 0 Then
                        'OverWrite the Rows per pass based on Pass = 1 ' Draws.
                        If m_LastRowForFin(1) = 0 Then
                            ' With no band ends set, rows are split evenly between fin types.
                            ' CType rounds the quotient to the nearest Short, ties to even, so 10
                            ' rows over 4 types gives band ends 2, 4 and 6, and rows 7 to 10 show
                            ' type 4. For 2 or 3 types the last band ends at the final row. These
                            ' writes persist, so later hovers take the other branch.
                            m_LastRowForFin(1) = CType(m_NumberOfRows / m_NumberOfFinTypes, Short)
                            If m_NumberOfFinTypes = 4 Then
                                m_LastRowForFin(2) = CType(2 * m_LastRowForFin(1), Short)
                                m_LastRowForFin(3) = CType(3 * m_LastRowForFin(1), Short)
                            ElseIf m_NumberOfFinTypes = 3 Then
                                m_LastRowForFin(2) = CType(2 * m_LastRowForFin(1), Short)
                                m_LastRowForFin(3) = m_NumberOfRows
                            ElseIf m_NumberOfFinTypes = 2 Then
                                m_LastRowForFin(2) = m_NumberOfRows
                            End If
                        Else
                            'For Replace Fins Config
                            If m_NumberOfFinTypes = 2 Then
                                m_LastRowForFin(2) = m_NumberOfRows
                            ElseIf m_NumberOfFinTypes = 3 Then
                                m_LastRowForFin(3) = m_NumberOfRows
                            End If
                        End If

                        ' Bands are checked in order. With band ends 3, 6 and 9, row 7 shows type
                        ' 3 and row 10 shows type 4. With one fin type, the first band ends at the
                        ' last row, so every row is type 1.
                        If (Row >= 1 And Row <= m_LastRowForFin(1)) Then
                            FinLabel.Content = "Tube Type = 1"
                        ElseIf (Row > m_LastRowForFin(1) And Row <= m_LastRowForFin(2)) Then
                            FinLabel.Content = "Tube Type = 2"
                        ElseIf (Row > m_LastRowForFin(2) And Row <= m_LastRowForFin(3)) Then
                            FinLabel.Content = "Tube Type = 3"
                        Else
                            FinLabel.Content = "Tube Type = 4"
                        End If
                    Else
                        FinLabel.Content = "Tube Type = 1"
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Without a picture there is nothing to zoom into, so no rubber band starts.
        ''' </summary>
        Private Sub TubeLayout_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ZDiagram.MouseLeftButtonDown
            If m_bPrinting Or ghmf = 0 Then Return
            ' The press in drawing coordinates is one corner of the zoom window; firstPosition,
            ' shifted as in MouseMove, anchors the rubber-band rectangle that MouseMove grows.
            XS = CSng(TubeLayout.CurrentMousePosition.X)
            YS = CSng(TubeLayout.CurrentMousePosition.Y)
            firstPosition = Mouse.GetPosition(TubeLayout)
            firstPosition.X = firstPosition.X + TubeLayout.Left
            firstPosition.Y = firstPosition.Y + TubeLayout.Top
            ' The rectangle lives in the drawing box's children. Capturing the mouse makes the
            ' release arrive even outside the control, so the rectangle is always removed.
            zoomRectangle = New Rectangle With {.Stroke = Brushes.Black, .StrokeDashArray = New DoubleCollection(zoomRectangleStrokeDashArray)}
            Canvas.SetLeft(zoomRectangle, firstPosition.X)
            Canvas.SetTop(zoomRectangle, firstPosition.Y)
            TubeLayout.Children.Add(zoomRectangle)
            ZDiagram.CaptureMouse()
        End Sub

        ''' <summary>
        ''' Zoom example: press (20, 80), release (60, 50), gsXSize 200 and gsYSize -150 give left
        ''' 20, right 60, top 80, bottom 80 - 40 × 150 / 200 = 50, and fScale 200 / 40 = 5.
        ''' </summary>
        Private Sub TubeLayout_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles ZDiagram.MouseLeftButtonUp
            If zoomRectangle Is Nothing Then Return
            TubeLayout.Children.Remove(zoomRectangle)
            ZDiagram.ReleaseMouseCapture()
            zoomRectangle = Nothing
            XL = CSng(TubeLayout.CurrentMousePosition.X)
            YL = CSng(TubeLayout.CurrentMousePosition.Y)
            ' A drag with no width or no height zooms nothing.
            If XL = XS Or YL = YS Then Return
            ' y runs upward, so the top is the higher point; the height follows the width so that
            ' the window keeps the full drawing's shape, gsXSize to Abs(gsYSize).
            ZoomedLeft = Math.Min(XS, XL)
            ZoomedRight = Math.Max(XS, XL)
            ZoomedTop = Math.Max(YS, YL)
            ZoomedBottom = ZoomedTop - (ZoomedRight - ZoomedLeft) * Math.Abs(gsYSize) / gsXSize
            fScale = gsXSize / (ZoomedRight - ZoomedLeft)
            Zoomed = True
            ' Tag 4 is no direction, so cmdArrow_Click redraws the new window without moving it.
            cmdArrow_Click(New Button With {.Tag = "4"}, e)
        End Sub

        ''' <summary>
        ''' ExcelEnabled is raised on every press, before anything else. In read-only mode, in
        ''' symmetrical mode, or past the first repeat, the press only raises MouseClick with
        ''' drawing coordinates. A press that hits no tube also raises MouseClick.
        ''' </summary>
        Private Sub TubeLayout_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ZDiagram.MouseRightButtonDown
            If m_bPrinting Then Return
            Dim MouseX As Single = CSng(TubeLayout.CurrentMousePosition.X)
            Dim MouseY As Single = CSng(TubeLayout.CurrentMousePosition.Y)

            'Fire the Event First
            'Test the Drawing Box for Excel
            bExcel = False
            RaiseEvent ExcelEnabled(Me, New ExcelEnabledEventArgs(bExcel))
            If e.RightButton = MouseButtonState.Pressed Then
                If Not m_Editable Then
                    RaiseEvent MouseClick(Me, New MouseClickEventArgs(MouseX, MouseY))
                Else
                    Dim FinTipDiameter As Single = m_FinTipDiameter(1)
                    Dim Found As Boolean = False
                    ' No press spot until this press finds a tube.
                    MDrow = 0

                    Dim Row, Tube As Short
                    Dim YLoc As Single

                    ' With repeats on, presses count only left of 1.2 pitches past the repeat.
                    ' Example: transverse pitch 60 and 4 tubes per repeat allow mouse x / 1000
                    ' below 312.
                    If Not m_Symmetrical And ((Not m_BundleRepeatFeature) Or (m_BundleRepeatFeature And (MouseX / 1000 < m_TransversePitch * (m_NumTubesInRepeat + 1.2)))) Then
                        'if mouse position is within the bundle
                        For Row = 1 To m_NumberOfRows
                            YLoc = Row * m_LongitudinalPitch + gsGap
                            'if mousedown point is between any of the +/-radius boundary of tubes in a row
                            If (gsTop - MouseY) / 1000 >= YLoc - 0.5 * FinTipDiameter And (gsTop - MouseY) / 1000 <= YLoc + 0.5 * FinTipDiameter Then
                                '	if this row has tubes
                                For Tube = 1 To CType(m_Gst(Row, 2), Short)
                                    If (MouseX / 1000 >= m_dimx(Row, Tube, 1) - 0.5 * FinTipDiameter And MouseX / 1000 <= m_dimx(Row, Tube, 1) + 0.5 * FinTipDiameter) Then
                                        'If Bundle only one tubeinrepeat otherwise if you select within repeat range
                                        If (Not m_BundleRepeatFeature) Or (m_BundleRepeatFeature And Tube <= m_NumTubesInRepeat + 1) Then
                                            ' Only the pressed tube gets the pass here. The
                                            ' release handler fills the dragged rectangle and the
                                            ' repeat copies. The loops keep scanning, so with
                                            ' overlapping hits the last hit tube sets the press
                                            ' spot.
                                            m_dimx(Row, Tube, 2) = m_PassNumber
                                            'Store the Mouse Down Spot
                                            MDrow = Row
                                            MDtube = Tube
                                            Found = True
                                        End If
                                    End If
                                Next
                            End If
                        Next


                        If Found Then
                            ReDisplayBundleDiagram()
                            ApplyButton.IsEnabled = True
                        Else
                            RaiseEvent MouseClick(Me, New MouseClickEventArgs(MouseX, MouseY))
                        End If

                    Else
                        RaiseEvent MouseClick(Me, New MouseClickEventArgs(MouseX, MouseY))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Colours the rectangle between the press spot and the tube under the release. In
        ''' read-only mode nothing happens. A release over no tube leaves at once, without
        ''' recounting or redrawing.
        ''' </summary>
        Private Sub TubeLayout_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles ZDiagram.MouseRightButtonUp
            If m_bPrinting Then Return
            Dim MouseX As Single = CSng(TubeLayout.CurrentMousePosition.X)
            Dim MouseY As Single = CSng(TubeLayout.CurrentMousePosition.Y)
            If m_Editable Then
                Dim FinTipDiameter As Single = m_FinTipDiameter(1)
                Dim Found As Boolean = False

                Dim Row, Tube, SRow, ERow, STube, ETube, I, RowIndex, TubeIndex As Short
                Dim YLoc As Single
                If Not m_Symmetrical Then
                    ' This width limit is pitch × (repeat tubes + 1), so with pitch 60 and 4 tubes
                    ' it is 300, against 312 for the press.
                    If (Not m_BundleRepeatFeature) Or (m_BundleRepeatFeature And MouseX / 1000 < m_TransversePitch * (m_NumTubesInRepeat + 1)) Then
                        'if mouse position is within the bundle
                        For Row = 1 To m_NumberOfRows
                            YLoc = Row * m_LongitudinalPitch + gsGap
                            'if mousedown point is between any of the +/-radius boundary of tubes in a row
                            If (gsTop - MouseY) / 1000 >= YLoc - 0.5 * FinTipDiameter And (gsTop - MouseY) / 1000 <= YLoc + 0.5 * FinTipDiameter Then
                                '	if this row has tubes
                                For Tube = 1 To CType(m_Gst(Row, 2), Short)
                                    If (MouseX / 1000 >= m_dimx(Row, Tube, 1) - 0.5 * FinTipDiameter And MouseX / 1000 <= m_dimx(Row, Tube, 1) + 0.5 * FinTipDiameter) Then
                                        m_dimx(Row, Tube, 2) = m_PassNumber
                                        'if there are no repeats
                                        Found = True
                                        GoTo ColourOne
                                    End If
                                Next
                            End If
                        Next
                        Exit Sub
' Fills every tube in the rectangle spanned by the press spot (MDrow, MDtube) and the release
' tube, whichever way the drag went. Example: a press at row 5 tube 2 and a release at row 3 tube
' 4 give rows 3 to 5 and tubes 2 to 4. A press that found no tube leaves MDrow 0, and then only
' the release tube is filled.
ColourOne:
                        If MDrow = 0 Then MDrow = Row : MDtube = Tube
                        'handle inverse drag up + down, right + left
                        'determine start end rows stubes
                        If Row < MDrow Then
                            SRow = Row
                            ERow = MDrow
                        Else
                            SRow = MDrow
                            ERow = Row
                        End If
                        If Tube < MDtube Then
                            STube = Tube
                            ETube = MDtube
                        Else
                            STube = MDtube
                            ETube = Tube
                        End If
                        'Colour all the tubes between The MouseDown Spot and Mouse up coordinates
                        For RowIndex = SRow To ERow
                            For TubeIndex = STube To ETube
                                ' Rows shorter than the rectangle get only the tubes they have. A
                                ' row of 3 tubes under a rectangle spanning tubes 2 to 5 gets
                                ' tubes 2 and 3.
                                If TubeIndex <= m_Gst(RowIndex, 2) Then

                                    m_dimx(RowIndex, TubeIndex, 2) = m_PassNumber
                                    Found = True
                                    'Change the Colour of all Tubes in All Repeats
                                    'But ONLY For The First NumTubesInRepeat. This allows for
                                    'Different Tube Geometries for every Repeat.
                                    If m_BundleRepeatFeature Then
                                        For I = 1 To m_NumberOfRepeats - 1
                                            m_dimx(RowIndex, TubeIndex + (I * m_NumTubesInRepeat), 2) = m_PassNumber
                                        Next
                                    End If
                                End If
                            Next
                        Next
                    End If
                End If
                ' Pass counts refresh even when no tube changed, but only a change triggers a
                ' redraw and marks the data as changed.
                SetPassNumbers()
                If Found Then
                    ReDisplayBundleDiagram()
                    ApplyButton.IsEnabled = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Sizes the diagram inside the box at the preferred ratio, then does a full redisplay,
        ''' which also resets the chosen pass to 1. Because that ratio normally comes from the box's
        ''' own size, the diagram fills the box up to rounding: 800 by 600 gives ratio 0.75 and a
        ''' diagram of 800 by 600.
        ''' </summary>
        Private Sub ZDiagram_SizeChanged(ByVal sender As Object, e As SizeChangedEventArgs) Handles ZDiagram.SizeChanged
            Dim DrawingRatio As Single = PreferredAspectRatio
            Dim ScalingFactor As Single = 1 / DrawingRatio
            If TubeLayout.ActualHeight < DrawingRatio * TubeLayout.ActualWidth Then
                TubeLayout.DiagramWidth = ScalingFactor * TubeLayout.ActualHeight
                TubeLayout.DiagramHeight = TubeLayout.ActualHeight
            Else
                TubeLayout.DiagramHeight = DrawingRatio * TubeLayout.ActualWidth
                TubeLayout.DiagramWidth = TubeLayout.ActualWidth
            End If
            TubeLayout.PreferredAspectRatio = PreferredAspectRatio

            TubeLayout.Cls()
            DisplayBundleDiagram()
        End Sub


#Region "Zoom"

        'IShellZoomable

        Private m_bIgnoreShellZoom As Boolean = False
        ''' <summary>
        ''' The flag is set while the event is raised, so when the shell reacts by calling Zoom
        ''' back, that call is ignored instead of zooming the box again.
        ''' </summary>
        Private Sub DrawingBox_OnZoomChangedEvent(oldZoomFactor As Double, newZoomFactor As Double) Handles ZDiagram.ZoomChangedEvent
            m_bIgnoreShellZoom = True
            RaiseEvent ShellZoomChanged(Me, New ShellZoomChangedEventArgs(newZoomFactor))
            m_bIgnoreShellZoom = False
        End Sub

        Public ReadOnly Property SupportsZoom() As Boolean Implements IShellZoomable.SupportsZoom
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The old value is not used. The box zooms about its screen centre, and its scroll bars
        ''' are then updated to match the new view.
        ''' </summary>
        Public Sub Zoom(oldValue As Double, newValue As Double) Implements IShellZoomable.Zoom
            If m_bIgnoreShellZoom Then Return

            TubeLayout.PreviousZoomFactor = TubeLayout.CurrentZoomFactor

            TubeLayout.CurrentZoomFactor = newValue

            TubeLayout.Zoom(newValue, TubeLayout.ScreenCenter)

            TubeLayout.UpdateHorizontalScrollbarInfo()
            TubeLayout.UpdateVerticalScrollbarInfo()

        End Sub

        ''' <summary>
        ''' Resets the box's zoom and replays the whole picture.
        ''' </summary>
        Public Sub ZoomToFit() Implements IShellZoomable.ZoomToFit
            TubeLayout.ResetZoom()
            ' Leaves a dragged zoom too, so Paint shows the whole drawing again.
            Zoomed = False
            BundleDiagram_Paint(Me, New EventArgs())
        End Sub

        Public Function GetCurrentZoomFactor() As Double Implements IShellZoomable.GetCurrentZoomFactor
            Return TubeLayout.CurrentZoomFactor
        End Function


#End Region

#Region "INotifyPropertyChanged Members"

        ''' <summary>
        ''' Only the EnableScrollBar setter raises this event in this class.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ' This method is called by the Set accessor of each property.
        Protected Overloads Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub


#End Region

    ''' <summary>
    ''' Carries a flag to ExcelEnabled handlers. The constructor copies the value, so a handler's
    ''' change to Enabled does not reach the raising code's variable.
    ''' </summary>
    <ProgId("ExcelEnabledEventArgs_NET.ExcelEnabledEventArgs")>
    Public NotInheritable Class ExcelEnabledEventArgs
        Inherits EventArgs

        Public Sub New(ByRef Enabled As Boolean)
            Me.Enabled = Enabled
        End Sub

        Public Enabled As Boolean

    End Class

    ''' <summary>
    ''' X and Y are drawing coordinates taken from TubeLayout.CurrentMousePosition, not screen
    ''' pixels.
    ''' </summary>
    <ProgId("MouseClickEventArgs_NET.MouseClickEventArgs")>
    Public NotInheritable Class MouseClickEventArgs
        Inherits EventArgs
        Public Sub New(ByRef X As Single, ByRef Y As Single)
            Me.X = X
            Me.Y = Y
        End Sub

        Public X As Single
        Public Y As Single

    End Class

    End Class
