''' <summary>
''' Selection, lookup and segmenting helpers on the AutoCAD API.
''' </summary>
Public Class TORTERIOAcTools

    ''' <summary>Entities of type TypeFilter (DXF name, * for any), on LayerName when FilterLayer; the whole
    ''' drawing when SelectAll, else picked by the user. Nothing when nothing is selected.</summary>
    Public Shared Function getSelectionSet(ByVal ed As Editor, ByVal TypeFilter As String, ByVal SelectAll As Boolean, ByVal FilterLayer As Boolean, ByVal LayerName As String) As SelectionSet
        Dim values As New List(Of TypedValue) From {New TypedValue(0, TypeFilter)}
        If FilterLayer Then values.Add(New TypedValue(8, LayerName))
        Dim filter As New SelectionFilter(values.ToArray)
        Dim res = If(SelectAll, ed.SelectAll(filter), ed.GetSelection(filter))
        If res.Status = PromptStatus.OK Then Return res.Value
        Return Nothing
    End Function

    ''' <summary>Every entity that carries XData of the application AppName.</summary>
    Public Shared Function getSelectionSet_ByEEDAppName(ByVal ed As Editor, ByVal AppName As String, ByVal FilterLayer As Boolean, ByVal LayerName As String) As SelectionSet
        Dim values As New List(Of TypedValue) From {New TypedValue(1001, AppName)}
        If FilterLayer Then values.Add(New TypedValue(8, LayerName))
        Dim res = ed.SelectAll(New SelectionFilter(values.ToArray))
        If res.Status = PromptStatus.OK Then Return res.Value
        Return Nothing
    End Function

    ''' <summary>The selected entities opened in ta; empty for Nothing.</summary>
    Public Shared Function SelectionSet_to_DBObjectCollection(ByVal ss As SelectionSet, ByVal ta As Transaction, ByVal mode As OpenMode) As DBObjectCollection
        Dim col As New DBObjectCollection
        If Not ss Is Nothing Then
            For Each id In ss.GetObjectIds
                col.Add(ta.GetObject(id, mode))
            Next
        End If
        Return col
    End Function

    ''' <summary>The user picks one entity; it is returned opened when its type's full name is TypeName,
    ''' else Nothing (or, with Repeat, the user is asked again).</summary>
    Public Shared Function selectSingle_byGeomName(ByVal ta As Transaction, ByVal doc As Document, ByVal Prompt As String, ByVal TypeName As String, ByVal mode As OpenMode, ByVal Repeat As Boolean) As DBObject
        Do
            Dim res = doc.Editor.GetEntity(Prompt)
            If res.Status <> PromptStatus.OK Then Return Nothing
            Dim obj = ta.GetObject(res.ObjectId, mode)
            If obj.GetType.ToString = TypeName Then Return obj
            doc.Editor.WriteMessage(Environment.NewLine & "Das Element ist kein " & TypeName & Environment.NewLine)
        Loop While Repeat
        Return Nothing
    End Function

    Public Shared Function getObjectByObjectID(ByVal ta As Transaction, ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
        Return ta.GetObject(id, mode)
    End Function

    ''' <summary>The object with this hex handle.</summary>
    Public Shared Function getObjectByHandle(ByVal ta As Transaction, ByVal db As Database, ByVal handle As String, ByVal mode As OpenMode) As DBObject
        Return ta.GetObject(db.GetObjectId(False, New Handle(Convert.ToInt64(handle, 16)), 0), mode)
    End Function

    Public Shared Function getModelSpace(ByVal ta As Transaction, ByVal db As Database, ByVal mode As OpenMode) As BlockTableRecord
        Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
        Return ta.GetObject(bt(BlockTableRecord.ModelSpace), mode)
    End Function

    ''' <summary>The parts of the block reference, appended to model space within ta, so that they vanish
    ''' with it when it is not committed.</summary>
    Public Shared Function BlockRefExplode2(ByVal ta As Transaction, ByVal db As Database, ByVal blkref As BlockReference) As DBObjectCollection
        Dim parts As New DBObjectCollection
        blkref.Explode(parts)
        Dim ms = getModelSpace(ta, db, OpenMode.ForWrite)
        For Each ent As Entity In parts
            ms.AppendEntity(ent)
            ta.AddNewlyCreatedDBObject(ent, True)
        Next
        Return parts
    End Function

    ''' <summary>
    ''' The curve walked from start to end. A curved piece (bulge, arc, circle, ellipse, spline) gives
    ''' Int(length / SegSize + 3) evenly spaced points, its end being the next piece's start; a straight piece
    ''' gives its start, and points every SegSize only when SegLines. WithEnd adds the end point (the start
    ''' again for a closed curve).
    ''' </summary>
    Public Shared Function CurveToPoints(ByVal curve As Curve, ByVal SegSize As Double, ByVal SegLines As Boolean, ByVal WithEnd As Boolean) As Point3dCollection
        Dim pnts As New Point3dCollection
        Dim pieces As New List(Of (D0 As Double, D1 As Double, Curved As Boolean))
        If TypeOf curve Is Polyline OrElse TypeOf curve Is Polyline2d OrElse TypeOf curve Is Line Then
            For i = 0 To CInt(curve.EndParam) - 1
                Dim curved = TypeOf curve Is Polyline AndAlso CType(curve, Polyline).GetBulgeAt(i) <> 0
                pieces.Add((curve.GetDistanceAtParameter(i), curve.GetDistanceAtParameter(i + 1), curved))
            Next
        Else
            pieces.Add((0, curve.GetDistanceAtParameter(curve.EndParam), True))
        End If
        For Each piece In pieces
            Dim len = piece.D1 - piece.D0
            If piece.Curved Then
                Dim cnt = CInt(Math.Floor(len / SegSize + 3))
                For k = 0 To cnt - 2
                    pnts.Add(curve.GetPointAtDist(piece.D0 + len * k / (cnt - 1)))
                Next
            Else
                pnts.Add(curve.GetPointAtDist(piece.D0))
                If SegLines Then
                    Dim d = SegSize
                    While d < len
                        pnts.Add(curve.GetPointAtDist(piece.D0 + d))
                        d += SegSize
                    End While
                End If
            End If
        Next
        If WithEnd Then pnts.Add(curve.EndPoint)
        Return pnts
    End Function

    Public Shared Function CurveToPoints_SegArcsOnly(ByVal curve As Curve, ByVal SegSize As Double) As Point3dCollection
        Return CurveToPoints(curve, SegSize, False, True)
    End Function

End Class
