' The rules and error paths the jobs rest on.
Public Class RuleTests

    ''' <summary>
    ''' Builds a new database whose model space holds ents, committed in one transaction.
    ''' </summary>
    Private Shared Function Drawing(ParamArray ents As Entity()) As Database
        Dim db As New Database
        Using tr = db.TransactionManager.StartTransaction
            Dim ms = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
            For Each e In ents : SampleDrawing.Add(tr, ms, e) : Next
            tr.Commit()
        End Using
        Return db
    End Function

    ''' <summary>
    ''' Returns a hatch loop of the given type around the rectangle from (x0,y0) to (x1,y1).
    ''' </summary>
    Private Shared Function Loop_(type As HatchLoopTypes, x0 As Double, y0 As Double, x1 As Double, y1 As Double) As HatchLoop
        Return SampleDrawing.PolyLoop(type, SampleDrawing.Rectangle(x0, y0, x1, y1))
    End Function

    <Fact>
    Public Sub Export_encodes_hole_offsets_and_packs_text()
        ' A 30 × 10 outer loop with two 8 × 8 holes, both of area 64, plus a five-letter text.
        Open(Drawing(SampleDrawing.NewHatch(HatchStyle.Normal, "SOLID", "0", Loop_(HatchLoopTypes.External, 0, 0, 30, 10),
                                            Loop_(HatchLoopTypes.Default, 1, 1, 9, 9), Loop_(HatchLoopTypes.Default, 11, 1, 19, 9)),
                     New DBText With {.TextString = "ABCDE", .Position = New Point3d(0, 0, 0), .Height = 1}))
        WithBoxes(Sub() Program.RunCommand(Plugin, "do"))
        ' Holes of equal area: the later one comes first
        Assert.Equal({"MDSYS.SDO_GEOMETRY(2003,(1,1003,1,11,2003,1,21,2003,1),(0,0,30,0,30,10,0,10,0,0,11,1,19,1,19,9,11,9,11,1,1,1,9,1,9,9,1,9,1,1))",
                      "MDSYS.SDO_GEOMETRY(2001,(1,0,6001,9,1,1),(0,1,0,0,65536,5,1145258561,69,2,0.5))"},
                     Rows("SELECT GEOM FROM DARSTELLUNG ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub Export_IDs_continue_after_the_rows_already_there()
        Dim db = Drawing(New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)), New Line(New Point3d(0, 0, 0), New Point3d(2, 0, 0)))
        Open(db)
        ' A row already holds ID 100, and two separate calls must go on with 101 and 102, so the
        ' next ID has to come from the table on each call.
        Exec("ORAC", "INSERT INTO DARSTELLUNG (ID, INTID) VALUES (100, 'alt')")
        ' Elements may carry Nothing as their attributes.
        Dim ids = ModelSpace(db).Select(Function(e) New TORTERIODarstElement("X", e.ObjectId, False, Nothing)).ToList
        cMain.SaveElements2Oracle(ids.Take(1).ToList, "Data Source=ORAC", "u", "p", False, "k")
        cMain.SaveElements2Oracle(ids.Skip(1).ToList, "Data Source=ORAC", "u", "p", False, "k")
        Assert.Equal({"100", "101", "102"}, Rows("SELECT ID FROM DARSTELLUNG ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub Do_on_an_empty_drawing_writes_nothing_and_shows_zero_totals()
        Open(New Database)
        Dim boxes = WithBoxes(Sub() Program.RunCommand(Plugin, "do"))
        Assert.Empty(Rows("SELECT ID FROM DARSTELLUNG"))
        Assert.StartsWith("Elemente: 0", boxes.Single)
    End Sub

    <Fact>
    Public Sub A_part_that_cannot_be_converted_costs_its_outline_or_is_reported()
        ' A wide polyline of no length in a block has no outline; the rest is saved
        Dim db As New Database
        Using tr = db.TransactionManager.StartTransaction
            Dim blk = SampleDrawing.NewBlock(tr, db, "PUNKT")
            Dim dot As New Polyline
            dot.AddVertexAt(0, New Point2d(1, 1), 0, 1, 1)
            dot.AddVertexAt(1, New Point2d(1, 1), 0, 1, 1)
            SampleDrawing.Add(tr, blk, dot)
            SampleDrawing.Add(tr, TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite), New BlockReference(New Point3d(0, 0, 0), blk.ObjectId))
            tr.Commit()
        End Using
        Open(db)
        WithBoxes(Sub() Program.RunCommand(Plugin, "do"))
        ' The single POLYWIDTH_BLK row is all that remains of the dot.
        Assert.Equal({"POLYWIDTH_BLK"}, Rows("SELECT ACADTYPE FROM DARSTELLUNG"))
        ' A hatch with no loops fails its batch, and says so
        Open(Drawing(New Hatch, New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0))))
        ' Traced wraps WithBoxes so that the trace written during the run is caught; the message
        ' names the failing method, getDarstEntsFromList.
        Assert.Contains("getDarstEntsFromList", Traced(Sub() WithBoxes(Sub() Program.RunCommand(Plugin, "do"))))
    End Sub

    <Fact>
    Public Sub A_data_source_without_file_and_a_failing_statement_are_reported()
        Dim noFile As TORTERIO_ODPClasses.TORTERIOOraDB = Nothing
        ' The constructor reports ORA-12154 through Trace instead of throwing: Traced returns and
        ' noFile is set, but it is not connected.
        Assert.Contains("ORA-12154", Traced(Sub() noFile = New TORTERIO_ODPClasses.TORTERIOOraDB("NOFILE", "u", "p")))
        Assert.False(noFile.Connected)
        Exec("FLTEST", "DELETE FROM GEOMTEST")
        ' An empty folder as TNS_ADMIN makes every data source fail to open; it is set back in
        ' Finally, since the stub reads TNS_ADMIN at each Open and later tests need Folder.
        Environment.SetEnvironmentVariable("TNS_ADMIN", Directory.CreateDirectory(Path.Combine(Folder, "leer")).FullName)
        Try
            Assert.Contains("ORA-12154", Traced(Sub() Program.RunCommand(Plugin, "test")))
        Finally
            Environment.SetEnvironmentVariable("TNS_ADMIN", Folder)
        End Try
        Assert.Empty(Rows("SELECT ID FROM GEOMTEST", "FLTEST"))

        Dim db As New TORTERIO_ODPClasses.TORTERIOOraDB("ORAC", "u", "p")
        Dim result = 0
        ' The failing statement is reported through Trace with a message naming the table, and
        ' RunNonQuery gives -1 rather than throwing.
        Assert.Contains("NOTABLE", Traced(Sub() result = db.RunNonQuery("DELETE FROM NOTABLE")))
        Assert.Equal(-1, result)
        ' SaveGeom reports the same failure as False.
        Assert.False(db.SaveGeom("INSERT INTO NOTABLE (ID) VALUES (:ID)", New List(Of TORTERIO_ODPClasses.TORTERIOOraDB.TORTERIOParameter) From {New TORTERIO_ODPClasses.TORTERIOOraDB.TORTERIOParameter("ID", 1)}))
        db.close()
    End Sub

    ''' <summary>
    ''' Three nested squares: a 2 × 2 Default loop (area 4), the 10 × 10 External loop (area 100)
    ''' and a 6 × 6 Outermost loop (area 36).
    ''' </summary>
    Private Shared Function Styled(style As HatchStyle) As Hatch
        ' Loops in no order of size: the smallest first
        Return SampleDrawing.NewHatch(style, "SOLID", "0", Loop_(HatchLoopTypes.Default, 4, 4, 6, 6),
                                      Loop_(HatchLoopTypes.External, 0, 0, 10, 10), Loop_(HatchLoopTypes.Outermost, 2, 2, 8, 8))
    End Function

    <Fact>
    Public Sub Hatch_styles_choose_loops_and_borders_come_largest_first()
        Dim areas = Function(style As HatchStyle)
                        Using tr = New Database().TransactionManager.StartTransaction
                            Return cHatchOutline.getHatchBordersSegmented(tr, Styled(style), 1).Cast(Of Polyline).Select(Function(p) Math.Round(p.Area, 6)).ToArray
                        End Using
                    End Function
        ' Normal keeps all three loops, Outer drops the Default loop inside the Outermost one, and
        ' Ignore keeps only the External; each list comes largest first, though the loops are
        ' given smallest first.
        Assert.Equal({100.0, 36.0, 4.0}, areas(HatchStyle.Normal))
        Assert.Equal({100.0, 36.0}, areas(HatchStyle.Outer))
        Assert.Equal({100.0}, areas(HatchStyle.Ignore))
    End Sub

    <Fact>
    Public Sub Edge_loops_are_segmented_and_read_as_curves()
        ' An open loop: the line (0,0)-(20,0) and the half circle of radius 10 from (20,0) over
        ' the top and back to (0,0).
        Dim open As New HatchLoop(HatchLoopTypes.External)
        open.Curves.Add(New LineSegment2d(New Point2d(0, 0), New Point2d(20, 0)))
        open.Curves.Add(New CircularArc2d(New Point2d(10, 0), 10, 0, Math.PI, False))
        Dim circle As New HatchLoop(HatchLoopTypes.Default)
        circle.Curves.Add(New CircularArc2d(New Point2d(5, 3), 2, 0, 2 * Math.PI, False))
        Dim closed As New HatchLoop(HatchLoopTypes.Default)
        closed.Curves.Add(New EllipticalArc2d(New Point2d(14, 3), New Vector2d(1, 0), 3, 1, 0, 2 * Math.PI))
        closed.Curves.Add(New NurbCurve2d(2, New KnotCollection From {0, 0, 0, 1, 1, 1}, New Point2dCollection From {New Point2d(9, 7), New Point2d(10, 9), New Point2d(11, 7)}, Nothing))
        closed.Curves.Add(New CircularArc2d(New Point2d(10, 5), 1, Math.PI, 2 * Math.PI, True))
        Dim h = SampleDrawing.NewHatch(HatchStyle.Normal, "SOLID", "0", open, circle, closed)
        Using tr = New Database().TransactionManager.StartTransaction
            Dim borders = cHatchOutline.getHatchBordersSegmented(tr, h, 1).Cast(Of Polyline).ToList
            ' The line gives both ends, the half circle (length 31.4) Int(31.4 / 1 + 3) = 34 points; the full circle
            ' (length 12.6) 15 points, its start repeated
            Assert.Equal(36, borders(0).NumberOfVertices)
            Assert.Contains(borders, Function(b) b.NumberOfVertices = 15)
            Dim curves = cHatchOutline.getHatchOutlines(tr, h).Cast(Of Curve).ToList
            ' getHatchOutlines gives the open loop as one polyline, then the circle, then each of
            ' the three edges of the last loop as its own curve.
            Assert.Equal({"Polyline", "Circle", "Ellipse", "Spline", "Arc"}, curves.Select(Function(c) c.GetType.Name))
            ' Only the two ends of the line are vertices; 20 along it and 20 back give the length
            ' of 40 checked next.
            Assert.Equal(2, CType(curves(0), Polyline).NumberOfVertices)
            ' Closed: the chord back from the half circle's end to the line's start
            Assert.Equal(40, curves(0).Length, 6)
            ' The clockwise half circle from (9,5) runs above its centre to (11,5)
            Assert.Equal(9, curves(4).StartPoint.X, 6)
            Assert.Equal(6, curves(4).GetPointAtDist(curves(4).Length / 2).Y, 6)
        End Using
    End Sub

    <Fact>
    Public Sub SortOutlines_keeps_direct_children_and_makes_an_island_its_own_entry()
        ' The loops are a 6 × 6 hole (36) in a 10 × 10 square (100), a 2 × 2 island (4) inside
        ' that hole, and a lone 10 × 10 square at x 20 to 30.
        Dim h = SampleDrawing.NewHatch(HatchStyle.Normal, "SOLID", "0", Loop_(HatchLoopTypes.Default, 2, 2, 8, 8), Loop_(HatchLoopTypes.External, 0, 0, 10, 10),
                                       Loop_(HatchLoopTypes.Default, 4, 4, 6, 6), Loop_(HatchLoopTypes.External, 20, 0, 30, 10))
        Using tr = New Database().TransactionManager.StartTransaction
            Dim outlines = cHatchOutline.getHatchOutlines(tr, h)
            Dim sorted = cHatchOutline.SortOutlines(outlines)
            ' Largest first, the later of equal areas ahead: the lone square, the outer one with its hole, the island
            Assert.Equal({100.0, 100.0, 4.0}, sorted.Select(Function(b) b.acadElement.Area))
            ' The lone square has no children, so childs is Nothing rather than empty.
            Assert.Null(sorted(0).childs)
            Assert.Equal({36.0}, sorted(1).childs.Cast(Of Curve).Select(Function(c) c.Area))
            ' This is the outer square's perimeter, 4 × 10.
            Assert.Equal(40, sorted(1).acadElement.Length, 6)
            ' Nothing as input gives an empty result, not an exception.
            Assert.Empty(cHatchOutline.SortOutlines(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub Points_on_an_edge_count_inside_the_ring_but_a_curve_starting_there_does_not()
        Dim ring As New Point3dCollection From {New Point3d(0, 0, 0), New Point3d(10, 0, 0), New Point3d(10, 10, 0), New Point3d(0, 10, 0)}
        ' (10,5) lies on the right edge and counts as inside.
        Assert.Equal(1, mmath.PointInArea(New Point3d(10, 5, 0), ring))
        ' PointOnArea allows a small tolerance: a point 0.0005 beyond the edge still counts as on
        ' it, while the centre (5,5) is not on the edge.
        Assert.Equal(1, mmath.PointOnArea(New Point3d(10.0005, 5, 0), ring))
        Assert.Equal(0, mmath.PointOnArea(New Point3d(5, 5, 0), ring))
        Assert.Equal(1, mmath.PointInArea(New Point3d(5, 5, 0), ring))
        Assert.Equal(0, mmath.PointInArea(New Point3d(11, 5, 0), ring))
        Dim border As New ishborder(SampleDrawing.Rectangle(0, 0, 10, 10))
        ' This rectangle touches the edge x = 10 and otherwise lies outside, so it is not in the
        ' area.
        Assert.False(border.ElInArea(SampleDrawing.Rectangle(10, 2, 12, 4)))
        Assert.True(border.ElInArea(SampleDrawing.Rectangle(2, 2, 4, 4)))
        Assert.False(border.ElInArea(SampleDrawing.Rectangle(12, 2, 14, 4)))
    End Sub
End Class
