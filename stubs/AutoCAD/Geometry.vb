' A stand-in for AutoCAD's .NET API (not AutoCAD): points, vectors, transforms and their collections.
Imports System.Collections.ObjectModel

Namespace Geometry

    Public Structure Point2d
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
    End Structure

    Public Structure Point3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Function GetDistanceTo(point As Point3d) As Double
            Return (point - Me).Length
        End Function

        Public Shared Operator +(point As Point3d, vector As Vector3d) As Point3d
            Return New Point3d(point.X + vector.X, point.Y + vector.Y, point.Z + vector.Z)
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
    End Structure

    Public Structure Vector2d
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
    End Structure

    Public Structure Vector3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Shared Operator *(vector As Vector3d, factor As Double) As Vector3d
            Return New Vector3d(vector.X * factor, vector.Y * factor, vector.Z * factor)
        End Operator

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(DotProduct(Me))
            End Get
        End Property

        Friend Function GetNormal() As Vector3d
            Return Me * (1 / Length)
        End Function

        Friend Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function

        Friend Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function

        ''' <summary>
        ''' X axis of the object coordinate system whose Z axis is this vector (the DXF arbitrary
        ''' axis algorithm). For (0,0,-1) it is (-1,0,0), which makes arcs with that normal run
        ''' clockwise in world coordinates.
        ''' </summary>
        Friend Function OcsXAxis() As Vector3d
            Dim n = GetNormal()
            Dim pole = If(Math.Abs(n.X) < 1 / 64 AndAlso Math.Abs(n.Y) < 1 / 64, New Vector3d(0, 1, 0), New Vector3d(0, 0, 1))
            Return pole.CrossProduct(n).GetNormal()
        End Function
    End Structure

    Public Structure Scale3d
        Public Sub New(factorX As Double, factorY As Double, factorZ As Double)
            XFactor = factorX
            YFactor = factorY
            ZFactor = factorZ
        End Sub
        Public ReadOnly Property XFactor As Double
        Public ReadOnly Property YFactor As Double
        Public ReadOnly Property ZFactor As Double
    End Structure

    ''' <summary>
    ''' Affine map p' = L·p + t, kept as 3 rows of 4 numbers (the last column is t).
    ''' </summary>
    Public Structure Matrix3d
        Private ReadOnly e As Double(,)

        Private Sub New(e As Double(,))
            Me.e = e
        End Sub

        ''' <summary>Scales about the origin, turns about Z, then moves to position.</summary>
        Friend Shared Function Placement(position As Point3d, scale As Scale3d, rotation As Double) As Matrix3d
            Dim c = Math.Cos(rotation), s = Math.Sin(rotation)
            Return New Matrix3d(New Double(,) {
                {c * scale.XFactor, -s * scale.YFactor, 0, position.X},
                {s * scale.XFactor, c * scale.YFactor, 0, position.Y},
                {0, 0, scale.ZFactor, position.Z}})
        End Function

        Friend Function OfVector(v As Vector3d) As Vector3d
            Return New Vector3d(e(0, 0) * v.X + e(0, 1) * v.Y + e(0, 2) * v.Z,
                                e(1, 0) * v.X + e(1, 1) * v.Y + e(1, 2) * v.Z,
                                e(2, 0) * v.X + e(2, 1) * v.Y + e(2, 2) * v.Z)
        End Function

        Friend Function OfPoint(p As Point3d) As Point3d
            Dim v = OfVector(New Vector3d(p.X, p.Y, p.Z))
            Return New Point3d(v.X + e(0, 3), v.Y + e(1, 3), v.Z + e(2, 3))
        End Function

        Friend Function Of2d(p As Point2d) As Point2d
            Dim q = OfPoint(New Point3d(p.X, p.Y, 0))
            Return New Point2d(q.X, q.Y)
        End Function

        Friend Function Of2d(v As Vector2d) As Vector2d
            Dim w = OfVector(New Vector3d(v.X, v.Y, 0))
            Return New Vector2d(w.X, w.Y)
        End Function

        ''' <summary>Normal of the image of the plane with the given normal, oriented so that
        ''' counter-clockwise about it stays counter-clockwise about the image normal.</summary>
        Friend Function OfNormal(normal As Vector3d) As Vector3d
            Dim ax = normal.OcsXAxis()
            Return OfVector(ax).CrossProduct(OfVector(normal.GetNormal().CrossProduct(ax))).GetNormal()
        End Function

        ''' <summary>True when the map turns the XY plane over (a mirror).</summary>
        Friend ReadOnly Property Mirrors As Boolean
            Get
                Return OfNormal(New Vector3d(0, 0, 1)).Z < 0
            End Get
        End Property

        ''' <summary>The one scale factor within the plane of normal. Circles and arcs stay round
        ''' only under such a map, so anything else throws.</summary>
        Friend Function PlaneScale(normal As Vector3d) As Double
            Dim ax = normal.OcsXAxis()
            Dim u = OfVector(ax), v = OfVector(normal.GetNormal().CrossProduct(ax))
            If Math.Abs(u.Length - v.Length) > 0.000000001 * u.Length OrElse Math.Abs(u.DotProduct(v)) > 0.000000001 * u.Length * u.Length Then
                Throw New InvalidOperationException("Cannot scale non-uniformly.")
            End If
            Return u.Length
        End Function

        ''' <summary>Bulge of a polyline segment after the map (sign flips under a mirror).</summary>
        Friend Function OfBulge(bulge As Double) As Double
            If bulge = 0 Then Return 0
            PlaneScale(New Vector3d(0, 0, 1))
            Return If(Mirrors, -bulge, bulge)
        End Function
    End Structure

    Public NotInheritable Class Interval
        Friend Sub New(lowerBound As Double, upperBound As Double)
            Me.LowerBound = lowerBound
            Me.UpperBound = upperBound
        End Sub
        Public ReadOnly Property LowerBound As Double
        Public ReadOnly Property UpperBound As Double
    End Class

    Public Class Point2dCollection
        Inherits Collection(Of Point2d)
    End Class

    Public Class Point3dCollection
        Inherits Collection(Of Point3d)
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

End Namespace
