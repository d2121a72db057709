''' <summary>
''' One element to export: the entity with its points, the point lists of its holes and what its row carries.
''' </summary>
Public Class TORTERIOAcadElementExp
    Public AcadObject As Entity
    Public pnts As Point3dCollection
    Public ChildPnts As List(Of Point3dCollection)
    Public ID As String
    Public layer As String
    Public Atts2Save As NameValueCollection
    Public ParentBlock As TORTERIOAcadElementExp
    Public TYPE As String = ""
    Public acadType As String
    Public rotation As Double

    ''' <summary>The entity alone, on its own layer.</summary>
    Public Sub New(ByVal ent As Entity)
        AcadObject = ent
        acadType = ent.GetType.ToString
        layer = ent.Layer
    End Sub

    Public Sub New(ByVal ent As Entity, ByVal pnts As Point3dCollection, ByVal ChildPnts As List(Of Point3dCollection), ByVal ID As String, ByVal layer As String, ByVal Atts2Save As NameValueCollection, ByVal ParentBlock As TORTERIOAcadElementExp)
        Me.New(ent)
        Me.pnts = pnts
        Me.ChildPnts = ChildPnts
        Me.ID = ID
        Me.layer = layer
        Me.Atts2Save = Atts2Save
        Me.ParentBlock = ParentBlock
    End Sub

    ''' <summary>The area of pnts.</summary>
    Public ReadOnly Property Area As Double
        Get
            Return mmath.CalcArea(pnts)
        End Get
    End Property

    ''' <summary>
    ''' A polyline's vertices when VerticesOnly, else any curve segmented with 1 % of its extents' diagonal;
    ''' CloseRing repeats the first point of a closed curve. A text's or point's position, a solid's outline;
    ''' else no points.
    ''' </summary>
    Public Shared Function GetPntsFromEnt(ByVal ta As Transaction, ByVal ent As Entity, ByVal CloseRing As Boolean, ByVal VerticesOnly As Boolean) As Point3dCollection
        Dim pnts As New Point3dCollection
        If VerticesOnly AndAlso TypeOf ent Is Polyline Then
            Dim poly As Polyline = ent
            For i = 0 To poly.NumberOfVertices - 1
                pnts.Add(poly.GetPoint3dAt(i))
            Next
        ElseIf VerticesOnly AndAlso TypeOf ent Is Polyline2d Then
            CType(ent, Polyline2d).GetStretchPoints(pnts)
        ElseIf TypeOf ent Is Curve Then
            With ent.GeometricExtents
                pnts = TORTERIOAcTools.CurveToPoints_SegArcsOnly(ent, mmath.GetDist2d(.MinPoint, .MaxPoint) * 0.01)
            End With
        ElseIf TypeOf ent Is DBText Then
            pnts.Add(CType(ent, DBText).Position)
        ElseIf TypeOf ent Is DBPoint Then
            pnts.Add(CType(ent, DBPoint).Position)
        ElseIf TypeOf ent Is Solid Then
            For Each i As Short In {0, 1, 3, 2, 0}
                pnts.Add(CType(ent, Solid).GetPointAt(i))
            Next
        End If
        If CloseRing AndAlso TypeOf ent Is Curve AndAlso CType(ent, Curve).Closed AndAlso pnts.Count > 0 AndAlso mmath.GetDist2d(pnts(0), pnts(pnts.Count - 1)) > 0 Then
            pnts.Add(pnts(0))
        End If
        Return pnts
    End Function

End Class
