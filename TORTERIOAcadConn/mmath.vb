''' <summary>
''' Plane geometry on point lists: distances, point in ring, area.
''' </summary>
Public Class mmath

    Public Shared Function GetDist2d(ByVal p1 As Point2d, ByVal p2 As Point2d) As Double
        Return Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
    End Function

    Public Shared Function GetDist2d(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
        Return Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
    End Function

    ''' <summary>1 when pt lies inside the ring pnts (closed implicitly) or on its edge, else 0.</summary>
    Public Shared Function PointInArea(ByVal pt As Point3d, ByVal pnts As Point3dCollection) As Integer
        If PointOnArea(pt, pnts) = 1 Then Return 1
        Dim inside = False
        For i = 0 To pnts.Count - 1
            Dim a = pnts(i), b = pnts((i + 1) Mod pnts.Count)
            If (a.Y > pt.Y) <> (b.Y > pt.Y) AndAlso pt.X < a.X + (pt.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
        Next
        Return If(inside, 1, 0)
    End Function

    ''' <summary>1 when pt lies within 0.001 of an edge of the ring pnts, else 0.</summary>
    Public Shared Function PointOnArea(ByVal pt As Point3d, ByVal pnts As Point3dCollection) As Integer
        For i = 0 To pnts.Count - 1
            Dim a = pnts(i), b = pnts((i + 1) Mod pnts.Count)
            Dim dx = b.X - a.X, dy = b.Y - a.Y, l2 = dx * dx + dy * dy
            Dim f = If(l2 = 0, 0, Math.Max(0, Math.Min(1, ((pt.X - a.X) * dx + (pt.Y - a.Y) * dy) / l2)))
            If GetDist2d(pt, New Point3d(a.X + f * dx, a.Y + f * dy, 0)) <= 0.001 Then Return 1
        Next
        Return 0
    End Function

    ''' <summary>The area of the ring pnts (shoelace), always positive.</summary>
    Public Shared Function CalcArea(ByVal pnts As Point3dCollection) As Double
        Dim a = 0.0
        For i = 0 To pnts.Count - 1
            a += pnts(i).X * pnts((i + 1) Mod pnts.Count).Y - pnts((i + 1) Mod pnts.Count).X * pnts(i).Y
        Next
        Return Math.Abs(a / 2)
    End Function

End Class
