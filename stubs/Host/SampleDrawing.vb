' Stand-in for the host's part (AutoCAD): the drawing that the Host opens. The stand-in cannot read DWG files, so
' sample.dwg is built here, with entities of each kind the export handles, on a few layers.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SampleDrawing

    Private ReadOnly Z As New Vector3d(0, 0, 1)

    Private Function P(x As Double, y As Double) As Point3d
        Return New Point3d(x, y, 0)
    End Function

    Public Function Add(tr As Transaction, space As BlockTableRecord, ent As Entity) As ObjectId
        Dim id = space.AppendEntity(ent)
        tr.AddNewlyCreatedDBObject(ent, True)
        Return id
    End Function

    Public Function Rectangle(x0 As Double, y0 As Double, x1 As Double, y1 As Double, Optional width As Double = 0) As Polyline
        Dim pl As New Polyline With {.Closed = True}
        For Each c In {(x0, y0), (x1, y0), (x1, y1), (x0, y1)}
            pl.AddVertexAt(pl.NumberOfVertices, New Point2d(c.Item1, c.Item2), 0, width, width)
        Next
        Return pl
    End Function

    Public Function PolyLoop(type As HatchLoopTypes, pl As Polyline) As HatchLoop
        Dim l As New HatchLoop(type Or HatchLoopTypes.Polyline)
        For i = 0 To pl.NumberOfVertices - 1 : l.Polyline.Add(New BulgeVertex(pl.GetPoint2dAt(i), pl.GetBulgeAt(i))) : Next
        Return l
    End Function

    Public Function NewHatch(style As HatchStyle, pattern As String, layer As String, ParamArray loops As HatchLoop()) As Hatch
        Dim h As New Hatch With {.HatchStyle = style, .Layer = layer}
        h.SetHatchPattern(HatchPatternType.PreDefined, pattern)
        For Each l In loops : h.AppendLoop(l) : Next
        Return h
    End Function

    ''' <summary>A spatial filter (ACAD_FILTER/SPATIAL in the extension dictionary) with clip points in block coordinates.</summary>
    Public Sub Clip(tr As Transaction, bref As BlockReference, ParamArray pts As Point2d())
        bref.CreateExtensionDictionary()
        Dim ext As DBDictionary = tr.GetObject(bref.ExtensionDictionary, OpenMode.ForWrite)
        Dim filters As New DBDictionary
        ext.SetAt("ACAD_FILTER", filters)
        Dim clipPoints As New Point2dCollection
        For Each pt In pts : clipPoints.Add(pt) : Next
        filters.SetAt("SPATIAL", New Filters.SpatialFilter With {.Definition = New Filters.SpatialFilterDefinition(clipPoints)})
    End Sub

    Public Function NewBlock(tr As Transaction, db As Database, name As String) As BlockTableRecord
        Dim blocks As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
        Dim btr As New BlockTableRecord With {.Name = name}
        blocks.Add(btr)
        Return btr
    End Function

    Public Function Build() As Database
        Dim db As New Database
        Using tr = db.TransactionManager.StartTransaction
            Dim linetypes As LinetypeTable = tr.GetObject(db.LinetypeTableId, OpenMode.ForWrite)
            Dim dashed = linetypes.Add(New LinetypeTableRecord With {.Name = "DASHED"})
            Dim layers As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForWrite)
            layers.Add(New LayerTableRecord With {.Name = "STRASSE", .Color = Color.FromColorIndex(ColorMethod.ByAci, 1), .LinetypeObjectId = dashed, .LineWeight = LineWeight.LineWeight050, .IsLocked = True})
            layers.Add(New LayerTableRecord With {.Name = "GEBAEUDE", .Color = Color.FromRgb(200, 100, 50)})
            layers.Add(New LayerTableRecord With {.Name = "FLAECHE", .Color = Color.FromColorIndex(ColorMethod.ByAci, 3)})
            layers.Add(New LayerTableRecord With {.Name = "MARKIERUNG"})
            layers.Add(New LayerTableRecord With {.Name = "INFO"})
            layers.Add(New LayerTableRecord With {.Name = "GEFROREN", .IsFrozen = True})
            layers.Add(New LayerTableRecord With {.Name = "AUS", .IsOff = True})
            layers.Add(New LayerTableRecord With {.Name = "NICHTPLOTTEN", .IsPlottable = False})
            Dim ms As BlockTableRecord = tr.GetObject(DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            ' Lines and curves
            Add(tr, ms, New Line(P(0, 0), P(100, 0)) With {.Layer = "STRASSE"})
            Add(tr, ms, New Line(P(5, 5), P(5, 5)) With {.Layer = "STRASSE"})
            Dim bulged As New Polyline With {.Layer = "STRASSE"}
            bulged.AddVertexAt(0, New Point2d(0, 10), 0, 0, 0)
            bulged.AddVertexAt(1, New Point2d(40, 10), 1, 0, 0)
            bulged.AddVertexAt(2, New Point2d(40, 30), 0, 0, 0)
            Add(tr, ms, bulged)
            Add(tr, ms, New Circle(P(120, 20), Z, 10) With {.Color = Color.FromColorIndex(ColorMethod.ByAci, 5)})
            Add(tr, ms, New Arc(P(160, 20), Z, 10, 0, Math.PI / 2) With {.Linetype = "DASHED", .LineWeight = LineWeight.LineWeight025})
            Add(tr, ms, New Ellipse(P(200, 20), Z, New Vector3d(20, 0, 0), 0.5, 0, 2 * Math.PI))
            Add(tr, ms, New Spline(2, False, False, False, New Point3dCollection From {P(230, 0), P(240, 20), P(250, 0), P(260, 20)},
                                   New DoubleCollection From {0, 0, 0, 1, 2, 2, 2}, New DoubleCollection, 0, 0))

            ' Texts, points, solids
            Add(tr, ms, New DBText With {.Position = P(0, 50), .TextString = "Hallo Welt", .Height = 2.5, .Rotation = Math.PI / 6, .Layer = "GEBAEUDE"})
            Add(tr, ms, New DBText With {.Position = P(0, 60), .TextString = ""})
            Add(tr, ms, New AttributeDefinition With {.Position = P(0, 65), .TextString = "NR"})
            Add(tr, ms, New DBPoint(P(10, 70)))
            Add(tr, ms, New Solid(P(0, 80), P(10, 80), P(0, 90), P(10, 90)) With {.Color = Color.FromRgb(255, 0, 128)})

            ' Hatches: polyline loops with a hole and an island in it; edge loops (lines, arc, circle, ellipse, spline)
            Add(tr, ms, NewHatch(HatchStyle.Normal, "ANSI31", "FLAECHE",
                                 PolyLoop(HatchLoopTypes.External, Rectangle(0, 100, 60, 160)),
                                 PolyLoop(HatchLoopTypes.Default, Rectangle(10, 110, 50, 150)),
                                 PolyLoop(HatchLoopTypes.Default, Rectangle(20, 120, 40, 140))))
            Dim outer As New HatchLoop(HatchLoopTypes.External)
            outer.Curves.Add(New LineSegment2d(New Point2d(100, 100), New Point2d(160, 100)))
            outer.Curves.Add(New LineSegment2d(New Point2d(160, 100), New Point2d(160, 160)))
            outer.Curves.Add(New CircularArc2d(New Point2d(130, 160), 30, 0, Math.PI, False))
            outer.Curves.Add(New LineSegment2d(New Point2d(100, 160), New Point2d(100, 100)))
            Dim circleHole As New HatchLoop(HatchLoopTypes.Outermost)
            circleHole.Curves.Add(New CircularArc2d(New Point2d(115, 125), 8, 0, 2 * Math.PI, False))
            Dim ellipseHole As New HatchLoop(HatchLoopTypes.Outermost)
            ellipseHole.Curves.Add(New EllipticalArc2d(New Point2d(145, 125), New Vector2d(1, 0), 8, 4, 0, 2 * Math.PI))
            Dim splineIsland As New HatchLoop(HatchLoopTypes.Default)
            splineIsland.Curves.Add(New NurbCurve2d(2, New KnotCollection From {0, 0, 0, 1, 2, 3, 3, 3},
                New Point2dCollection From {New Point2d(140, 120), New Point2d(150, 120), New Point2d(150, 130), New Point2d(140, 130), New Point2d(140, 120)}, Nothing))
            Dim edges = NewHatch(HatchStyle.Outer, "SOLID", "FLAECHE", outer, circleHole, ellipseHole, splineIsland)
            edges.PatternScale = 2
            edges.PatternAngle = 0.5
            Add(tr, ms, edges)

            ' Wide polylines
            Dim wide As New Polyline With {.Layer = "STRASSE"}
            wide.AddVertexAt(0, New Point2d(0, -20), 0, 2, 2)
            wide.AddVertexAt(1, New Point2d(100, -20), 0, 2, 2)
            Add(tr, ms, wide)
            Add(tr, ms, New Polyline2d(New Point3dCollection From {P(0, -40), P(50, -40), P(50, -60)}, False) With {.ConstantWidth = 1, .Layer = "STRASSE"})

            ' Left out: frozen, switched-off and non-plotting layers, invisible entities
            Add(tr, ms, New Line(P(0, 200), P(10, 200)) With {.Layer = "GEFROREN"})
            Add(tr, ms, New Line(P(0, 210), P(10, 210)) With {.Layer = "AUS"})
            Add(tr, ms, New Line(P(0, 220), P(10, 220)) With {.Layer = "NICHTPLOTTEN"})
            Add(tr, ms, New Line(P(0, 230), P(10, 230)) With {.Visible = False})

            ' A block: an outline hatch, a wide polyline, a line, a text, an attribute definition
            Dim haus = NewBlock(tr, db, "HAUS")
            Add(tr, haus, NewHatch(HatchStyle.Normal, "SOLID", "FLAECHE", PolyLoop(HatchLoopTypes.External, Rectangle(0, 0, 10, 8))))
            Add(tr, haus, Rectangle(0, 0, 10, 8, 0.5))
            Add(tr, haus, New Line(P(0, 8), P(5, 12)))
            Add(tr, haus, New DBText With {.Position = P(2, 3), .TextString = "Haus", .Height = 1})
            Add(tr, haus, New AttributeDefinition With {.Position = P(2, 1), .TextString = "NR"})
            Add(tr, ms, New BlockReference(P(300, 0), haus.ObjectId) With {.Rotation = Math.PI / 2, .ScaleFactors = New Scale3d(2, 2, 2), .Layer = "GEBAEUDE"})
            Dim siedlung = NewBlock(tr, db, "SIEDLUNG")
            Add(tr, siedlung, New BlockReference(P(0, 0), haus.ObjectId))
            Add(tr, siedlung, New BlockReference(P(20, 0), haus.ObjectId))
            Add(tr, ms, New BlockReference(P(300, 50), siedlung.ObjectId) With {.Layer = "GEBAEUDE"})

            ' A road marking: a clipped block tagged with XData BM_1, its invisible outline and its direction block
            Dim arrow = NewBlock(tr, db, "direction_arrow")
            Add(tr, arrow, New Line(P(0, 0), P(2, 0)))
            Dim mark = NewBlock(tr, db, "MARK")
            Add(tr, mark, New Line(P(0, 0), P(20, 5)))
            Dim tag = New ResultBuffer(New TypedValue(1001, "BM_1"))
            Dim bm = New BlockReference(P(400, 0), mark.ObjectId) With {.Layer = "MARKIERUNG", .XData = tag}
            Add(tr, ms, bm)
            Clip(tr, bm, New Point2d(0, 0), New Point2d(20, 0), New Point2d(20, 5), New Point2d(0, 5))
            Add(tr, ms, New Polyline2d(New Point3dCollection From {P(400, 0), P(420, 0), P(420, 5), P(400, 5)}, True) With {
                .Visible = False, .Layer = "MARKIERUNG", .XData = New ResultBuffer(New TypedValue(1001, "BM_1"), New TypedValue(1000, "Umring"), New TypedValue(1070, 2))})
            Add(tr, ms, New BlockReference(P(410, 2), arrow.ObjectId) With {.Rotation = 0.25, .Layer = "MARKIERUNG", .XData = tag})

            ' A B0 block: holds a clipped block, found by exploding it
            Dim zebra = NewBlock(tr, db, "B0_ZEBRA")
            Dim inner = New BlockReference(P(5, 0), mark.ObjectId) With {.Rotation = Math.PI / 2}
            Add(tr, zebra, inner)
            Clip(tr, inner, New Point2d(0, 0), New Point2d(10, 0), New Point2d(10, 4), New Point2d(0, 4))
            Add(tr, zebra, New BlockReference(P(0, 0), arrow.ObjectId) With {.Rotation = 0.5})
            Add(tr, ms, New BlockReference(P(500, 0), zebra.ObjectId) With {.Layer = "MARKIERUNG"})
            tr.Commit()
        End Using
        Return db
    End Function
End Module
