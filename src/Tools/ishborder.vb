' Wraps a curve as a boundary, turning it into points once so that later calls can test whether
' another curve's start point lies inside it but not on its edge.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn

Namespace Tools
Public Class ishborder

Public childs As DBObjectCollection
Public acadElement As Curve
Private pnts As Point3dCollection



Public Sub New(ByVal el As Curve)
    acadElement = el
    ' The second argument is one tenth of the 2D diagonal of the curve's extents, so a 50-unit
    ' diagonal passes 5.
    pnts = TORTERIOAcTools.CurveToPoints_SegArcsOnly(el, mmath.GetDist2d(acadElement.GeometricExtents.MaxPoint, acadElement.GeometricExtents.MinPoint) / 10)
End Sub

Public Function ElInArea(ByVal subel As Curve) As Boolean

    ' Only the start point is tested. The function returns True when PointInArea gives 1 and
    ' PointOnArea does not, and otherwise keeps its default of False.
    If mmath.PointInArea(subel.GetPointAtDist(0), pnts) = 1 Then
        If mmath.PointOnArea(subel.GetPointAtDist(0), pnts) = 1 Then
        Else
            ElInArea = True
        End If
    End If
End Function
End Class
End Namespace
