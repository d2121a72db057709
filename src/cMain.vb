' Exports the entities of the active AutoCAD drawing into the Oracle table DARSTELLUNG, one row
' per graphical element, with its geometry and display attributes. The entry points saveDWG2Oracle
' and dwg2Oraclefast select every entity and queue their ObjectIds in batches. They pass each
' batch to SaveElements2Oracle, which splits it into chunks for SaveElements2Oracle2. That method
' opens a transaction and turns the ObjectIds into export elements through getDarstEntsFromList,
' which explodes blocks, reads hatch boundary rings and turns wide polylines into solid hatches.
' OOCSaveGeomList then inserts one row per element, with the geometry built by GeomtoOraObj. The
' shared oraDB connection is created on the first save and reused, the TOT_ counters add up across
' all batches of a run, and every transaction that touches the drawing is disposed without commit,
' so temporary hatches, unlocked layers and changed scales are rolled back.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Colors
Imports TORTERIO_ODPClasses

''' <summary>
''' AutoCAD loads this class as an extension application. Most working members are Shared, so
''' commands and callers use them without an instance, and the shared fields below carry state from
''' one batch to the next.
''' </summary>
Public Class cMain
    Implements IExtensionApplication

#Region "Properties"

    ''' <summary>
    ''' Created by SaveElements2Oracle or SaveElements2Oracle2 from the data source, user and
    ''' password of the first call. It is then reused for all later calls, including calls that pass
    ''' a different data source or user.
    ''' </summary>
    Private Shared oraDB As TORTERIOOraDB

    ''' <summary>
    ''' When True, message boxes show intermediate values such as polyline widths, boundary counts
    ''' and caught exceptions.
    ''' </summary>
    Public Shared doDEBUG As Boolean = False

    ''' <summary>
    ''' Distance in drawing units below which two points count as the same. It decides whether a
    ''' polyline's ends meet and whether a ring needs its first point appended to close it.
    ''' </summary>
    Public Shared Tolerance As Double = 1 / 1000

    ''' <summary>
    ''' Set to a file in the temp folder by OOCSaveGeomList and appended to by Logline.
    ''' </summary>
    Private Shared logfile As String = ""
    ''' <summary>
    ''' TOT_PntCnt, TOT_GraphelCnt and TOT_ElementCnt are reset by the entry commands.
    ''' SaveElements2Oracle2 adds queued elements to them, and OOCSaveGeomList adds rows and point
    ''' counts; dwg2Oraclefast reports the totals.
    ''' </summary>
    Private Shared TOT_PntCnt As Int32 = 0
    Private Shared TOT_GraphelCnt As Int32 = 0
    Private Shared TOT_ElementCnt As Int32 = 0

    ''' <summary>
    ''' Separator that dbl2StrOr puts in place of "."; CheckFordecimalSign sets it to ".", which
    ''' matches the session setting made in SaveElements2Oracle.
    ''' </summary>
    Private Shared decimalSign As String = "."
    ''' <summary>
    ''' Both values use the 14-digit yyyyMMddHHmmss layout of saveDate. DateValid is written to
    ''' DATEEND of every inserted row, and DateTemp is used only in the update in saveDWG2Oracle.
    ''' </summary>
    Public Shared DateValid As String = "99991231235959"
    Public Shared DateTemp As String = "88881231235959"
#End Region

    ''' <summary>
    ''' Delegates to the shared check on TORTERIOOraDB without opening a connection.
    ''' </summary>
    Public Shared Function ODPInstalled() As Boolean
        Return TORTERIOOraDB.ODPInstalled()
    End Function

    ''' <summary>
    ''' Nothing is done when AutoCAD loads or unloads the assembly; all work starts from the
    ''' commands or from callers of SaveElements2Oracle.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub

    ''' <summary>
    ''' Inserts a single line-string geometry into GEOMTEST with ID 0. SDO_GTYPE 2002 is a 2D line,
    ''' and the element info (1,2,1) says one straight-segment string starts at ordinate 1, here
    ''' running from (3.3,3.3) to (10.2,10.2).
    ''' </summary>
    <Autodesk.AutoCAD.Runtime.CommandMethod("test")>
    Public Shared Sub test()
        Dim db = New TORTERIOOraDB("FLTEST", "FLTEST", "<password>")
        Dim tGeom As New Geo.torterioOraGeom
        tGeom.SDO_gtype = 2002
        tGeom.ElemArray = {1, 2, 1}
        tGeom.OrdinatesArray = {3.3D, 3.3D, 10.2D, 10.2D}
        Dim params = New List(Of torterioOraDB.TORTERIOParameter)

        params.Add(New torterioOraDB.TORTERIOParameter("param", tGeom))
        ' The geometry goes in as the bound parameter :param, so only the ID is concatenated into
        ' the SQL text.
        db.SaveGeom("insert into GEOMTEST (ID, GEOM) values (" & 0 & ",:param) ", params)
    End Sub

#Region "Kernfunktionen"
    ''' <param name="Ora_TNS">Die TNS wird in der Connection verwendet</param>
    ''' <param name="Ora_USER">Der Userbname wird zum Aufbau der Connecttion verwendet</param>
    ''' <param name="Ora_Pass">Das Passwort wird zum Aufbau der Connecttion verwendet</param>
    ''' <param name="LayerfilterPos">Welche Layer werden zum speichern gefiltert - positives Set</param>
    ''' <param name="Layerfilterneg">Welche Layer werden zum speichern gefiltert - negatives Set</param>
    Public Shared Sub saveDWG2Oracle(ByVal Ora_TNS As String, ByVal Ora_USER As String, ByVal Ora_Pass As String, ByVal LayerfilterPos As String, ByVal Layerfilterneg As String)

        ' The counters restart for each run; the batch methods then add to them for every batch
        ' saved in this run.
        TOT_GraphelCnt = 0
        TOT_ElementCnt = 0
        TOT_PntCnt = 0
        Dim myTa As Transaction = Nothing
        Dim docLock As DocumentLock = Nothing


        Try
            Dim doc = Core.Application.DocumentManager.MdiActiveDocument
            ' The lock is held for the whole run and released in Finally. It allows entities to be
            ' opened for write while this method runs.
            docLock = doc.LockDocument
            myTa = doc.Database.TransactionManager.StartTransaction()
            ' Collects every entity in the drawing. The transaction only opens the selected
            ' entities and is discarded without commit once their layers are read.
            Dim ss = TORTERIOAcTools.getSelectionSet(doc.Editor, "*", True, False, "")
            ' The entities are opened ForWrite in myTa, but only their ObjectId and Layer are read
            ' here.
            Dim colSel = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, myTa, OpenMode.ForWrite)
            Dim _darstEnts As New List(Of TORTERIODarstElement)
            Dim cntDarst As Integer = 0

            ' Only the file name without folder and extension is kept, e.g. Plan_01.dwg becomes
            ' Plan_01. It is written to the DWGNAME column of every row.
            Dim dwgname = System.IO.Path.GetFileNameWithoutExtension(doc.Name)

            ' Darstellungstabelle leeren

            Dim Db = New TORTERIOOraDB(Ora_TNS, Ora_USER, Ora_Pass)
            ' Empties the table on this separate connection before any batch is written.
            Db.RunNonQuery("truncate table darstellung")
            ' Quotes in the drawing name are doubled for the SQL literal, e.g. A'B becomes A''B.
            Db.RunNonQuery("Update darstellung set dateend='" & DateTemp & "' where dwgname='" & dwgname.Replace("'", "''") & "' and dateend='" & DateValid & "'")
            ' This connection is closed here; the batches are written through the shared oraDB
            ' connection.
            Db.close()

            ' Both filters are ";"-separated VB Like patterns, e.g. "STR*;MARK*" gives two
            ' patterns that CheckLayer tests each layer name against.
            Dim BlkLayerPos() As String = LayerfilterPos.Split(";")
            Dim BlkLayerNeg() As String = Layerfilterneg.Split(";")
            Dim saveDate As String
            ' One timestamp serves every batch of the run, so all rows share a single DATEFROM,
            ' which SaveElements2Oracle counts at the end.
            saveDate = Now.ToString("yyyyMMddHHmmss")

            Dim tFProgress = New F_Progress
            tFProgress.Show()
            Dim prgcnt = 0

            If Not IsNothing(colSel) Then

                tFProgress.prg_Prog.Maximum = colSel.Count
                ' Simple Entities in Abhängigkeit ihrer Hierachy bestimmen

                For Each _ent As Autodesk.AutoCAD.DatabaseServices.Entity In colSel

                    tFProgress.prg_Prog.Value = prgcnt
                    tFProgress.lbl_Cnt.Text = prgcnt & " / " & colSel.Count
                    ' Processes pending window messages so the progress form repaints during the
                    ' long loop.
                    Application.DoEvents()
                    prgcnt = prgcnt + 1

                    ' cntDarst counts every entity visited, not only those that pass the layer
                    ' filter, so a batch can hold fewer than 10000 queued elements.
                    cntDarst = cntDarst + 1

                    If CheckLayer(_ent.Layer, BlkLayerPos, BlkLayerNeg) Then
                        _darstEnts.Add(New TORTERIODarstElement("XX", _ent.ObjectId, False, Nothing))
                    End If

                    ' With 25,000 entities, batches are saved after the 10,000th and 20,000th
                    ' entity, and the remaining list is saved after the loop.
                    If cntDarst >= 10000 Then

                        ' SaveElements2Oracle keeps only the value before the first ";", i.e.
                        ' Ora_TNS; the placeholders are never filled in. Batches saved inside the
                        ' loop pass Silent=True, so only the final batch shows its count.
                        SaveElements2Oracle(_darstEnts, "Data Source=" & Ora_TNS & ";User Id=%USER%;Password=%PWD%", Ora_USER, Ora_Pass, False, "", dwgname, True, saveDate)

                        cntDarst = 0
                        _darstEnts = New List(Of TORTERIODarstElement)
                    End If
                Next
                ' The selection transaction is ended before the last batch; SaveElements2Oracle2
                ' starts its own transaction for each chunk.
                myTa.Dispose()
                myTa = Nothing

                If _darstEnts.Count > 0 Then

                    SaveElements2Oracle(_darstEnts, "Data Source=" & Ora_TNS & ";User Id=%USER%;Password=%PWD%", Ora_USER, Ora_Pass, False, "", dwgname, False, saveDate)

                End If

            End If
            tFProgress.Close()

        Catch ex As System.Exception
            MsgBox(ex.ToString)
            If Not myTa Is Nothing Then
                myTa.Dispose()
            End If
            If Not docLock Is Nothing Then
                docLock.Dispose()
            End If
        Finally
            ' Finally runs on the success and the error path, so the transaction and the document
            ' lock are released even after the error message box.
            If Not myTa Is Nothing Then
                myTa.Dispose()
            End If
            If Not docLock Is Nothing Then
                docLock.Dispose()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Returns True when the name matches at least one positive pattern and no negative pattern,
    ''' because the negative loop runs second and can only reset the result. Both sides are
    ''' lowercased, so matching ignores case. Layer "Str_Achse" with positive {"str*"} and negative
    ''' {"*achse"} is first accepted, then rejected. A null or empty positive set always gives
    ''' False.
    ''' </summary>
    Private Shared Function CheckLayer(ByVal Layername As String, ByVal LayerfilterPos() As String, ByVal LayerfilterNeg() As String) As Boolean
        Dim IsOK As Boolean = False
        ' positives set 
        If Not LayerfilterPos Is Nothing AndAlso Not LayerfilterPos.Length = 0 Then
            For Each layfil In LayerfilterPos
                If Layername.ToLower Like layfil.ToLower Then IsOK = True
            Next
        End If
        ' negatives set
        If Not LayerfilterNeg Is Nothing AndAlso Not LayerfilterNeg.Length = 0 Then
            For Each layfil In LayerfilterNeg
                If Layername.ToLower Like layfil.ToLower Then IsOK = False
            Next
        End If
        Return IsOK

    End Function

    ''' <summary>
    ''' "do" command: exports every entity of the active drawing to the fixed data source and user
    ''' below, with no layer filter.
    ''' </summary>
    <Autodesk.AutoCAD.Runtime.CommandMethod("do")>
    Public Shared Sub dwg2Oraclefast()

        Dim Ora_TNS As String = "ORAC"
        Dim Ora_USER As String = "FLTEST"
        Dim Ora_Pass As String = "<password>"


        TOT_GraphelCnt = 0
        TOT_ElementCnt = 0
        TOT_PntCnt = 0
        Dim mta As Transaction = Nothing
        Dim docLock As DocumentLock = Nothing


        Try
            Dim mdoc = Core.Application.DocumentManager.MdiActiveDocument
            ' The transaction only opens the selected entities long enough to collect them and is
            ' disposed right after, without commit.
            mta = mdoc.Database.TransactionManager.StartTransaction()
            Dim colSel = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(TORTERIOAcTools.getSelectionSet(mdoc.Editor, "*", True, False, ""), mta, OpenMode.ForWrite)
            Dim _darstEnts As New List(Of TORTERIODarstElement)

            Dim cntDarst As Integer = 0


            mta.Dispose()

            ' Passed as DoSetEndDate, so the first saved batch first deletes existing rows with
            ' the same INTIDs through SetEndDate.
            Dim isNewDb = True
            Dim dwgname = System.IO.Path.GetFileNameWithoutExtension(mdoc.Name)
            ' Darstellungstabelle leeren

            Dim Db = New TORTERIOOraDB(Ora_TNS, Ora_USER, Ora_Pass)
            ' Empties the table on this separate connection before any batch is written.
            Db.RunNonQuery("Truncate Table darstellung")
            Db.close()

            Dim tFProgress = New F_Progress
            tFProgress.Show()
            Dim prgcnt = 0

            ' Simple Entities in Abhängigkeit ihrer Hierachy bestimmen

            tFProgress.prg_Prog.Maximum = colSel.Count
            For Each _ent As Autodesk.AutoCAD.DatabaseServices.Entity In colSel

                tFProgress.prg_Prog.Value = prgcnt
                tFProgress.lbl_Cnt.Text = prgcnt & " / " & colSel.Count
                Application.DoEvents()

                prgcnt = prgcnt + 1

                cntDarst = cntDarst + 1

                _darstEnts.Add(New TORTERIODarstElement("XX", _ent.ObjectId, False, Nothing))

                ' With a threshold of 1,000,000,000, a drawing normally stays in one list, which
                ' is saved once after the loop.
                If cntDarst >= 1000000000 Then


                    SaveElements2Oracle(_darstEnts, "Data Source=" & Ora_TNS & ";User Id=%USER%;Password=%PWD%", Ora_USER, Ora_Pass, isNewDb, "", dwgname, False, "")
                    cntDarst = 0
                    _darstEnts = New List(Of TORTERIODarstElement)
                    isNewDb = False


                End If
            Next

            If _darstEnts.Count > 0 Then

                SaveElements2Oracle(_darstEnts, "Data Source=" & Ora_TNS & ";User Id=%USER%;Password=%PWD%", Ora_USER, Ora_Pass, isNewDb, "", dwgname, False, "")

            End If
            tFProgress.Close()

            ' Shows the run's totals collected by SaveElements2Oracle2 and OOCSaveGeomList across
            ' all batches.
            MsgBox("Elemente: " & TOT_ElementCnt & vbCrLf &
                   "Darstellungselemente: " & TOT_GraphelCnt & "Punkte: " & TOT_PntCnt)


        Catch ex As System.Exception
            MsgBox(ex.ToString)
            If Not mta Is Nothing Then
                mta.Dispose()
            End If
            If Not docLock Is Nothing Then
                docLock.Dispose()
            End If
        End Try


    End Sub
#End Region


    ''' <summary>
    ''' Collects every entity not on a frozen layer and replaces each block reference by its
    ''' exploded leaf entities. Any exception gives Nothing instead of a partial collection.
    ''' </summary>
    Private Function getSimpleEnts(ByVal ta As Transaction, ByVal doc As Document, ByVal Hatches2Explode As String) As DBObjectCollection
        Try

            Dim ss = TORTERIOAcTools.getSelectionSet(doc.Editor, "*", True, False, "")
            Dim DBColl = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForRead)
            Dim ents As New DBObjectCollection
            For Each ent As Entity In DBColl
                Dim layer As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)
                If layer.IsFrozen = False Then
                    If TypeOf ent Is BlockReference Then

                        Dim entFromBlock = GetSimpleEntsFromBlk(ta, doc, CType(ent, BlockReference))
                        For Each Enti As Entity In entFromBlock
                            ents.Add(Enti)
                        Next
                    Else
                        ents.Add(ent)
                    End If
                End If
            Next

            Return ents
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Explodes the block reference and recurses into nested block references, so the result holds
    ''' only non-block entities, again without those on frozen layers. The recursion depth follows
    ''' the block nesting.
    ''' </summary>
    Private Function GetSimpleEntsFromBlk(ByVal ta As Transaction, ByVal doc As Document, ByVal blk As BlockReference) As DBObjectCollection
        Dim ents As New DBObjectCollection

        Dim exents = TORTERIOAcTools.BlockRefExplode2(ta, doc.Database, blk)
        For Each ent As Entity In exents
            ' Exploded entities are upgraded to write before their layer is read.
            ent.UpgradeOpen()
            Dim layer As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)
            If layer.IsFrozen = False Then


                If TypeOf ent Is BlockReference Then
                    Dim entinnerFromBlock = GetSimpleEntsFromBlk(ta, doc, CType(ent, BlockReference))
                    For Each Enti As Entity In entinnerFromBlock
                        ents.Add(Enti)
                    Next
                Else
                    ents.Add(ent)
                End If
            End If
        Next


        Return ents
    End Function

