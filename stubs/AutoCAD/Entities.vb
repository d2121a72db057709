' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices): the entities. Curves are measured on
' a fine sampling by their parameter. AutoCAD itself cannot run here.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
        Public Property Linetype As String = "ByLayer"
        Public Property Visible As Boolean = True
        Friend MustOverride ReadOnly Property DxfName As String
        Friend MustOverride Function ExtentPoints() As IEnumerable(Of Point3d)
        Public MustOverride Sub TransformBy(m As Matrix3d)

        Public ReadOnly Property LayerId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, Db.LayerIdOf(Layer))
            End Get
        End Property

        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of_(ExtentPoints)
            End Get
        End Property

        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            ' Every entity but a block reference throws here, unlike AutoCAD, where curves such as
            ' polylines also explode into simpler entities.
            Throw New NotSupportedException("The stand-in explodes block references only.")
        End Sub

        ''' <summary>AutoCAD lists the entity on the command line; the stand-in prints nothing.</summary>
        Public Sub List()
        End Sub

        ''' <summary>A copy that belongs to no database.</summary>
        Friend Function CloneDetached() As Entity
            Dim c = DirectCast(CopyState(), Entity)
            c.Db = Nothing : c.Owner = Nothing : c.HandleValue = 0 : c.Erased = False
            Return c
        End Function
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public MustOverride ReadOnly Property StartParam As Double
        Public MustOverride ReadOnly Property EndParam As Double
        Friend MustOverride Function PointAt(t As Double) As Point3d

        ''' <summary>Points with their parameters from start to end.</summary>
        Friend Overridable Function Samples() As List(Of (P As Point3d, T As Double))
            Dim l As New List(Of (P As Point3d, T As Double))
            ' Curve measures come from 721 evenly spaced parameter samples, or from the overrides'
            ' own samples, so lengths, distances and points at a distance are chord
            ' approximations, unlike AutoCAD, which computes them from the exact geometry; on an
            ' arc the result comes out slightly short.
            For i = 0 To 720
                Dim t = StartParam + (EndParam - StartParam) * i / 720
                l.Add((PointAt(t), t))
            Next
            Return l
        End Function

        Friend Overridable Function ClosedCore() As Boolean
            Return False
        End Function

        Public ReadOnly Property Closed As Boolean
            Get
                Return ClosedCore()
            End Get
        End Property

        Public ReadOnly Property StartPoint As Point3d
            Get
                Return PointAt(StartParam)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Return PointAt(EndParam)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return GetDistanceAtParameter(EndParam)
            End Get
        End Property

        ''' <summary>Enclosed area, as if closed.</summary>
        Public ReadOnly Property Area As Double
            Get
                ' The area is a shoelace sum over the sampled points that ignores Z. Bulged
                ' polyline segments and other curved pieces are therefore approximated by chords
                ' rather than computed exactly as in AutoCAD.
                Dim s = Samples(), a = 0.0
                For i = 0 To s.Count - 1
                    Dim p = s(i).P, q = s((i + 1) Mod s.Count).P
                    a += p.X * q.Y - q.X * p.Y
                Next
                Return Math.Abs(a / 2)
            End Get
        End Property

        Public Function GetDistanceAtParameter(param As Double) As Double
            Dim s = Samples(), d = 0.0
            For i = 1 To s.Count - 1
                If s(i).T > param Then
                    Dim f = (param - s(i - 1).T) / (s(i).T - s(i - 1).T)
                    Return d + s(i - 1).P.DistanceTo(s(i).P) * f
                End If
                d += s(i - 1).P.DistanceTo(s(i).P)
            Next
            Return d
        End Function

        Public Function GetPointAtDist(dist As Double) As Point3d
            Dim s = Samples(), d = 0.0
            For i = 1 To s.Count - 1
                Dim seg = s(i - 1).P.DistanceTo(s(i).P)
                If d + seg >= dist AndAlso seg > 0 Then
                    Dim f = (dist - d) / seg, a = s(i - 1).P, b = s(i).P
                    Return New Point3d(a.X + (b.X - a.X) * f, a.Y + (b.Y - a.Y) * f, a.Z + (b.Z - a.Z) * f)
                End If
                d += seg
            Next
            If dist <= d + 0.000001 Then Return s.Last.P
            ' This stub throws a .NET ArgumentException, whereas AutoCAD reports the failure as an
            ' Autodesk.AutoCAD.Runtime.Exception carrying an ErrorStatus, so a catch for the
            ' AutoCAD exception type will not see it.
            Throw New ArgumentException("eInvalidInput: distance beyond the curve")
        End Function

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return Samples().Select(Function(x) x.P)
        End Function
    End Class

    Public Class Line
        Inherits Curve
        Public Shadows Property StartPoint As Point3d
        Public Shadows Property EndPoint As Point3d
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1 : EndPoint = pointer2
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "LINE"
        Public Overrides ReadOnly Property StartParam As Double = 0
        Public Overrides ReadOnly Property EndParam As Double = 1
        Friend Overrides Function PointAt(t As Double) As Point3d
            Return New Point3d(StartPoint.X + (EndPoint.X - StartPoint.X) * t, StartPoint.Y + (EndPoint.Y - StartPoint.Y) * t, StartPoint.Z + (EndPoint.Z - StartPoint.Z) * t)
        End Function
        Friend Overrides Function Samples() As List(Of (P As Point3d, T As Double))
            Return New List(Of (P As Point3d, T As Double)) From {(StartPoint, 0.0), (EndPoint, 1.0)}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            StartPoint = StartPoint.TransformBy(m) : EndPoint = EndPoint.TransformBy(m)
        End Sub
    End Class

    ''' <summary>Lightweight polyline: vertices with bulges and widths; parameter i at vertex i.</summary>
    Public Class Polyline
        Inherits Curve
        Friend Structure Vertex
            Friend P As Point2d, Bulge, StartWidth, EndWidth As Double
        End Structure
        Friend Verts As New List(Of Vertex)
        Private isClosed As Boolean

        Friend Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"

        Public Shadows Property Closed As Boolean
            Get
                Return isClosed
            End Get
            Set(value As Boolean)
                isClosed = value
            End Set
        End Property

        Friend Overrides Function ClosedCore() As Boolean
            Return isClosed
        End Function

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Verts.Count
            End Get
        End Property

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Verts.Insert(index, New Vertex With {.P = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return Verts(index).P
        End Function

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(Verts(index).P.X, Verts(index).P.Y, 0)
        End Function

        Public Function GetBulgeAt(index As Integer) As Double
            Return Verts(index).Bulge
        End Function

        Public Function GetStartWidthAt(index As Integer) As Double
            Return Verts(index).StartWidth
        End Function

        Public ReadOnly Property HasWidth As Boolean
            Get
                Return Verts.Any(Function(v) v.StartWidth <> 0 OrElse v.EndWidth <> 0)
            End Get
        End Property

        ''' <summary>Throws when the segments' widths differ.</summary>
        Public ReadOnly Property ConstantWidth As Double
            Get
                Dim w = Verts(0).StartWidth
                ' This throws InvalidOperationException, unlike AutoCAD, whose failures come as
                ' Autodesk.AutoCAD.Runtime.Exception; an empty polyline fails first on the index,
                ' not here.
                If Verts.Any(Function(v) v.StartWidth <> w OrElse v.EndWidth <> w) Then Throw New InvalidOperationException("eNotApplicable")
                Return w
            End Get
        End Property

        Private ReadOnly Property Segments As Integer
            Get
                Return If(isClosed, Verts.Count, Verts.Count - 1)
            End Get
        End Property

        Public Overrides ReadOnly Property StartParam As Double = 0
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Math.Max(Segments, 0)
            End Get
        End Property

        ''' <summary>Centre, radius, start angle and sweep of a bulged segment.</summary>
        Private Function ArcOf(i As Integer) As (C As Point2d, R As Double, A0 As Double, Sweep As Double)
            Dim p0 = Verts(i).P, p1 = Verts((i + 1) Mod Verts.Count).P, b = Verts(i).Bulge
            Dim dx = p1.X - p0.X, dy = p1.Y - p0.Y, h = (1 - b * b) / (4 * b)
            Dim c = New Point2d((p0.X + p1.X) / 2 - dy * h, (p0.Y + p1.Y) / 2 + dx * h)
            Return (c, c.GetDistanceTo(p0), Math.Atan2(p0.Y - c.Y, p0.X - c.X), 4 * Math.Atan(b))
        End Function

        Private Function SegPoint(i As Integer, f As Double) As Point2d
            Dim p0 = Verts(i).P, p1 = Verts((i + 1) Mod Verts.Count).P
            If Verts(i).Bulge = 0 Then Return New Point2d(p0.X + (p1.X - p0.X) * f, p0.Y + (p1.Y - p0.Y) * f)
            Dim a = ArcOf(i), ang = a.A0 + a.Sweep * f
            Return New Point2d(a.C.X + a.R * Math.Cos(ang), a.C.Y + a.R * Math.Sin(ang))
        End Function

        ''' <summary>Left normal of the direction at fraction f of segment i.</summary>
        Private Function SegNormal(i As Integer, f As Double) As Vector2d
            If Verts(i).Bulge = 0 Then
                Dim p0 = Verts(i).P, p1 = Verts((i + 1) Mod Verts.Count).P, l = p0.GetDistanceTo(p1)
                Return New Vector2d(-(p1.Y - p0.Y) / l, (p1.X - p0.X) / l)
            End If
            Dim a = ArcOf(i), ang = a.A0 + a.Sweep * f, s = Math.Sign(a.Sweep)
            Return New Vector2d(-s * Math.Cos(ang), -s * Math.Sin(ang))
        End Function

        Friend Overrides Function PointAt(t As Double) As Point3d
            Dim i = CInt(Math.Floor(t))
            If i >= Segments Then i = Segments - 1
            If Segments <= 0 Then Return GetPoint3dAt(0)
            Dim p = SegPoint(i, t - i)
            Return New Point3d(p.X, p.Y, 0)
        End Function

        Friend Overrides Function Samples() As List(Of (P As Point3d, T As Double))
            Dim l As New List(Of (P As Point3d, T As Double))
            For i = 0 To Segments - 1
                Dim n = If(Verts(i).Bulge = 0, 1, 90)
                For k = 0 To n - 1
                    l.Add((PointAt(i + k / n), i + k / n))
                Next
            Next
            If Verts.Count > 0 Then l.Add((PointAt(EndParam), EndParam))
            Return l
        End Function

        ''' <summary>Each segment moved by offsetDist to its left (a bulge keeps its value); straight joints are mitred.
        ''' A polyline of no length has no direction to offset from.</summary>
        Public Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            ' The degenerate case surfaces as InvalidOperationException here, not as the
            ' Autodesk.AutoCAD.Runtime.Exception that AutoCAD raises.
            If Length = 0 Then Throw New InvalidOperationException("eDegenerateGeometry")
            Dim res As New Polyline With {.Closed = isClosed, .Layer = Layer}
            For j = 0 To Verts.Count - 1
                Dim segIn = If(j > 0, j - 1, If(isClosed, Segments - 1, -1)), segOut = If(j < Segments, j, -1)
                Dim p As Point2d
                If segOut >= 0 Then
                    Dim n = SegNormal(segOut, 0)
                    p = New Point2d(Verts(j).P.X + n.X * offsetDist, Verts(j).P.Y + n.Y * offsetDist)
                Else
                    Dim n = SegNormal(segIn, 1)
                    p = New Point2d(Verts(j).P.X + n.X * offsetDist, Verts(j).P.Y + n.Y * offsetDist)
                End If
                If segIn >= 0 AndAlso segOut >= 0 AndAlso Verts(segIn).Bulge = 0 AndAlso Verts(segOut).Bulge = 0 Then
                    Dim n1 = SegNormal(segIn, 1), n2 = SegNormal(segOut, 0), c = 1 + n1.X * n2.X + n1.Y * n2.Y
                    If c > 0.000001 Then p = New Point2d(Verts(j).P.X + (n1.X + n2.X) * offsetDist / c, Verts(j).P.Y + (n1.Y + n2.Y) * offsetDist / c)
                End If
                ' The offset copy gets zero widths and copies only the closed flag and the layer
                ' from the source.
                res.AddVertexAt(j, p, Verts(j).Bulge, 0, 0)
            Next
            Return New DBObjectCollection From {res}
        End Function

        Public Overrides Sub TransformBy(m As Matrix3d)
            For i = 0 To Verts.Count - 1
                Dim v = Verts(i)
                Verts(i) = New Vertex With {.P = m.Apply2d(v.P), .Bulge = If(m.Mirrors, -v.Bulge, v.Bulge), .StartWidth = v.StartWidth * m.PlaneScale, .EndWidth = v.EndWidth * m.PlaneScale}
            Next
        End Sub
    End Class

    ''' <summary>Old-style 2d polyline with straight segments and one width.</summary>
    Public Class Polyline2d
        Inherits Curve
        Friend Verts As New List(Of Point3d)
        Private isClosed As Boolean
        Public Property ConstantWidth As Double

        Public Sub New(vertices As Point3dCollection, closed As Boolean)
            Verts.AddRange(vertices) : isClosed = closed
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "POLYLINE"

        Friend Overrides Function ClosedCore() As Boolean
            Return isClosed
        End Function

        Public Sub GetStretchPoints(stretchPoints As Point3dCollection)
            For Each p In Verts : stretchPoints.Add(p) : Next
        End Sub

        Public Overrides ReadOnly Property StartParam As Double = 0
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return If(isClosed, Verts.Count, Verts.Count - 1)
            End Get
        End Property

        Friend Overrides Function PointAt(t As Double) As Point3d
            Dim i = Math.Min(CInt(Math.Floor(t)), CInt(EndParam) - 1), f = t - i
            Dim a = Verts(i), b = Verts((i + 1) Mod Verts.Count)
            Return New Point3d(a.X + (b.X - a.X) * f, a.Y + (b.Y - a.Y) * f, a.Z + (b.Z - a.Z) * f)
        End Function

        Friend Overrides Function Samples() As List(Of (P As Point3d, T As Double))
            Dim l = Verts.Select(Function(p, i) (p, CDbl(i))).ToList
            If isClosed Then l.Add((Verts(0), CDbl(Verts.Count)))
            Return l
        End Function

        Public Overrides Sub TransformBy(m As Matrix3d)
            Verts = Verts.Select(Function(p) p.TransformBy(m)).ToList
            ConstantWidth *= m.PlaneScale
        End Sub
    End Class

    Public Class Circle
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        ''' <summary>
        ''' The normal is ignored, so every circle lies parallel to the XY plane at the centre's Z,
        ''' unlike AutoCAD, which orients the circle in the plane of the given normal.
        ''' </summary>
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Me.Center = center : Me.Radius = radius
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "CIRCLE"
        Public Overrides ReadOnly Property StartParam As Double = 0
        Public Overrides ReadOnly Property EndParam As Double = 2 * Math.PI
        Friend Overrides Function ClosedCore() As Boolean
            Return True
        End Function
        Friend Overrides Function PointAt(t As Double) As Point3d
            Return New Point3d(Center.X + Radius * Math.Cos(t), Center.Y + Radius * Math.Sin(t), Center.Z)
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            Center = Center.TransformBy(m) : Radius *= m.PlaneScale
        End Sub
    End Class

    ''' <summary>Arcs and ellipses: angles run counter-clockwise about the normal; a -Z normal mirrors the X axis.</summary>
    Public MustInherit Class AngularCurve
        Inherits Curve
        Public Property Center As Point3d
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Protected ReadOnly flip As Double
        Friend Sub New(center As Point3d, normal As Vector3d, startAngle As Double, endAngle As Double)
            Me.Center = center : Me.StartAngle = startAngle : Me.EndAngle = endAngle
            ' The normal counts only for the sign of its Z, which mirrors X. The curve stays
            ' parallel to the XY plane, whereas AutoCAD builds it in the plane perpendicular to
            ' the full normal.
            flip = If(normal.Z < 0, -1, 1)
        End Sub
        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return StartAngle
            End Get
        End Property
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return If(EndAngle <= StartAngle, EndAngle + 2 * Math.PI, EndAngle)
            End Get
        End Property
    End Class

    Public Class Arc
        Inherits AngularCurve
        Public Property Radius As Double
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            MyBase.New(center, normal, startAngle, endAngle)
            Me.Radius = radius
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "ARC"
        Friend Overrides Function PointAt(t As Double) As Point3d
            Return New Point3d(Center.X + flip * Radius * Math.Cos(t), Center.Y + Radius * Math.Sin(t), Center.Z)
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            Center = Center.TransformBy(m) : Radius *= m.PlaneScale
            StartAngle += flip * m.PlaneRotation : EndAngle += flip * m.PlaneRotation
        End Sub
    End Class

    Public Class Ellipse
        Inherits AngularCurve
        Public Property MajorAxis As Vector3d
        Public Property RadiusRatio As Double
        Public Sub New(center As Point3d, unitNormal As Vector3d, majorAxis As Vector3d, radiusRatio As Double, startAngle As Double, endAngle As Double)
            MyBase.New(center, unitNormal, startAngle, endAngle)
            Me.MajorAxis = majorAxis : Me.RadiusRatio = radiusRatio
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "ELLIPSE"
        Friend Overrides Function ClosedCore() As Boolean
            Return Math.Abs(EndParam - StartParam - 2 * Math.PI) < 0.000001
        End Function
        Friend Overrides Function PointAt(t As Double) As Point3d
            Dim c = Math.Cos(t), s = Math.Sin(t) * RadiusRatio * flip
            Return New Point3d(Center.X + c * MajorAxis.X - s * MajorAxis.Y, Center.Y + c * MajorAxis.Y + s * MajorAxis.X, Center.Z)
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            Center = Center.TransformBy(m) : MajorAxis = MajorAxis.TransformBy(m)
        End Sub
    End Class

    Public Class Spline
        Inherits Curve
        Private ReadOnly degree As Integer, isClosed As Boolean
        Private ctrl As List(Of Point3d)
        Private ReadOnly knots, weights As List(Of Double)
        ''' <summary>
        ''' The periodic flag and both tolerances are ignored, and evaluation goes straight from the
        ''' given knots and control points. AutoCAD takes these arguments into account when it
        ''' builds the spline.
        ''' </summary>
        Public Sub New(degree As Integer, rational As Boolean, closed As Boolean, periodic As Boolean, controlPoints As Point3dCollection, knots As DoubleCollection, weights As DoubleCollection, controlPointTolerance As Double, knotTolerance As Double)
            Me.degree = degree : isClosed = closed
            ctrl = controlPoints.ToList : Me.knots = knots.ToList
            Me.weights = If(rational AndAlso weights IsNot Nothing, weights.ToList, New List(Of Double))
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "SPLINE"
        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return knots(degree)
            End Get
        End Property
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return knots(knots.Count - degree - 1)
            End Get
        End Property
        Friend Overrides Function ClosedCore() As Boolean
            Return isClosed OrElse StartPoint.DistanceTo(EndPoint) < 0.000000001
        End Function
        Friend Overrides Function PointAt(t As Double) As Point3d
            Return Nurbs.Eval(degree, knots, ctrl, weights, t)
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            ctrl = ctrl.Select(Function(p) p.TransformBy(m)).ToList
        End Sub
    End Class

    Public Class DBText
        Inherits Entity
        Public Property Position As Point3d
        Public Property TextString As String = ""
        Public Property Height As Double = 0.2
        Public Property Rotation As Double
        Public Property WidthFactor As Double = 1
        Friend Overrides ReadOnly Property DxfName As String = "TEXT"

        ''' <summary>The stand-in keeps left-justified text only, whose position needs no adjusting.</summary>
        Public Sub AdjustAlignment(alignmentDb As Database)
        End Sub

        ''' <summary>The text box, each character taken as 0.8 of the height wide.</summary>
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Dim w = Height * 0.8 * WidthFactor * TextString.Length, c = Math.Cos(Rotation), s = Math.Sin(Rotation)
            Return {(0.0, 0.0), (w, 0.0), (w, Height), (0.0, Height)}.Select(Function(q) New Point3d(Position.X + q.Item1 * c - q.Item2 * s, Position.Y + q.Item1 * s + q.Item2 * c, Position.Z))
        End Function

        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m) : Height *= m.PlaneScale : Rotation += m.PlaneRotation
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Friend Overrides ReadOnly Property DxfName As String = "ATTDEF"
    End Class

    Public Class AttributeReference
        Inherits DBText
        Friend Overrides ReadOnly Property DxfName As String = "ATTRIB"
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
        Friend Overrides ReadOnly Property DxfName As String = "POINT"
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
        End Sub
    End Class

    ''' <summary>A 2d solid: corners 0, 1, 3, 2 go round it.</summary>
    Public Class Solid
        Inherits Entity
        Private corners As Point3d()
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d, pointer4 As Point3d)
            corners = {pointer1, pointer2, pointer3, pointer4}
        End Sub
        Public Function GetPointAt(index As Short) As Point3d
            Return corners(index)
        End Function
        Friend Overrides ReadOnly Property DxfName As String = "SOLID"
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return corners
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            corners = corners.Select(Function(p) p.TransformBy(m)).ToArray
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public ReadOnly Property BlockTableRecord As ObjectId

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position : Me.BlockTableRecord = blockTableRecord
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "INSERT"

        Public ReadOnly Property Name As String
            Get
                Return DirectCast(BlockTableRecord.Obj, BlockTableRecord).Name
            End Get
        End Property

        ''' <summary>The COM wrapper of the reference.</summary>
        Public ReadOnly Property AcadObject As Object
            Get
                ' A new wrapper is made on each read.
                Return New Interop.Common.AcadBlockReference(Me)
            End Get
        End Property

        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.Displacement(New Vector3d(Position.X, Position.Y, Position.Z)) *
                    Matrix3d.Rotation(Rotation, New Vector3d(0, 0, 1), New Point3d(0, 0, 0)) *
                    Matrix3d.Scaling3(ScaleFactors.X, ScaleFactors.Y, ScaleFactors.Z)
            End Get
        End Property

        ''' <summary>Transformed copies of the definition's entities, in no database.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each e In DirectCast(BlockTableRecord.Obj, BlockTableRecord).Entities
                Dim c = e.CloneDetached
                c.TransformBy(BlockTransform)
                entitySet.Add(c)
            Next
        End Sub

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Dim parts As New DBObjectCollection
            Explode(parts)
            Return parts.Cast(Of Entity).SelectMany(Function(e) e.ExtentPoints)
        End Function

        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m) : Rotation += m.PlaneRotation
            Dim s = m.PlaneScale
            ' Only the transform's plane scale is applied, uniformly to all three factors.
            ScaleFactors = New Scale3d(ScaleFactors.X * s, ScaleFactors.Y * s, ScaleFactors.Z * s)
        End Sub
    End Class
End Namespace
