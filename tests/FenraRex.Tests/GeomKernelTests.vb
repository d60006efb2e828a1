Imports TORTERIO.GeomKernel
Imports Xunit

' TORTERIOMath.Tolerance is shared and starts at 0, so each test sets it first. Closed outlines
' repeat their first point at the end.
Public Class GeomKernelTests

    Private Shared Function Pts(ParamArray xy() As Double) As TORTERIOPointList
        Dim list As New TORTERIOPointList
        For i As Integer = 0 To xy.Length - 1 Step 2
            list.Add(New TORTERIOPoint(xy(i), xy(i + 1)))
        Next
        Return list
    End Function

    Private Shared Sub AssertPoint(x As Double, y As Double, actual As TORTERIOPoint)
        Assert.NotNull(actual)
        Assert.Equal(x, actual.x, 9)
        Assert.Equal(y, actual.y, 9)
    End Sub

    Private Shared Sub AssertPts(expected As TORTERIOPointList, actual As List(Of TORTERIOPoint))
        Assert.Equal(expected.Count, actual.Count)
        For i As Integer = 0 To expected.Count - 1
            AssertPoint(expected(i).x, expected(i).y, actual(i))
        Next
    End Sub

    ' L shape: 4 x 4 square without its upper right 2 x 2 quarter.
    Private Shared Function LShape() As TORTERIOPointList
        Return Pts(0, 0, 4, 0, 4, 2, 2, 2, 2, 4, 0, 4, 0, 0)
    End Function

    <Fact>
    Public Sub PointInArea_InsideOfConvexAndConcaveOutlinesEitherWay()
        TORTERIOMath.Tolerance = 0.001
        Dim ccw = Pts(0, 0, 4, 0, 4, 4, 0, 4, 0, 0)
        Dim cw = Pts(0, 0, 0, 4, 4, 4, 4, 0, 0, 0)
        Assert.True(TORTERIOMath.PointInArea(New TORTERIOPoint(1, 3), ccw))
        Assert.True(TORTERIOMath.PointInArea(New TORTERIOPoint(1, 3), cw))
        Assert.False(TORTERIOMath.PointInArea(New TORTERIOPoint(5, 1), ccw))
        Assert.False(TORTERIOMath.PointInArea(New TORTERIOPoint(-1, -1), cw))
        ' Inside the bounding box of the L but in its cut-out quarter.
        Assert.True(TORTERIOMath.PointInArea(New TORTERIOPoint(1, 3), LShape()))
        Assert.False(TORTERIOMath.PointInArea(New TORTERIOPoint(3, 3), LShape()))
        ' The winding sum closes the ring itself, so a ring without the repeated point agrees.
        Assert.True(TORTERIOMath.PointInArea(New TORTERIOPoint(1, 1), Pts(0, 0, 4, 0, 4, 4, 0, 4)))
    End Sub

    <Fact>
    Public Sub CalcArea_IsUnsignedShoelaceAreaAndZeroBelowThreePoints()
        TORTERIOMath.Tolerance = 0.001
        ' 16 - 4 = 12 whichever way the L runs and whether or not it repeats its first point.
        Dim l = LShape()
        Assert.Equal(12.0, TORTERIOMath.CalcArea(l), 9)
        l.Reverse()
        Assert.Equal(12.0, TORTERIOMath.CalcArea(l), 9)
        Assert.Equal(12.0, TORTERIOMath.CalcArea(Pts(0, 0, 4, 0, 4, 2, 2, 2, 2, 4, 0, 4)), 9)
        ' Right triangle with legs 6 and 3: 9.
        Assert.Equal(9.0, TORTERIOMath.CalcArea(Pts(0, 0, 6, 0, 0, 3)), 9)
        Assert.Equal(0.0, TORTERIOMath.CalcArea(Pts(0, 0, 6, 0)))
        Assert.Equal(0.0, TORTERIOMath.CalcArea(Nothing))
    End Sub

    <Fact>
    Public Sub SplitLine_CutsAtEveryCrossingInLineOrderOrGivesOneCopy()
        TORTERIOMath.Tolerance = 0.001
        ' The line y = 0 from x 0 to 10 crosses the square x 2..6, y -1..1 at x = 6 (right edge,
        ' found first) and x = 2 (left edge, found when the first half is split again).
        Dim square = Pts(2, -1, 6, -1, 6, 1, 2, 1, 2, -1)
        Dim pieces = TORTERIOMath.SplitLine(Pts(0, 0, 10, 0), square)
        Assert.Equal(3, pieces.Count)
        AssertPts(Pts(0, 0, 2, 0), pieces(0))
        AssertPts(Pts(2, 0, 6, 0), pieces(1))
        AssertPts(Pts(6, 0, 10, 0), pieces(2))
        ' Without recursion only the first crossing found along the outline is used.
        pieces = TORTERIOMath.SplitLine(Pts(0, 0, 10, 0), square, False)
        Assert.Equal(2, pieces.Count)
        AssertPts(Pts(0, 0, 6, 0), pieces(0))
        AssertPts(Pts(6, 0, 10, 0), pieces(1))
        ' Without an inner crossing, one copy: the line misses the split line entirely.
        Dim line = Pts(0, 0, 4, 0)
        pieces = TORTERIOMath.SplitLine(line, Pts(5, -1, 5, 1))
        Assert.Single(pieces)
        AssertPts(line, pieces(0))
        Assert.NotSame(line, pieces(0))
        Assert.NotSame(line(0), pieces(0)(0))
        ' Touches it only at its own end point, which is no cut.
        pieces = TORTERIOMath.SplitLine(line, Pts(4, -1, 4, 1))
        Assert.Single(pieces)
        AssertPts(line, pieces(0))
    End Sub

    <Fact>
    Public Sub SplitLineMulti_ReplacesAPieceThatALaterChildSplitsAgain()
        TORTERIOMath.Tolerance = 0.001
        ' The first child (x 2..4) leaves the piece x 4..10, which the second (x 6..8) splits again.
        Dim childs As New List(Of TORTERIOPolygon) From {
            New TORTERIOPolygon(Pts(2, -1, 4, -1, 4, 1, 2, 1, 2, -1)),
            New TORTERIOPolygon(Pts(6, -1, 8, -1, 8, 1, 6, 1, 6, -1))}
        Dim pieces = TORTERIOMath.SplitLineMulti(Pts(0, 0, 10, 0), childs)
        Assert.Equal(5, pieces.Count)
        For i As Integer = 0 To 4
            AssertPts(Pts(2 * i, 0, 2 * i + 2, 0), pieces(i))
        Next
    End Sub

    <Fact>
    Public Sub KilldoublePoints_OnlyLastTwoLeavesListWhoseLastTwoDiffer()
        TORTERIOMath.Tolerance = 0.001
        Dim line = Pts(0, 0, 1, 0, 2, 0)
        Dim result = TORTERIOMath.KilldoublePoints(line, True)
        Assert.Same(line, result)
        AssertPts(Pts(0, 0, 1, 0, 2, 0), result)
        ' Equal last two: the last is removed from the given list itself.
        line = Pts(0, 0, 1, 0, 1, 0)
        Assert.Same(line, TORTERIOMath.KilldoublePoints(line, True))
        AssertPts(Pts(0, 0, 1, 0), line)
    End Sub

    <Fact>
    Public Sub IntersectionWithArea_NearestCrossingAwayFromLineEnds()
        TORTERIOMath.Tolerance = 0.001
        Dim square = Pts(0, 0, 4, 0, 4, 4, 0, 4, 0, 0)
        ' From inside: the right edge.
        AssertPoint(4, 2, TORTERIOMath.IntersectionWithArea(Pts(2, 2, 20, 2), square))
        ' From outside through both sides: the left edge is nearer the start than the right one.
        AssertPoint(0, 1, TORTERIOMath.IntersectionWithArea(Pts(-2, 1, 10, 1), square))
        ' Starting on the left edge: that start point is skipped, the right edge is hit.
        AssertPoint(4, 3, TORTERIOMath.IntersectionWithArea(Pts(0, 3, 10, 3), square))
        ' Running away from the square: no crossing.
        Assert.Null(TORTERIOMath.IntersectionWithArea(Pts(5, 5, 9, 9), square))
    End Sub

    <Fact>
    Public Sub Intersection2_HorizontalWithSlantedLine()
        TORTERIOMath.Tolerance = 0.001
        ' y = 0 and y = x - 4 cross at (4,0), whichever line comes first. Slope 0 is not vertical.
        Dim h1 As New TORTERIOPoint(0, 0), h2 As New TORTERIOPoint(10, 0)
        Dim s1 As New TORTERIOPoint(2, -2), s2 As New TORTERIOPoint(6, 2)
        AssertPoint(4, 0, TORTERIOMath.Intersection2(h1, h2, s1, s2, True))
        AssertPoint(4, 0, TORTERIOMath.Intersection2(s1, s2, h1, h2, True))
        ' Both slopes read 0 for a vertical and a horizontal line, yet they cross.
        AssertPoint(3, 0, TORTERIOMath.Intersection2(New TORTERIOPoint(3, -5), New TORTERIOPoint(3, 5), h1, h2, True))
    End Sub

    <Fact>
    Public Sub AddAlignmentPoints_AddsCrossingPointsToBothAndLeavesApartOrEdgeSharingOutlines()
        TORTERIOMath.Tolerance = 0.001
        ' Squares 0..4 and 2..6 overlap; their edges cross at (4,2) and (2,4).
        Dim a = Pts(0, 0, 4, 0, 4, 4, 0, 4, 0, 0)
        Dim b = Pts(2, 2, 6, 2, 6, 6, 2, 6, 2, 2)
        Assert.Equal(2, TORTERIOMath.AddAlignmentPoints(a, b))
        AssertPts(Pts(0, 0, 4, 0, 4, 2, 4, 4, 2, 4, 0, 4, 0, 0), a)
        AssertPts(Pts(2, 2, 4, 2, 6, 2, 6, 6, 2, 6, 2, 4, 2, 2), b)
        ' Apart: nothing changes.
        a = Pts(0, 0, 4, 0, 4, 4, 0, 4, 0, 0)
        b = Pts(5, 0, 8, 0, 8, 4, 5, 4, 5, 0)
        Assert.Equal(0, TORTERIOMath.AddAlignmentPoints(a, b))
        AssertPts(Pts(0, 0, 4, 0, 4, 4, 0, 4, 0, 0), a)
        AssertPts(Pts(5, 0, 8, 0, 8, 4, 5, 4, 5, 0), b)
        ' A whole shared edge: its ends already are vertices of both, so only 1 (end points) and
        ' no new vertex.
        a = Pts(0, 0, 4, 0, 4, 4, 0, 4, 0, 0)
        b = Pts(4, 0, 8, 0, 8, 4, 4, 4, 4, 0)
        Assert.Equal(1, TORTERIOMath.AddAlignmentPoints(a, b))
        AssertPts(Pts(0, 0, 4, 0, 4, 4, 0, 4, 0, 0), a)
        AssertPts(Pts(4, 0, 8, 0, 8, 4, 4, 4, 4, 0), b)
    End Sub

    <Fact>
    Public Sub CleanIslandLines_SplitsAtAPinchAwayFromTheStart()
        TORTERIOMath.Tolerance = 0.001
        ' A 4 x 4 square with a 2 x 2 square on its corner (4,4), which the ring passes twice
        ' (indexes 2 and 6): the part between them is the island, the rest the coast.
        Dim parts = TORTERIOMath.CleanIslandLines(New TORTERIOPolygon(Pts(0, 0, 4, 0, 4, 4, 6, 4, 6, 6, 4, 6, 4, 4, 0, 4, 0, 0)))
        Assert.Equal(2, parts.Count)
        AssertPts(Pts(4, 4, 6, 4, 6, 6, 4, 6, 4, 4), parts(0).Points)
        AssertPts(Pts(0, 0, 4, 0, 4, 4, 0, 4, 0, 0), parts(1).Points)
    End Sub

    <Fact>
    Public Sub PolyOffset_NegativeDistanceOffsetsInwardWithInnerCorner()
        TORTERIOMath.Tolerance = 0.001
        AssertPts(Pts(0.5, 0.5, 3.5, 0.5, 3.5, 1.5, 1.5, 1.5, 1.5, 3.5, 0.5, 3.5, 0.5, 0.5),
                  TORTERIOMath.PolyOffset(LShape(), -0.5))
        AssertPts(Pts(-0.5, -0.5, 4.5, -0.5, 4.5, 2.5, 2.5, 2.5, 2.5, 4.5, -0.5, 4.5, -0.5, -0.5),
                  TORTERIOMath.PolyOffset(LShape(), 0.5))
    End Sub

    <Fact>
    Public Sub GetAnnPnt_PicksMostCentredPointInsideConcaveOutline()
        TORTERIOMath.Tolerance = 0.001
        ' L of two 2-wide bars: x 0..10, y 0..2 and x 0..2, y 0..10. Its box centre (5,5) is
        ' outside. Edge-normal candidates: (5,1), (6,1), (1,6), (1,5), all 1 from the outline.
        ' (5,1) halves more chords than (6,1) and comes before its mirror (1,5), so it wins.
        Dim poly As New TORTERIOPolygon(Pts(0, 0, 10, 0, 10, 2, 2, 2, 2, 10, 0, 10, 0, 0))
        Dim label = poly.GetAnnPnt()
        AssertPoint(5, 1, label)
        Assert.True(TORTERIOMath.PointInArea(label, poly.Points))
        ' A flat outline and an empty one give no candidate, so no label point.
        Assert.Null(New TORTERIOPolygon(Pts(0, 0, 10, 0, 0, 0)).GetAnnPnt())
        Assert.Null(New TORTERIOPolygon(New TORTERIOPointList).GetAnnPnt())
    End Sub

    <Fact>
    Public Sub GetAnnPnt_KeepsInsideCandidateOfEdgeWhoseRaysHitBothWays()
        TORTERIOMath.Tolerance = 0.001
        ' Strip x 0..1, y 0..10, joined to a block x 1..5, y 1..6 that goes on up as x 2..5 beside
        ' a slot x 1..2 open at the top. The slot wall x = 2 hits x = 5 one way (inside point
        ' (3.5,8), 1.5 from the outline) and x = 1 across the slot the other way.
        Dim poly As New TORTERIOPolygon(Pts(0, 0, 1, 0, 1, 1, 5, 1, 5, 10, 2, 10, 2, 6, 1, 6, 1, 10, 0, 10, 0, 0))
        AssertPoint(3.5, 8, poly.GetAnnPnt())
    End Sub
End Class
