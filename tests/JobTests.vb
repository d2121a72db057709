' One test a job, through the plug-in as the Host joins it.
Public Class JobTests

    <Fact>
    Public Sub Host_loads_the_plugin_and_runs_typed_commands()
        Dim output As New StringWriter, stdout = Console.Out
        ' The input holds one unknown command and then ends; the expected output shows the command
        ' in capitals after the Command: prompt, and Main must still return 0.
        Console.SetIn(New StringReader("nosuchcommand" & Environment.NewLine))
        Console.SetOut(output)
        Try
            Assert.Equal(0, Program.Main({Plugin.Location}))
        Finally
            Console.SetOut(stdout)
        End Try
        Assert.Contains("Command: Unknown command ""NOSUCHCOMMAND"".", output.ToString)
    End Sub

    <Fact>
    Public Sub Do_exports_every_shown_entity_and_leaves_the_drawing_as_it_was()
        Dim db = SampleDrawing.Build()
        Open(db)
        Dim before = ModelSpace(db)
        ' Each box the command opens is closed and its text kept; two are expected, the second
        ' starting with the element total.
        Dim boxes = WithBoxes(Sub() Program.RunCommand(Plugin, "do"))

        ' Rows come back as LAYERNAME|GEOM in ID order; the geometry is the stub's text of
        ' SDO_GEOMETRY: the gtype (2001 point, 2002 line, 2003 polygon), then the element info
        ' triples, then the ordinates.
        Dim geom = Function(type As String) Rows("SELECT LAYERNAME, GEOM FROM DARSTELLUNG WHERE ACADTYPE='" & type & "' ORDER BY ID")
        Assert.Equal({"STRASSE|MDSYS.SDO_GEOMETRY(2002,(1,2,1),(0,0,100,0))"}, geom("Line").Take(1))
        ' The wide polyline becomes a closed band from y -19 to y -21 around the centreline at y
        ' -20, which is kept as POLYWIDTH below; the ring's fifth point repeats its first.
        Assert.Equal({"STRASSE|MDSYS.SDO_GEOMETRY(2003,(1,1003,1),(0,-19,100,-19,100,-21,0,-21,0,-19))"}, geom("POLYWIDTH_EXP").Take(1))
        Assert.Equal({"STRASSE|MDSYS.SDO_GEOMETRY(2002,(1,2,1),(0,-20,100,-20))"}, geom("POLYWIDTH").Take(1))
        Assert.Equal({"MARKIERUNG|MDSYS.SDO_GEOMETRY(2003,(1,1003,1),(400,0,420,0,420,5,400,5,400,0))",
                      "MARKIERUNG|MDSYS.SDO_GEOMETRY(2003,(1,1003,1),(505,0,505,10,501,10,501,0,505,0))"}, geom("BODENMARK"))
        Assert.Equal("MDSYS.SDO_GEOMETRY(2001,(1,1,1),(10,70))", geom("DBPoint").Single.Split("|"c)(1))
        Assert.Equal("MDSYS.SDO_GEOMETRY(2003,(1,1003,1),(0,80,10,80,10,90,0,90,0,80))", geom("Solid").Single.Split("|"c)(1))
        ' The element info offsets 193 and 291 are where each hole's ordinates begin, counted from
        ' 1: the outer ring has 192 ordinates (96 points) and the first hole has 98 (49 points).
        Assert.Contains("(2003,(1,1003,1,193,2003,1,291,2003,1),(100,100,160,100,", String.Join(";", geom("Hatch")))
        Assert.Contains("GEBAEUDE|HAUS|Haus", Rows("SELECT LAYERNAME, BLOCKNAME, VALUE FROM DARSTELLUNG WHERE ACADTYPE='DBText'"))
        Assert.Equal(3, Rows("SELECT ID FROM DARSTELLUNG WHERE LAYERNAME='INFO'").Count)
        ' Left out: frozen, off and non-plotting layers, the invisible line, the attribute definition, the empty text
        Assert.Empty(Rows("SELECT ID FROM DARSTELLUNG WHERE LAYERNAME IN ('GEFROREN','AUS','NICHTPLOTTEN') OR VALUE IN ('NR','') AND ACADTYPE='DBText'"))
        Assert.Equal(1, geom("Line").Where(Function(r) r.StartsWith("STRASSE|")).Count)
        ' There are 37 rows while the box reports 26 elements, so the box's total is not a row
        ' count.
        Assert.Equal(37, Rows("SELECT ID FROM DARSTELLUNG").Count)
        Assert.Equal(2, boxes.Count)
        Assert.StartsWith("Elemente: 26", boxes(1))

        Dim after = ModelSpace(db)
        Assert.Equal(before, after)
        Using tr = db.TransactionManager.StartTransaction
            Assert.True(DirectCast(tr.GetObject(DirectCast(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)("STRASSE"), OpenMode.ForRead), LayerTableRecord).IsLocked)
        End Using
    End Sub

    <Fact>
    Public Sub Test_command_saves_the_test_line_in_GEOMTEST()
        ' Open does not clear GEOMTEST, so this test empties it in order to expect exactly one
        ' row.
        Exec("FLTEST", "DELETE FROM GEOMTEST")
        Program.RunCommand(Plugin, "test")
        ' The row has ID 0 and the line (3.3,3.3)-(10.2,10.2), its decimals printed with a point
        ' by both the stub and Rows.
        Assert.Equal({"0|MDSYS.SDO_GEOMETRY(2002,(1,2,1),(3.3,3.3,10.2,10.2))"}, Rows("SELECT ID, GEOM FROM GEOMTEST", "FLTEST"))
    End Sub

    <Fact>
    Public Sub SaveDWG2Oracle_exports_the_layers_the_patterns_let_pass_with_one_date()
        Open(SampleDrawing.Build())
        ' STRASSE passes the positive "STR*" but not the negative "*asse"; "flaeche" matches FLAECHE, case ignored
        Dim boxes = WithBoxes(Sub() cMain.saveDWG2Oracle("ORAC", "FLTEST", "pw", "STR*;flaeche", "*asse"))
        Assert.Equal({"FLAECHE|3"}, Rows("SELECT LAYERNAME, COUNT(*) FROM DARSTELLUNG GROUP BY LAYERNAME"))
        Assert.Single(Rows("SELECT DISTINCT DATEFROM FROM DARSTELLUNG"))
        Assert.Single(boxes)
    End Sub

    <Fact>
    Public Sub SaveElements2Oracle_saves_attributes_and_replaces_rows_of_the_same_IntID()
        Dim db As New Database
        Dim ids As New List(Of ObjectId)
        Using tr = db.TransactionManager.StartTransaction
            Dim ms = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
            For Each x In {1, 2, 3, 4}
                ids.Add(SampleDrawing.Add(tr, ms, New Line(New Point3d(0, 0, 0), New Point3d(x, 0, 0))))
            Next
            tr.Commit()
        End Using
        Open(db)
        ' NR goes to ATT_NR, the column Harness adds to ORAC; FOO has no column and is passed
        ' over, while NR is still saved.
        Dim atts As New NameValueCollection From {{"NR", "17"}, {"FOO", "x"}}
        Dim save = Sub(intId As String, id As ObjectId, endDate As Boolean, comment As String)
                       cMain.SaveElements2Oracle(New List(Of TORTERIODarstElement) From {New TORTERIODarstElement(intId, id, False, atts)}, "Data Source=ORAC;User Id=%USER%;Password=%PWD%", "u", "p", endDate, comment)
                   End Sub
        ' ids(i) is the line from the origin to x = i + 1, which shows in each row's ordinates.
        save("A1", ids(0), False, "erste")
        save("B1", ids(1), False, "andere")
        ' A1 again, with endDate True, replaces the first A1 row: only one A1 row is expected,
        ' with the comment zweite and the line to x 3.
        save("A1", ids(2), True, "zweite")
        ' No column ATT_FOO: the row is written without attribute columns
        atts = New NameValueCollection From {{"FOO", "x"}}
        save("T-10", ids(3), False, "ohne Spalte")
        ' The rows are ordered by INTID as text (A1, B1, T-10); the empty ATT_NR of T-10 is the
        ' DBNull that Rows prints as nothing.
        Assert.Equal({"A1|zweite|17|MDSYS.SDO_GEOMETRY(2002,(1,2,1),(0,0,3,0))", "B1|andere|17|MDSYS.SDO_GEOMETRY(2002,(1,2,1),(0,0,2,0))", "T-10|ohne Spalte||MDSYS.SDO_GEOMETRY(2002,(1,2,1),(0,0,4,0))"},
                     Rows("SELECT INTID, KOMMENTAR, ATT_NR, GEOM FROM DARSTELLUNG ORDER BY INTID"))
    End Sub

    <Fact>
    Public Sub Public_calls_resolve_colour_lineweight_and_linetype()
        Assert.True(cMain.ODPInstalled)
        Assert.True(cMain.testConndata("ORAC", "u", "p"))
        ' orAR2txt reads items 1 to size through the 1-based indexer and ends each one with ';'.
        Assert.Equal("a;b;", cMain.orAR2txt(New OneBased))
        Dim db = SampleDrawing.Build()
        Using tr = db.TransactionManager.StartTransaction
            Dim line = ModelSpace(db).OfType(Of Line).First
            Dim ref = ModelSpace(db).OfType(Of BlockReference).First
            ref.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 5)
            Dim byBlock = New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0)) With {.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByBlock, 0)}
            Assert.Equal(Drawing.Color.FromArgb(255, 0, 0).ToArgb, cMain.GetDispColorFromEnt(tr, New TORTERIOAcadElementExp(line)).ColorValue.ToArgb)
            ' The ByBlock line takes its colour from the block reference passed last, which is set
            ' to ACI 5, blue.
            Assert.Equal(Drawing.Color.FromArgb(0, 0, 255).ToArgb, cMain.GetDispColorFromEnt(tr, New TORTERIOAcadElementExp(byBlock, Nothing, Nothing, "", "", Nothing, New TORTERIOAcadElementExp(ref))).ColorValue.ToArgb)
            Assert.Equal(LineWeight.LineWeight050, cMain.GetDispLinewidthFromEnt(tr, line))
            Assert.Equal("DASHED", cMain.GetDispLinetypeFromEnt(tr, line))
            Assert.Equal("Continuous", cMain.GetDispLinetypeFromEnt(tr, ref))
        End Using
    End Sub

    Public Class OneBased
        Public ReadOnly Property size As Integer = 2
        Default Public ReadOnly Property Item(i As Integer) As String
            Get
                ' i - 1 turns the 1-based index into the array's 0-based one.
                Return {"a", "b"}(i - 1)
            End Get
        End Property
    End Class

    <Fact>
    Public Sub GetHatchOutlineHandles_adds_the_picked_hatch_outlines_and_nothing_for_other_picks()
        Dim db = SampleDrawing.Build()
        Dim doc = Open(db)
        Dim count = ModelSpace(db).Count
        Dim pick = Sub(ent As Entity)
                       ' The pick is answered on standard input with the entity's handle.
                       Console.SetIn(New StringReader(ent.Handle.ToString & Environment.NewLine))
                       cHatchOutline.getHatchOutlineHandles(doc)
                   End Sub
        pick(ModelSpace(db).OfType(Of Line).First)
        Assert.Equal(count, ModelSpace(db).Count)
        pick(ModelSpace(db).OfType(Of Hatch).First)
        ' Skip(count) relies on the added outlines coming after the existing entities in model
        ' space.
        Dim added = ModelSpace(db).Skip(count).Cast(Of Polyline).ToList
        ' These are the three outlines of the picked hatch, largest first.
        Assert.Equal({3600.0, 1600.0, 400.0}, added.Select(Function(p) Math.Round(p.Area, 6)))
    End Sub
End Class
