Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Turns curves into point lists. Straight pieces give their end points only; curved pieces
''' are halved over their parameter until every chord stays within chordTolerance of the curve.
''' Points closer than mergeTolerance to the point before them are left out, and a closed curve
''' ends on its first point again.
''' </summary>
Public Module TORTERIOCurveSegmented

    ''' <summary>Halvings per curved piece at most (2^16 chords).</summary>
    Private Const MaxDepth As Integer = 16

    Public Function CurveToPoints_SegArcsOnly(curve As Curve, chordTolerance As Double, mergeTolerance As Double) As Point3dCollection
        Dim pts As New Point3dCollection
        AddPoint(pts, curve.StartPoint, mergeTolerance)
        Dim pl = TryCast(curve, Polyline)
        If TypeOf curve Is Line Then
            AddPoint(pts, curve.EndPoint, mergeTolerance)
        ElseIf pl IsNot Nothing Then
            For i = 0 To CInt(pl.EndParam) - 1
                If pl.GetBulgeAt(i) = 0 Then
                    AddPoint(pts, pl.GetPoint3dAt((i + 1) Mod pl.NumberOfVertices), mergeTolerance)
                Else
                    AddCurved(pts, AddressOf pl.GetPointAtParameter, i, i + 1, chordTolerance, mergeTolerance, 0)
                End If
            Next
        Else
            AddCurved(pts, AddressOf curve.GetPointAtParameter, curve.StartParam, curve.EndParam, chordTolerance, mergeTolerance, 0)
        End If
        Return Closed(pts, curve.Closed, mergeTolerance)
    End Function

    Public Function CurveToPoints_SegArcsOnly(curve As Curve2d, chordTolerance As Double, mergeTolerance As Double) As Point3dCollection
        Dim pts As New Point3dCollection
        Dim range = curve.GetInterval()
        Dim at As Func(Of Double, Point3d) = Function(t)
                                                 Dim p = curve.EvaluatePoint(t)
                                                 Return New Point3d(p.X, p.Y, 0)
                                             End Function
        AddPoint(pts, at(range.LowerBound), mergeTolerance)
        If TypeOf curve Is LineSegment2d Then
            AddPoint(pts, at(range.UpperBound), mergeTolerance)
        Else
            AddCurved(pts, at, range.LowerBound, range.UpperBound, chordTolerance, mergeTolerance, 0)
        End If
        Return Closed(pts, curve.IsClosed(), mergeTolerance)
    End Function

    ''' <summary>
    ''' Adds the points after t0 up to t1. A chord fits when the curve at a quarter, half and three
    ''' quarters of the span lies within tol of it; otherwise both halves are done the same way.
    ''' </summary>
    Private Sub AddCurved(pts As Point3dCollection, at As Func(Of Double, Point3d), t0 As Double, t1 As Double, tol As Double, mergeTolerance As Double, depth As Integer)
        Dim p0 = at(t0), p1 = at(t1)
        If depth >= MaxDepth OrElse {0.25, 0.5, 0.75}.All(Function(f) DistanceToChord(at(t0 + (t1 - t0) * f), p0, p1) <= tol) Then
            AddPoint(pts, p1, mergeTolerance)
        Else
            Dim tm = (t0 + t1) / 2
            AddCurved(pts, at, t0, tm, tol, mergeTolerance, depth + 1)
            AddCurved(pts, at, tm, t1, tol, mergeTolerance, depth + 1)
        End If
    End Sub

    Private Sub AddPoint(pts As Point3dCollection, p As Point3d, mergeTolerance As Double)
        If pts.Count = 0 OrElse pts(pts.Count - 1).GetDistanceTo(p) > mergeTolerance Then pts.Add(p)
    End Sub

    ''' <summary>For a closed curve the last point becomes exactly the first one.</summary>
    Private Function Closed(pts As Point3dCollection, isClosed As Boolean, mergeTolerance As Double) As Point3dCollection
        If isClosed AndAlso pts.Count > 1 Then
            If pts(pts.Count - 1).GetDistanceTo(pts(0)) <= mergeTolerance + 0.000000001 Then pts.RemoveAt(pts.Count - 1)
            pts.Add(pts(0))
        End If
        Return pts
    End Function

    Private Function DistanceToChord(p As Point3d, a As Point3d, b As Point3d) As Double
        Dim dx = b.X - a.X, dy = b.Y - a.Y, dz = b.Z - a.Z
        Dim len2 = dx * dx + dy * dy + dz * dz
        Dim t = If(len2 = 0, 0, Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy + (p.Z - a.Z) * dz) / len2)))
        Return p.GetDistanceTo(New Point3d(a.X + t * dx, a.Y + t * dy, a.Z + t * dz))
    End Function

End Module
