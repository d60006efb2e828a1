' A stand-in for AutoCAD's .NET API (not AutoCAD): entities and the curves among them.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace DatabaseServices

    Public MustInherit Class Entity
        Inherits DBObject
        Private layerName As String = "0"
        Private entityColor As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)

        ''' <summary>Type name as selection filters see it (DxfCode.Start).</summary>
        Friend MustOverride ReadOnly Property DxfName As String

        ''' <summary>Moves, scales and turns the entity in place.</summary>
        Friend MustOverride Sub TransformBy(m As Matrix3d)

        Public Property Layer As String
            Get
                Return layerName
            End Get
            Set(value As String)
                ' The stub accepts any name without a check, even one the layer table lacks.
                ' AutoCAD's Layer setter throws when the named layer does not exist.
                layerName = value
            End Set
        End Property

        ''' <summary>The layer's record in this entity's database; null while not in one.</summary>
        Public Property LayerId As ObjectId
            Get
                If Database Is Nothing OrElse Not Database.LayerTable.Has(layerName) Then Return ObjectId.Null
                Return Database.LayerTable(layerName)
            End Get
            Set(value As ObjectId)
                Dim record = TryCast(value.GetObjectInternal(), LayerTableRecord)
                If record Is Nothing Then Throw New ArgumentException("Not a layer id.", NameOf(value))
                layerName = record.Name
            End Set
        End Property

        Public Property Color As Color
            Get
                Return entityColor
            End Get
            Set(value As Color)
                entityColor = value
            End Set
        End Property

        ''' <summary>0 is by block, 256 by layer.</summary>
        Public Property ColorIndex As Integer
            Get
                Return entityColor.ColorIndex
            End Get
            Set(value As Integer)
                Dim method = If(value = 256, ColorMethod.ByLayer, If(value = 0, ColorMethod.ByBlock, ColorMethod.ByAci))
                entityColor = Color.FromColorIndex(method, CShort(value))
            End Set
        End Property
    End Class

    Public MustInherit Class Curve
        Inherits Entity

        Public MustOverride ReadOnly Property StartParam As Double
        Public MustOverride ReadOnly Property EndParam As Double
        Public MustOverride Function GetPointAtParameter(value As Double) As Point3d

        Public ReadOnly Property StartPoint As Point3d
            Get
                Return GetPointAtParameter(StartParam)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Return GetPointAtParameter(EndParam)
            End Get
        End Property

        Public ReadOnly Property Closed As Boolean
            Get
                Return IsClosedCurve()
            End Get
        End Property

        Friend Overridable Function IsClosedCurve() As Boolean
            Return StartPoint.GetDistanceTo(EndPoint) <= 0.000000001
        End Function
    End Class

    ''' <summary>Parameter = distance from the start point.</summary>
    Public Class Line
        Inherits Curve
        Private p1, p2 As Point3d

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            p1 = pointer1
            p2 = pointer2
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "LINE"

        Public Overrides ReadOnly Property StartParam As Double = 0

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return p1.GetDistanceTo(p2)
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            Dim f = If(EndParam = 0, 0, value / EndParam)
            Return New Point3d(p1.X * (1 - f) + p2.X * f, p1.Y * (1 - f) + p2.Y * f, p1.Z * (1 - f) + p2.Z * f)
        End Function

        Friend Overrides Sub TransformBy(m As Matrix3d)
            p1 = m.OfPoint(p1)
            p2 = m.OfPoint(p2)
        End Sub
    End Class

    ''' <summary>
    ''' Parameter = angle in the plane of the normal, counter-clockwise about it from the X axis of
    ''' its object coordinate system. With normal (0,0,-1) the arc runs clockwise seen from above.
    ''' </summary>
    Public Class Arc
        Inherits Curve
        Private center As Point3d
        Private normal As Vector3d
        Private radius, startAngle, endAngle As Double

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.center = center
            Me.normal = normal.GetNormal()
            Me.radius = radius
            Me.startAngle = startAngle
            Me.endAngle = SweepEnd(startAngle, endAngle)
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "ARC"

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return startAngle
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return endAngle
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            Return PointOnCircle(center, normal, radius, value)
        End Function

        Friend Overrides Sub TransformBy(m As Matrix3d)
            Dim s = m.PlaneScale(normal)
            Dim p1 = m.OfPoint(StartPoint), p2 = m.OfPoint(EndPoint)
            center = m.OfPoint(center)
            normal = m.OfNormal(normal)
            radius *= s
            startAngle = AngleOnCircle(center, normal, p1)
            endAngle = SweepEnd(startAngle, AngleOnCircle(center, normal, p2))
        End Sub

        Friend Shared Function PointOnCircle(center As Point3d, normal As Vector3d, radius As Double, angle As Double) As Point3d
            Dim ax = normal.OcsXAxis()
            Return center + (ax * Math.Cos(angle) + normal.CrossProduct(ax) * Math.Sin(angle)) * radius
        End Function

        Private Shared Function AngleOnCircle(center As Point3d, normal As Vector3d, point As Point3d) As Double
            Dim ax = normal.OcsXAxis(), v = point - center
            Return Math.Atan2(v.DotProduct(normal.CrossProduct(ax)), v.DotProduct(ax))
        End Function
    End Class

    Public Class Circle
        Inherits Curve
        Private center As Point3d
        Private normal As Vector3d
        Private radius As Double

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Me.center = center
            Me.normal = normal.GetNormal()
            Me.radius = radius
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "CIRCLE"

        Public Overrides ReadOnly Property StartParam As Double = 0

        Public Overrides ReadOnly Property EndParam As Double = 2 * Math.PI

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            Return Arc.PointOnCircle(center, normal, radius, value)
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return True
        End Function

        Friend Overrides Sub TransformBy(m As Matrix3d)
            radius *= m.PlaneScale(normal)
            center = m.OfPoint(center)
            normal = m.OfNormal(normal)
        End Sub
    End Class

    ''' <summary>
    ''' StartAngle and EndAngle are angles from the major axis; the parameter p places a point at
    ''' Center + cos(p)·major axis + sin(p)·minor axis.
    ''' </summary>
    Public Class Ellipse
        Inherits Curve
        Private center As Point3d
        Private normal, majorAxis As Vector3d
        Private ratio As Double

        Public Sub New(center As Point3d, unitNormal As Vector3d, majorAxis As Vector3d, radiusRatio As Double, startAngle As Double, endAngle As Double)
            Me.center = center
            normal = unitNormal.GetNormal()
            Me.majorAxis = majorAxis
            ratio = radiusRatio
            Me.StartAngle = startAngle
            Me.EndAngle = endAngle
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "ELLIPSE"

        Public Property StartAngle As Double
        Public Property EndAngle As Double

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return ParamAt(StartAngle)
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return SweepEnd(StartParam, ParamAt(EndAngle))
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            Return center + majorAxis * Math.Cos(value) + normal.CrossProduct(majorAxis) * (ratio * Math.Sin(value))
        End Function

        Friend Overrides Sub TransformBy(m As Matrix3d)
            m.PlaneScale(normal)
            center = m.OfPoint(center)
            majorAxis = m.OfVector(majorAxis)
            normal = m.OfNormal(normal)
        End Sub

        Private Function ParamAt(angle As Double) As Double
            Dim p = Math.Atan2(Math.Sin(angle), ratio * Math.Cos(angle))
            Return If(p < 0, p + 2 * Math.PI, p)
        End Function
    End Class

    ''' <summary>A NURBS curve from its control points, knots and (when rational) weights.</summary>
    Public Class Spline
        Inherits Curve
        Private ReadOnly degree As Integer
        Private ReadOnly knots, weights As Double()
        Private points As Point3d()
        Private ReadOnly closedFlag As Boolean

        Public Sub New(degree As Integer, rational As Boolean, closed As Boolean, periodic As Boolean, controlPoints As Point3dCollection, knots As DoubleCollection, weights As DoubleCollection, controlPointTolerance As Double, knotTolerance As Double)
            If knots.Count <> controlPoints.Count + degree + 1 Then Throw New ArgumentException("A spline needs control points + degree + 1 knots.", NameOf(knots))
            ' The stub ignores periodic, controlPointTolerance and knotTolerance and keeps only
            ' closed as a flag, while AutoCAD's constructor uses them to build the spline.
            Me.degree = degree
            points = controlPoints.ToArray()
            Me.knots = knots.ToArray()
            Me.weights = If(rational, weights.ToArray(), New Double() {})
            closedFlag = closed
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "SPLINE"

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return knots(degree)
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return knots(points.Length)
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            Dim c = EvaluateNurbs(degree, knots, points.Select(Function(p) {p.X, p.Y, p.Z}).ToArray(), weights, value)
            Return New Point3d(c(0), c(1), c(2))
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return closedFlag OrElse MyBase.IsClosedCurve()
        End Function

        Friend Overrides Sub TransformBy(m As Matrix3d)
            points = points.Select(Function(p) m.OfPoint(p)).ToArray()
        End Sub
    End Class

    ''' <summary>
    ''' Lightweight polyline in the XY plane. Vertex i sits at parameter i; a segment with a bulge
    ''' is an arc whose included angle is 4·atan(bulge), counter-clockwise when positive.
    ''' </summary>
    Public Class Polyline
        Inherits Curve
        Private vertices As New List(Of Vertex)
        Private isClosed As Boolean

        Private Structure Vertex
            Public Point As Point2d
            Public Bulge, StartWidth, EndWidth As Double
        End Structure

        Friend Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return vertices.Count
            End Get
        End Property

        Public Shadows Property Closed As Boolean
            Get
                Return isClosed
            End Get
            Set(value As Boolean)
                isClosed = value
            End Set
        End Property

        ''' <summary>Inserts before index; an index past the end appends.</summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            vertices.Insert(Math.Min(index, vertices.Count), New Vertex With {.Point = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return vertices(index).Point
        End Function

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(vertices(index).Point.X, vertices(index).Point.Y, 0)
        End Function

        Public Function GetBulgeAt(index As Integer) As Double
            Return vertices(index).Bulge
        End Function

        ''' <summary>The one width of all segments; setting it gives every segment that width.</summary>
        Public Property ConstantWidth As Double
            Get
                Dim widths = vertices.SelectMany(Function(v) {v.StartWidth, v.EndWidth}).Distinct().ToList()
                If widths.Count > 1 Then Throw New InvalidOperationException("The polyline has varying widths.")
                Return widths.FirstOrDefault()
            End Get
            Set(value As Double)
                vertices = vertices.Select(Function(v) New Vertex With {.Point = v.Point, .Bulge = v.Bulge, .StartWidth = value, .EndWidth = value}).ToList()
            End Set
        End Property

        Public Overrides ReadOnly Property StartParam As Double = 0

        Public Overrides ReadOnly Property EndParam As Double
            Get
                If vertices.Count = 0 Then Return 0
                Return If(isClosed, vertices.Count, vertices.Count - 1)
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            Dim n = vertices.Count
            If n = 1 Then Return GetPoint3dAt(0)
            ' The stub clamps an out-of-range parameter to the first or last segment, so it
            ' extrapolates along that segment instead of failing. AutoCAD's GetPointAtParameter
            ' throws for a parameter outside StartParam..EndParam.
            Dim i = Math.Max(0, Math.Min(CInt(Math.Floor(value)), CInt(EndParam) - 1))
            Dim f = value - i, bulge = vertices(i).Bulge
            Dim a = vertices(i).Point, b = vertices((i + 1) Mod n).Point
            If bulge = 0 OrElse f = 0 OrElse f = 1 Then Return New Point3d(a.X * (1 - f) + b.X * f, a.Y * (1 - f) + b.Y * f, 0)
            ' The centre lies off the chord midpoint, to the left by k chord lengths.
            Dim k = (1 - bulge * bulge) / (4 * bulge)
            Dim cx = (a.X + b.X) / 2 - (b.Y - a.Y) * k, cy = (a.Y + b.Y) / 2 + (b.X - a.X) * k
            Dim r = Math.Sqrt((a.X - cx) ^ 2 + (a.Y - cy) ^ 2)
            Dim angle = Math.Atan2(a.Y - cy, a.X - cx) + 4 * Math.Atan(bulge) * f
            Return New Point3d(cx + r * Math.Cos(angle), cy + r * Math.Sin(angle), 0)
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return isClosed
        End Function

        Friend Overrides Sub TransformBy(m As Matrix3d)
            vertices = vertices.Select(Function(v) New Vertex With {.Point = m.Of2d(v.Point), .Bulge = m.OfBulge(v.Bulge), .StartWidth = v.StartWidth, .EndWidth = v.EndWidth}).ToList()
        End Sub
    End Class

End Namespace
