' Example host: a window holding a BundleDiagram fed with a small bundle. It writes to the console
' what the control hands back, and closes on Cancel.
Module Program

    <STAThread>
    Sub Main()
        Dim diagram As New BundleDiagram()
        With diagram
            ' Staggered bundle, even rows shifted: 4 rows of 8 tubes in 2 passes, sizes in metres.
            .TypeOfBundle = 2
            .NumberOfRows = 4
            .NumberOfTubesLong = 32
            .NumberOfPasses = 2
            .TransversePitch = 0.06
            .LongitudinalPitch = 0.052
            .TubeOD(1) = 0.0254
            .FinTipDiameter(1) = 0.057
            For row As Short = 1 To .NumberOfRows
                .TubeODPerRow(row) = 0.0254
                .FinTipDiameterPerRow(row) = 0.057
            Next
            .BundleWidth = 0.54
            .BundleHeight = 0.208
            .Uom = "m"
            ' Entries in row order, each ending at a tube of its row: rows 1 and 2 in pass 1,
            ' rows 3 and 4 in pass 2.
            .AddTubeGeomItem(2, 8, 1)
            .AddTubeGeomItem(4, 8, 2)
        End With

        Dim window As New Window With {.Title = "Bundle diagram", .Width = 900, .Height = 700, .Content = diagram}

        AddHandler diagram.ApplyButtonClick,
            Sub(sender, e)
                For index As Short = 0 To diagram.TubeGeomCount - 1
                    Dim row, tubes, pass As Short
                    diagram.TubeGeomItem(index, row, tubes, pass)
                    Console.WriteLine("Row {0} up to tube {1}: pass {2}", row, tubes, pass)
                Next
            End Sub
        AddHandler diagram.MouseClick, Sub(sender, e) Console.WriteLine("Click at {0}, {1}", e.X, e.Y)
        AddHandler diagram.ShellZoomChanged, Sub(sender, e) Console.WriteLine("Zoom {0}", e.NewZoomFactor)
        AddHandler diagram.CancelButtonClick, Sub(sender, e) window.Close()

        ' The diagram draws itself when the window lays it out.
        Dim application As New Application()
        application.Run(window)
    End Sub

End Module
