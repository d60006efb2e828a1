Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Xunit

''' <summary>
''' Tests for TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly, which turns curves into point lists,
''' and for the TORTERIOAcTools helpers that insert block references and read and write their
''' attributes.
''' </summary>
Public Class AcadConnTests
    ''' <summary>
    ''' Passed as both tolerance arguments of CurveToPoints_SegArcsOnly; the half-circle test also
    ''' uses it as the largest allowed gap between a chord and its arc.
    ''' </summary>
    Private Const Tol As Double = 0.01

    ''' <summary>Polyline through (x, y) with the bulge of the segment starting there, in threes.</summary>
    Private Shared Function MakePolyline(closed As Boolean, ParamArray xyBulge As Double()) As Polyline
        ' Each vertex is appended at NumberOfVertices, so vertices keep argument order. Start and
        ' end widths are 0. The argument count must be a multiple of three, or the loop reads past
        ' the array.
        Dim pl As New Polyline With {.Closed = closed}
        For i = 0 To xyBulge.Length - 1 Step 3
            pl.AddVertexAt(pl.NumberOfVertices, New Point2d(xyBulge(i), xyBulge(i + 1)), xyBulge(i + 2), 0, 0)
        Next
        Return pl
    End Function

    <Fact>
    Public Sub BulgedSegment_StaysWithinTolerance()
        ' Half circle of radius 2 about the origin, from (2,0) over (0,2) to (-2,0).
        Dim pts = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(MakePolyline(False, 2, 0, 1, -2, 0, 0), Tol, Tol)
        ' A half circle given as more than three points shows the arc was split up rather than
        ' replaced by one chord.
        Assert.True(pts.Count > 3)
        For i = 0 To pts.Count - 2
            Assert.Equal(2, Math.Sqrt(pts(i).X ^ 2 + pts(i).Y ^ 2), 9)
            ' A chord strays furthest from its arc at its midpoint.
            Dim mx = (pts(i).X + pts(i + 1).X) / 2, my = (pts(i).Y + pts(i + 1).Y) / 2
            ' For radius 2, a chord's midpoint lies inside the circle by 2 minus its distance from
            ' the centre. That gap must be between 0 and Tol, so no chord lies outside the arc and
            ' none cuts deeper than Tol.
            Assert.InRange(2 - Math.Sqrt(mx * mx + my * my), 0, Tol)
        Next
        ' The last point is compared exactly, so it must be the polyline's own end vertex (-2,0),
        ' not a rounded arc point.
        Assert.Equal(-2, pts(pts.Count - 1).X)
    End Sub

    <Fact>
    Public Sub ClosedPolyline_KeepsItsCornersAndEndsOnFirstPoint()
        ' A closed 4 by 3 rectangle with zero bulges: each straight edge adds only its end vertex,
        ' giving four corners and then (0,0) again.
        Dim pts = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(MakePolyline(True, 0, 0, 0, 4, 0, 0, 4, 3, 0, 0, 3, 0), Tol, Tol)
        Assert.Equal({0.0, 4, 4, 0, 0}, pts.Select(Function(p) p.X))
        Assert.Equal({0.0, 0, 3, 3, 0}, pts.Select(Function(p) p.Y))
    End Sub

    <Fact>
    Public Sub StraightPieces_GiveTheirEndPointsOnly()
        ' A Line and a LineSegment2d each give just their two end points.
        Dim line = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(New Line(New Point3d(0, 0, 0), New Point3d(5, 5, 0)), Tol, Tol)
        Assert.Equal(2, line.Count)
        Dim segment = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(New LineSegment2d(New Point2d(1, 1), New Point2d(9, 1)), Tol, Tol)
        Assert.Equal({1.0, 9}, segment.Select(Function(p) p.X))
        ' Only the segment from (3,0) to (6,0) has a bulge (0.5), so arc points appear between x 3
        ' and 6. The straight vertices 0, 3 and 6, 9 sit at both ends.
        Dim pl = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(MakePolyline(False, 0, 0, 0, 3, 0, 0.5, 6, 0, 0, 9, 0, 0), Tol, Tol)
        Assert.Equal({0.0, 3}, pl.Take(2).Select(Function(p) p.X))
        Assert.Equal({6.0, 9}, pl.Skip(pl.Count - 2).Select(Function(p) p.X))
    End Sub

    <Fact>
    Public Sub Attributes_FoundByTagInAnyCase()
        ' The new document holds block GATE, whose only attribute definition has the mixed-case
        ' tag Raum_ID.
        Dim db = Application.DocumentManager.Add("gates.dwg").Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
            Dim gate As New BlockTableRecord With {.Name = "GATE"}
            bt.Add(gate)
            tr.AddNewlyCreatedDBObject(gate, True)
            Dim def As New AttributeDefinition With {.Tag = "Raum_ID", .TextString = "?", .Height = 0.2}
            gate.AppendEntity(def)
            tr.AddNewlyCreatedDBObject(def, True)

            Dim ms = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
            Dim layerId = TORTERIOAcTools.createLayer(tr, db, "0", 7, -1, 0, "", True, True, 0)
            ' A block name with no definition gives a null ObjectId instead of an exception.
            Assert.True(TORTERIOAcTools.BlockRefInsert(tr, ms, "NO_SUCH_BLOCK", New Point3d(0, 0, 0), layerId, New Scale3d(1, 1, 1), 0, True, MsgTypes.Console).IsNull)
            ' The lower-case name "gate" has to find the block GATE, because the returned id is
            ' opened on the next line.
            Dim id = TORTERIOAcTools.BlockRefInsert(tr, ms, "gate", New Point3d(10, 5, 0), layerId, New Scale3d(2, 2, 1), Math.PI / 2, True, MsgTypes.All)
            Dim atts = DirectCast(tr.GetObject(id, OpenMode.ForWrite), BlockReference).AttributeCollection

            ' 12 comes back as "12" and 2.5 as "2.5". Each call spells the tag in a different case
            ' from the definition's Raum_ID.
            TORTERIOAcTools.BlockRefSetAttValue(tr, atts, "raum_id", 12, False, False)
            Assert.Equal("12", TORTERIOAcTools.BlockRefGetAttValue(tr, atts, "RAUM_ID"))
            TORTERIOAcTools.BlockRefSetAttValue(tr, atts, "RAUM_id", 2.5, False, False)
            Assert.Equal("2.5", TORTERIOAcTools.BlockRefGetAttValue(tr, atts, "Raum_Id"))
            ' A missing tag reads as an empty string, and its reference is Nothing.
            Assert.Equal("", TORTERIOAcTools.BlockRefGetAttValue(tr, atts, "MISSING"))
            Assert.Null(TORTERIOAcTools.BlockRefGetAttRef(tr, atts, "MISSING", OpenMode.ForRead))
        End Using
    End Sub
End Class