#Region "Geometrie"

    ''' <summary>
    ''' Copies the old-style 2D polyline into a lightweight Polyline built from its stretch points,
    ''' with the constant width at both ends of every segment and bulge 0. Arc segments therefore
    ''' become straight, and the result goes to the Polyline overload.
    ''' </summary>
    Private Shared Function Poly2Hatch(ByVal acaddoc As Document, ByVal ta As Transaction, ByVal poly As Polyline2d) As Hatch
        Dim pntsPoly As New Point3dCollection
        poly.GetStretchPoints(pntsPoly)
        Dim cpline As New Polyline
        For ip As Integer = 0 To pntsPoly.Count - 1
            cpline.AddVertexAt(ip, New Point2d(pntsPoly(ip).X, pntsPoly(ip).Y), 0, poly.ConstantWidth, poly.ConstantWidth)
        Next
        cpline.Layer = poly.Layer
        cpline.Closed = poly.Closed
        Return Poly2Hatch(acaddoc, ta, cpline)
    End Function

    ''' <summary>
    ''' Builds a SOLID hatch that covers the band of a wide polyline. The polyline is offset by half
    ''' its first start width to both sides; e.g. width 0.5 gives offsets of +0.25 and -0.25. The
    ''' returned hatch is not yet in the database, and callers append it themselves. Any error is
    ''' logged and returns Nothing.
    ''' </summary>
    Private Shared Function Poly2Hatch(ByVal acaddoc As Document, ByVal ta As Transaction, ByVal poly As Polyline) As Hatch
        Try


            Dim lnWidth As Double = poly.GetStartWidthAt(0) / 2
            Dim IsOnePline As Boolean = poly.Closed
            If IsOnePline = False Then
                ' An open polyline whose first and last vertices lie within Tolerance is treated
                ' like a closed one, so its band becomes a ring.
                If mmath.GetDist2d(poly.GetPoint2dAt(0), poly.GetPoint2dAt(poly.NumberOfVertices - 1)) < Tolerance Then IsOnePline = True
            End If
            Dim offsetDwgPos As DBObjectCollection
            Dim offsetDwgNeg As DBObjectCollection

            If IsOnePline Then
                ' Closed case: the two offset curves later become the outer loop and an inner
                ' loop, so the hatch fills only the band between them.
                offsetDwgPos = TORTERIOAcPLine.PolyOffset(acaddoc, poly, lnWidth, IsOnePline)
                offsetDwgNeg = TORTERIOAcPLine.PolyOffset(acaddoc, poly, -lnWidth, IsOnePline)
            Else
                offsetDwgPos = TORTERIOAcPLine.PolyOffset(acaddoc, poly, lnWidth, IsOnePline)
                offsetDwgNeg = TORTERIOAcPLine.PolyOffset(acaddoc, poly, -lnWidth, IsOnePline)
                ' Open case: the first curve of each offset collection is joined into one closed
                ' outline, walking one side forward and the other side backward. A line
                ' (0,0)-(10,0) of width 2 gives a rectangle with corners at y=1 and y=-1.
                Dim newPoly As New Polyline
                Dim poly1 As Polyline
                Dim poly2 As Polyline
                poly1 = offsetDwgPos.Item(0)
                poly2 = offsetDwgNeg.Item(0)
                For nr As Integer = 0 To poly1.NumberOfVertices - 1
                    newPoly.AddVertexAt(nr, poly1.GetPoint2dAt(nr), 0, 0, 0)
                Next
                For nr2 As Integer = poly2.NumberOfVertices - 1 To 0 Step -1
                    newPoly.AddVertexAt(newPoly.NumberOfVertices, poly2.GetPoint2dAt(nr2), 0, 0, 0)
                Next
                newPoly.Closed = True
                offsetDwgPos = New DBObjectCollection
                offsetDwgPos.Add(newPoly)
                ' With no second loop left, the hatch below gets only the joined outline as its
                ' outer loop.
                offsetDwgNeg = Nothing


            End If
            Dim newHatch As New Hatch
            newHatch.Associative = False
            newHatch.HatchStyle = HatchStyle.Normal
            newHatch.HatchObjectType = HatchObjectType.HatchObject
            newHatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
            Dim _idColl As New ObjectIdCollection
            Dim _ncIdColl As New ObjectIdCollection
            ' The boundary curves are appended to model space inside ta because AppendLoop takes
            ' ObjectIds, which exist only for database-resident entities. They vanish again when
            ' the transaction is disposed without commit.
            Dim _modelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, acaddoc.Database, OpenMode.ForWrite)
            If Not offsetDwgPos Is Nothing Then
                For Each _ent As DBObject In offsetDwgPos
                    _modelSpace.AppendEntity(_ent)
                    ta.AddNewlyCreatedDBObject(_ent, True)
                    _idColl.Add(_ent.ObjectId)
                Next
                newHatch.AppendLoop(HatchLoopTypes.Outermost, _idColl)
                If Not offsetDwgNeg Is Nothing AndAlso offsetDwgNeg.Count > 0 Then
                    For Each _ent As DBObject In offsetDwgNeg
                        _modelSpace.AppendEntity(_ent)
                        ta.AddNewlyCreatedDBObject(_ent, True)
                        _ncIdColl.Add(_ent.ObjectId)
                    Next
                    ' The inner offset becomes a Default loop inside the Outermost one, so with
                    ' HatchStyle.Normal the space inside the inner ring stays empty.
                    newHatch.AppendLoop(HatchLoopTypes.Default, _ncIdColl)
                End If
                newHatch.Layer = poly.Layer
                Return newHatch
            Else
                Return Nothing
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd("Fehler beim umwandeln von Polybreite in Schraffur", "Poly2Hatch", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an SDO polygon (gtype 2003) whose single element (1,1003,4) is a circle defined by
    ''' three points on its circumference: left, bottom and top. Centre (10,5) with radius 2 gives
    ''' (8,5), (10,3) and (10,7).
    ''' </summary>
    Private Shared Function circletoOraObj(ByVal ta As Transaction, ByVal tcircle As Circle) As Geo.torterioOraGeom
        Dim tOraGeom As New Geo.torterioOraGeom
        tOraGeom.SDO_gtype = 2003
        tOraGeom.ElemArray = {1, 1003, 4}
        Dim pt1 As New Point2d(tcircle.Center.X - tcircle.Radius, tcircle.Center.Y)
        Dim pt2 As New Point2d(tcircle.Center.X, tcircle.Center.Y - tcircle.Radius)
        Dim pt3 As New Point2d(tcircle.Center.X, tcircle.Center.Y + tcircle.Radius)
        Dim retords As New List(Of Decimal)
        retords.Add(pt1.X)
        retords.Add(pt1.Y)
        retords.Add(pt2.X)
        retords.Add(pt2.Y)
        retords.Add(pt3.X)
        retords.Add(pt3.Y)

        tOraGeom.OrdinatesArray = retords.ToArray

        Return tOraGeom
    End Function

    ''' <summary>
    ''' Writes the vertices as a line string (gtype 2002, element 1,2,1), each ordinate rounded to
    ''' at most four decimals by dbl2StrOr. A closed polyline repeats vertex 0 at the end, so a
    ''' closed square gives five points.
    ''' </summary>
    Private Shared Function PolytoOraObj(ByVal ta As Transaction, ByVal tPoly As Polyline, ByVal Type As String) As Geo.torterioOraGeom
        Dim tOraGeom As New Geo.torterioOraGeom
        Dim sdo_gtype As Int32 = 2002

        If Type = "BODEMARK" Then
            sdo_gtype = 2003
        End If

        tOraGeom.SDO_gtype = sdo_gtype
        tOraGeom.ElemArray = {1, 2, 1}
        Dim retords As New List(Of Decimal)

        Dim Area As Double
        With tPoly.GeometricExtents
            Area = mmath.GetDist2d(.MinPoint, .MaxPoint)
        End With

        For i As Integer = 0 To tPoly.NumberOfVertices - 1
            retords.Add(dbl2StrOr(tPoly.GetPoint2dAt(i).X))
            retords.Add(dbl2StrOr(tPoly.GetPoint2dAt(i).Y))
        Next
        If tPoly.Closed Then
            retords.Add(dbl2StrOr(tPoly.GetPoint2dAt(0).X))
            retords.Add(dbl2StrOr(tPoly.GetPoint2dAt(0).Y))
        End If

        tOraGeom.OrdinatesArray = retords.ToArray
        Return tOraGeom
    End Function

    ''' <summary>
    ''' Collects the polyline outlines of the hatch into one polygon and skips outlines of any other
    ''' type. Each ring is closed by repeating its first vertex, and cnt counts the ordinates
    ''' written so far, so cnt+1 is the 1-based start of the next ring. A first ring of 4 vertices
    ''' writes 10 ordinates, so the second ring starts at 11.
    ''' </summary>
    Private Shared Function HatchtoOraObj(ByVal ta As Transaction, ByVal tHatch As Hatch) As Geo.torterioOraGeom
        Dim outlines = Tools.cHatchOutline.getHatchOutlines(ta, tHatch)
        Dim tOraGeom As New Geo.torterioOraGeom
        Dim cnt As Int32 = 0
        Dim retords As New List(Of Decimal)
        For ic As Integer = 0 To outlines.Count - 1
            Dim tent As Entity = outlines.Item(ic)
            If TypeOf tent Is Polyline Then
                Dim tPoly As Polyline = tent
                tOraGeom.SDO_gtype = 2003
                If ic = 0 Then
                    tOraGeom.ElemArray = {cnt + 1, 1003, 1}
                Else
                    tOraGeom.ElemArray = {cnt + 1, 2003, 1}
                End If

                Dim Area As Double

                With tPoly.GeometricExtents
                    Area = mmath.GetDist2d(.MinPoint, .MaxPoint)
                End With


                For i As Integer = 0 To tPoly.NumberOfVertices - 1


                    retords.Add(dbl2StrOr(tPoly.GetPoint2dAt(i).X))
                    retords.Add(dbl2StrOr(tPoly.GetPoint2dAt(i).Y))
                    cnt += 2
                Next
                retords.Add(dbl2StrOr(tPoly.GetPoint2dAt(0).X))
                retords.Add(dbl2StrOr(tPoly.GetPoint2dAt(0).Y))
                cnt += 2
            End If
        Next
        tOraGeom.OrdinatesArray = retords.ToArray
        Return tOraGeom
    End Function

    Private Shared Function checkords(ByVal ords As List(Of Decimal)) As Boolean
        Dim lastx As Double = Double.MinValue
        Dim lasty As Double = Double.MinValue
        For i As Int32 = 1 To ords.Count Step 2
            Dim tx As Double = ords.Item(i).ToString.Replace(",", ".")
            Dim Ty As Double = (ords.Item(i + 1)).ToString.Replace(",", ".")
            If Math.Abs(lastx - tx) < 0.1 AndAlso Math.Abs(lasty - Ty) < 0.1 Then
                checkords = False
                Exit For
            End If

            lastx = tx
            lasty = Ty
        Next
    End Function

#End Region
#Region "Allgemeine Functionen"

    ''' <summary>
    ''' Reads ob late-bound through its size member and a 1-based indexer, and puts ";" after every
    ''' item: three items a, b, c give "a;b;c;".
    ''' </summary>
    Public Shared Function orAR2txt(ByVal ob As Object) As String
        Dim ret As String = ""
        For n As Integer = 1 To ob.size
            ret = ret & ob(n).ToString & ";"
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Resolves the color actually shown. ByLayer returns the layer color, and ByBlock climbs the
    ''' ParentBlock chain until it meets a non-ByBlock color. A ByBlock element without a parent
    ''' returns its own ByBlock color. A nested element that is ByBlock, in a block that is ByLayer
    ''' on a red layer, resolves to red.
    ''' </summary>
    Public Shared Function GetDispColorFromEnt(ByVal ta As Transaction, ByVal ent As TORTERIOAcadElementExp) As Autodesk.AutoCAD.Colors.Color
        Try
            If ent.AcadObject.Color.ColorMethod = ColorMethod.ByLayer Then
                Dim tLayer As LayerTableRecord = ta.GetObject(ent.AcadObject.LayerId, OpenMode.ForRead)
                Return tLayer.Color
            ElseIf ent.AcadObject.Color.ColorMethod = ColorMethod.ByBlock AndAlso Not ent.ParentBlock Is Nothing Then
                Return GetDispColorFromEnt(ta, ent.ParentBlock)
            Else
                Return ent.AcadObject.Color
            End If

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd("Feher beim bestimmten der Anzeigefarbe des Elements: " & ent.AcadObject.Handle.ToString & " (" & ent.ToString & ")", "cMain-->GetDispColorFromEnt", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            ' On error the result is white (255,255,255); OOCSaveGeomList stores it as
            ' (254,254,254).
            Return Autodesk.AutoCAD.Colors.Color.FromRgb(255, 255, 255)

        End Try


    End Function

    ''' <summary>
    ''' Only ByLayer is resolved; ByBlock and default lineweights are returned unchanged. On failure
    ''' the result is LineWeight.ByLineWeightDefault.
    ''' </summary>
    Public Shared Function GetDispLinewidthFromEnt(ByVal ta As Transaction, ByVal ent As Entity) As LineWeight
        Try


            If ent.LineWeight = LineWeight.ByLayer Then
                Dim tLayer As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)
                Return tLayer.LineWeight
            Else
                Return ent.LineWeight
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd("Feher beim bestimmten der Liniestäre des Elements: " & ent.Handle.ToString & " (" & ent.ToString & ")", "cMain-->GetDispLineWidthFromEnt", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Return LineWeight.ByLineWeightDefault
        End Try
    End Function

    ''' <summary>
    ''' "BYLAYER" is compared case-insensitively and replaced by the name of the layer's linetype
    ''' record; any other name, ByBlock included, is returned as stored on the entity.
    ''' </summary>
    Public Shared Function GetDispLinetypeFromEnt(ByVal ta As Transaction, ByVal ent As Entity) As String
        Try
            If ent.Linetype.ToUpper = "BYLAYER" Then
                Dim tLayer As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)
                Dim tLineType As LinetypeTableRecord = ta.GetObject(tLayer.LinetypeObjectId, OpenMode.ForRead)
                Return tLineType.Name
            Else
                Return ent.Linetype
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd("Feher beim bestimmten der Liniestäre des Elements: " & ent.Handle.ToString & " (" & ent.ToString & ")", "cMain-->GetDispLinetypeFromEnt", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            ' The number -3 is returned through the String result, so the LINETYPE column receives
            ' the text "-3".
            Return -3
        End Try
    End Function

    ''' <summary>
    ''' Turns the listed ObjectIds into export elements. It leaves out elements flagged toDelete,
    ''' entities on frozen, switched-off or non-plotting layers, and invisible entities. Any
    ''' exception is logged and returns Nothing, and the caller then saves nothing for the batch.
    ''' </summary>
    Private Shared Function getDarstEntsFromList(ByVal ta As Transaction, ByVal doc As Document, ByVal entList As List(Of TORTERIODarstElement), ByVal Atts2Save() As String, ByVal PolyWidth2Hatch As Boolean, ByVal Hatches2Explode As String) As List(Of TORTERIOAcadElementExp)
        Try

            Dim exents As New List(Of TORTERIOAcadElementExp)

            Dim cntDarst = 0
            For Each entDarst As TORTERIODarstElement In entList
                cntDarst = cntDarst + 1
                Debug.Print("Darst: " & cntDarst)
                ' Attribute der Darstellungsent übernehmen
                Dim AttributesColl = New Specialized.NameValueCollection
                If Not Atts2Save Is Nothing AndAlso Atts2Save.Length > 0 AndAlso Not entDarst.Atts Is Nothing Then
                    For Each attName In Atts2Save
                        ' Attribute values are taken from each element's own Atts, but the names
                        ' come from GetAtts2Save, which reads only the first element of the batch.
                        AttributesColl.Add(attName, entDarst.Atts.Item(attName))
                    Next
                End If


                If Not entDarst.toDelete Then
                    ' Changes made through this write-open entity, or through objects derived from
                    ' it, are rolled back when SaveElements2Oracle2 disposes its transaction
                    ' without commit.
                    Dim unBoundEnt As Entity = ta.GetObject(entDarst.AcadObjID, OpenMode.ForWrite)


                    If doDEBUG Then
                        If TypeOf unBoundEnt Is Polyline Then
                            MsgBox(CType(unBoundEnt, Polyline).HasWidth & vbCrLf & CType(unBoundEnt, Polyline).GetStartWidthAt(0))

                        End If
                    End If
                    Dim unBoundEntLayer As LayerTableRecord = ta.GetObject(unBoundEnt.LayerId, OpenMode.ForRead)


                    If unBoundEntLayer.IsFrozen = False AndAlso unBoundEntLayer.IsPlottable AndAlso unBoundEntLayer.IsOff = False AndAlso unBoundEnt.Visible Then

                        ' A block reference whose extension dictionary holds ACAD_FILTER, the
                        ' spatial-clip dictionary, is treated as a ground marking. A block with an
                        ' extension dictionary but no ACAD_FILTER produces no element, and only
                        ' blocks without an extension dictionary reach the Else branch.
                        If TypeOf unBoundEnt Is BlockReference Then


                            If unBoundEnt.ExtensionDictionary.IsNull = False AndAlso
                                unBoundEnt.ExtensionDictionary.IsValid Then
                                Dim tempdict As DBDictionary = ta.GetObject(unBoundEnt.ExtensionDictionary, OpenMode.ForRead)
                                If tempdict.Contains("ACAD_FILTER") Then
                                    ' The first XData value is the registered application name. It
                                    ' is used to select all entities carrying the same XData
                                    ' application.
                                    Dim EEDArray = unBoundEnt.XData.AsArray

                                    Dim _ss = TORTERIOAcTools.getSelectionSet_ByEEDAppName(doc.Editor, CStr(EEDArray(0).Value), False, "")

                                    '     Aus SS die Bodenmarkierungsgummilinie auslesen

                                    If Not _ss Is Nothing AndAlso _ss.Count > 0 Then
                                        Dim col = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(_ss, ta, OpenMode.ForRead)
                                        Dim tent As TORTERIOAcadElementExp = Nothing
                                        Dim tRotation As Double

                                        For Each _ent As Entity In col
                                            ' The outline is an invisible Polyline2d whose third
                                            ' XData value equals 2; the rotation comes from a
                                            ' block whose name contains "direction". When several
                                            ' entities match, the last one in the collection wins
                                            ' for each.
                                            If TypeOf _ent Is Polyline2d AndAlso CDbl(_ent.XData.AsArray(2).Value.ToString) = 2 AndAlso _ent.Visible = False Then
                                                tent = New TORTERIOAcadElementExp(unBoundEnt, TORTERIOAcadElementExp.GetPntsFromEnt(ta, _ent, True, True), Nothing, entDarst.IntID, unBoundEnt.Layer, AttributesColl, Nothing)
                                                tent.TYPE = "BODENMARK"
                                            ElseIf TypeOf _ent Is BlockReference AndAlso CType(_ent, BlockReference).Name.ToLower.Contains("direction") Then
                                                tRotation = CType(_ent, BlockReference).Rotation
                                            End If
                                        Next

                                        ' Only a found outline produces an element; a rotation
                                        ' without an outline is dropped.
                                        If Not tent Is Nothing Then
                                            tent.rotation = tRotation
                                            exents.Add(tent)
                                        End If

                                    End If

                                End If


                            Else
                                Dim gefbodenmark = False

                                ' Blocks named B0… (case-insensitive) are exploded through the COM
                                ' object. The returned COM entities are reopened by handle inside
                                ' ta so they can be read as managed entities.
                                If CType(unBoundEnt, BlockReference).Name.ToUpper Like "B0*" Then
                                    Dim subent As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = CType(unBoundEnt, BlockReference).AcadObject
                                    Dim exploded As Object() = subent.Explode
                                    Dim texpEnt As TORTERIOAcadElementExp = Nothing
                                    Dim rotation As Double
                                    For Each Aex As Autodesk.AutoCAD.Interop.Common.AcadEntity In exploded
                                        Dim ttent As Entity = TORTERIOAcTools.getObjectByHandle(ta, doc.Database, Aex.Handle, OpenMode.ForRead)
                                        If Not ttent.ExtensionDictionary.IsNull AndAlso ttent.ExtensionDictionary.IsValid Then
                                            Dim tempdict As DBDictionary = ta.GetObject(ttent.ExtensionDictionary, OpenMode.ForRead)
                                            If tempdict.Contains("ACAD_FILTER") Then
                                                gefbodenmark = True
                                                Dim bref As BlockReference = ttent

                                                Dim _dict As DBDictionary = ta.GetObject(tempdict.GetAt("ACAD_FILTER"), OpenMode.ForRead)
                                                ' The clip boundary is stored as 2D points in the
                                                ' SPATIAL filter of the ACAD_FILTER dictionary.
                                                Dim _sfil As Filters.SpatialFilter = ta.GetObject(_dict.GetAt("SPATIAL"), OpenMode.ForRead)

                                                Dim _colPts = New Point3dCollection
                                                ' Each boundary point is shifted by the block
                                                ' position and then rotated about that position by
                                                ' the block rotation. Points (0,0), (2,0) and (2,1)
                                                ' with position (10,10) and 90° become (10,10),
                                                ' (10,12) and (9,12), and (10,10) is appended
                                                ' because the ends differ by more than 0.01.
                                                Dim trans = Matrix3d.Rotation(bref.Rotation, New Vector3d(0, 0, 1), bref.Position)
                                                For Each _pt1 As Point2d In _sfil.Definition.GetPoints
                                                    _colPts.Add(New Point3d(_pt1.X + bref.Position.X, _pt1.Y + bref.Position.Y, 0).TransformBy(trans))
                                                Next

                                                Dim _dist As Double = mmath.GetDist2d(_colPts(0), _colPts(_colPts.Count - 1))
                                                If _dist > 0.01 Then _colPts.Add(New Point3d(_colPts(0).X, _colPts(0).Y, 0))

                                                texpEnt = New TORTERIOAcadElementExp(unBoundEnt, _colPts, Nothing, entDarst.IntID, unBoundEnt.Layer, AttributesColl, Nothing)
                                                texpEnt.TYPE = "BODENMARK"

                                            End If
                                        Else
                                            ' A "direction" block among the exploded entities
                                            ' supplies the rotation stored with the ground
                                            ' marking.
                                            If TypeOf ttent Is BlockReference AndAlso CType(ttent, BlockReference).Name.ToLower.Contains("direction") Then
                                                rotation = CType(ttent, BlockReference).Rotation
                                            End If
                                        End If
                                    Next

                                    If Not texpEnt Is Nothing Then
                                        texpEnt.rotation = rotation
                                        exents.Add(texpEnt)
                                    End If
                                End If

                                ' Blocks without a clip are exploded element by element. Attribute
                                ' definitions and texts with an empty string are left out of the
                                ' result.
                                If gefbodenmark = False Then
                                    Dim bllist = GetSimpleEntsFromBlk(ta, doc, New TORTERIOAcadElementExp(unBoundEnt), entDarst.IntID, unBoundEnt.Layer, AttributesColl, PolyWidth2Hatch, Hatches2Explode)
                                    For Each entItem In bllist
                                        If TypeOf entItem.AcadObject Is AttributeDefinition Then
                                            'Do Nothing
                                        ElseIf TypeOf entItem.AcadObject Is DBText AndAlso CType(entItem.AcadObject, DBText).TextString = String.Empty Then
                                            'Do Nothing

                                        Else
                                            exents.Add(entItem)
                                        End If


                                    Next


                                End If
                            End If
                        ElseIf TypeOf unBoundEnt Is Hatch Then
                            ' The pattern name is searched as a substring of the ";"-free list, so
                            ' "ANSI31;DOTS" also matches a pattern named ANSI3.
                            ' SaveElements2Oracle2 passes an empty string, so there this branch is
                            ' skipped.
                            If Not Hatches2Explode = String.Empty AndAlso Hatches2Explode.ToUpper.Contains(CType(unBoundEnt, Hatch).PatternName.ToUpper) Then
                                Dim tcol As New DBObjectCollection
                                CType(unBoundEnt, Hatch).Explode(tcol)
                                For Each et As Entity In tcol
                                    Dim _pnts = TORTERIOAcadElementExp.GetPntsFromEnt(ta, unBoundEnt, False, False)
                                    Dim newisent = New TORTERIOAcadElementExp(et, _pnts, Nothing, entDarst.IntID, unBoundEnt.Layer, AttributesColl, Nothing)
                                    newisent.acadType = "HATCHEXP"
                                    exents.Add(newisent)
                                Next
                                Continue For
                            End If
                            ' Each outer ring with its holes becomes one element. Rings need more
                            ' than 3 points, because a closed triangle already has 4 points with
                            ' the repeated start.
                            Dim cliList = GetBoundsFromHatch(ta, doc, CType(unBoundEnt, Hatch), entDarst.IntID, unBoundEnt.Layer, AttributesColl)
                            For Each entcl In cliList
                                If entcl.pnts.Count > 3 Then exents.Add(entcl)
                            Next
                        ElseIf TypeOf unBoundEnt Is Polyline AndAlso DirectCast(unBoundEnt, Polyline).HasWidth AndAlso DirectCast(unBoundEnt, Polyline).Length > 0 Then

                            Dim tHatch = Poly2Hatch(doc, ta, CType(unBoundEnt, Polyline))
                            If Not tHatch Is Nothing Then
                                Dim _modelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)

                                ' The temporary hatch is appended before its boundary is read and
                                ' is rolled back with the transaction.
                                _modelSpace.AppendEntity(tHatch)

                                ta.AddNewlyCreatedDBObject(tHatch, True)
                                Dim cliList = GetBoundsFromHatch(ta, doc, tHatch, entDarst.IntID, unBoundEnt.Layer, AttributesColl)
                                If doDEBUG Then MsgBox("POLYWIDTH :" & cliList.Count)

                                For Each entcl In cliList
                                    If doDEBUG Then MsgBox("Punkte: " & entcl.pnts.Count)
                                    entcl.AcadObject.Color = unBoundEnt.Color
                                    If entcl.pnts.Count > 2 Then
                                        entcl.acadType = "POLYWIDTH_EXP"
                                        exents.Add(entcl)
                                    End If
                                Next
                            End If
                            Dim tempPnts = TORTERIOAcadElementExp.GetPntsFromEnt(ta, unBoundEnt, False, False)
                            If Not tempPnts Is Nothing AndAlso tempPnts.Count > 0 Then
                                Dim newent = New TORTERIOAcadElementExp(unBoundEnt, tempPnts, Nothing, entDarst.IntID, unBoundEnt.Layer, AttributesColl, Nothing)
                                newent.acadType = "POLYWIDTH"
                                exents.Add(newent)
                            End If
                        ElseIf TypeOf unBoundEnt Is Polyline2d AndAlso CType(unBoundEnt, Polyline2d).ConstantWidth > 0 AndAlso CType(unBoundEnt, Polyline2d).Length > 0 Then
                            ' A closed Polyline2d with zero area gets no hatch, but its points are
                            ' still exported below.
                            If Not CType(unBoundEnt, Polyline2d).Closed OrElse CType(unBoundEnt, Polyline2d).Area <> 0 Then
                                Dim tHatch = Poly2Hatch(doc, ta, CType(unBoundEnt, Polyline2d))
                                If Not tHatch Is Nothing Then
                                    Dim _modelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)

                                    _modelSpace.AppendEntity(tHatch)
                                    ta.AddNewlyCreatedDBObject(tHatch, True)
                                    Dim cliList = GetBoundsFromHatch(ta, doc, tHatch, entDarst.IntID, unBoundEnt.Layer, AttributesColl)
                                    If doDEBUG Then MsgBox("POLYWIDTH :" & cliList.Count)

                                    For Each entcl In cliList
                                        If doDEBUG Then MsgBox("Punkte: " & entcl.pnts.Count)
                                        entcl.AcadObject.Color = unBoundEnt.Color
                                        If entcl.pnts.Count > 3 Then
                                            entcl.acadType = "POLYWIDTH_EXP"
                                            exents.Add(entcl)
                                        End If
                                    Next
                                End If
                            End If
                            Dim tempPnts = TORTERIOAcadElementExp.GetPntsFromEnt(ta, unBoundEnt, False, False)

                            If Not tempPnts Is Nothing AndAlso tempPnts.Count > 0 Then
                                Dim newent = New TORTERIOAcadElementExp(unBoundEnt, tempPnts, Nothing, entDarst.IntID, unBoundEnt.Layer, AttributesColl, Nothing)
                                newent.acadType = "POLYWIDTH"
                                exents.Add(newent)

                            End If
                        ElseIf TypeOf unBoundEnt Is AttributeDefinition Then
                            'Do Nothing
                        ElseIf TypeOf unBoundEnt Is DBText AndAlso CType(unBoundEnt, DBText).TextString = String.Empty Then
                            ' Texts with an empty string add nothing, and attribute definitions
                            ' fall through the branch above without producing an element.
                            Continue For
                        Else
                            ' Every other entity is exported with the points GetPntsFromEnt
                            ' yields; an entity without points is dropped.
                            Dim tempPnts = TORTERIOAcadElementExp.GetPntsFromEnt(ta, unBoundEnt, False, False)
                            If Not tempPnts Is Nothing AndAlso tempPnts.Count > 0 Then exents.Add(New TORTERIOAcadElementExp(unBoundEnt, tempPnts, Nothing, entDarst.IntID, unBoundEnt.Layer, AttributesColl, Nothing))


                        End If
                    End If

                End If
            Next

            Return exents

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd("Fehler beim Umwandeln der Darstellungselemente, diese Gruppe wird nicht gespeichert.", "cMain-->getDarstEntsFromList", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Keeps the first element at the front, appends non-hatches, and inserts each hatch before the
    ''' first entry that is not a hatch or has an area not greater than its own. Input [H50, H80,
    ''' Line, H20] gives [H80, H50, H20, Line]. The first item is removed from the caller's list.
    ''' Null or empty input returns a new empty list.
    ''' </summary>
    Private Shared Function SortDarstEnts(ByVal ents As List(Of TORTERIOAcadElementExp)) As List(Of TORTERIOAcadElementExp)
        Dim retlist As New List(Of TORTERIOAcadElementExp)
        If Not ents Is Nothing AndAlso ents.Count > 0 Then
            retlist.Add(ents.Item(0))
            ents.RemoveAt(0)
            For Each ieent In ents
                If TypeOf ieent.AcadObject Is Hatch Then
                    Dim insert As Int32 = 0
                    While insert <= retlist.Count - 1 AndAlso TypeOf retlist.Item(insert).AcadObject Is Hatch AndAlso retlist.Item(insert).Area > ieent.Area
                        insert = insert + 1
                    End While
                    If insert > retlist.Count - 1 Then
                        retlist.Add(ieent)
                    Else
                        retlist.Insert(insert, ieent)
                    End If
                Else
                    retlist.Add(ieent)
                End If
            Next
            Return retlist
        Else
            Return New List(Of TORTERIOAcadElementExp)
        End If
    End Function

    ''' <summary>
    ''' Explodes a block reference into export elements, recursing into nested blocks with the
    ''' wrapper of each nested block as their parent, which GetDispColorFromEnt follows for ByBlock
    ''' colors. Layer filtering checks frozen, off and non-plotting layers, but not entity
    ''' visibility.
    ''' </summary>
    Private Shared Function GetSimpleEntsFromBlk(ByVal ta As Transaction, ByVal doc As Document, ByVal blk As TORTERIOAcadElementExp, ByVal IntID As String, ByVal layer As String, ByVal saveatts As System.Collections.Specialized.NameValueCollection, ByVal PolyWidth2Hatch As Boolean, ByVal Hatches2Explode As String) As List(Of TORTERIOAcadElementExp)
        Dim ents As New List(Of TORTERIOAcadElementExp)
        Dim blkreference As BlockReference = blk.AcadObject
        Dim maxArea As Double = 0.0
        Dim maxAreaPos As TORTERIOAcadElementExp = Nothing
        ' When X and Y differ by less than 0.01 but Z differs, all three factors are set to X
        ' before exploding, e.g. (2,2,1) becomes (2,2,2). The change is rolled back with the
        ' transaction.
        If Math.Abs(blkreference.ScaleFactors.X - blkreference.ScaleFactors.Y) < 0.01 Then
            If Not blkreference.ScaleFactors.X = blkreference.ScaleFactors.Z Then
                blkreference.ScaleFactors = New Scale3d(blkreference.ScaleFactors.X, blkreference.ScaleFactors.X, blkreference.ScaleFactors.X)
            End If
        End If
        Dim exents = TORTERIOAcTools.BlockRefExplode2(ta, doc.Database, blkreference)
        Dim _modelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)
        For Each ent As Entity In exents
            ent.UpgradeOpen()

            If doDEBUG Then
                MsgBox(ent.ToString)
                If TypeOf ent Is Polyline Then
                    MsgBox(CType(ent, Polyline).HasWidth & vbCrLf & CType(ent, Polyline).GetStartWidthAt(0))
                End If
            End If
            Dim unBoundEntLayer As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)

            ' Entities on frozen, switched-off or non-plotting layers inside the block are
            ' skipped.
            If unBoundEntLayer.IsFrozen = False AndAlso unBoundEntLayer.IsOff = False AndAlso unBoundEntLayer.IsPlottable Then
                If TypeOf ent Is BlockReference Then
                    If ent.ExtensionDictionary.IsNull = False AndAlso
               ent.ExtensionDictionary.IsValid Then
                        Dim tempdict As DBDictionary = ta.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                        If tempdict.Contains("ACAD_FILTER") Then
                            Dim EEDArray = ent.XData.AsArray

                            Dim _ss = TORTERIOAcTools.getSelectionSet_ByEEDAppName(doc.Editor, CStr(EEDArray(0).Value), False, "")

                            '     Aus SS die Bodenmarkierungsgummilinie auslesen

                            If Not _ss Is Nothing AndAlso _ss.Count > 0 Then
                                Dim col = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(_ss, ta, OpenMode.ForRead)
                                Dim tent As TORTERIOAcadElementExp = Nothing
                                Dim tempRot As Double

                                For Each _ent As Entity In col
                                    If TypeOf _ent Is Polyline2d AndAlso CDbl(_ent.XData.AsArray(2).Value.ToString) = 2 AndAlso _ent.Visible = False Then
                                        tent = New TORTERIOAcadElementExp(ent, TORTERIOAcadElementExp.GetPntsFromEnt(ta, _ent, True, True), Nothing, IntID, layer, saveatts, blk)
                                        tent.TYPE = "BODENMARK"
                                    ElseIf TypeOf _ent Is BlockReference AndAlso CType(_ent, BlockReference).Name.ToLower.Contains("direction") Then
                                        tempRot = CType(_ent, BlockReference).Rotation
                                    End If
                                Next

                                If Not tent Is Nothing Then
                                    tent.rotation = tempRot
                                    ents.Add(tent)
                                End If


                            End If
                        End If

                    Else
                        Dim iblklist = GetSimpleEntsFromBlk(ta, doc, New TORTERIOAcadElementExp(ent), IntID, layer, saveatts, PolyWidth2Hatch, Hatches2Explode)
                        For Each it In iblklist
                            ents.Add(it)
                        Next


                    End If

                ElseIf TypeOf ent Is Hatch Then
                    ' Hatches whose pattern is listed are exploded and then skipped, so they
                    ' contribute no element here.
                    If Not Hatches2Explode = String.Empty AndAlso Hatches2Explode.ToUpper.Contains(CType(ent, Hatch).PatternName.ToUpper) Then
                        Dim tcol As New DBObjectCollection
                        CType(ent, Hatch).Explode(tcol)
                        Continue For
                    End If
                    Dim cliList = GetBoundsFromHatch(ta, doc, CType(ent, Hatch), IntID, layer, saveatts)
                    ' The area of the first ring of each hatch is tracked. The largest one is
                    ' added once more at the end on the info layer from the settings.
                    Dim tlistArea = mmath.CalcArea(cliList.Item(0).pnts)
                    If tlistArea > maxArea Then
                        maxArea = tlistArea
                        maxAreaPos = cliList.Item(0)

                    End If

                    For Each entcl In cliList
                        ' The parent link lets ByBlock colors of the ring resolve through this
                        ' block.
                        entcl.ParentBlock = blk
                        ents.Add(entcl)
                    Next
                ElseIf TypeOf ent Is Polyline AndAlso DirectCast(ent, Polyline).HasWidth Then
                    Dim tHatch = Poly2Hatch(doc, ta, CType(ent, Polyline))
                    If Not tHatch Is Nothing Then
                        _modelSpace = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)
                        _modelSpace.AppendEntity(tHatch)
                        ta.AddNewlyCreatedDBObject(tHatch, True)
                        Dim cliList = GetBoundsFromHatch(ta, doc, tHatch, IntID, layer, saveatts)
                        Dim tlistArea = mmath.CalcArea(cliList.Item(0).pnts)
                        If tlistArea > maxArea Then
                            maxArea = tlistArea
                            maxAreaPos = cliList.Item(0)

                        End If

                        For Each entcl In cliList
                            If entcl.pnts.Count > 3 Then
                                entcl.ParentBlock = blk
                                entcl.acadType = "POLYWIDTH_EXP_BLK"
                                ents.Add(entcl)
                            End If
                        Next
                    End If
                    Dim tempPnts = TORTERIOAcadElementExp.GetPntsFromEnt(ta, ent, False, False)
                    If Not tempPnts Is Nothing AndAlso tempPnts.Count > 0 Then
                        ' The polyline's own points are stored on the polyline's layer and without
                        ' a parent block, so ByBlock colors are not resolved through this block.
                        Dim newent = New TORTERIOAcadElementExp(ent, tempPnts, Nothing, IntID, ent.Layer, saveatts, Nothing)
                        newent.acadType = "POLYWIDTH_BLK"
                        ents.Add(newent)
                    End If
                ElseIf TypeOf ent Is Polyline2d AndAlso CType(ent, Polyline2d).ConstantWidth > 0 Then
                    Dim tHatch = Poly2Hatch(doc, ta, CType(ent, Polyline2d))
                    If Not tHatch Is Nothing Then
                        _modelSpace = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)
                        _modelSpace.AppendEntity(tHatch)
                        ta.AddNewlyCreatedDBObject(tHatch, True)
                        Dim cliList = GetBoundsFromHatch(ta, doc, tHatch, IntID, layer, saveatts)
                        Dim tlistArea = mmath.CalcArea(cliList.Item(0).pnts)
                        If tlistArea > maxArea Then
                            maxArea = tlistArea
                            maxAreaPos = cliList.Item(0)

                        End If

                        For Each entcl In cliList
                            If entcl.pnts.Count > 3 Then
                                entcl.acadType = "POLYWIDTH_EXP_BLK"
                                entcl.ParentBlock = blk
                                ents.Add(entcl)
                            End If
                        Next
                    End If
                    Dim tempPnts = TORTERIOAcadElementExp.GetPntsFromEnt(ta, ent, False, False)
                    If Not tempPnts Is Nothing AndAlso tempPnts.Count > 0 Then
                        Dim newent = New TORTERIOAcadElementExp(ent, tempPnts, Nothing, IntID, ent.Layer, saveatts, Nothing)
                        newent.acadType = "POLYWIDTH_BLK"
                        ents.Add(newent)
                    End If
                Else
                    Dim tempPnts = TORTERIOAcadElementExp.GetPntsFromEnt(ta, ent, False, False)
                    ' Plain entities take the block's layer name and keep the block as parent.
                    If tempPnts.Count > 0 Then ents.Add(New TORTERIOAcadElementExp(ent, tempPnts, Nothing, IntID, blk.layer, saveatts, blk))

                End If
            End If
        Next

        If Not maxAreaPos Is Nothing Then
            Dim cliEntry = New TORTERIOAcadElementExp(maxAreaPos.AcadObject, maxAreaPos.pnts, Nothing, IntID, My.Settings.as_InfoLayer, saveatts, blk)
            ents.Add(cliEntry)

        End If

        Return ents
    End Function

    ''' <summary>
    ''' Turns a hatch into export elements, one for each outer ring, with the rings nested in it as
    ''' child point lists. Any error returns Nothing.
    ''' </summary>
    Private Shared Function GetBoundsFromHatch(ByVal ta As Transaction, ByVal doc As Document, ByVal thatch As Hatch, ByVal IntID As String, ByVal layer As String, ByVal saveatts As System.Collections.Specialized.NameValueCollection) As List(Of TORTERIOAcadElementExp)
        Try

            Dim cliList As New List(Of TORTERIOAcadElementExp)

            Dim _ext = thatch.GeometricExtents()
            Dim diag = mmath.GetDist2d(_ext.MinPoint, _ext.MaxPoint)
            ' Curved boundary parts are split into segments using 1% of the extents diagonal as
            ' the step: extents (0,0)-(30,40) have a diagonal of 50, which gives 0.5.
            Dim hatchSeg = Tools.cHatchOutline.getHatchBordersSegmented(ta, thatch, diag * 0.01)
            Dim hatchSort = Tools.cHatchOutline.SortOutlines(hatchSeg)

            Dim cliChildPnts As List(Of Point3dCollection) = Nothing

            For Each cliEntry In hatchSort
                cliChildPnts = Nothing
                ' Children are the rings SortOutlines placed inside this outer ring; their points
                ' become the holes of the polygon.
                If Not cliEntry.childs Is Nothing AndAlso cliEntry.childs.Count > 0 Then


                    cliChildPnts = New List(Of Point3dCollection)
                    For jc As Int32 = 0 To cliEntry.childs.Count - 1
                        cliChildPnts.Add(TORTERIOAcadElementExp.GetPntsFromEnt(ta, cliEntry.childs.Item(jc), False, True))

                    Next

                End If
                cliList.Add(New TORTERIOAcadElementExp(thatch, TORTERIOAcadElementExp.GetPntsFromEnt(ta, cliEntry.acadElement, False, True), cliChildPnts, IntID, layer, saveatts, Nothing))

            Next


            Return cliList

        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function
