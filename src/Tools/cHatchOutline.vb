' Turns the boundary loops of an AutoCAD hatch into new curve entities, and orders and nests those
' curves. getHatchOutlineHandles has the user pick a hatch, calls getHatchBordersSegmented, and
' appends the resulting polylines to the hatch's owner inside one transaction.
' getHatchBordersSegmented keeps only the loops that the hatch style draws and flattens each one
' into a straight-segment polyline, sorted by area with the largest first. getHatchOutlines
' instead rebuilds every loop as true curves (arcs, circles, splines, ellipses). SortOutlines then
' uses SortOutlinesSize to order those curves and link each outline to its direct inner outlines.
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.BoundaryRepresentation

Namespace Tools
Public Module cHatchOutline

    ''' <summary>
    ''' Selektiert über einen Auswahldialog eine Schraffur und erstellt aus den Handles der Außenkontur ein Polyline
    ''' Wird als Debugging-Hilfe verwendet
    ''' </summary>
    ''' <param name="AcadDoc">Autocad Dokument</param>
    ''' <remarks></remarks>
    Public Sub getHatchOutlineHandles(ByRef AcadDoc As Document)
        ' Declared outside the Try so that the Finally block can still dispose the transaction
        ' when an exception is thrown.
        Dim tab As Transaction = Nothing

        Dim outlinesSegmented As DBObjectCollection
        Dim hatchc As DBObject
        Dim acadhatch As Hatch
        Dim acadSpaceR As BlockTableRecord

        ' The lock is held until End Using, after the transaction has been disposed, because the
        ' owner block record is opened for write.
        Using AcadDoc.LockDocument
            tab = AcadDoc.TransactionManager.StartTransaction
            Try
                ' When nothing is returned, all work is skipped, but the empty transaction is
                ' still committed.
                hatchc = selectSingle_byGeomName(tab, AcadDoc, "Select Hatch: ", GetType(Hatch).ToString, OpenMode.ForRead, False)
                If Not hatchc Is Nothing Then
                    acadhatch = hatchc
                    ' A segment size of 40 drawing units controls how finely the arcs and circles
                    ' of the loops are sampled.
                    outlinesSegmented = getHatchBordersSegmented(tab, acadhatch, 40)

                    If Not outlinesSegmented Is Nothing AndAlso outlinesSegmented.Count > 0 Then
                        ' Using the hatch's owner places the outlines in the same space or block
                        ' as the hatch itself.
                        acadSpaceR = getObjectByObjectID(tab, hatchc.OwnerId, OpenMode.ForWrite)
                        ' Each polyline is appended to the block first and only then registered
                        ' with the transaction; both steps are needed for the entity to persist on
                        ' commit.
                        For Each element As Entity In outlinesSegmented
                            acadSpaceR.AppendEntity(element)
                            tab.AddNewlyCreatedDBObject(element, True)
                        Next
                    End If
                End If

                ' Reached only without an exception; otherwise Finally disposes the uncommitted
                ' transaction, and every appended outline is discarded.
                tab.Commit()
            Catch ex As Exception
                ' Only the message is logged and nothing is rethrown, so the command ends silently
                ' for the caller.
                Trace.WriteLine("Fehler beim Erstellen der Schraffurgrenzen: " & ex.Message)
            Finally
                If Not tab Is Nothing Then tab.Dispose() : tab = Nothing
            End Try ' TrUpd
        End Using
    End Sub

    ''' <summary>
    ''' Returns one closed, bulge-free polyline per kept loop, ordered by area with the largest
    ''' first. The caller owns these entities, which are not yet in any database. It returns Nothing
    ''' when an exception escapes the per-curve handlers.
    ''' </summary>
    Public Function getHatchBordersSegmented(ByRef TrAct As Transaction, ByRef Hatch As Hatch, ByVal SegSize As Double) As DBObjectCollection
        Try
            Dim outlines = New DBObjectCollection
            ' A missing transaction or hatch, or a hatch with no loops, skips straight to sorting
            ' and yields an empty collection.
            If Not TrAct Is Nothing AndAlso Not Hatch Is Nothing AndAlso Hatch.NumberOfLoops > 0 Then
                For loopIndex As Integer = 0 To Hatch.NumberOfLoops - 1
                    ' Built fresh for each loop and filled only with vertices of bulge 0, so every
                    ' arc ends up as a chain of chords.
                    Dim cnt As New Polyline
                    Dim hatchLoop As HatchLoop = Hatch.GetLoopAt(loopIndex)
                    ' Normal style keeps every loop, Ignore keeps only loops flagged External, and
                    ' Outer keeps loops flagged External or Outermost; the flags are tested
                    ' bitwise because a loop can carry several of them.
                    If (Hatch.HatchStyle = HatchStyle.Normal) OrElse _
                                ((Hatch.HatchStyle = HatchStyle.Ignore) AndAlso ((hatchLoop.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External)) OrElse _
                                ((Hatch.HatchStyle = HatchStyle.Outer) AndAlso (((hatchLoop.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External) OrElse ((hatchLoop.LoopType And HatchLoopTypes.Outermost) = HatchLoopTypes.Outermost))) Then

                        If hatchLoop.IsPolyline Then
                            Dim polyline As New Polyline
                            ' Bulges are copied so that the arc segments of the loop survive into
                            ' this temporary polyline before it is sampled.
                            For Each vertice As BulgeVertex In hatchLoop.Polyline
                                polyline.AddVertexAt(polyline.NumberOfVertices, New Point2d(vertice.Vertex.X, vertice.Vertex.Y), vertice.Bulge, 0, 0)
                            Next
                            polyline.Closed = True
                            ' The points returned here become the vertices of cnt with zero bulge,
                            ' replacing the arcs of the temporary polyline with straight pieces.
                            Dim polyPoints As Geometry.Point3dCollection = CurveToPoints_SegArcsOnly(polyline, SegSize)
                            For Each element As Geometry.Point3d In polyPoints
                                cnt.AddVertexAt(cnt.NumberOfVertices, New Point2d(element.X, element.Y), 0, 0, 0)
                            Next
                            cnt.Closed = True
                            outlines.Add(cnt)
                            ' The temporary polyline was never added to a database, so it is
                            ' disposed here.
                            polyline.Dispose()
                        Else
                            For Each curve As Curve2d In hatchLoop.Curves
                                ' A curve that throws is skipped and the following curves are
                                ' still processed, so that loop's polyline can lack that curve's
                                ' vertices.
                                Try
                                    ' Dispatch compares exact type names, so any curve type not
                                    ' matched here goes to Case Else.
                                    Select Case curve.GetType.ToString
                                        Case GetType(LineSegment2d).ToString
                                            Dim line As Geometry.LineSegment2d = CType(curve, Geometry.LineSegment2d)
                                            ' Both endpoints are added, so where this line's end
                                            ' equals the next curve's start, cnt receives the same
                                            ' point twice.
                                            cnt.AddVertexAt(cnt.NumberOfVertices, New Point2d(line.StartPoint.X, line.StartPoint.Y), 0, 0, 0)
                                            cnt.AddVertexAt(cnt.NumberOfVertices, New Point2d(line.EndPoint.X, line.EndPoint.Y), 0, 0, 0)
                                        Case GetType(CircularArc2d).ToString
                                            Dim arc As CircularArc2d = CType(curve, Geometry.CircularArc2d)
                                            ' Only sweeps above 2π are reduced, for example 7.0
                                            ' becomes about 0.717; negative sweeps are left as
                                            ' they are, which is why the test below uses Math.Abs.
                                            Dim delta As Double = arc.EndAngle - arc.StartAngle
                                            While (delta > 2 * Math.PI) : delta = delta - (2 * Math.PI) : End While 'wg. gelegentlich werten größer 2*PI
                                            ' A sweep within 1e-6 of 0 or of 2π is treated as a
                                            ' full circle; anything else is sampled as an arc.
                                            If Math.Abs(delta) > 0.000001 AndAlso Math.Abs(delta - 2 * Math.PI) > 0.000001 Then

                                                'Bogen
                                                Dim ParmStart As Double = curve.GetParameterOf(curve.StartPoint)
                                                Dim ParmEnd As Double = curve.GetParameterOf(curve.EndPoint)
                                                Dim ArcLength As Double = curve.GetLength(ParmStart, ParmEnd)
                                                ' The sample count is Int(length / SegSize + 3); for
                                                ' example, an arc 100 long with SegSize 40 gives
                                                ' Int(5.5) = 5 points, and even a tiny arc gets at
                                                ' least 3.
                                                Dim points() As Point2d = curve.GetSamplePoints(Int(ArcLength / SegSize + 3))
                                                For Each element As Geometry.Point2d In points
                                                    cnt.AddVertexAt(cnt.NumberOfVertices, New Point2d(element.X, element.Y), 0, 0, 0)
                                                Next
                                            Else
                                                'Eigentlich ein Kreis
                                                Dim cir As New Circle(New Point3d(arc.Center.X, arc.Center.Y, 0), New Geometry.Vector3d(0, 0, 1), arc.Radius)
                                                ' A temporary, non-database Circle is handed to
                                                ' CurveToPoints, and its points are copied into cnt
                                                ' before it is disposed.
                                                Dim coll As Geometry.Point3dCollection = CurveToPoints(cir, SegSize, False, True)
                                                For Each element As Geometry.Point3d In coll
                                                    cnt.AddVertexAt(cnt.NumberOfVertices, New Point2d(element.X, element.Y), 0, 0, 0)
                                                Next
                                                cir.Dispose()
                                            End If
                                        Case GetType(EllipticalArc2d).ToString
                                            Dim oval As EllipticalArc2d = CType(curve, Geometry.EllipticalArc2d)

                                            ' A closed elliptical arc is a full ellipse and is
                                            ' converted through a temporary Ellipse; open ones are
                                            ' sampled like arcs.
                                            If oval.IsClosed Then
                                                ' The major-axis vector is scaled to the major
                                                ' radius and the ratio is minor over major; for
                                                ' example, radii 10 and 4 give 0.4.
                                                Dim ell As New Ellipse(New Point3d(oval.Center.X, oval.Center.Y, 0), New Geometry.Vector3d(0, 0, 1), New Geometry.Vector3d(oval.MajorAxis.X, oval.MajorAxis.Y, 0) * oval.MajorRadius, oval.MinorRadius / oval.MajorRadius, oval.StartAngle, oval.EndAngle)
                                                ' The start and end angles are assigned again after
                                                ' construction, in addition to being passed to the
                                                ' constructor.
                                                ell.StartAngle = oval.StartAngle
                                                ell.EndAngle = oval.EndAngle
                                                Dim coll As Geometry.Point3dCollection = CurveToPoints(ell, SegSize, False, True)
                                                For Each element As Geometry.Point3d In coll
                                                    cnt.AddVertexAt(cnt.NumberOfVertices, New Point2d(element.X, element.Y), 0, 0, 0)
                                                Next
                                                ell.Dispose()
                                            Else
                                                'Bogen
                                                Dim ParmStart As Double = curve.GetParameterOf(curve.StartPoint)
                                                Dim ParmEnd As Double = curve.GetParameterOf(curve.EndPoint)
                                                Dim ArcLength As Double = curve.GetLength(ParmStart, ParmEnd)
                                                Dim points() As Point2d = curve.GetSamplePoints(Int(ArcLength / SegSize + 3))
                                                For Each element As Geometry.Point2d In points
                                                    cnt.AddVertexAt(cnt.NumberOfVertices, New Point2d(element.X, element.Y), 0, 0, 0)
                                                Next
                                            End If
                                        ' Any other curve type, such as a spline curve, is sampled
                                        ' with the same length-based count as the arcs.
                                        Case Else
                                            'Arc/Elipse
                                            Dim ParmStart As Double = curve.GetParameterOf(curve.StartPoint)
                                            Dim ParmEnd As Double = curve.GetParameterOf(curve.EndPoint)
                                            Dim ArcLength As Double = curve.GetLength(ParmStart, ParmEnd)
                                            Dim points() As Point2d = curve.GetSamplePoints(Int(ArcLength / SegSize + 3))
                                            For Each element As Geometry.Point2d In points
                                                cnt.AddVertexAt(cnt.NumberOfVertices, New Point2d(element.X, element.Y), 0, 0, 0)
                                            Next
                                    End Select
                                Catch ex As Exception
                                End Try
                            Next
                            ' Closing the polyline adds the segment from the last sampled point
                            ' back to the first.
                            cnt.Closed = True
                            outlines.Add(cnt)
                        End If
                        ' Clearing the variable means the disposal in the Else branch never
                        ' touches a polyline that now belongs to outlines.
                        cnt = Nothing
                    Else
                        ' A loop that the hatch style does not draw produces no output, and its
                        ' unused polyline is disposed.
                        If Not cnt Is Nothing Then cnt.Dispose() : cnt = Nothing
                    End If
                Next
            End If

            'absteigend nach größe sortieren
            Dim outlinesSorted As New DBObjectCollection
            Dim LargestOutlineSize As Double
            Dim LargestOutline As Polyline
            ' Selection sort: each pass moves the polyline with the largest area into
            ' outlinesSorted, for example areas 5, 20, 12 come out as 20, 12, 5.
            While outlines.Count > 0
                ' Starting at -1 lets even a zero-area polyline be picked.
                LargestOutlineSize = -1
                LargestOutline = Nothing
                For Each element As Polyline In outlines
                    ' The strict comparison keeps the earliest of several equal areas, so ties
                    ' stay in loop order.
                    If element.Area > LargestOutlineSize Then
                        LargestOutlineSize = element.Area
                        LargestOutline = element
                    End If
                Next
                If Not LargestOutline Is Nothing Then
                    outlinesSorted.Add(LargestOutline)
                    outlines.Remove(LargestOutline)
                    LargestOutline = Nothing
                Else
                    ' This stops the loop when no element beats -1, which would otherwise repeat
                    ' forever.
                    Exit While
                End If
            End While

            Return outlinesSorted
        Catch ex As Exception
            ' Any failure discards the partial result and returns Nothing, which
            ' getHatchOutlineHandles checks before appending.
            Trace.WriteLine("Fehler beim berechnen der Schraffurgrenzen (Handle: " & Hatch.Handle.ToString & ")")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' gibt alle Curven einer Schraffur zurück
    ''' Parameter gleich wie als ob es eine schraffur mit nur outer darstellung wäre
    ''' </summary>
    ''' <param name="TrAct">Akt. Transaction</param>
    ''' <param name="Hatch">Akt. Schraffur</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch) As DBObjectCollection
        ' Unlike getHatchBordersSegmented, this applies no hatch-style filter and does no
        ' sampling; every loop of every style is converted.
        Try
            Dim outlines = New DBObjectCollection
            If Not TrAct Is Nothing AndAlso Not Hatch Is Nothing AndAlso Hatch.NumberOfLoops > 0 Then
                For loopIndex As Integer = 0 To Hatch.NumberOfLoops - 1
                    Dim hatchLoop As HatchLoop = Hatch.GetLoopAt(loopIndex)

                    ' Polyline loops keep their bulges, so arc segments stay true arcs in the
                    ' closed polyline.
                    If hatchLoop.IsPolyline Then
                        Dim polyline As New Polyline
                        For Each vertice As BulgeVertex In hatchLoop.Polyline
                            polyline.AddVertexAt(polyline.NumberOfVertices, New Point2d(vertice.Vertex.X, vertice.Vertex.Y), vertice.Bulge, 0, 0)
                        Next
                        polyline.Closed = True
                        outlines.Add(polyline)
                    Else
                        ' If the first curve is closed, every curve becomes a separate entity.
                        ' Otherwise one closed polyline is built from the start points of the curves.
                        If hatchLoop.Curves.Item(0).IsClosed Then
                            ' Each curve is converted on its own; a curve that throws is silently
                            ' left out.
                            For Each curve As Curve2d In hatchLoop.Curves
                                Try
                                    Select Case curve.GetType.ToString
                                        Case GetType(LineSegment2d).ToString
                                            Dim line As Geometry.LineSegment2d = CType(curve, Geometry.LineSegment2d)
                                            ' A line becomes an open two-vertex polyline.
                                            Dim ppline As New Polyline
                                            ppline.AddVertexAt(0, New Point2d(line.StartPoint.X, line.StartPoint.Y), 0, 0, 0)
                                            ppline.AddVertexAt(1, New Point2d(line.EndPoint.X, line.EndPoint.Y), 0, 0, 0)
                                            outlines.Add(ppline)
                                        Case GetType(CircularArc2d).ToString
                                            Dim arc As CircularArc2d = CType(curve, Geometry.CircularArc2d)
                                            Dim delta As Double = arc.EndAngle - arc.StartAngle
                                            While (delta > 2 * Math.PI) : delta = delta - (2 * Math.PI) : End While 'wg. gelegentlich werten größer 2*PI
                                            ' The same 1e-6 tolerance as in
                                            ' getHatchBordersSegmented decides between an Arc and
                                            ' a full Circle.
                                            If Math.Abs(delta) > 0.000001 AndAlso Math.Abs(delta - 2 * Math.PI) > 0.000001 Then
                                                Dim newStartAngle As Double = arc.StartAngle
                                                Dim newEndAngle As Double = arc.EndAngle
                                                Dim newNormal As New Vector3d(0, 0, 1)
                                                ' For clockwise arcs, both angles are shifted by π
                                                ' and the normal is flipped to -Z, instead of
                                                ' reusing the 2D angles with a +Z normal.
                                                If arc.IsClockWise Then
                                                    newStartAngle = arc.StartAngle - Math.PI
                                                    newEndAngle = arc.EndAngle - Math.PI
                                                    newNormal = New Vector3d(0, 0, -1)
                                                End If
                                                Dim newArc As New Arc(New Point3d(arc.Center.X, arc.Center.Y, 0), newNormal, arc.Radius, newStartAngle, newEndAngle)
                                                outlines.Add(newArc)
                                            Else
                                                outlines.Add(New Circle(New Point3d(arc.Center.X, arc.Center.Y, 0), New Geometry.Vector3d(0, 0, 1), arc.Radius))
                                            End If
                                        Case GetType(NurbCurve2d).ToString
                                            ' A spline curve is rebuilt as a Spline from its
                                            ' control points, knots and weights, all lifted to Z =
                                            ' 0.
                                            Dim SplC2d As NurbCurve2d = CType(curve, Geometry.NurbCurve2d)
                                            Dim SplCV3dCol As New Point3dCollection
                                            For i As Integer = 0 To SplC2d.NumControlPoints - 1
                                                Dim temp As Geometry.Point2d = SplC2d.GetControlPointAt(i)
                                                SplCV3dCol.Add(New Geometry.Point3d(temp.X, temp.Y, 0))
                                            Next
                                            Dim SplCKnC As New Geometry.DoubleCollection
                                            For i As Integer = 0 To SplC2d.Knots.Count - 1
                                                SplCKnC.Add(SplC2d.Knots(i))
                                            Next
                                            Dim SplCWts As New Geometry.DoubleCollection
                                            For i As Integer = 0 To SplC2d.NumWeights - 1
                                                SplCWts.Add(SplC2d.GetWeightAt(i))
                                            Next
                                            ' Degree, rational and closed flags come from the 2D
                                            ' curve; periodic is always False, and both tolerances
                                            ' are 1e-6.
                                            Dim Spl As New Spline(SplC2d.Degree, SplC2d.IsRational, SplC2d.IsClosed, False, _
                                                                 SplCV3dCol, SplCKnC, SplCWts, 0.000001, 0.000001)

                                            outlines.Add(Spl)
                                        Case GetType(EllipticalArc2d).ToString
                                            Dim oval As EllipticalArc2d = CType(curve, Geometry.EllipticalArc2d)
                                            ' Built the same way as the closed-ellipse case in
                                            ' getHatchBordersSegmented, but open elliptical arcs
                                            ' also become Ellipse entities here.
                                            Dim ell As New Ellipse(New Point3d(oval.Center.X, oval.Center.Y, 0), New Geometry.Vector3d(0, 0, 1), New Geometry.Vector3d(oval.MajorAxis.X, oval.MajorAxis.Y, 0) * oval.MajorRadius, oval.MinorRadius / oval.MajorRadius, oval.StartAngle, oval.EndAngle)
                                            ell.StartAngle = oval.StartAngle
                                            ell.EndAngle = oval.EndAngle
                                            outlines.Add(ell)
                                        ' Curve types not listed above add nothing to outlines.
                                        Case Else
                                    End Select
                                Catch ex As Exception
                                End Try
                            Next
                        Else
                            ' Only the start point of each curve is used and bulges are 0, so arcs
                            ' become chords; a loop of 4 curves yields a closed polyline with 4
                            ' vertices.
                            Dim poly As New Polyline
                            Dim counter As Integer = 0
                            For Each curve As Curve2d In hatchLoop.Curves
                                poly.AddVertexAt(counter, curve.StartPoint, 0, 0, 0)
                                counter += 1
                            Next
                            poly.Closed = True
                            outlines.Add(poly)
                        End If
                    End If
                Next
            End If
            ' The entities are new and not in any database, so the caller must append or dispose
            ' them.
            Return outlines
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Diese Function sortiert die Curvenobjekte DBObjectCollection einer Schraffur so, 
    ''' dass sie als Liste vorliegen und den Konturen der Schraffur sowie 
    ''' Kindkonturen in der Childs-Collection referenziert werden
    ''' </summary>
    ''' <param name="outlines">Unsortierte Collection der Schraffurgrenzen</param>
    ''' <returns>Liste der Schraffurkonturen</returns>
    ''' <remarks></remarks>
    Public Function SortOutlines(ByVal outlines As DBObjectCollection) As List(Of ishborder)
        ' Builds a tree of outlines: each entry is the largest remaining curve, and its childs
        ' hold the curves directly inside it.
        Dim LstOutlines As New List(Of ishborder)

        If Not outlines Is Nothing AndAlso outlines.Count > 0 Then
            ' SortOutlinesSize removes the first item from the collection it is given, so the
            ' caller's collection is changed too; from here on, the local variable refers to the
            ' new sorted copy.
            outlines = SortOutlinesSize(outlines)
            While outlines.Count > 0
                ' The first item is always the largest remaining curve, so nothing left over can
                ' enclose it.
                Dim curOutline As New ishborder(outlines.Item(0))
                outlines.RemoveAt(0)

                'Liste der Kindkonturen erstellen
                Dim ChildOutlines As New List(Of Curve)
                ' All remaining curves that ElInArea reports as inside curOutline are candidates,
                ' including those nested more than one level deep.
                For Each element As Curve In outlines
                    If curOutline.ElInArea(element) Then
                        ChildOutlines.Add(element)
                    End If
                Next

                'Die Kindkontur mit Parent = curOutline darf niemals in
                'ein anderes Kindkinkontur liegen
                '-> gute Ambosse haben auch nichts in ambos loch ;-)
                For Each chEl As Curve In ChildOutlines
                    ' A candidate stays a direct child only when no other candidate contains it.
                    Dim elemIsChildOfChild = False
                    For Each child As Curve In ChildOutlines
                        'Kontrolle ob Element innerhalb von child liegt
                        'Hierfür muss aber sichergestellt sein, dass das akt. Element (chEL) nicht child entspricht
                        Dim chChild As New ishborder(child)
                        ' Equal area is the test for "same curve", so two different children with
                        ' identical areas are never checked against each other.
                        If chEl.Area <> chChild.acadElement.Area AndAlso chChild.ElInArea(chEl) Then
                            elemIsChildOfChild = True
                            Exit For
                        End If
                    Next
                    If elemIsChildOfChild = False Then
                        If curOutline.childs Is Nothing Then
                            curOutline.childs = New DBObjectCollection
                        End If
                        curOutline.childs.Add(chEl)
                    End If
                Next

                'curOutline.childs enthält nun nur noch Kindobjekte die KEIN Kind von Kindobjekt sind
                'Nun werden diese Kindobjekte aus der Main-Collection Entfernt
                If Not curOutline.childs Is Nothing AndAlso curOutline.childs.Count > 0 Then
                    ' Only direct children leave the main collection. For example, with A
                    ' containing B containing C, A gets child B, and C stays behind to become a
                    ' later entry of its own.
                    For Each element As Curve In curOutline.childs
                        outlines.Remove(element)
                    Next
                End If

                LstOutlines.Add(curOutline)
            End While

        Else
            LstOutlines = New List(Of ishborder)
        End If

        Return LstOutlines
    End Function

    ''' <summary>
    ''' Diese Function sortiert die Curvenobjekte DBObjectCollection einer Schraffur nach deren Flächengröße
    ''' </summary>
    ''' <param name="outlines">Unsortierte Collection der Schraffurgrenzen</param>
    ''' <returns>Liste der Schraffurkonturen</returns>
    ''' <remarks></remarks>
    Public Function SortOutlinesSize(ByVal outlines As DBObjectCollection) As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
        ' Insertion sort into a new collection, ordered by descending area.
        Dim outlinesN As New DBObjectCollection
        If Not outlines Is Nothing AndAlso outlines.Count > 0 Then
            ' The first element seeds the result and is removed from the collection passed in,
            ' which the caller shares.
            outlinesN.Add(outlines.Item(0))
            outlines.RemoveAt(0)
            For Each element As Curve In outlines
                Dim i = 0
                ' The strict comparison places a new curve before any existing curve of equal
                ' area; for example, inserting 5 into [10, 5] gives index 1.
                While i <= outlinesN.Count - 1 AndAlso CType(outlinesN.Item(i), Curve).Area > element.Area
                    i = i + 1
                End While
                ' When every existing area is larger, i runs past the end and the curve is
                ' appended; for example, inserting 3 into [10, 5] adds it last.
                If i > outlinesN.Count - 1 Then
                    outlinesN.Add(element)
                Else
                    outlinesN.Insert(i, element)
                End If
            Next
            Return outlinesN
        Else
            ' A Nothing or empty input returns a new, empty collection rather than Nothing.
            Return New DBObjectCollection
        End If
    End Function

End Module
End Namespace
