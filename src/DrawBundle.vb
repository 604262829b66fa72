Module DrawBundle

    Private Const HS_BDIAGONAL As Short = 3
    Private Const HS_FDIAGONAL As Short = 2
    Private Const SYSTEM_FONT As Short = 13

    Private Const TA_RIGHT As Short = 2
    Private Const TA_LEFT As Short = 0
    Private Const TA_BOTTOM As Short = 8
    Private Const TA_CENTER As Short = 6
    Private Const TA_TOP As Short = 0

    Private m_Drawing As ATVDrawUtils.EDRDraw

    '--- Create a hatch brush
    ' INPUTS:  (1) brush type    (2) brush colour
    Private Function CreateHatchBrush(ByVal nIndex As Integer, ByVal crColor As Integer) As Integer
        CreateHatchBrush = m_Drawing.DrawingBrushCreate(HS_BDIAGONAL, crColor)
    End Function

    ''' <summary>
    ''' Builds the layout arrays. Gst(row, 2) is the tube count of each row, dimx(row, tube, 1) is
    ''' the tube x centre in pitch units, and dimx(row, tube, 2) is its pass number. Returns 0 when
    ''' the layout is valid, -1 when the tube count does not fit the bundle type and row count, -2
    ''' when the geometry data is bad, and -3 on any exception.
    ''' </summary>
    Private Function subDrawBundle(ByRef AcolDiagram As BundleDiagram, ByRef Gst(,) As Single, ByRef dimx(,,) As Single, ByRef GeomData As List(Of TubeGeometry)) As Integer
        Try
            With AcolDiagram
                subDrawBundle = 0

                Dim i, j, k As Short

                'Calculate number of tubes per row as a long integer
                .TubesPerRow = .NumberOfTubesLong / .NumberOfRows
                'Calculate number of tubes per row as a real number to check
                'if it is integer I can decide that the number of passes
                'into which the bundle can be divited is integer too
                Dim F1 As Single = .NumberOfTubesLong / .NumberOfRows
                ' Caps tubes per row at 1000. Rows wider than that are laid out and checked as
                ' 1000 tubes.
                If F1 <= 1000 Then
                    'let it be as it is
                Else
                    .TubesPerRow = 1000
                    F1 = 1000
                End If

                ' F1 / Int(F1) = 1 holds only when the tubes split evenly into rows. For example,
                ' 30 tubes over 4 rows gives 7.5, so the layout is rejected. Types 4 and 5 skip
                ' this test because their rows alternate between two counts.
                If F1 / Int(F1) = 1 Or .TypeOfBundle = 4 Or .TypeOfBundle = 5 Then
                    'the number of tubes can be divided into integer number of rows

                    If .BundleRepeatFeature Then
                        '  'bundle repeat feature is on

                        .NumberOfTubesInRepeat = .TubesPerRow / .NumberOfRepeats
                    End If

                    'For cross flow bundles with staggered tube pitch
                    'need to prepare the calculation of transverse pitch
                    'Find Minimum tube number and number of tubes per row

                    If .TypeOfBundle = 4 Or .TypeOfBundle = 5 Then

                        If .TypeOfBundle = 4 Then
                            ' Smallest type 4 layout: odd rows hold 2 tubes and even rows hold 1.
                            ' For example, 5 rows gives 10 - 2 = 8 tubes, that is 2+1+2+1+2.
                            .MinimumTubeCount = .NumberOfRows * 2 - Int(.NumberOfRows / 2)

                        ElseIf .TypeOfBundle = 5 Then

                            If .NumberOfRows Mod 2 <> 0 And .NumberOfRows <> 1 Then
                                ' Smallest type 5 layout: odd rows hold 1 tube and even rows hold
                                ' 2. For example, 5 rows gives 10 - 2 - 1 = 7 tubes, that is
                                ' 1+2+1+2+1.
                                .MinimumTubeCount = .NumberOfRows * 2 - Int(.NumberOfRows / 2) - 1
                            ElseIf .NumberOfRows = 1 Then
                                .MinimumTubeCount = 1
                            ElseIf .NumberOfRows Mod 2 = 0 Then
                                .MinimumTubeCount = .NumberOfRows * 2 - Int(.NumberOfRows / 2)
                            End If
                        End If

                        If .MinimumTubeCount <> .NumberOfTubesLong Then
                            ' Tubes beyond the minimum must share out evenly over all rows,
                            ' otherwise the result is -1. For example, type 4 with 4 rows and 14
                            ' tubes gives (14 - 6) / 4 = 2, then +1 = 3. Odd rows then get 4 tubes
                            ' and even rows get 3, giving 4+3+4+3 = 14.
                            .MinimumNumberOfTubesPerRow = (.NumberOfTubesLong - .MinimumTubeCount) / .NumberOfRows

                            If .MinimumNumberOfTubesPerRow / Int(.MinimumNumberOfTubesPerRow) = 1 Then
                                'we can divide the number of tubes by the given
                                'number of staggered rows(pass devider for the verification
                            Else

                                subDrawBundle = -1
                                Exit Function

                            End If
                            .MinimumNumberOfTubesPerRow = .MinimumNumberOfTubesPerRow + 1

                        Else
                            ' When the total equals the minimum, rows hold 1 or 2 tubes.
                            .MinimumNumberOfTubesPerRow = 1
                        End If

                    End If

                    'Initilal assumption - each row has the same 
                    'number of tubes equal to .TubesPerRow
                    For i = 1 To .NumberOfRows
                        Select Case .TypeOfBundle
                            Case 1
                                Gst(i, 2) = .TubesPerRow
                                For j = 1 To Gst(i, 2)
                                    dimx(i, j, 2) = 1
                                Next
                            Case 2, 3
                                Gst(i, 2) = .TubesPerRow
                                For j = 1 To Gst(i, 2)
                                    dimx(i, j, 2) = 1
                                Next
                            Case 4
                                'Need an initial assumption for the number of tubes
                                'for the calculation of transverse pitch
                                If i Mod 2 = 0 Then
                                    Gst(i, 2) = .MinimumNumberOfTubesPerRow
                                    For j = 1 To Gst(i, 2)
                                        dimx(i, j, 2) = 1
                                    Next
                                Else
                                    Gst(i, 2) = (.MinimumNumberOfTubesPerRow + 1)
                                    For j = 1 To Gst(i, 2)
                                        dimx(i, j, 2) = 1
                                    Next
                                End If
                            Case 5
                                'Need an initial assumption for the number of tubes
                                'for the calculation of transverse pitch
                                If i Mod 2 <> 0 Then
                                    Gst(i, 2) = .MinimumNumberOfTubesPerRow
                                    For j = 1 To Gst(i, 2)
                                        dimx(i, j, 2) = 1
                                    Next
                                Else
                                    Gst(i, 2) = (.MinimumNumberOfTubesPerRow + 1)
                                    For j = 1 To Gst(i, 2)
                                        dimx(i, j, 2) = 1
                                    Next
                                End If
                        End Select
                    Next
                    '-------- Initialize the tubes assignment of the bundle ---------'
                    'Rearrange the index array and trio and quatro groups information
                    'depending on the type of bundle
                    Dim m As Integer = Sb_InitBundData(AcolDiagram, Gst, dimx, GeomData)

                    ' Only a 0 from Sb_InitBundData is an error here. Its other result, -1, counts
                    ' as success.
                    If m = 0 Then
                        subDrawBundle = -2
                        Exit Function
                    End If

                    'Rearrange  tube centers for staggered tube bundles
                    For k = 1 To .NumberOfRows
                        Select Case .TypeOfBundle
                            Case 1 'inline bundles
                                For j = 1 To .TubesPerRow
                                    dimx(k, j, 1) = j * .TransversePitch
                                Next
                            ' Staggered rows are shifted by half a transverse pitch. Type 2 shifts
                            ' even rows and type 3 shifts odd rows. For example, tube 3 at pitch
                            ' 0.06 sits at 0.18 unshifted and 0.21 shifted.
                            Case 2
                                If k Mod 2 = 0 Then
                                    For j = 1 To .TubesPerRow
                                        dimx(k, j, 1) = (j + 0.5) * .TransversePitch
                                    Next
                                Else
                                    For j = 1 To .TubesPerRow
                                        dimx(k, j, 1) = j * .TransversePitch
                                    Next
                                End If
                            Case 3
                                If k Mod 2 <> 0 Then
                                    For j = 1 To .TubesPerRow
                                        dimx(k, j, 1) = (j + 0.5) * .TransversePitch
                                    Next
                                Else
                                    For j = 1 To .TubesPerRow
                                        dimx(k, j, 1) = j * .TransversePitch
                                    Next
                                End If
                            ' For types 4 and 5 the shorter row is the shifted one, so its tubes
                            ' sit between those of the longer neighbouring rows.
                            Case 4
                                If k Mod 2 = 0 Then
                                    For j = 1 To .MinimumNumberOfTubesPerRow
                                        dimx(k, j, 1) = (j + 0.5) * .TransversePitch
                                    Next
                                Else
                                    For j = 1 To .MinimumNumberOfTubesPerRow + 1
                                        dimx(k, j, 1) = j * .TransversePitch
                                    Next
                                End If
                            Case 5
                                If k Mod 2 <> 0 Then
                                    For j = 1 To .MinimumNumberOfTubesPerRow
                                        dimx(k, j, 1) = (j + 0.5) * .TransversePitch
                                    Next
                                Else
                                    For j = 1 To .MinimumNumberOfTubesPerRow + 1
                                        dimx(k, j, 1) = j * .TransversePitch
                                    Next
                                End If
                        End Select
                    Next

                    ' Runs after the tube positions and pass numbers are final.
                    AcolDiagram.SetPassNumbers()
                Else 'need to change tube pitch or number of tubes per row
                    subDrawBundle = -1
                    Exit Function
                End If
            End With
        Catch
            ' -3 has no text message in DrawBundleDiagram; only -1 and -2 write one.
            subDrawBundle = -3
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns the drawing file handle on success, or a negative code from subDrawBundle;
    ''' ErrorReturn receives the same code. With bInitialize False, Gst and dimx are drawn as passed
    ''' in, and only a row count above 100 is rejected. dimx is written back for repeated tubes.
    ''' </summary>
    Public Function DrawBundleDiagram(ByRef ErrorReturn As Integer, ByRef Drawing As ATVDrawUtils.EDRDraw, ByRef sMetaFileName As Object, _
                ByRef AcolDiagram As BundleDiagram, ByRef Gst(,) As Single, ByRef dimx(,,) As Single, _
                ByRef gLeft As Single, ByRef gTop As Single, ByRef gXSize As Single, ByRef gYSize As Single, _
                ByRef gGap As Single, ByRef PassColours() As Integer, ByRef GeomData As List(Of TubeGeometry), _
                Optional ByRef bInitialize As Boolean = True) As Integer
        m_Drawing = Drawing

        Dim Fmetafile, BrushPass(), BrushPattern(,), FontEdit As Integer
        Dim i, jj As Short
        Dim m, n, k, TubePass As Short
        Dim dimcen As Single
        Dim Diammin, Diam_in As Single
        Dim iErr As Integer

        ' Brush slots 1 to 15 are used, so PassColours needs indices up to 15. Slot 0 never gets
        ' a brush.
        ReDim BrushPass(15)
        ReDim BrushPattern(15, 2)

        ErrorReturn = 0

        For i = 1 To 15
            BrushPass(i) = Drawing.BrushCreate(PassColours(i))
            BrushPattern(i, 1) = Drawing.DrawingBrushCreate(HS_FDIAGONAL, PassColours(i))
            BrushPattern(i, 2) = Drawing.DrawingBrushCreate(HS_BDIAGONAL, PassColours(i))
        Next i

        With AcolDiagram
            If bInitialize Then
                iErr = subDrawBundle(AcolDiagram, Gst, dimx, GeomData)

                If (iErr <> 0) Then
                    DrawBundleDiagram = iErr
                    ErrorReturn = iErr
                    ' The error text is centred on gXSize, so a zero width falls back to 640.
                    ' dimcen is still 0 here, so the text goes at y = 0.
                    If gXSize < 1 Then
                        gXSize = 640
                    End If

                    If iErr = -1 Then
                        Drawing.WriteTextAlign(TA_CENTER, TA_TOP, _
                        0.5 * gXSize, dimcen, 0.5 * gXSize, dimcen, "Invalid number of Tubes for selected bundle type and number rows")
                    ElseIf iErr = -2 Then
                        Drawing.WriteTextAlign(TA_CENTER, TA_TOP, _
                        0.5 * gXSize, dimcen, 0.5 * gXSize, dimcen, "Error in tube bundle data")
                    End If
                    GoTo DeleteBrushes
                End If
            Else
                If .NumberOfRows > 100 Then
                    If gXSize < 1 Then
                        gXSize = 640
                    End If
                    iErr = -1
                    DrawBundleDiagram = iErr
                    ErrorReturn = iErr
                    Drawing.WriteTextAlign(TA_CENTER, TA_TOP, _
                    0.5 * gXSize, dimcen, 0.5 * gXSize, dimcen, "Invalid number of Tubes for selected bundle type and number rows")
                    GoTo DeleteBrushes
                End If


            End If

            Dim DIAGRAM_SIZE As Single = 1000

            If sMetaFileName = Nothing Then
                Fmetafile = Drawing.CreateFile
            Else
                Fmetafile = Drawing.CreateFile(CStr(sMetaFileName))
            End If

            ' Sets gLeft, gTop, gXSize, gYSize and gGap. The title and arrow below read these
            ' values, so this call must come first.
            Call Do_Mapping(Drawing, AcolDiagram, DIAGRAM_SIZE, gLeft, gTop, gXSize, gYSize, gGap)

            Drawing.RecordFullDiagramSize()

            'work out font/circle size from tube diameter
            'use tube OD if it has been input
            Diammin = .FinTipDiameter(1)
            Diam_in = .TubeOD(1)
            If .DrawingType = BundleDiagram.eDrawingType.dtDXF Then
                ' Text height scales with tube OD. For example, an OD of 0.0254 gives 0.35 * 25.4
                ' = 8.89 for DXF output, or a character size of 18 for other output.
                Drawing.DXFTextHeight = 0.35 * Diam_in * DIAGRAM_SIZE
            Else
                FontEdit = Drawing.CharSize(CShort(0.7 * Diam_in * DIAGRAM_SIZE), 0)
                ' A zero OD falls back to the fin-tip diameter for the font size.
                If Diam_in = 0 Then
                    FontEdit = Drawing.CharSize(CShort(0.6 * Diammin * DIAGRAM_SIZE), 0)
                End If

                Drawing.ObjectSelect(FontEdit)
            End If


            ' More than 100 rows draws no tubes, only the title and arrow.
            If .NumberOfRows > 100 Then


            Else
                'Limit in some way the number of rows to diagram
                'as was or has been done for other layouts
                For m = 1 To .NumberOfRows
                    Diammin = .FinTipDiameterPerRow(m)
                    Diam_in = .TubeODPerRow(m)
                    If .BundleRepeatFeature Then
                        ' Recomputed per row because staggered rows differ in tube count.
                        .NumberOfTubesInRepeat = Gst(m, 2) / .NumberOfRepeats
                    End If

                    If Not .BundleRepeatFeature Then
                        'nothing to change
                        'bundle repeat feature is OFf, draw all tubes as they are specified
                        For n = 1 To Gst(m, 2)
                            ' Wraps pass numbers into the 14 colours by subtracting 14 up to three
                            ' times. For example, 17 becomes 3 and 30 becomes 2. A pass above 56
                            ' stops the tubes there; the title and arrow are still drawn.
                            k = dimx(m, n, 2)
                            If k > 14 Then
                                k = k - 14
                            End If
                            If k > 14 Then
                                k = k - 14
                            End If
                            If k > 14 Then
                                k = k - 14
                            End If
                            If k > 14 Then
                                GoTo EndOfTubes
                            Else
                                ' A negative pass uses colour 1. Pass 0 stays 0, which selects the
                                ' never-created slot 0 and skips the fin-tip circle.
                                If k < 0 Then
                                    k = 1
                                End If
                                With Drawing
                                    .ObjectSelect(BrushPass(k))
                                    ' Row 1 is drawn highest. For example, with 4 rows and a pitch
                                    ' of 0.05, row 1 is at y = 200 and row 4 at y = 50.
                                    dimcen = (AcolDiagram.NumberOfRows - m + 1) * AcolDiagram.LongitudinalPitch * DIAGRAM_SIZE

                                    If k <> 0 Then
                                        ' The fin-tip circle is drawn first so the tube OD circle
                                        ' and its label end up on top of it.
                                        .DrawEllipse(0, _
                                        0.5 * Diammin * DIAGRAM_SIZE, 0.5 * Diammin * DIAGRAM_SIZE, 0, _
                                        360, _
                                        dimx(m, n, 1) * DIAGRAM_SIZE, dimcen)
                                    End If

                                    .DrawEllipse(0, _
                                    0.5 * Diam_in * DIAGRAM_SIZE, 0.5 * Diam_in * DIAGRAM_SIZE, 0, _
                                    360, _
                                    dimx(m, n, 1) * DIAGRAM_SIZE, dimcen)

                                    ' The label shows the raw pass number, not the wrapped colour
                                    ' index.
                                    .WriteTextAlign(TA_CENTER, TA_BOTTOM, _
                                    dimx(m, n, 1) * DIAGRAM_SIZE, dimcen + 0.4 * Diam_in * DIAGRAM_SIZE, _
                                    dimx(m, n, 1) * DIAGRAM_SIZE, dimcen + 0.4 * Diam_in * DIAGRAM_SIZE, CStr(dimx(m, n, 2)))
                                End With
                            End If

                        Next
                    Else
                        ' Only the first repeat of each row is read. The other repeats are copies
                        ' at n + jj * NumberOfTubesInRepeat. For example, 12 tubes in 3 repeats
                        ' gives 4 per repeat, so tube 2 is copied to positions 6 and 10.
                        For n = 1 To .NumberOfTubesInRepeat
                            k = dimx(m, n, 2)
                            TubePass = dimx(m, n, 2)
                            If k > 14 Then
                                k = k - 14
                            End If
                            If k > 14 Then
                                k = k - 14
                            End If
                            If k > 14 Then
                                k = k - 14
                            End If
                            If k > 14 Then
                                GoTo EndOfTubes
                            Else
                                With Drawing
                                    .ObjectSelect(BrushPass(k))
                                    dimcen = (AcolDiagram.NumberOfRows - m + 1) * AcolDiagram.LongitudinalPitch * DIAGRAM_SIZE

                                    If k <> 0 Then
                                        .DrawEllipse(0, _
                                        0.5 * Diammin * DIAGRAM_SIZE, 0.5 * Diammin * DIAGRAM_SIZE, 0, _
                                        360, _
                                        dimx(m, n, 1) * DIAGRAM_SIZE, dimcen)

                                    End If
                                    .DrawEllipse(0, _
                                    0.5 * Diam_in * DIAGRAM_SIZE, 0.5 * Diam_in * DIAGRAM_SIZE, 0, _
                                    360, _
                                    dimx(m, n, 1) * DIAGRAM_SIZE, dimcen)

                                    .WriteTextAlign(TA_CENTER, TA_BOTTOM, _
                                    dimx(m, n, 1) * DIAGRAM_SIZE, dimcen + 0.4 * Diam_in * DIAGRAM_SIZE, _
                                    dimx(m, n, 1) * DIAGRAM_SIZE, dimcen + 0.4 * Diam_in * DIAGRAM_SIZE, CStr(dimx(m, n, 2)))
                                End With

                                For jj = 1 To .NumberOfRepeats - 1
                                    With Drawing
                                        .ObjectSelect(BrushPass(k))
                                        If k <> 0 Then
                                            .DrawEllipse(0, _
                                            0.5 * Diammin * DIAGRAM_SIZE, 0.5 * Diammin * DIAGRAM_SIZE, 0, _
                                            360, _
                                            dimx(m, n + jj * AcolDiagram.NumberOfTubesInRepeat, 1) * DIAGRAM_SIZE, dimcen)

                                        End If
                                        ' Copies are filled solid and then hatched, alternating
                                        ' forward and back diagonal by repeat, so neighbouring
                                        ' repeats can be told apart.
                                        If (jj Mod 2 = 0) Then
                                            .ObjectSelect(BrushPattern(k, 1))
                                        Else
                                            .ObjectSelect(BrushPattern(k, 2))
                                        End If

                                        If k <> 0 Then
                                            .DrawEllipse(0, _
                                            0.5 * Diammin * DIAGRAM_SIZE, 0.5 * Diammin * DIAGRAM_SIZE, 0, _
                                            360, _
                                            dimx(m, n + jj * AcolDiagram.NumberOfTubesInRepeat, 1) * DIAGRAM_SIZE, dimcen)

                                        End If
                                        ' Writes the pass number into the copied positions of
                                        ' dimx, which the caller sees because dimx is passed
                                        ' ByRef.
                                        dimx(m, n + jj * AcolDiagram.NumberOfTubesInRepeat, 2) = TubePass

                                        .DrawEllipse(0, _
                                        0.5 * Diam_in * DIAGRAM_SIZE, 0.5 * Diam_in * DIAGRAM_SIZE, 0, _
                                        360, _
                                        dimx(m, n + jj * AcolDiagram.NumberOfTubesInRepeat, 1) * DIAGRAM_SIZE, dimcen)

                                        .WriteTextAlign(TA_CENTER, TA_BOTTOM, _
                                        dimx(m, n + jj * AcolDiagram.NumberOfTubesInRepeat, 1) * DIAGRAM_SIZE, _
                                        dimcen + 0.4 * Diam_in * DIAGRAM_SIZE, _
                                        dimx(m, n + jj * AcolDiagram.NumberOfTubesInRepeat, 1) * DIAGRAM_SIZE, _
                                        dimcen + 0.4 * Diam_in * DIAGRAM_SIZE, _
                                        CStr(dimx(m, n + jj * AcolDiagram.NumberOfTubesInRepeat, 2)))
                                    End With
                                Next
                            End If
                        Next
                    End If
                Next
            End If

EndOfTubes:
            If .DrawingType <> BundleDiagram.eDrawingType.dtDXF Then
                Drawing.ObjectSelect(Drawing.StockObjectSelect(SYSTEM_FONT))
                Drawing.ObjectDelete(FontEdit)
            End If

            If .DrawingType = BundleDiagram.eDrawingType.dtDXF Then
                Drawing.DXFTextHeight = 0.025 * System.Math.Abs(gYSize)
            Else
                ' gYSize comes out of Do_Mapping negative, hence Abs. Title text is 5% of the
                ' diagram height, or 2.5% for DXF.
                FontEdit = Drawing.CharSize(CShort(0.05 * System.Math.Abs(gYSize)), 0)
                Drawing.ObjectSelect(FontEdit)
            End If
            ' One longitudinal pitch above the top row.
            dimcen = (.NumberOfRows + 1) * .LongitudinalPitch * DIAGRAM_SIZE

            Drawing.WriteTextAlign(TA_CENTER, TA_TOP, 0.5 * gXSize, dimcen, 0.5 * gXSize, dimcen, ("X-Flow Direction"))
            Drawing.WriteTextAlign(TA_LEFT, TA_TOP, 0.5 * gXSize, dimcen, 0.5 * gXSize, _
            dimcen, (""))

            ' Selects the stock font so FontEdit is not the selected object when it is deleted.
            Drawing.ObjectSelect(Drawing.StockObjectSelect(SYSTEM_FONT))
            If .DrawingType <> BundleDiagram.eDrawingType.dtDXF Then
                Drawing.ObjectDelete(FontEdit)
            End If

            If (0.5 * gXSize + 0.26 * System.Math.Abs(gYSize) > 32767) Then
                'VBA DrawLine function does only accept Integer.
            Else
                'draw arrow
                Drawing.DrawLine(CSng(0.5 * gXSize - 0.24 * System.Math.Abs(gYSize)), dimcen, CSng(0.5 * gXSize - 0.24 * System.Math.Abs(gYSize)), CSng(dimcen + 0.05 * System.Math.Abs(gYSize)))
                Drawing.DrawLine(CSng(0.5 * gXSize - 0.26 * System.Math.Abs(gYSize)), CSng(dimcen + 0.01 * System.Math.Abs(gYSize)), CSng(0.5 * gXSize - 0.24 * System.Math.Abs(gYSize)), dimcen) '(0.26-0.24)/0.05 = 0.4
                Drawing.DrawLine(CSng(0.5 * gXSize - 0.24 * System.Math.Abs(gYSize)), dimcen, CSng(0.5 * gXSize - 0.22 * System.Math.Abs(gYSize)), CSng(dimcen + 0.01 * System.Math.Abs(gYSize)))

                Drawing.DrawLine(CSng(0.5 * gXSize + 0.24 * System.Math.Abs(gYSize)), dimcen, CSng(0.5 * gXSize + 0.24 * System.Math.Abs(gYSize)), CSng(dimcen + 0.05 * System.Math.Abs(gYSize)))
                Drawing.DrawLine(CSng(0.5 * gXSize + 0.26 * System.Math.Abs(gYSize)), CSng(dimcen + 0.01 * System.Math.Abs(gYSize)), CSng(0.5 * gXSize + 0.24 * System.Math.Abs(gYSize)), dimcen) '(0.26-0.24)/0.05 = 0.4
                Drawing.DrawLine(CSng(0.5 * gXSize + 0.24 * System.Math.Abs(gYSize)), dimcen, CSng(0.5 * gXSize + 0.22 * System.Math.Abs(gYSize)), CSng(dimcen + 0.01 * System.Math.Abs(gYSize)))
            End If

            DrawBundleDiagram = Fmetafile
        End With

        ' The error exits come here too, so every path deletes the brushes.
DeleteBrushes:
        For i = 1 To 15
            Drawing.ObjectDelete(BrushPass(i))
            Drawing.ObjectDelete(BrushPattern(i, 1))
            Drawing.ObjectDelete(BrushPattern(i, 2))
        Next
    End Function

    Private Function Do_Mapping(ByRef Drawing As ATVDrawUtils.EDRDraw, ByRef AcolDiagram As BundleDiagram, ByRef fFact As Single, ByRef gLeft As Single, ByRef gTop As Single, ByRef gXSize As Single, ByRef gYSize As Single, ByRef gGap As Single) As Integer
        Dim Height, Width As Single
        Dim IOFF As Short
        Dim XLIM As Short
        ' A NaN aspect ratio leaves the mapping and all g* values unchanged.
        If Single.IsNaN(AcolDiagram.PreferredAspectRatio) Then
            'Nothing to change
            Do_Mapping = 0
        Else
            With AcolDiagram
                ' Width is the tube row plus one pitch of margin on each side. Height is what the
                ' preferred ratio allows for this width.
                Width = (.TubesPerRow + 2) * .TransversePitch
                Height = (1.0 * Width * .PreferredAspectRatio)

                ' When both sizes are zero or negative, no mapping is defined.
                If Height > 0 OrElse Width > 0 Then

                    'Check whether the depth of geometry can be adjusted
                    'to a preferred height-to-width ratio of the heat
                    'exchanger
                    If (.NumberOfRows + 2) * .LongitudinalPitch > Height Or .LongitudinalPitch < 0.000001 Then
                        'Yes, it is possible
                        'Try getting more space around the geometry and see if
                        'that yields an acceptable ratio

                        'For the moment set the stretch factor to 15 %
                        'when having 10 rows in the bar array
                        XLIM = 5
                        'If the number of rows exceeds 33 (no 5-digit number possible any more),
                        'reduce the allocated number of rows
                        If XLIM < 0.15 * .NumberOfRows Then
                            ' The margin is at least 5 rows, or 15% of the rows when that is
                            ' larger. For example, 40 rows gives 6.
                            XLIM = 0.15 * .NumberOfRows '15 % of the number of prescribed rows
                        End If
                        'Anyway, adjust the image height accordingly

                        Height = .LongitudinalPitch * (.NumberOfRows + XLIM)

                        'Repositioning of Scaling Factor
                        Width = (Height / .PreferredAspectRatio)

                        'Find the number of rows that can fit in the screen
                        IOFF = Height / .LongitudinalPitch - 1

                        ' Centres the rows vertically by splitting the spare row height evenly.
                        ' For example, 10 rows at pitch 0.05 with XLIM 5 gives Height 0.75, IOFF
                        ' 14 and an offset of 0.05 * 4 / 2 = 0.1.
                        Dim Diagram_y_off As Single = .LongitudinalPitch * (IOFF - .NumberOfRows) / 2

                        ' Origin is at x = 0. The top edge is Height - offset and the bottom edge
                        ' is -offset. gYSize is stored negative and the drawing code uses its
                        ' absolute value.
                        Drawing.Define_Mapping(0, (Height - Diagram_y_off) * fFact, Width * fFact, -Diagram_y_off * fFact)
                        gLeft = 0
                        gTop = (Height - Diagram_y_off) * fFact
                        gXSize = System.Math.Abs(Width * fFact)
                        gYSize = -System.Math.Abs(Height * fFact)

                        gGap = Diagram_y_off

                    Else 'No, it is not possible
                        'Fill the image with the result sideways
                        'Find the number of rows that can fit in the screen
                        IOFF = Height / .LongitudinalPitch - 1
                        ' Snaps the height to a whole number of pitches. CShort rounds, so Height
                        ' 0.73 at pitch 0.05 gives IOFF 14 and Height 0.75.
                        Height = .LongitudinalPitch * (IOFF + 1)
                        Width = Height / .PreferredAspectRatio

                        Dim Diagram_y_off As Single = .LongitudinalPitch * (IOFF - .NumberOfRows) / 2

                        Drawing.Define_Mapping(0, (Height - Diagram_y_off) * fFact, Width * fFact, -Diagram_y_off * fFact)
                        gLeft = 0
                        gTop = (Height - Diagram_y_off) * fFact
                        gXSize = System.Math.Abs(Width * fFact)
                        gYSize = -System.Math.Abs(Height * fFact)

                        gGap = Diagram_y_off
                    End If
                Else
                    'Nothing to change
                End If
            End With
        End If
    End Function

    Private Function Sb_InitBundData(ByRef AcolDiagram As BundleDiagram, ByRef Gst(,) As Single, ByRef dimx(,,) As Single, ByRef GeomData As List(Of TubeGeometry)) As Integer
        ' Static arrays are shared across calls and are cleared on each call. Index 0 is unused.
        ' More than 1001 geometry entries throw an index error, and subDrawBundle reports that as
        ' -3.
        Static GeoTubes(1001) As Object
        Static GeoRows(1001) As Object
        Static GeoPasses(1001) As Object
        Static j As Object

        Dim i, ilow, n, m, mmm1, n_tubes As Short
        Dim new_row, new_start_row, ipass_col, numtubes_per_pass_per_row As Short
        Dim start_pass_row, last_pass_tubes_per_row As Short
        Dim number_tubes_per_row, PassNumbers As Object
        Dim ipass, numpass_rows, numpass_tubes_per_row As Object
        Dim last_pass_row, start_pass_tubes_per_row, start_pass_tubes_per_row2, sign_1 As Object

        Sb_InitBundData = -1

        With AcolDiagram


            'Initialize static arrays and load data into the first array row
            For i = 1 To 1001
                GeoTubes(i) = 0
                GeoRows(i) = 0
                GeoPasses(i) = 0
            Next

            'Use the geometry data supplied for the bundle layout
            Dim bNewLayout As Boolean = True

            'Set Geo(1)=N_VTUBES_TOTAL=TubesPerRow for all inline and staggered
            'type bundles, for U-bendtypebundles Geo(1)=1
            If Not bNewLayout Then

                n_tubes = 0

                If .TubesideFlowOrientation = 0 Then
                    .TubesideFlowOrientation = 1
                End If

                If .BundleRepeatFeature Then
                    'use repeatable pass arrangement
                    number_tubes_per_row = .NumberOfTubesInRepeat

                Else
                    Select Case .TypeOfBundle
                        Case 1, 2, 3
                            number_tubes_per_row = .TubesPerRow
                        Case 4, 5
                            number_tubes_per_row = .MinimumNumberOfTubesPerRow + 1
                    End Select

                End If

                If .NumberOfPasses > 1 Then
                    'be sure that the number of rows per pass, tubes per row and tubes per row per pass is known

                    If .RowsPerPass > 0 Then
                        numpass_rows = .NumberOfRows / .RowsPerPass
                    Else
                        .RowsPerPass = Int(.NumberOfRows / .NumberOfPasses)
                        numpass_rows = .NumberOfRows / .RowsPerPass
                    End If
                    If .TubesPerRowPerPass > 0 Then
                        numpass_tubes_per_row = number_tubes_per_row / .TubesPerRowPerPass
                    Else
                        .TubesPerRowPerPass = Int(.NumberOfTubesLong / .NumberOfRows)
                        numpass_tubes_per_row = number_tubes_per_row / .TubesPerRowPerPass
                    End If

                    If .TubesideFlowOrientation < 3 Then
                        PassNumbers = .NumberOfPasses
                    End If
                    If .TubesideFlowOrientation = 3 Then
                        PassNumbers = 1
                    End If

                    'start with passes tube data, and then remaining tubes
                    ipass = 1

                    While ipass <= numpass_rows
                        start_pass_row = ((.RowsPerPass * (ipass - 1)) + 1)
                        last_pass_row = ((start_pass_row + .RowsPerPass) - 1)

                        If ipass Mod 2 <> 0 Then
                            start_pass_tubes_per_row2 = 1
                            sign_1 = 1
                        Else
                            start_pass_tubes_per_row2 = numpass_tubes_per_row
                            sign_1 = -1
                        End If
                        ipass_col = start_pass_tubes_per_row2

                        While sign_1 > 0 And ipass_col <= numpass_tubes_per_row Or sign_1 < 0 And ipass_col >= 1 'no more than PassNum tubes pass in this row
                            start_pass_tubes_per_row = (.TubesPerRowPerPass * (ipass_col - 1)) + 1
                            last_pass_tubes_per_row = (start_pass_tubes_per_row + .TubesPerRowPerPass) - 1

                            new_row = start_pass_row
                            While new_row <= last_pass_row
                                new_start_row = start_pass_tubes_per_row
                                While new_start_row <= last_pass_tubes_per_row
                                    dimx(new_row, new_start_row, 2) = PassNumbers
                                    Select Case .TypeOfBundle

                                        Case 4
                                            If new_row Mod 2 <> 0 And new_start_row = .MinimumNumberOfTubesPerRow Then
                                                dimx(new_row, new_start_row + 1, 2) = PassNumbers
                                            End If

                                        Case 5
                                            If new_row Mod 2 = 0 And new_start_row = .MinimumNumberOfTubesPerRow Then
                                                dimx(new_row, new_start_row + 1, 2) = PassNumbers
                                            End If
                                    End Select
                                    n_tubes = n_tubes + 1
                                    numtubes_per_pass_per_row = 2
                                    If .BundleRepeatFeature Then
                                        While numtubes_per_pass_per_row <= .NumberOfRepeats
                                            dimx(new_row, ((numtubes_per_pass_per_row - 1) * number_tubes_per_row) + new_start_row, 2) = PassNumbers
                                            numtubes_per_pass_per_row = numtubes_per_pass_per_row + 1
                                        End While
                                    End If
                                    new_start_row = new_start_row + 1
                                End While
                                new_row = new_row + 1
                            End While

                            If .TubesideFlowOrientation < 3 Then
                                PassNumbers = PassNumbers - 1
                            End If
                            If PassNumbers < 1 Then
                                PassNumbers = 1
                            End If
                            If .TubesideFlowOrientation = 3 Then
                                PassNumbers = PassNumbers + 1
                            End If

                            ipass_col = ipass_col + sign_1
                        End While

                        ipass = ipass + 1
                    End While


                Else        'just set total number of tubes and total number of tubes per row in this pass
                    'each row has the same number of tubes equal to tubes_per_row total
                    n = 1
                    While n <= .NumberOfRows
                        m = 1
                        While m <= .TubesPerRow
                            dimx(n, m, 2) = 1   'works for number of passes = 1, PassNumbers=1
                            m = m + 1
                            n_tubes = n_tubes + 1
                        End While
                        n = n + 1
                    End While
                End If

                'Account for staggered bundles with either even or odd minimum number of "long" tubes
                If .TypeOfBundle >= 4 Then
                    n = 1
                    While n <= .NumberOfRows
                        If .TypeOfBundle = 4 And Not (n Mod 2 <> 0) Or .TypeOfBundle = 5 And Not (n Mod 2 = 0) Then
                            dimx(n, .TubesPerRow, 2) = dimx(n, (.TubesPerRow) - 1, 2)
                            n_tubes = n_tubes - 1
                        End If
                        n = n + 1
                    End While
                End If

                If .BundleRepeatFeature Then
                    n_tubes = n_tubes * .NumberOfRepeats
                End If

            Else

                j = 1

                For Each geom As TubeGeometry In GeomData
                    GeoTubes(j) = geom.NumberOfTubes
                    GeoRows(j) = geom.RowNumber
                    GeoPasses(j) = geom.PassNumber
                    If GeoPasses(j) = 0 Then
                        GeoPasses(j) = 1
                    End If
                    j = j + 1
                Next

                j -= 1
                ' An empty GeomData returns -1 here. subDrawBundle treats only 0 as an error, so
                ' all tubes are drawn in pass 1.
                If j = 0 Then Exit Function
                'Check on the actual number of entries filled in geometric information file
                mmm1 = j
                'Now find the last row (with highest index) for which the row number, the number of tubes
                'and the pass number are non-zero
                For i = 1 To mmm1
                    ' This check can only fail on a zero row or a zero tube position, because pass
                    ' 0 has already been turned into 1 above. A zero result makes subDrawBundle
                    ' return -2.
                    If GeoRows(i) = 0 Or GeoTubes(i) = 0 Or GeoPasses(i) = 0 Then
                        'veto triggered
                        Sb_InitBundData = 0
                        Exit Function
                    End If
                Next

                'Initial veto passed, start the proper check if geo[] file data can be considered valid
                ilow = 1 'index of the first row to evaluate

                'Start the very small search for every row index - the number of tubes
                'should be bigger than "0"
                For n = 1 To .NumberOfRows
                    ' Walks every tube row by row and gives it the pass of the current geometry
                    ' entry. An entry ends at tube GeoTubes in row GeoRows, so NumberOfTubes acts
                    ' as an end position in that row, not as a count. Entries must be ordered by
                    ' row and then by position. For example, entries (row 1, tube 5, pass 1) and
                    ' (row 2, tube 3, pass 2) put row 1 tubes 1-5 in pass 1, and row 1 tubes 6
                    ' onward plus row 2 tubes 1-3 in pass 2.
                    For m = 1 To Gst(n, 2)

                        dimx(n, m, 2) = GeoPasses(ilow) 'pass number
                        'Set new row index and number of tubes in row value (if tube is in a row) only if
                        'the row number matches the second pointer index and number of tubes matches the
                        'first pointer index
                        If n = GeoRows(ilow) And m = GeoTubes(ilow) Then
                            ilow = ilow + 1
                        End If
                        ' Once the last entry has been used, the remaining tubes keep the pass
                        ' they already had, which is 1 from the defaults set in subDrawBundle.
                        If ilow > j Then
                            'Found it all! jump the rest of the loops
                            GoTo TraversalDone
                        End If
                    Next
                Next
TraversalDone:

            End If 'of old/new bundle layout
        End With
    End Function

End Module
