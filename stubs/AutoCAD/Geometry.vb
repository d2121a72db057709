' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry): points, vectors, matrices and 2d curves,
' computed for real. AutoCAD itself cannot run here.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function GetDistanceTo(p As Point2d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2)
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(X, Y, Z, 1)
        End Function
        Public Function DistanceTo(p As Point3d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2 + (p.Z - Z) ^ 2)
        End Function
    End Structure

    Public Structure Vector2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Dim p = m.Apply(X, Y, Z, 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function
        Public Shared Operator *(v As Vector3d, f As Double) As Vector3d
            Return New Vector3d(v.X * f, v.Y * f, v.Z * f)
        End Operator
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    ''' <summary>A 4 x 4 affine matrix.</summary>
    Public Class Matrix3d
        Friend ReadOnly M(3, 3) As Double

        ''' <summary>
        ''' New gives the identity matrix in this stub, and Matrix3d is a class here, so an
        ''' unassigned variable is Nothing. In AutoCAD, Matrix3d is a structure: its parameterless
        ''' New gives all zeros, and the identity comes from Matrix3d.Identity.
        ''' </summary>
        Public Sub New()
            For i = 0 To 3 : M(i, i) = 1 : Next
        End Sub

        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Point3d
            Return New Point3d(M(0, 0) * x + M(0, 1) * y + M(0, 2) * z + M(0, 3) * w,
                               M(1, 0) * x + M(1, 1) * y + M(1, 2) * z + M(1, 3) * w,
                               M(2, 0) * x + M(2, 1) * y + M(2, 2) * z + M(2, 3) * w)
        End Function

        ''' <summary>Rotation about an axis through center (Rodrigues).</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim r As New Matrix3d, l = axis.Length
            Dim ux = axis.X / l, uy = axis.Y / l, uz = axis.Z / l, c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            r.M(0, 0) = c + ux * ux * t : r.M(0, 1) = ux * uy * t - uz * s : r.M(0, 2) = ux * uz * t + uy * s
            r.M(1, 0) = uy * ux * t + uz * s : r.M(1, 1) = c + uy * uy * t : r.M(1, 2) = uy * uz * t - ux * s
            r.M(2, 0) = uz * ux * t - uy * s : r.M(2, 1) = uz * uy * t + ux * s : r.M(2, 2) = c + uz * uz * t
            Return Displacement(New Vector3d(center.X, center.Y, center.Z)) * r * Displacement(New Vector3d(-center.X, -center.Y, -center.Z))
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Dim r As New Matrix3d
            r.M(0, 3) = v.X : r.M(1, 3) = v.Y : r.M(2, 3) = v.Z
            Return r
        End Function

        Friend Shared Function Scaling3(sx As Double, sy As Double, sz As Double) As Matrix3d
            Dim r As New Matrix3d
            r.M(0, 0) = sx : r.M(1, 1) = sy : r.M(2, 2) = sz
            Return r
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r As New Matrix3d
            For i = 0 To 3
                For j = 0 To 3
                    Dim s = 0.0
                    For k = 0 To 3 : s += a.M(i, k) * b.M(k, j) : Next
                    r.M(i, j) = s
                Next
            Next
            Return r
        End Operator

        ''' <summary>Linear scale in the XY plane (square root of the 2 x 2 determinant).</summary>
        Friend ReadOnly Property PlaneScale As Double
            Get
                Return Math.Sqrt(Math.Abs(M(0, 0) * M(1, 1) - M(0, 1) * M(1, 0)))
            End Get
        End Property

        Friend ReadOnly Property PlaneRotation As Double
            Get
                Return Math.Atan2(M(1, 0), M(0, 0))
            End Get
        End Property

        Friend ReadOnly Property Mirrors As Boolean
            Get
                Return M(0, 0) * M(1, 1) - M(0, 1) * M(1, 0) < 0
            End Get
        End Property

        Friend Function Apply2d(p As Point2d) As Point2d
            Dim q = Apply(p.X, p.Y, 0, 1)
            Return New Point2d(q.X, q.Y)
        End Function
    End Class

    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d
        Public ReadOnly MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
        Friend Shared Function Of_(pts As IEnumerable(Of Point3d)) As Extents3d
            If Not pts.Any Then Throw New InvalidOperationException("eInvalidExtents")
            Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                 New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
        End Function
    End Structure

    Public Class Point3dCollection
        Inherits Collection(Of Point3d)
    End Class

    Public Class Point2dCollection
        Inherits Collection(Of Point2d)
    End Class

    Public Class DoubleCollection
        Inherits Collection(Of Double)
    End Class

    Public Class KnotCollection
        Inherits Collection(Of Double)
    End Class

    Public Class Curve2dCollection
        Inherits Collection(Of Curve2d)
    End Class

    Public Class BulgeVertexCollection
        Inherits Collection(Of BulgeVertex)
    End Class

    Public Class BulgeVertex
        Public ReadOnly Property Vertex As Point2d
        Public ReadOnly Property Bulge As Double
        Public Sub New(vertex As Point2d, bulge As Double)
            Me.Vertex = vertex : Me.Bulge = bulge
        End Sub
    End Class

    ''' <summary>A parametric 2d curve; lengths and parameters are found on a fine sampling.</summary>
    Public MustInherit Class Curve2d
        Friend MustOverride ReadOnly Property StartParam As Double
        Friend MustOverride ReadOnly Property EndParam As Double
        Friend MustOverride Function PointAt(t As Double) As Point2d
        Friend MustOverride Function Transformed(m As Matrix3d) As Curve2d

        Private Const Fine As Integer = 720

        Public ReadOnly Property StartPoint As Point2d
            Get
                Return PointAt(StartParam)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point2d
            Get
                Return PointAt(EndParam)
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return StartPoint.GetDistanceTo(EndPoint) < 0.000000001
            End Get
        End Property

        ''' <summary>
        ''' This stub returns the nearest of 721 evenly spaced sample parameters, not the exact
        ''' parameter of p that AutoCAD finds, so the result can be off by up to half a step. For a
        ''' full circle from 0 to 2π, the step is 2π / 720, which is 0.5 degrees, so a point at 0.3
        ''' degrees comes back as 0.5 degrees.
        ''' </summary>
        Public Function GetParameterOf(p As Point2d) As Double
            Dim best = StartParam, bestD = Double.MaxValue
            For i = 0 To Fine
                Dim t = StartParam + (EndParam - StartParam) * i / Fine
                Dim d = PointAt(t).GetDistanceTo(p)
                If d < bestD Then bestD = d : best = t
            Next
            Return best
        End Function

        ''' <summary>
        ''' The length here is the sum of 720 chords between sampled points, so on any curved span
        ''' it is slightly short of the true arc length that AutoCAD computes. For a unit circle
        ''' from 0 to 2π, it gives 1440 · sin(π / 720) ≈ 6.28317 rather than 6.28319.
        ''' </summary>
        Public Function GetLength(fromParam As Double, toParam As Double) As Double
            Dim len = 0.0, last = PointAt(fromParam)
            For i = 1 To Fine
                Dim p = PointAt(fromParam + (toParam - fromParam) * i / Fine)
                len += last.GetDistanceTo(p) : last = p
            Next
            Return len
        End Function

        Public Function GetSamplePoints(numSample As Integer) As Point2d()
            Dim pts(numSample - 1) As Point2d
            For i = 0 To numSample - 1
                pts(i) = PointAt(StartParam + (EndParam - StartParam) * i / Math.Max(1, numSample - 1))
            Next
            Return pts
        End Function
    End Class

    Public Class LineSegment2d
        Inherits Curve2d
        Private ReadOnly p0, p1 As Point2d
        Public Sub New(startPoint As Point2d, endPoint As Point2d)
            p0 = startPoint : p1 = endPoint
        End Sub
        Friend Overrides ReadOnly Property StartParam As Double = 0
        Friend Overrides ReadOnly Property EndParam As Double = 1
        Friend Overrides Function PointAt(t As Double) As Point2d
            Return New Point2d(p0.X + (p1.X - p0.X) * t, p0.Y + (p1.Y - p0.Y) * t)
        End Function
        Friend Overrides Function Transformed(m As Matrix3d) As Curve2d
            Return New LineSegment2d(m.Apply2d(p0), m.Apply2d(p1))
        End Function
    End Class

    ''' <summary>Circular and elliptical arcs: a centre and the angles as parameters.</summary>
    Public MustInherit Class AngularCurve2d
        Inherits Curve2d
        Public ReadOnly Property Center As Point2d
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double
        Friend Sub New(center As Point2d, startAngle As Double, endAngle As Double)
            Me.Center = center : Me.StartAngle = startAngle : Me.EndAngle = endAngle
        End Sub
        Friend Overrides ReadOnly Property StartParam As Double
            Get
                Return StartAngle
            End Get
        End Property
        Friend Overrides ReadOnly Property EndParam As Double
            Get
                Return EndAngle
            End Get
        End Property
    End Class

    ''' <summary>A circular arc; a clockwise arc runs its angles clockwise from the X axis.</summary>
    Public Class CircularArc2d
        Inherits AngularCurve2d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property IsClockWise As Boolean
        Public Sub New(center As Point2d, radius As Double, startAngle As Double, endAngle As Double, isClockWise As Boolean)
            MyBase.New(center, startAngle, endAngle)
            Me.Radius = radius : Me.IsClockWise = isClockWise
        End Sub
        Friend Overrides Function PointAt(t As Double) As Point2d
            If IsClockWise Then t = -t
            Return New Point2d(Center.X + Radius * Math.Cos(t), Center.Y + Radius * Math.Sin(t))
        End Function
        Friend Overrides Function Transformed(m As Matrix3d) As Curve2d
            Dim rot = If(IsClockWise, -m.PlaneRotation, m.PlaneRotation)
            Return New CircularArc2d(m.Apply2d(Center), Radius * m.PlaneScale, StartAngle + rot, EndAngle + rot, IsClockWise)
        End Function
    End Class

    Public Class EllipticalArc2d
        Inherits AngularCurve2d
        Public ReadOnly Property MajorAxis As Vector2d
        Public ReadOnly Property MajorRadius As Double
        Public ReadOnly Property MinorRadius As Double
        ''' <param name="majorAxis">direction of the major axis (unit vector)</param>
        Public Sub New(center As Point2d, majorAxis As Vector2d, majorRadius As Double, minorRadius As Double, startAngle As Double, endAngle As Double)
            MyBase.New(center, startAngle, endAngle)
            Me.MajorAxis = majorAxis : Me.MajorRadius = majorRadius : Me.MinorRadius = minorRadius
        End Sub
        Friend Overrides Function PointAt(t As Double) As Point2d
            Dim c = Math.Cos(t) * MajorRadius, s = Math.Sin(t) * MinorRadius
            Return New Point2d(Center.X + c * MajorAxis.X - s * MajorAxis.Y, Center.Y + c * MajorAxis.Y + s * MajorAxis.X)
        End Function
        Friend Overrides Function Transformed(m As Matrix3d) As Curve2d
            Dim r = m.PlaneRotation, ax = New Vector2d(MajorAxis.X * Math.Cos(r) - MajorAxis.Y * Math.Sin(r), MajorAxis.X * Math.Sin(r) + MajorAxis.Y * Math.Cos(r))
            Return New EllipticalArc2d(m.Apply2d(Center), ax, MajorRadius * m.PlaneScale, MinorRadius * m.PlaneScale, StartAngle, EndAngle)
        End Function
    End Class

    Public Class NurbCurve2d
        Inherits Curve2d
        Public ReadOnly Property Degree As Integer
        Public ReadOnly Property Knots As New KnotCollection
        Private ReadOnly ctrl As New List(Of Point2d)
        Private ReadOnly weights As New List(Of Double)
        Public Sub New(degree As Integer, knots As KnotCollection, controlPoints As Point2dCollection, weights As DoubleCollection)
            Me.Degree = degree
            For Each k In knots : Me.Knots.Add(k) : Next
            ctrl.AddRange(controlPoints)
            If weights IsNot Nothing Then Me.weights.AddRange(weights)
        End Sub
        Public ReadOnly Property NumControlPoints As Integer
            Get
                Return ctrl.Count
            End Get
        End Property
        Public ReadOnly Property NumWeights As Integer
            Get
                Return weights.Count
            End Get
        End Property
        Public ReadOnly Property IsRational As Boolean
            Get
                Return weights.Count > 0
            End Get
        End Property
        Public Function GetControlPointAt(i As Integer) As Point2d
            Return ctrl(i)
        End Function
        Public Function GetWeightAt(i As Integer) As Double
            Return weights(i)
        End Function
        Friend Overrides ReadOnly Property StartParam As Double
            Get
                Return Knots(Degree)
            End Get
        End Property
        Friend Overrides ReadOnly Property EndParam As Double
            Get
                Return Knots(Knots.Count - Degree - 1)
            End Get
        End Property
        Friend Overrides Function PointAt(t As Double) As Point2d
            Dim p = Nurbs.Eval(Degree, Knots.ToList, ctrl.Select(Function(c) New Point3d(c.X, c.Y, 0)).ToList, weights, t)
            Return New Point2d(p.X, p.Y)
        End Function
        Friend Overrides Function Transformed(m As Matrix3d) As Curve2d
            Dim pts As New Point2dCollection, w As New DoubleCollection
            For Each c In ctrl : pts.Add(m.Apply2d(c)) : Next
            For Each x In weights : w.Add(x) : Next
            Return New NurbCurve2d(Degree, Knots, pts, w)
        End Function
    End Class

    ''' <summary>De Boor's algorithm on homogeneous points (weights empty: all 1).</summary>
    Friend Module Nurbs
        Function Eval(p As Integer, u As List(Of Double), ctrl As List(Of Point3d), w As List(Of Double), t As Double) As Point3d
            Dim n = ctrl.Count - 1
            Dim k = p
            While k < n AndAlso t >= u(k + 1) : k += 1 : End While
            Dim d(p)() As Double, wt As Double
            For j = 0 To p
                wt = If(w.Count > 0, w(j + k - p), 1.0)
                Dim c = ctrl(j + k - p)
                d(j) = {c.X * wt, c.Y * wt, c.Z * wt, wt}
            Next
            For r = 1 To p
                For j = p To r Step -1
                    Dim den = u(j + 1 + k - r) - u(j + k - p)
                    Dim a = If(den = 0, 0.0, (t - u(j + k - p)) / den)
                    For c = 0 To 3 : d(j)(c) = (1 - a) * d(j - 1)(c) + a * d(j)(c) : Next
                Next
            Next
            Return New Point3d(d(p)(0) / d(p)(3), d(p)(1) / d(p)(3), d(p)(2) / d(p)(3))
        End Function
    End Module
End Namespace