#End Region
#Region "Speichern"

    Public Shared Function SaveElements2Oracle(ByVal elements As List(Of TORTERIODarstElement), ByVal OleDBConnstring As String, ByVal UserName As String, ByVal Password As String, ByVal DoSetEndDate As Boolean, ByVal SetKommentar As String, Optional ByVal dwgname As String = "", Optional ByVal Silent As Boolean = False, Optional ByVal saveDate As String = "") As Boolean


        Dim startTime As Date = Now
        Try

            If Not elements Is Nothing AndAlso elements.Count > 0 Then
                If saveDate = String.Empty Then saveDate = Now.ToString("yyyyMMddHHmmss")
                ' Only the text between the first "=" and the first ";" is used as data source,
                ' e.g. "Data Source=ORAC;User Id=…" gives ORAC.
                Dim dbstr = OleDBConnstring.Split(";")(0)
                dbstr = dbstr.Substring(dbstr.IndexOf("=") + 1)

                If oraDB Is Nothing Then oraDB = New TORTERIOOraDB(dbstr, UserName, Password)
                ' The TEXTHEIGHT column is altered on every call, before any rows are written;
                ' OOCSaveGeomList stores text heights multiplied by 1000.
                oraDB.RunNonQuery("ALTER TABLE DARSTELLUNG MODIFY TEXTHEIGHT number(38,10)")
                ' The session uses "." as decimal and "," as group separator, matching the "."
                ' that dbl2StrOr writes.
                oraDB.RunNonQuery("alter session set nls_numeric_characters ='.,'")

                CheckFordecimalSign()


                ' SetEndDate deletes the existing rows whose INTID matches an element of this
                ' batch before the new rows go in.
                If DoSetEndDate Then SetEndDate(elements, DateValid, saveDate)

                Dim iElements As List(Of TORTERIODarstElement) = New List(Of TORTERIODarstElement)


                For elcnt As Integer = 0 To elements.Count - 1
                    Debug.Print(elcnt)
                    iElements.Add(elements.Item(elcnt))
                    ' The first chunk covers indices 0 to 1000. With 2,500 elements the chunks
                    ' hold 1001, 1000 and 499 elements.
                    If elcnt > 0 AndAlso elcnt Mod 1000 = 0 Then

                        Debug.Print(elcnt)
                        SaveElements2Oracle2(iElements, OleDBConnstring, UserName, Password, saveDate, SetKommentar, True, dwgname)
                        iElements = New List(Of TORTERIODarstElement)

                    End If

                Next

                If iElements.Count > 0 Then SaveElements2Oracle2(iElements, OleDBConnstring, UserName, Password, saveDate, SetKommentar, True, dwgname)
                ' Rows inserted by OOCSaveGeomList are committed here once, after all chunks.
                oraDB.RunNonQuery("Commit")
                ' Counts every row carrying this run's DATEFROM, including rows from earlier
                ' batches of the same run.
                Dim dbCnt As Integer = oraDB.RunQuerySkalar("SELECT COUNT(ID) from DARSTELLUNG WHERE DATEFROM='" & saveDate.Replace("'", "''") & "'")
                If SetKommentar = String.Empty AndAlso Not Silent Then MsgBox(dbCnt & " Elemente mit DATEFROM=" & saveDate & " -- (neu gespeicherte Elemente")

            Else
                TORTERIOMessaging.MessageAdd("Keine Elemente zum speichern übergeben.", "BrinoRo-->cMain", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            End If
        Catch ex As System.Exception
            If doDEBUG Then MsgBox(ex.ToString)

            TORTERIOMessaging.MessageAdd("Fehler beim Speichern der VKZ Objekte.", "SaveElements2Oracle", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)

        End Try
        ' Logged on success and on failure, with the elapsed time in minutes.
        TORTERIOMessaging.MessageAdd("Benötigte Zeit: " & DateDiff(DateInterval.Minute, startTime, Now), "SaveElements2Oracle", Nothing, TORTERIOMessaging.MsgTypes.Ok, False, Nothing)
    End Function

    Private Shared Function SaveElements2Oracle2(ByVal elements As List(Of TORTERIODarstElement), ByVal OleDBConnstring As String, ByVal UserName As String, ByVal Password As String, ByVal saveDate As String, ByVal setKommentar As String, ByVal PolyWidth2Hatch As Boolean, ByVal dwgname As String) As Boolean
        Dim ta As Transaction = Nothing
        Dim mDoc As Document = Nothing
        Try
            mDoc = Core.Application.DocumentManager.MdiActiveDocument
            ta = mDoc.Database.TransactionManager.StartTransaction()
            TOT_ElementCnt = TOT_ElementCnt + elements.Count

            ' Every layer is unlocked so that entities can be opened for write. Because ta is
            ' disposed without commit, the layers keep their lock state afterwards.
            Dim _layTable As LayerTable = ta.GetObject(mDoc.Database.LayerTableId, OpenMode.ForWrite)
            For Each layId As ObjectId In _layTable
                Dim layer As LayerTableRecord = ta.GetObject(layId, OpenMode.ForWrite)
                layer.IsLocked = False
            Next
            Dim dbstr = OleDBConnstring.Split(";")(0)
            dbstr = dbstr.Substring(dbstr.IndexOf("=") + 1)

            If oraDB Is Nothing Then oraDB = New TORTERIOOraDB(dbstr, UserName, Password)

            If Not oraDB Is Nothing AndAlso oraDB.Connected Then
                ' The attribute columns for the whole chunk are taken from the first element's
                ' attribute names.
                Dim saveAtts = GetAtts2Save(oraDB, elements.Item(0).Atts)

                ' The empty pattern list means no hatch is exploded, and the True value turns wide
                ' polylines into hatch rings.
                Dim exents = getDarstEntsFromList(ta, mDoc, elements, saveAtts, True, "")

                If Not exents Is Nothing AndAlso exents.Count > 0 Then
                    OOCSaveGeomList(ta, exents, DateValid, saveDate, saveAtts, setKommentar, dwgname)
                End If

            Else

                If doDEBUG Then MsgBox("Keine Verbindung zu Oracle" & dbstr & "/" & UserName & "/" & Password)
                TORTERIOMessaging.MessageAdd("Keine Verbindung zu Oracle hergestellt", "BrinoRo-->cMain", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            End If

            ' Disposing without commit rolls back every change made to the drawing during the
            ' chunk, including temporary hatches, offset curves and changed scale factors.
            ta.Dispose()

        Catch ex As System.Exception
            If doDEBUG Then
                MsgBox(ex.ToString)
            End If

            If Not ta Is Nothing Then
                ta.Dispose()
            End If
            TORTERIOMessaging.MessageAdd("Fehler beim Speichern der VKZ Objekte.", "SaveElements2Oracle", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Keeps the attribute names whose column, named by the prefix from the settings followed by
    ''' the name, exists in the table. With keys NR and TYP, where only the prefix+NR column exists,
    ''' the result is {"NR"}. Null or empty attributes give Nothing, so no attribute columns are
    ''' written.
    ''' </summary>
    Private Shared Function GetAtts2Save(ByVal db As TORTERIOOraDB, ByVal atts As Specialized.NameValueCollection) As String()
        Dim retList As String = ""

        If Not atts Is Nothing AndAlso atts.Count > 0 Then
            For Each att As String In atts.Keys
                Dim fieldname = My.Settings.as_AttFieldPref & att
                If db.CheckField(fieldname) Then
                    retList = retList & att & ";"

                End If

            Next

            retList = retList.Trim
            If retList.EndsWith(";") Then retList = retList.Substring(0, retList.Length - 1)
            Return retList.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
        Else
            Return Nothing
        End If

    End Function

    Private Shared Function SetEndDate(ByVal elements As List(Of TORTERIODarstElement), ByVal oldEndDate As String, ByVal newEndDate As String) As Boolean
        Try


            Dim sql = ""

            Dim ids As String = ""
            Dim cnt As Int32 = 0
            For Each el In elements
                ' The leading comma lets the first ID match as well: ids "'A','B'," is searched as
                ' ",'A','B',", which contains ",'B',". Duplicate INTIDs are therefore added only
                ' once.
                If Not ("," & ids).Contains(",'" & Replace(el.IntID, "'", "''") & "',") Then
                    ids = ids & "'" & Replace(el.IntID, "'", "''") & "',"
                    cnt = cnt + 1
                    ' Each group of 500 distinct IDs becomes one DELETE with an IN list, which
                    ' stays below Oracle's limit of 1000 expressions per list; the rest is deleted
                    ' after the loop.
                    If cnt Mod 500 = 0 Then


                        ids = ids.Substring(0, ids.Length - 1)
                        sql = "delete from Darstellung   where INTID IN (" & ids & ")"
                        ids = ""
                        oraDB.RunNonQuery(sql)
                    End If
                End If
            Next
            If ids.Length > 0 Then
                ids = ids.Substring(0, ids.Length - 1)
                sql = "delete from Darstellung   where INTID IN (" & ids & ")"
                oraDB.RunNonQuery(sql)
            End If

        Catch ex As System.Exception
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Returns True without contacting the database.
    ''' </summary>
    Public Shared Function testConndata(ByVal TNSName As String, ByVal UserName As String, ByVal Password As String) As Boolean
        Return True

    End Function

    Private Shared Function OOCSaveGeomList(ByVal ta As Transaction, ByVal geoms As List(Of TORTERIOAcadElementExp), ByVal DateEnd As String, ByVal DateFrom As String, ByVal atts2Save() As String, ByVal SetKommentar As String, ByVal DWGNAME As String) As Boolean

        TORTERIOMessaging.MessageAdd("StartSaving Geoms", "SAVEGeoms", Nothing, TORTERIOMessaging.MsgTypes.Progress, False, Nothing)
        Try
            logfile = IO.Path.Combine(IO.Path.GetTempPath, "Textheight.log")
            Dim GraphCnt As Int32 = geoms.Count
            If doDEBUG Then MsgBox("GraphCnt: " & GraphCnt)
            If GraphCnt > 0 Then
                ' The statement binds 24 fixed columns and then one column per saved attribute.
                ' With {"NR"}, the text ", <prefix>NR" and ", :PARAM_NR" is appended.
                Dim insertCmd = "INSERT INTO DARSTELLUNG (ID, GEOM, ACADTYPE, Color_R, Color_G, Color_B, DateEND, DateFrom, Value, LINETYPE, LINEWEIGHT, POLYWIDTH, HATCHTYPE, HATCHSCALE, TEXTHEIGHT, ROTATION, TEXTWIDTH, ALIGNMENT, INTID, DRAWORDER, LAYERNAME, KOMMENTAR, BLOCKNAME, DWGNAME "
                Dim insertVALUES As String = "VALUES(:PARAM_ID, :PARAM_GEOM, :PARAM_ACADTYPE, :PARAM_COLOR_R, :PARAM_COLOR_G, :PARAM_COLOR_B, :PARAM_DATEEND, :PARAM_DATEFROM, :PARAM_VALUE, :PARAM_LINETYPE, :PARAM_LINEWEIGHT, :PARAM_POLYWIDTH, :PARAM_HATCHTYPE, :PARAM_HATCHSCALE, :PARAM_TEXTHEIGHT, :PARAM_ROTATION, :PARAM_TEXTWIDTH, :PARAM_ALIGNMENT, :PARAM_INTID, :PARAM_DRAWORDER, :PARAM_LAYERNAME, :PARAM_KOMMENTAR, :PARAM_Blockname, :PARAM_DwgName"
                If Not atts2Save Is Nothing AndAlso atts2Save.Length > 0 Then
                    For Each satt In atts2Save
                        insertCmd = insertCmd & ", " & My.Settings.as_AttFieldPref & satt
                        insertVALUES = insertVALUES & ", :PARAM_" & satt
                    Next
                End If
                insertCmd = insertCmd & ")"
                insertVALUES = insertVALUES & ")"
                Dim strFin = insertCmd & " " & insertVALUES
                ' The next ID is queried once per chunk, and row tc gets _NextId + tc, e.g.
                ' maximum 120 gives 121, 122 and so on. Elements without geometry still use up
                ' their number, which leaves gaps.
                Dim _NextId = GetNextFreeID()

                For tc As Integer = 0 To geoms.Count - 1
                    TOT_GraphelCnt = TOT_GraphelCnt + 1
                    TOT_PntCnt = TOT_PntCnt + geoms.Item(tc).pnts.Count
                    Dim tent As Entity = geoms.Item(tc).AcadObject
                    Dim TextHeight As Double = 0.0
                    Dim TextRotation As Double = 0.0
                    Dim LineWidthValue As Double = 0.0
                    Dim PolyWidth As Double = 0.0
                    Dim TextWidth As Double = 1.0
                    Dim Alignment As Double = 0.0
                    Dim TextValue As String = ""
                    Dim HatchType As String = ""
                    Dim hatchscale As Double = 1.0
                    Dim DrawOrder As Int32 = 0
                    Dim Linetype As String
                    Dim prnt As String = ""
                    Dim GeomType = ""
                    ' An explicit TYPE such as BODENMARK wins. Otherwise the type text loses its
                    ' namespace, e.g. Autodesk.AutoCAD.DatabaseServices.Line becomes Line.
                    If Not geoms.Item(tc).TYPE = String.Empty Then
                        GeomType = geoms.Item(tc).TYPE
                    Else

                        GeomType = geoms.Item(tc).acadType.ToString.Replace("Autodesk.AutoCAD.DatabaseServices.", "")
                    End If
                    Dim Color = GetDispColorFromEnt(ta, geoms.Item(tc))
                    Dim Linewidth As LineWeight = GetDispLinewidthFromEnt(ta, tent)
                    If TypeOf tent Is Polyline Then
                        If CType(tent, Polyline).HasWidth Then
                            PolyWidth = dbl2StrOr(getPolywidth(tent))
                        End If
                    End If
                    ' The lineweight enum's numeric value is stored, in hundredths of a
                    ' millimetre; LineWeight035 gives 35, and ByLayer, ByBlock and Default give
                    ' negative numbers.
                    LineWidthValue = dbl2StrOr(Val(Linewidth))
                    If Not geoms.Item(tc).ParentBlock Is Nothing Then
                        prnt = CType(geoms.Item(tc).ParentBlock.AcadObject, BlockReference).Name
                    End If
                    Linetype = GetDispLinetypeFromEnt(ta, tent)
                    If TypeOf tent Is DBText Then
                        tent.List()
                        TextValue = CType(tent, DBText).TextString
                        ' The height is stored multiplied by 1000, e.g. 2.5 becomes 2500.
                        TextHeight = CType(tent, DBText).Height * 1000
                        Alignment = 0.0
                        TextRotation = dbl2StrOr(CType(tent, DBText).Rotation)
                        TextWidth = dbl2StrOr(CType(tent, DBText).WidthFactor)
                    ElseIf TypeOf tent Is Hatch Then
                        Dim thatch As Hatch = tent
                        HatchType = thatch.PatternName
                        hatchscale = thatch.PatternScale
                        ' The draw order of a hatch is the whole-number part of its ring area, so
                        ' larger areas get higher values; an area of 12.7 gives 12.
                        DrawOrder = Int(mmath.CalcArea(geoms.Item(tc).pnts))

                        ' The pattern angle of a hatch goes into the ROTATION column.
                        TextRotation = thatch.PatternAngle

                    ElseIf geoms.Item(tc).TYPE = "BODENMARK" Then
                        TextRotation = geoms.Item(tc).rotation
                    End If

                    Dim _geomParams = New List(Of torterioOraDB.TORTERIOParameter)

                    Dim _geom = GeomtoOraObj(ta, geoms.Item(tc))
                    ' Elements for which GeomtoOraObj returns Nothing, such as zero-length lines,
                    ' get no row.
                    If Not _geom Is Nothing Then


                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_ID", _NextId + tc))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_GEOM", _geom))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_ACADTYPE", GeomType))
                        ' A color component of 255 is stored as 254, so white becomes
                        ' (254,254,254).
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_COLOR_R", If(Color.ColorValue.R = 255, 254, Color.ColorValue.R)))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_COLOR_G", If(Color.ColorValue.G = 255, 254, Color.ColorValue.G)))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_COLOR_B", If(Color.ColorValue.B = 255, 254, Color.ColorValue.B)))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_DATEEND", DateEnd))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_DATEFROM", DateFrom))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_VALUE", TextValue))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_LINETYPE", Linetype))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_LINEWEIGHT", LineWidthValue))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_POLYWIDTH", PolyWidth))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_HATCHTYPE", HatchType))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_HATCHScale", hatchscale))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_TEXTHEIGHT", TextHeight))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_ROTATION", TextRotation))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_TEXTWIDTH", TextWidth))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_ALIGNMENT", Alignment))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_INTID", geoms.Item(tc).ID))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_DRAWORDER", DrawOrder))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_LAYERNAME", geoms.Item(tc).layer))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_KOMMENTAR", SetKommentar))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_BLOCKNAME", prnt))
                        _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_DWGNAME", DWGNAME))

                        '       Attributsbehandlung
                        If Not atts2Save Is Nothing AndAlso atts2Save.Length > 0 Then
                            For Each satt In atts2Save
                                _geomParams.Add(New torterioOraDB.TORTERIOParameter("PARAM_" & satt, geoms.Item(tc).Atts2Save.Item(satt)))
                            Next
                        End If
                        ' One insert per element goes through the shared connection; the commit
                        ' happens later in SaveElements2Oracle.
                        oraDB.SaveGeom(strFin, _geomParams)
                        Debug.Print(tc & " Geoms done")

                    End If

                Next
            End If
            Return Nothing
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd("Fehler bei schreiben der Geometrien.", "cMain-->OOCSaveGeoms", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Return False
        End Try
    End Function

    Private Shared Sub Logline(ByVal log As String)
        System.IO.File.AppendAllText(logfile, log & vbNewLine)
    End Sub

#Region "Tools"

    ''' <summary>
    ''' Returns the next free ID, one above the current maximum. An empty table (NULL) or any query error gives 1.
    ''' </summary>
    Private Shared Function GetNextFreeID() As Integer
        Try
            Dim Res = oraDB.RunQuerySkalar("SELECT MAX(ID)+1 as MAXID from DARSTELLUNG")
            If IsDBNull(Res) Then Return 1

            Return Res
        Catch
            Return 1
        End Try
    End Function

    <System.Diagnostics.DebuggerHidden()>
    Private Shared Function getAreaFromHatch(ByVal hatch As Hatch) As Double
        ' Reading Area can throw for some hatches; 0 is returned then, and DebuggerHidden keeps
        ' the debugger from stopping inside.
        Try
            Return hatch.Area
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Stellt fest, welche Dezimaltrennzeicheneinstellung verwendet werden soll.
    ''' </summary>
    Private Shared Sub CheckFordecimalSign()
        ' The separator is fixed to ".", matching the session setting made in SaveElements2Oracle.
        decimalSign = "."
    End Sub

    ''' <summary>
    ''' Wandelt einen Double-Wert in oracle- spezifischen String. Dezimaltrennzeichen wird sauber behandelt und Koordinaten, ... gehen nicht mehr verloren
    ''' </summary>
    ''' <param name="val"></param>
    ''' <returns></returns>
    Private Shared Function dbl2StrOr(ByVal val As Double) As String
        ' The format keeps at most four decimals, rounded, without trailing zeros: 3.14159 gives
        ' "3.1416", 2.5 gives "2.5" and 0.00004 gives "0".
        Dim ret As String = val.ToString("0.####").Replace(".", decimalSign)
        Return ret

    End Function


    <System.Diagnostics.DebuggerHidden()>
    Private Shared Function getPolywidth(ByVal poly As Polyline) As String
        ' When reading ConstantWidth throws, the start width of segment 0 is returned instead.
        Try
            Return poly.ConstantWidth
        Catch
            Return poly.GetStartWidthAt(0)
        End Try
    End Function

    Private Shared Function GeomtoOraObj(ByVal ta As Transaction, ByVal tTORTERIOGeom As TORTERIOAcadElementExp) As Geo.torterioOraGeom

        Dim tOraGeom As New Geo.torterioOraGeom

        Dim Ords As New List(Of Decimal)
        ' With PolyToOuter False, polylines and circles are handled in the Curve branch, and
        ' hatches use the ring builder below instead of HatchtoOraObj.
        Dim PolyToOuter As Boolean = False

        Dim tent = tTORTERIOGeom.AcadObject

        If TypeOf tent Is Line Then
            Dim tacadLine As Line = tent
            With tOraGeom
                .SDO_gtype = 2002
                .ElemArray = {1, 2, 1}
                Ords.Add(tacadLine.StartPoint.X)
                Ords.Add(tacadLine.StartPoint.Y)
                Ords.Add(tacadLine.EndPoint.X)
                Ords.Add(tacadLine.EndPoint.Y)
                Dim dist = mmath.GetDist2d(tacadLine.StartPoint, tacadLine.EndPoint)
                ' A zero-length line returns Nothing, and its row is skipped.
                If dist = 0 Then Return Nothing
            End With
        ElseIf TypeOf tent Is BlockReference AndAlso tTORTERIOGeom.TYPE = "BODENMARK" Then


            ' A ground marking becomes a polygon with one exterior ring. The points are used as
            ' given, because they were already closed when they were collected.
            With tOraGeom
                .SDO_gtype = 2003
                .ElemArray = {1, 1003, 1}

                Dim tsize As Long
                With tent.GeometricExtents
                    Dim size = mmath.GetDist2d(.MinPoint, .MaxPoint)
                    With tTORTERIOGeom.pnts
                        For i As Integer = 0 To tTORTERIOGeom.pnts.Count - 1


                            Ords.Add(dbl2StrOr(tTORTERIOGeom.pnts.Item(i).X))
                            Ords.Add(dbl2StrOr(tTORTERIOGeom.pnts.Item(i).Y))
                        Next

                        tsize = .Count * 2 + 1
                    End With
                End With


            End With


        ElseIf TypeOf tent Is Polyline AndAlso PolyToOuter Then
            Return PolytoOraObj(ta, tent, tTORTERIOGeom.TYPE)

        ElseIf TypeOf tent Is Circle AndAlso PolyToOuter Then
            Return circletoOraObj(ta, tent)

        ElseIf TypeOf tent Is Hatch Then
            With tOraGeom
                Dim tsize As Long

                If PolyToOuter Then
                    Return HatchtoOraObj(ta, tent)
                End If
                Dim size As Double
                With tent.GeometricExtents
                    size = mmath.GetDist2d(.MinPoint, .MaxPoint)
                End With

                ' A hatch becomes a polygon whose exterior ring is closed by appending its first
                ' point when the ends differ by more than Tolerance; tsize is the 1-based index of
                ' the next ordinate.
                .SDO_gtype = 2003
                .ElemArray = {1, 1003, 1}


                Dim cnt = 0
                For i As Integer = 0 To tTORTERIOGeom.pnts.Count - 1
                    cnt = cnt + 1


                    Ords.Add(dbl2StrOr(tTORTERIOGeom.pnts.Item(i).X))
                    Ords.Add(dbl2StrOr(tTORTERIOGeom.pnts.Item(i).Y))

                Next

                tsize = cnt * 2 + 1
                If mmath.GetDist2d(tTORTERIOGeom.pnts(0), tTORTERIOGeom.pnts(tTORTERIOGeom.pnts.Count - 1)) > Tolerance Then
                    Ords.Add(tTORTERIOGeom.pnts(0).X)
                    Ords.Add(tTORTERIOGeom.pnts(0).Y)
                    tsize = tsize + 2
                End If

                ' Each hole adds an element triplet (start, 2003, 1). An outer ring of 4 open
                ' points uses ordinates 1 to 10, so tsize is 11. A hole of 5 closed points then
                ' gives the element info {1,1003,1,11,2003,1} and moves tsize to 21.
                If Not tTORTERIOGeom.ChildPnts Is Nothing AndAlso tTORTERIOGeom.ChildPnts.Count > 0 Then
                    Dim retOrds As New List(Of Decimal)
                    retOrds.Add(1)
                    retOrds.Add(1003)
                    retOrds.Add(1)
                    For hlc As Integer = 0 To tTORTERIOGeom.ChildPnts.Count - 1
                        Dim hlastpnts = tTORTERIOGeom.ChildPnts(hlc)
                        ' Zweistufige Geometrie
                        .SDO_gtype = 2003
                        ' Startpunkt
                        retOrds.Add(tsize)

                        retOrds.Add(2003)
                        retOrds.Add(1)

                        tsize = tsize + (hlastpnts.Count) * 2


                        For i As Integer = 0 To hlastpnts.Count - 1
                            Ords.Add(dbl2StrOr(hlastpnts.Item(i).X))
                            Ords.Add(dbl2StrOr(hlastpnts.Item(i).Y))

                        Next
                        If mmath.GetDist2d(hlastpnts(0), hlastpnts(hlastpnts.Count - 1)) > Tolerance Then
                            Ords.Add(hlastpnts(0).X)
                            Ords.Add(hlastpnts(0).Y)
                            tsize = tsize + 2

                        End If

                    Next

                    .ElemArray = retOrds.ToArray

                End If

            End With

        ElseIf TypeOf tent Is Solid Then
            ' A 2D solid becomes a polygon ring from its points, taken as GetPntsFromEnt returned
            ' them.
            With tOraGeom
                .SDO_gtype = 2003
                .ElemArray = {1, 1003, 1}
                For i As Integer = 0 To tTORTERIOGeom.pnts.Count - 1


                    Ords.Add(dbl2StrOr(tTORTERIOGeom.pnts.Item(i).X))
                    Ords.Add(dbl2StrOr(tTORTERIOGeom.pnts.Item(i).Y))

                Next

            End With

        ElseIf TypeOf tent Is Curve Then
            ' Every other curve, including closed ones, circles and lightweight polylines, becomes
            ' a line string of its collected points.
            Dim tCurve = CType(tent, Curve)
            With tOraGeom
                If tCurve.Closed AndAlso tTORTERIOGeom.pnts.Count > 2 Then
                    .SDO_gtype = 2002
                    .ElemArray = {1, 2, 1}
                Else


                    .SDO_gtype = 2002

                    .ElemArray = {1, 2, 1}
                End If


                Dim tsize As Long
                With tent.GeometricExtents
                    Dim size = mmath.GetDist2d(.MinPoint, .MaxPoint)
                    With tTORTERIOGeom.pnts

                        For i As Integer = 0 To .Count - 1

                            Ords.Add(dbl2StrOr(.Item(i).X))
                            Ords.Add(dbl2StrOr(.Item(i).Y))
                        Next

                        tsize = .Count * 2 + 1
                    End With
                End With

            End With
        ElseIf TypeOf tent Is DBPoint Then

            Dim tPnt As DBPoint = tent

            With tOraGeom
                ' A point entity becomes an SDO point (gtype 2001) holding its X and Y.
                .SDO_gtype = 2001
                .ElemArray = {1, 1, 1}

                Ords.Add(dbl2StrOr(tPnt.Position.X))
                Ords.Add(dbl2StrOr(tPnt.Position.Y))

            End With
        ElseIf TypeOf tent Is AttributeReference Then


        ElseIf TypeOf tent Is DBText Then
            Dim tText As DBText = tent

            With tOraGeom
                .SDO_gtype = 2001
                ' Text is stored as a point record whose ordinates carry the rotation, the flags
                ' below, the character count, the packed characters and finally the anchor point.
                .ElemArray = {1, 0, 6001, 7 + Math.Ceiling(tText.TextString.Length / 4), 1, 1}

                ' The rotation is converted from radians to whole degrees, e.g. π/2 gives 90.
                Ords.Add(CInt(tText.Rotation * 180 / Math.PI))    ' Rotation
                Ords.Add(1) ' Skalierung
                Ords.Add(0) 'ObliqueAngle
                Ords.Add(0) '  ATLeftJustified

                Ords.Add(65536)

                Dim tTextChars = tText.TextString.ToCharArray
                Ords.Add(tTextChars.Length)

                ' Four characters are packed into one ordinate, character k of the group weighted
                ' by 256^k: "AB" gives 65 + 66·256 = 16961.
                For iA As Integer = 0 To tTextChars.Length - 1 Step 4
                    Dim totA As String = Asc(tTextChars(iA))

                    If tTextChars.Length > iA + 1 Then totA = CLng(totA) + Asc(tTextChars(iA + 1)) * 256L
                    If tTextChars.Length > iA + 2 Then totA = CLng(totA) + Asc(tTextChars(iA + 2)) * 256L * 256L
                    If tTextChars.Length > iA + 3 Then totA = CLng(totA) + Asc(tTextChars(iA + 3)) * 256L * 256L * 256L

                    Ords.Add(totA)

                Next
                ' Recomputes the alignment so that the extents reflect the current justification;
                ' the text's anchor is then the centre of its extents.
                tText.AdjustAlignment(Core.Application.DocumentManager.MdiActiveDocument.Database)
                Dim tPoint As Point2d = New Point2d((tText.GeometricExtents.MinPoint.X + tText.GeometricExtents.MaxPoint.X) / 2, (tText.GeometricExtents.MinPoint.Y + tText.GeometricExtents.MaxPoint.Y) / 2)

                Ords.Add(dbl2StrOr(tPoint.X))
                Ords.Add(dbl2StrOr(tPoint.Y))

            End With

        End If
        tOraGeom.OrdinatesArray = Ords.ToArray
        Return tOraGeom

    End Function

#End Region

#End Region
End Class
