' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices): hatches and their loops.
' AutoCAD itself cannot run here.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum HatchStyle
        Normal = 0
        Outer = 1
        Ignore = 2
    End Enum

    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Outermost = 16
    End Enum

    Public Enum HatchObjectType
        HatchObject = 0
    End Enum

    Public Enum HatchPatternType
        PreDefined = 1
    End Enum

    ''' <summary>A boundary: polyline vertices with bulges, or edges.</summary>
    Public Class HatchLoop
        Public Property LoopType As HatchLoopTypes
        Public ReadOnly Property Polyline As New BulgeVertexCollection
        Public ReadOnly Property Curves As New Curve2dCollection

        Public Sub New(loopType As HatchLoopTypes)
            Me.LoopType = loopType
        End Sub

        Public ReadOnly Property IsPolyline As Boolean
            Get
                Return (LoopType And HatchLoopTypes.Polyline) = HatchLoopTypes.Polyline
            End Get
        End Property

        Friend Function Points() As List(Of Point3d)
            If IsPolyline Then
                Dim p As New DatabaseServices.Polyline With {.Closed = True}
                For Each v In Polyline : p.AddVertexAt(p.NumberOfVertices, v.Vertex, v.Bulge, 0, 0) : Next
                Return p.Samples.Select(Function(s) s.P).ToList
            End If
            Return Curves.SelectMany(Function(c) c.GetSamplePoints(180)).Select(Function(q) New Point3d(q.X, q.Y, 0)).ToList
        End Function

        Friend Function Area() As Double
            Dim pts = Points(), a = 0.0
            For i = 0 To pts.Count - 1
                a += pts(i).X * pts((i + 1) Mod pts.Count).Y - pts((i + 1) Mod pts.Count).X * pts(i).Y
            Next
            Return Math.Abs(a / 2)
        End Function

        Friend Function Transformed(m As Matrix3d) As HatchLoop
            Dim l As New HatchLoop(LoopType)
            For Each v In Polyline : l.Polyline.Add(New BulgeVertex(m.Apply2d(v.Vertex), If(m.Mirrors, -v.Bulge, v.Bulge))) : Next
            For Each c In Curves : l.Curves.Add(c.Transformed(m)) : Next
            Return l
        End Function
    End Class

    Public Class Hatch
        Inherits Entity
        Friend Loops As New List(Of HatchLoop)
        Public Property HatchStyle As HatchStyle
        Public Property Associative As Boolean
        Public Property HatchObjectType As HatchObjectType
        Public Property PatternScale As Double = 1
        Public Property PatternAngle As Double
        Public ReadOnly Property PatternName As String = ""
        Friend Overrides ReadOnly Property DxfName As String = "HATCH"

        ''' <summary>
        ''' Only the pattern name is stored and patternType is ignored, whereas AutoCAD's
        ''' SetHatchPattern also sets PatternType and the pattern's line definitions.
        ''' </summary>
        Public Sub SetHatchPattern(patternType As HatchPatternType, patternName As String)
            _PatternName = patternName
        End Sub

        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return Loops.Count
            End Get
        End Property

        Public Function GetLoopAt(loopIndex As Integer) As HatchLoop
            Return Loops(loopIndex)
        End Function

        Public Sub AppendLoop(hatchLoop As HatchLoop)
            Loops.Add(hatchLoop)
        End Sub

        ''' <summary>A single polyline gives a polyline loop; lines, arcs, circles and ellipses give edges.</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            Dim curves = dbObjIds.Select(Function(id) id.Obj).ToList
            If curves.Count = 1 AndAlso TypeOf curves(0) Is Polyline Then
                Dim p = DirectCast(curves(0), Polyline), l As New HatchLoop(loopType Or HatchLoopTypes.Polyline)
                For i = 0 To p.NumberOfVertices - 1 : l.Polyline.Add(New BulgeVertex(p.GetPoint2dAt(i), p.GetBulgeAt(i))) : Next
                Loops.Add(l)
                Return
            End If
            Dim edges As New HatchLoop(loopType)
            For Each c In curves
                Select Case True
                    Case TypeOf c Is Line
                        Dim ln = DirectCast(c, Line)
                        edges.Curves.Add(New LineSegment2d(New Point2d(ln.StartPoint.X, ln.StartPoint.Y), New Point2d(ln.EndPoint.X, ln.EndPoint.Y)))
                    Case TypeOf c Is Circle, TypeOf c Is Arc
                        Dim cv = DirectCast(c, Curve), ctr = If(TypeOf c Is Circle, DirectCast(c, Circle).Center, DirectCast(c, Arc).Center)
                        Dim r = If(TypeOf c Is Circle, DirectCast(c, Circle).Radius, DirectCast(c, Arc).Radius)
                        edges.Curves.Add(New CircularArc2d(New Point2d(ctr.X, ctr.Y), r, cv.StartParam, cv.EndParam, False))
                    Case TypeOf c Is Ellipse
                        Dim el = DirectCast(c, Ellipse), major = el.MajorAxis.Length
                        edges.Curves.Add(New EllipticalArc2d(New Point2d(el.Center.X, el.Center.Y), New Vector2d(el.MajorAxis.X / major, el.MajorAxis.Y / major), major, major * el.RadiusRatio, el.StartParam, el.EndParam))
                    ' Any other boundary entity, a spline among them, throws NotSupportedException
                    ' here, whereas AutoCAD accepts spline boundaries and reports bad input as its
                    ' own eInvalidInput runtime exception.
                    Case Else
                        Throw New NotSupportedException("eInvalidInput: boundary of type " & c.GetType.Name)
                End Select
            Next
            Loops.Add(edges)
        End Sub

        ''' <summary>Outer loops (External or Outermost) less the others.</summary>
        Public ReadOnly Property Area As Double
            Get
                ' Each loop's area is a shoelace sum over sampled points, so arcs and ellipses
                ' give approximate areas here, unlike AutoCAD, which measures the true boundary.
                Return Math.Abs(Loops.Sum(Function(l) If((l.LoopType And (HatchLoopTypes.External Or HatchLoopTypes.Outermost)) <> 0, l.Area, -l.Area)))
            End Get
        End Property

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return Loops.SelectMany(Function(l) l.Points)
        End Function

        Public Overrides Sub TransformBy(m As Matrix3d)
            ' Only the loops are transformed here, so PatternScale and PatternAngle keep their
            ' values, while AutoCAD's TransformBy also scales and rotates the pattern.
            Loops = Loops.Select(Function(l) l.Transformed(m)).ToList
        End Sub
    End Class
End Namespace
