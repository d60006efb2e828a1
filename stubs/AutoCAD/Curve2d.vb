' A stand-in for AutoCAD's .NET API (not AutoCAD): 2D curves as hatch loops hold them.
Namespace Geometry

    Public MustInherit Class Curve2d
        Public MustOverride Function EvaluatePoint(param As Double) As Point2d
        Public MustOverride Function GetInterval() As Interval
        Friend MustOverride Function TransformedBy(m As Matrix3d) As Curve2d

        Public ReadOnly Property StartPoint As Point2d
            Get
                Return EvaluatePoint(GetInterval().LowerBound)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point2d
            Get
                Return EvaluatePoint(GetInterval().UpperBound)
            End Get
        End Property

        Public Overridable Function IsClosed() As Boolean
            ' The stub tests closure with a fixed 1e-9 on the summed coordinate differences, where
            ' AutoCAD's IsClosed() compares the end points with Tolerance.Global.
            Return Math.Abs(StartPoint.X - EndPoint.X) + Math.Abs(StartPoint.Y - EndPoint.Y) <= 0.000000001
        End Function
    End Class

    Public Class LineSegment2d
        Inherits Curve2d
        Private ReadOnly p1, p2 As Point2d

        Public Sub New(point1 As Point2d, point2 As Point2d)
            p1 = point1
            p2 = point2
        End Sub

        Public Overrides Function EvaluatePoint(param As Double) As Point2d
            Return New Point2d(p1.X * (1 - param) + p2.X * param, p1.Y * (1 - param) + p2.Y * param)
        End Function

        Public Overrides Function GetInterval() As Interval
            Return New Interval(0, 1)
        End Function

        Friend Overrides Function TransformedBy(m As Matrix3d) As Curve2d
            Return New LineSegment2d(m.Of2d(p1), m.Of2d(p2))
        End Function
    End Class

    ''' <summary>
    ''' Angles run from the reference vector in the arc's own direction: counter-clockwise, or
    ''' clockwise when IsClockWise.
    ''' </summary>
    Public Class CircularArc2d
        Inherits Curve2d
        Private ReadOnly referenceAngle As Double

        Public Sub New(center As Point2d, radius As Double, startAngle As Double, endAngle As Double, referenceVector As Vector2d, isClockWise As Boolean)
            Me.Center = center
            Me.Radius = radius
            Me.StartAngle = startAngle
            Me.EndAngle = SweepEnd(startAngle, endAngle)
            Me.IsClockWise = isClockWise
            referenceAngle = Math.Atan2(referenceVector.Y, referenceVector.X)
        End Sub

        Public ReadOnly Property Center As Point2d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double
        Public ReadOnly Property IsClockWise As Boolean

        Public Overrides Function EvaluatePoint(param As Double) As Point2d
            Dim a = referenceAngle + If(IsClockWise, -param, param)
            Return New Point2d(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a))
        End Function

        Public Overrides Function GetInterval() As Interval
            Return New Interval(StartAngle, EndAngle)
        End Function

        ''' <summary>The image keeps +X as reference vector; a mirror reverses the direction.</summary>
        Friend Overrides Function TransformedBy(m As Matrix3d) As Curve2d
            Dim scale = m.PlaneScale(New Vector3d(0, 0, 1))
            Dim cw = IsClockWise Xor m.Mirrors
            Dim c = m.Of2d(Center), s = m.Of2d(StartPoint)
            Dim a = Math.Atan2(s.Y - c.Y, s.X - c.X)
            If cw Then a = -a
            Return New CircularArc2d(c, Radius * scale, a, a + EndAngle - StartAngle, New Vector2d(1, 0), cw)
        End Function
    End Class

    ''' <summary>
    ''' Point(p) = Center + MajorRadius·cos(p)·MajorAxis + MinorRadius·sin(p)·minor axis, for p
    ''' from StartAngle to EndAngle.
    ''' </summary>
    Public Class EllipticalArc2d
        Inherits Curve2d
        Private ReadOnly minorAxis As Vector2d

        Public Sub New(center As Point2d, majorAxis As Vector2d, minorAxis As Vector2d, majorRadius As Double, minorRadius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center
            Me.MajorAxis = Unit(majorAxis)
            Me.minorAxis = Unit(minorAxis)
            Me.MajorRadius = majorRadius
            Me.MinorRadius = minorRadius
            Me.StartAngle = startAngle
            Me.EndAngle = SweepEnd(startAngle, endAngle)
        End Sub

        Public ReadOnly Property Center As Point2d
        Public ReadOnly Property MajorAxis As Vector2d
        Public ReadOnly Property MajorRadius As Double
        Public ReadOnly Property MinorRadius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double

        Public Overrides Function EvaluatePoint(param As Double) As Point2d
            Dim a = MajorRadius * Math.Cos(param), b = MinorRadius * Math.Sin(param)
            Return New Point2d(Center.X + a * MajorAxis.X + b * minorAxis.X, Center.Y + a * MajorAxis.Y + b * minorAxis.Y)
        End Function

        Public Overrides Function GetInterval() As Interval
            Return New Interval(StartAngle, EndAngle)
        End Function

        Friend Overrides Function TransformedBy(m As Matrix3d) As Curve2d
            Dim scale = m.PlaneScale(New Vector3d(0, 0, 1))
            Return New EllipticalArc2d(m.Of2d(Center), m.Of2d(MajorAxis), m.Of2d(minorAxis), MajorRadius * scale, MinorRadius * scale, StartAngle, EndAngle)
        End Function

        Private Shared Function Unit(v As Vector2d) As Vector2d
            Dim l = Math.Sqrt(v.X * v.X + v.Y * v.Y)
            Return New Vector2d(v.X / l, v.Y / l)
        End Function
    End Class

    Public Class NurbCurve2d
        Inherits Curve2d
        Private points As Point2d()
        Private ReadOnly knotValues, weights As Double()
        Private ReadOnly periodic As Boolean

        Public Sub New(degree As Integer, knots As KnotCollection, controlPoints As Point2dCollection, weights As DoubleCollection, periodic As Boolean)
            Me.Degree = degree
            knotValues = knots.ToArray()
            points = controlPoints.ToArray()
            Me.weights = weights.ToArray()
            Me.periodic = periodic
        End Sub

        Public ReadOnly Property Degree As Integer

        Public ReadOnly Property NumControlPoints As Integer
            Get
                Return points.Length
            End Get
        End Property

        Public Function GetControlPointAt(index As Integer) As Point2d
            Return points(index)
        End Function

        Public ReadOnly Property Knots As KnotCollection
            Get
                Dim k As New KnotCollection
                For Each v In knotValues
                    k.Add(v)
                Next
                Return k
            End Get
        End Property

        Public ReadOnly Property NumWeights As Integer
            Get
                Return weights.Length
            End Get
        End Property

        Public Function GetWeightAt(index As Integer) As Double
            Return weights(index)
        End Function

        Public ReadOnly Property IsRational As Boolean
            Get
                Return weights.Any(Function(w) w <> 1)
            End Get
        End Property

        Public Overrides Function IsClosed() As Boolean
            Return periodic OrElse MyBase.IsClosed()
        End Function

        Public Overrides Function EvaluatePoint(param As Double) As Point2d
            Dim c = EvaluateNurbs(Degree, knotValues, points.Select(Function(p) {p.X, p.Y}).ToArray(), weights, param)
            Return New Point2d(c(0), c(1))
        End Function

        Public Overrides Function GetInterval() As Interval
            Return New Interval(knotValues(Degree), knotValues(points.Length))
        End Function

        Friend Overrides Function TransformedBy(m As Matrix3d) As Curve2d
            Dim copy = DirectCast(MemberwiseClone(), NurbCurve2d)
            copy.points = points.Select(Function(p) m.Of2d(p)).ToArray()
            Return copy
        End Function
    End Class

    Friend Module CurveMath
        ''' <summary>
        ''' End angle moved up by whole turns until it lies above the start angle; equal angles
        ''' make a full turn.
        ''' </summary>
        Friend Function SweepEnd(startAngle As Double, endAngle As Double) As Double
            Do While endAngle <= startAngle
                endAngle += 2 * Math.PI
            Loop
            Return endAngle
        End Function

        ''' <summary>
        ''' Point of a (rational) B-spline at t by de Boor's algorithm in homogeneous coordinates.
        ''' Control points are coordinate arrays of any dimension; without one weight per point all
        ''' weights are 1. The curve runs from knots(degree) to knots(point count).
        ''' </summary>
        Friend Function EvaluateNurbs(degree As Integer, knots As IList(Of Double), points As IList(Of Double()), weights As IList(Of Double), t As Double) As Double()
            Dim n = points.Count, dims = points(0).Length
            Dim k = degree
            Do While k < n - 1 AndAlso t >= knots(k + 1)
                k += 1
            Loop
            Dim d(degree)() As Double
            For j = 0 To degree
                Dim w = If(weights.Count = n, weights(j + k - degree), 1.0)
                d(j) = points(j + k - degree).Select(Function(c) c * w).Concat({w}).ToArray()
            Next
            For r = 1 To degree
                For j = degree To r Step -1
                    Dim i = j + k - degree
                    Dim span = knots(i + degree - r + 1) - knots(i)
                    Dim a = If(span = 0, 0, (t - knots(i)) / span)
                    For c = 0 To dims
                        d(j)(c) = (1 - a) * d(j - 1)(c) + a * d(j)(c)
                    Next
                Next
            Next
            Return d(degree).Take(dims).Select(Function(c) c / d(degree)(dims)).ToArray()
        End Function
    End Module

End Namespace
