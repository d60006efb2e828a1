' Supplies 2D polygon geometry over point lists whose last point repeats the first: tolerance
' comparisons, direction angles, segment crossings, point-in-polygon by summed viewing angles,
' offsetting, splitting self-crossing rings, cutting areas with polylines, merging touching
' polygons and finding a label point. Nearly every test reads the shared Tolerance field, and some
' methods scale that field for one call and then restore it. Points carry scratch fields tempdbl
' and tempstr that pass ring indices and markers between steps; for example, SelfCut and the
' public AreaCut record indices that the private AreaCut reads. PolygonVertizesCorrection closes
' rings, and KilldoublePoints and RemoveSpikesFromPoly tidy results.
Imports System.Math

Public Module TORTERIOMath
    ''' <summary>
    ''' Prefix of the membership tokens that DisolvePoly writes into a result's TempStr and
    ''' GetDissolvedPolys searches for. A token is the prefix, the polygon ID and a semicolon, so
    ''' IDs 3 and 13 give "K3;" and "K13;", and the trailing semicolon keeps one from matching
    ''' inside the other.
    ''' </summary>
    Public Const Key = "K"

    ''' <summary>
    ''' Shared distance tolerance read by CmpPoint, CmpVal, CmpBE, PointOnLine, IntersectionVector
    ''' and most other tests. Its initial value is 0, so CmpPoint's strict less-than test holds for
    ''' no pair of points until it is set. PointOnLineOT, AddAlignmentPoints and AddAlignmentPoints'
    ''' helpers scale it temporarily, and PolyOffset has a parameter of the same name that hides it
    ''' inside that method.
    ''' </summary>
    Public Tolerance As Double = 0

    ''' <summary>
    ''' Returns a point in the bisector direction at midPoint, at distance Length. The direction is
    ''' the arithmetic mean of the [0, 2π) angles towards p1 and p2. With Normal, Length is divided
    ''' by the sine of the angle between that bisector and the direction to p2, so the point keeps
    ''' perpendicular distance Length from the line midPoint–p2. Example: p1 at angle 0 and p2 at
    ''' π/2 give a mean of π/4 and a sine of −0.707, so Length 20 becomes −28.28 and the point lands
    ''' 28.28 along π/4 + π. Directions 350° and 10° average to 180°.
    ''' </summary>
    Public Function AngleSymetrale(midPoint As TORTERIOPoint, p1 As TORTERIOPoint, p2 As TORTERIOPoint, Optional Length As Double = 20, Optional Normal As Boolean = False) As TORTERIOPoint
        Dim AngleFromXAxis1 = AngleFromXAxis(midPoint, p1)
        Dim AngleFromXAxis2 = AngleFromXAxis(midPoint, p2)
        Dim AngleFromXAxisMid = (AngleFromXAxis1 + AngleFromXAxis2) / 2

        If Normal Then
            Dim sinus = Math.Sin(AngleFromXAxisMid - AngleFromXAxis2)
            ' A zero sine means both directions are collinear; Length is then left as given rather
            ' than dividing by zero.
            If Abs(sinus) > 0 Then
                Length = (Length / sinus)
            End If
        End If

        Return Polarpoint(midPoint, AngleFromXAxisMid, Length)
    End Function


    ''' <summary>
    ''' Crossing of the lines through v1-v2 and w1-w2, from slope-intercept form. Parallel lines
    ''' return Nothing whatever Virtual is. With Virtual, the point is returned even when it lies
    ''' outside the segments.
    ''' </summary>
    Function Intersection2(v1 As TORTERIOPoint, v2 As TORTERIOPoint, w1 As TORTERIOPoint, w2 As TORTERIOPoint, Optional Virtual As Boolean = False) As TORTERIOPoint
        Dim Intersection As TORTERIOPoint
        Dim b1, b2, C As Double
        Dim Verti As Boolean = False
        Intersection = Nothing

        ' Slopes of both lines. A vertical line gets 0 here, and its verticality is tested
        ' separately from the x coordinates, so a vertical and a horizontal line both carry slope
        ' 0 but are still crossed.
        C = v2.x - v1.x
        If C <> 0 Then b1 = (v2.y - v1.y) / C Else b1 = 0
        C = w2.x - w1.x
        If C <> 0 Then b2 = (w2.y - w1.y) / C Else b2 = 0


        ' Not applies to the whole comparison, so the crossing is computed when the slopes differ
        ' or exactly one line is vertical; two vertical lines count as parallel here.
        If Not b1 = b2 Or (v1.x = v2.x) <> (w1.x = w2.x) Then

            ' C and S are the y-intercepts, used below as the constant terms of y = b·x + c.
            C = v1.y - (v1.x * b1)
            Dim S = w1.y - (w1.x * b2)

            Intersection = New TORTERIOPoint(0, 0, 0)


            ' A vertical line fixes x, and y comes from the other line's equation at that x.
            If v1.x = v2.x Or w1.x = w2.x Then
                If v1.x = v2.x Then
                    Intersection.x = v1.x
                    Intersection.y = (b2 * Intersection.x) + S
                Else
                    Intersection.x = w1.x
                    Intersection.y = (b1 * Intersection.x) + C

                End If
            Else
                ' Solves b1·x + C = b2·x + S. For v (0,0)-(2,2) and w (0,2)-(2,0): b1 = 1, C = 0,
                ' b2 = −1 and S = 2, so x = (0 − 2)/(−1 − 1) = 1 and y = 1.
                Intersection.x = (C - S) / (b2 - b1)
                Intersection.y = (b1 * Intersection.x) + C

            End If

            ' Verti is set when the point is not strictly inside the x or y range of either
            ' segment, whichever endpoint comes first. The comparisons are strict, so a hit
            ' exactly at an endpoint also sets it, as does a hit on a segment whose x or y range
            ' has zero width. The (1,1) example passes all four tests.
            If w1.x > w2.x Then
                If Not (Intersection.x < w1.x And Intersection.x > w2.x) Then Verti = True
            Else
                If Not (Intersection.x > w1.x And Intersection.x < w2.x) Then Verti = True
            End If
            If w1.y > w2.y Then
                If Not (Intersection.y < w1.y And Intersection.y > w2.y) Then Verti = True
            Else
                If Not (Intersection.y > w1.y And Intersection.y < w2.y) Then Verti = True
            End If

            If v1.x > v2.x Then
                If Not (Intersection.x < v1.x And Intersection.x > v2.x) Then Verti = True
            Else
                If Not (Intersection.x > v1.x And Intersection.x < v2.x) Then Verti = True
            End If
            If v1.y > v2.y Then
                If Not (Intersection.y < v1.y And Intersection.y > v2.y) Then Verti = True
            Else
                If Not (Intersection.y > v1.y And Intersection.y < v2.y) Then Verti = True
            End If

        End If
        If Verti = True Then
            If Virtual = False Then
                Intersection = Nothing
            End If
        End If
        Return Intersection

    End Function

    ''' <summary>
    ''' Returns the polygon offset by Dist as a new closed list, or Nothing on any runtime error,
    ''' for example with fewer than two vertices. Each corner point comes from AngleSymetrale with
    ''' Normal; a second pass then pushes points that ended up too close to an edge out onto that
    ''' edge's parallel at Dist. The Tolerance parameter hides the module field here, so the stubs
    ''' and thresholds below use 0.0001 by default, while helpers such as CmpPoint still use the
    ''' module value.
    ''' </summary>
    Function PolyOffset(Vertizes As TORTERIOPointList, Dist As Double, Optional Tolerance As Double = 0.0001) As TORTERIOPointList
        Dim poOffsetPntsList As TORTERIOPointList = New TORTERIOPointList
        Dim i As Integer = 0
        Dim test As Integer
        Dim vp1 As TORTERIOPoint = Nothing
        Dim vp2 As TORTERIOPoint = Nothing
        Dim vp3 As TORTERIOPoint = Nothing
        Dim vp4 As TORTERIOPoint = Nothing
        Dim vp5 As TORTERIOPoint = Nothing
        PolyOffset = Nothing
        On Error GoTo L0

        ' PointInArea's Boolean is compared with i as an Integer, and True converts to −1. So a
        ' negative Dist keeps candidate points inside the polygon, and a zero or positive Dist
        ' keeps them outside.
        If Dist < 0 Then i = -1

        ' The first vertex's predecessor is Count − 2 because the last entry repeats vertex 0. If
        ' the point on the Dist side falls on the wrong side of the polygon, the opposite sign is
        ' used without another check.
        Dim t2Point As TORTERIOPoint = AngleSymetrale(Vertizes(0), Vertizes(Vertizes.Count - 2), Vertizes(1), Dist, True)
        If PointInArea(t2Point, Vertizes) = i Then
            poOffsetPntsList.Add(t2Point)
        Else
            t2Point = AngleSymetrale(Vertizes(0), Vertizes(Vertizes.Count - 2), Vertizes(1), -Dist, True)
            poOffsetPntsList.Add(t2Point)
        End If

        ' Walks the remaining corners. A vertex equal to its successor is skipped, so duplicate
        ' points produce no corner of their own.
        For test = 1 To Vertizes.Count - 2
            If CmpPoint(Vertizes(test), Vertizes(test + 1)) = False Then
                t2Point = AngleSymetrale(Vertizes(test), Vertizes(test - 1), Vertizes(test + 1), Dist, True)
                If Not (PointInArea(t2Point, Vertizes) = i) Then
                    t2Point = AngleSymetrale(Vertizes(test), Vertizes(test - 1), Vertizes(test + 1), -Dist, True)
                End If

                ' Handles the case where the segment from this vertex to its offset point crosses
                ' the previous vertex's segment, i.e. the two corners would overlap. Both are
                ' replaced by one point: the previously added point is removed, and the new point
                ' is where a perpendicular stub of length Tolerance at the previous offset point,
                ' taken as an infinite line, meets the stub at the new offset point.
                If Not (vp2 Is Nothing) AndAlso Not (vp3 Is Nothing) Then
                    vp4 = IntersectionVector(vp2, vp3, Vertizes(test), t2Point, False, False, True)
                    If Not vp4 Is Nothing Then
                        vp1 = Polarpoint(vp3, AngleFromXAxis(vp2, vp3) + PI / 2, Tolerance)
                        vp5 = Polarpoint(t2Point, AngleFromXAxis(Vertizes(test), t2Point) + PI / 2, Tolerance)
                        t2Point = IntersectionVector(vp3, vp1, t2Point, vp5, True, False, True)
                        poOffsetPntsList.RemoveAt(poOffsetPntsList.Count - 1)
                    End If
                End If

                ' t2Point is Nothing when the stubs did not meet. No point is added then, and vp3
                ' also becomes Nothing, which disables the crossing test for the next corner.
                If Not t2Point Is Nothing Then
                    If PointInArea(t2Point, Vertizes) = i Then
                        poOffsetPntsList.Add(t2Point)
                    End If
                End If
                vp2 = Vertizes(test)
                vp3 = t2Point
            End If
        Next
        If poOffsetPntsList.Count > 0 Then

            ' Second pass: each offset point is compared with each edge. A VB For loop fixes its
            ' upper bound when it starts, so the Count guard below protects against RemoveAt
            ' shortening the list.
            For test = 0 To poOffsetPntsList.Count - 1
                For test2 = 0 To Vertizes.Count - 2
                    If test < poOffsetPntsList.Count Then

                        Dim vp3a = Vertizes(test2)
                        Dim vp4a = Vertizes(test2 + 1)
                        Dim tempPnt1 As TORTERIOPoint
                        Dim dist1 As Double
                        tempPnt1 = poOffsetPntsList(test)
                        Dim tempPnt2 As TORTERIOPoint = Nothing
                        dist1 = NormalDist(vp3a, vp4a, tempPnt1, tempPnt2)
                        ' NormalDist returns −1 when the foot of the perpendicular lies outside
                        ' the edge, so only edges the point projects onto are considered. With
                        ' Dist −2 and Tolerance 0.0001, a point closer than 1.9999 to such an edge
                        ' is moved.
                        If dist1 >= 0 Then
                            If dist1 < Abs(Abs(Dist) - Tolerance) Then
                                Dim vpl As TORTERIOPoint
                                ' vpl is the previous offset point, wrapping to the last one for
                                ' index 0. The line from vpl through the current point decides
                                ' where the current point lands on the parallels.
                                If test = 0 Then vpl = poOffsetPntsList(poOffsetPntsList.Count - 1) Else vpl = poOffsetPntsList(test - 1)

                                ' Vpl1–Vpl2 and t1–t2 are copies of the edge shifted by Dist to
                                ' its left and right. Each is intersected, as an infinite line,
                                ' with the line through vpl and the current point; the hit nearer
                                ' vpl replaces the point, or whichever single hit exists.
                                Dim Vpl1 = Polarpoint(vp3a, AngleFromXAxis(vp3a, vp4a) + PI / 2, Dist)
                                Dim Vpl2 = Polarpoint(vp4a, AngleFromXAxis(vp3a, vp4a) + PI / 2, Dist)
                                Dim t1 = Polarpoint(vp3a, AngleFromXAxis(vp3a, vp4a) - PI / 2, Dist)
                                Dim t2 = Polarpoint(vp4a, AngleFromXAxis(vp3a, vp4a) - PI / 2, Dist)
                                Dim tt1 = Intersection2(Vpl1, Vpl2, vpl, tempPnt1, True)
                                Dim tt2 = Intersection2(t1, t2, vpl, tempPnt1, True)
                                If Not tt1 Is Nothing AndAlso Not tt2 Is Nothing Then
                                    If GetDist2d(vpl, tt1) < GetDist2d(vpl, tt2) Then
                                        poOffsetPntsList(test) = tt1
                                    Else
                                        poOffsetPntsList(test) = tt2
                                    End If
                                Else
                                    If tt1 Is Nothing AndAlso Not tt2 Is Nothing Then
                                        poOffsetPntsList(test) = tt2
                                    End If
                                    If tt2 Is Nothing AndAlso Not tt1 Is Nothing Then
                                        poOffsetPntsList(test) = tt1
                                    End If
                                End If

                                ' A moved point that now lies within Tolerance of its predecessor
                                ' is dropped.
                                If test > 0 Then If GetDist2d(poOffsetPntsList(test), poOffsetPntsList(test - 1)) < Tolerance Then poOffsetPntsList.RemoveAt(test)
                            End If
                        End If
                    End If
                Next
            Next
            ' Closes the ring before returning; with no points collected the result stays Nothing.
            PolygonVertizesCorrection(poOffsetPntsList)

            PolyOffset = poOffsetPntsList
        End If
' Any runtime error in the steps above arrives here, is cleared, and makes the result Nothing.
L0:     If (Err.Number <> 0) Then
            PolyOffset = Nothing
            Err.Clear()
        End If
        On Error GoTo 0
        Return PolyOffset
    End Function

    ''' <summary>
    ''' Splits a ring that crosses itself into simple rings and returns them, or Nothing when no
    ''' usable crossing is found. It finds the first crossing of two non-adjacent edges and inserts
    ''' the crossing into a copy of the ring as two separate point objects. The private AreaCut then
    ''' splits the ring at their indices, and SelfCut recurses into each piece that differs from the
    ''' input. At the end, zero-area pieces and pieces with matching outlines are removed.
    ''' </summary>
    Function SelfCut(uVertizes As TORTERIOPointList) As List(Of TORTERIOPointList)
        SelfCut = Nothing
        Dim tVertizes As TORTERIOPointList = uVertizes.clonepar

        Dim i As Integer

        Dim t1Point, t2Point As TORTERIOPoint
        Dim CutFound As Boolean
        For i = 0 To tVertizes.Count - 2

            For t1 = 0 To tVertizes.Count - 2
                ' Skips edges t1 from i − 2 to i + 1. The Count − 2 term also skips the pair of
                ' first and last edges, which meet at the closing point: with 6 entries (5 edges),
                ' i = 0 and t1 = 4 give 4 − 4 = 0 and are skipped.
                If (t1 < i - 2 OrElse t1 > i + 1) AndAlso Abs(t1 - i) - (tVertizes.Count - 2) <> 0 Then
                    ' PossibleIntersection is a cheap distance filter. IntersectionVector then
                    ' accepts only crossings within both segments, without extension and without
                    ' the collinear endpoint fallback.
                    If PossibleIntersection(tVertizes(i), tVertizes(i + 1), tVertizes(t1), tVertizes(t1 + 1), True, False, True) Then
                        t1Point = IntersectionVector(tVertizes(i), tVertizes(i + 1), tVertizes(t1), tVertizes(t1 + 1), False, False, False)
                    Else
                        t1Point = Nothing
                    End If


                    If Not t1Point Is Nothing Then

                        ' Two distinct point objects at the crossing are used because each is
                        ' inserted into the ring at its own index. The tempdbl of each records
                        ' that index for AreaCut.
                        t2Point = New TORTERIOPoint(t1Point.x, t1Point.y, t1Point.z, "0")
                        ' When the crossing coincides with an existing vertex, that vertex's index
                        ' is recorded instead of inserting a duplicate, separately for each of the
                        ' two edges.
                        If PointOnPolyVertize(tVertizes, t1Point) Then

                            Dim t2Inserted As Boolean = False
                            If CmpPoint(tVertizes(i), t1Point) Then
                                t1Point.tempdbl = i
                                t2Inserted = True
                            Else
                                If CmpPoint(tVertizes(i + 1), t1Point) Then
                                    t1Point.tempdbl = i + 1
                                    t2Inserted = True
                                End If
                            End If
                            If t2Inserted = False Then
                                ' The index is i + 1 when the other edge lies later in the ring
                                ' and i + 2 when it lies earlier. The same value serves as the
                                ' insert position and as the tempdbl that AreaCut reads.
                                t1Point.tempdbl = IIf(i > t1, i + 2, i + 1)
                                tVertizes.Insert(t1Point.tempdbl, t1Point)
                            End If
                            t2Inserted = False
                            If CmpPoint(tVertizes(t1), t1Point) Then
                                t2Point.tempdbl = t1
                                t2Inserted = True
                            Else
                                If CmpPoint(tVertizes(t1 + 1), t1Point) Then
                                    t2Point.tempdbl = t1 + 1
                                    t2Inserted = True

                                End If
                            End If
                            If t2Inserted = False Then
                                t2Point.tempdbl = IIf(i < t1, t1 + 2, t1 + 1)
                                tVertizes.Insert(t2Point.tempdbl, t2Point)
                            End If


                        Else
                            ' Plain crossing inside both edges: both points are inserted, each at
                            ' the index computed from the relative order of i and t1.
                            t2Point.tempdbl = IIf(i < t1, t1 + 2, t1 + 1)
                            t1Point.tempdbl = IIf(i > t1, i + 2, i + 1)
                            tVertizes.Insert(t1Point.tempdbl, t1Point)
                            tVertizes.Insert(t2Point.tempdbl, t2Point)
                        End If


                        ' Splits the extended ring at the two recorded indices into two rings. No
                        ' in-line points are passed, so both pieces simply meet at the crossing.
                        Dim Ap = AreaCut(tVertizes, t1Point, t2Point, Nothing)
                        Dim Ap1 As New List(Of TORTERIOPointList)
                        For tt As Integer = 0 To Ap.Count - 1
                            Dim vp0 As TORTERIOPointList = KilldoublePoints(Ap(tt))
                            If vp0.Count > 0 Then
                                Ap1.Add(vp0)
                            End If
                        Next

                        Ap = Ap1
                        CutFound = True
                        ' The cut is rejected if any piece lies inside another piece except for
                        ' one shared point; any result collected so far is then discarded. Each
                        ' piece is also compared with itself here.
                        For Each App In Ap
                            For Each ap2 In Ap
                                If IsInAreaExcept1Pnt(App, ap2) Then
                                    CutFound = False
                                    SelfCut = Nothing
                                End If
                            Next
                        Next
                        If CutFound = True Then

                            For Each ChPoly As TORTERIOPointList In Ap
                                ' A piece equal to the input ring is neither recursed into nor
                                ' returned, which keeps the recursion from repeating on an
                                ' unchanged ring. Other pieces are split further, and a piece with
                                ' no crossing of its own is returned as it is.
                                If cmpArea(ChPoly, uVertizes) = False Then
                                    Dim CutRes = SelfCut(ChPoly)
                                    If Not CutRes Is Nothing Then
                                        For Each cres In CutRes
                                            If SelfCut Is Nothing Then
                                                SelfCut = New List(Of TORTERIOPointList)
                                            End If
                                            cres = KilldoublePoints(cres)
                                            SelfCut.Add(cres)
                                        Next
                                    Else
                                        If SelfCut Is Nothing Then
                                            SelfCut = New List(Of TORTERIOPointList)
                                        End If
                                        ChPoly = KilldoublePoints(ChPoly)
                                        SelfCut.Add(ChPoly)
                                    End If
                                End If
                            Next
                            ' Only the first accepted crossing is used at this level; the
                            ' recursion on the pieces handles the remaining ones.
                            Exit For

                        End If

                    End If


                End If


            Next

            If CutFound = True Then
                Exit For
            End If
        Next

        tVertizes = KilldoublePoints(tVertizes)
        If Not SelfCut Is Nothing Then
            ' Drops pieces with area at or below Tolerance and pieces whose outline matches an
            ' earlier piece.
            SelfCut = KillZeroAreas(SelfCut)
            SelfCut = KillDoubleAreasVert(SelfCut)
        End If
    End Function

    ''' <summary>
    ''' Splits the closed ring tArea into two rings at tIPoint1 and tIPoint2, whose tempdbl fields
    ''' must hold their positions in tArea. t1Areas collects the vertices from one point to the
    ''' other between the two indices, and t2Areas the vertices the other way round the ring. The
    ''' optional cut path tInLinePoints contributes its interior points to both. VertizesBetween
    ''' with MarkEl writes "X" into tempstr of points in tArea. Returns Nothing when either piece is
    ''' empty or on any runtime error.
    ''' </summary>
    Private Function AreaCut(ByRef tArea As TORTERIOPointList, ByRef tIPoint1 As TORTERIOPoint, ByRef tIPoint2 As TORTERIOPoint, ByRef tInLinePoints As TORTERIOPointList) As List(Of TORTERIOPointList)
        Dim AreaGoesInside As Boolean

        Dim tIPntPList As TORTERIOPointList

        Dim t1Areas As TORTERIOPointList
        Dim t2Areas As TORTERIOPointList

        On Error GoTo L0

        AreaCut = Nothing

        Dim InPoints1 = tIPoint1
        Dim InPoints2 = tIPoint2

        t1Areas = New TORTERIOPointList

        t2Areas = New TORTERIOPointList

        ' First point has the lower index: the first piece is that point, the ring vertices
        ' between the two indices, and the second point. The duplicate-start and closing checks
        ' below stop the piece from repeating a point when a cut point is itself a ring vertex.
        If InPoints1.tempdbl < InPoints2.tempdbl Then

            If t1Areas.Count = 0 Then t1Areas.Add(InPoints1)
            tIPntPList = VertizesBetween(tArea, InPoints1.tempdbl, InPoints2.tempdbl + 1, InPoints1.tempdbl + 1, True)
            If Not tIPntPList Is Nothing Then
                For Each tIPnt As TORTERIOPoint In tIPntPList
                    t1Areas.Add(tIPnt)
                Next
            End If

            If t1Areas.Count > 1 Then
                If CmpPoint(t1Areas(0), t1Areas(1)) Then
                    t1Areas.Remove(t1Areas(0))
                End If
            End If

            If Not CmpPoint(t1Areas(t1Areas.Count - 1), InPoints2) = True AndAlso Not CmpPoint(t1Areas(0), InPoints2) = True Then
                t1Areas.Add(InPoints2)
            End If


        End If

        ' Same as above with the roles of the two points exchanged.
        If InPoints1.tempdbl > InPoints2.tempdbl Then

            If t1Areas.Count = 0 Then t1Areas.Add(InPoints2)

            tIPntPList = VertizesBetween(tArea, InPoints2.tempdbl, InPoints1.tempdbl + 1, InPoints2.tempdbl + 1, True)
            If Not tIPntPList Is Nothing Then
                For Each tIPnt As TORTERIOPoint In tIPntPList
                    t1Areas.Add(tIPnt)
                Next
            End If
            If t1Areas.Count > 1 Then
                If CmpPoint(t1Areas(0), t1Areas(1)) Then
                    t1Areas.Remove(t1Areas(0))
                End If
            End If


            If Not CmpPoint(t1Areas(t1Areas.Count - 1), InPoints1) = True AndAlso Not CmpPoint(t1Areas(0), InPoints1) = True Then
                t1Areas.Add(InPoints1)
            End If
        End If

        ' Both points lie on the same edge, and the piece heads to whichever end of that edge
        ' matches its side. Example: the edge runs from tArea(3) to tArea(4), tIPoint1 is 1 unit
        ' from tArea(3) and tIPoint2 is 2 units from it. AreaGoesInside is then True, and the
        ' piece runs tIPoint1, tArea(3), the other vertices walked backwards round the ring,
        ' tArea(4), tIPoint2.
        If InPoints1.tempdbl = InPoints2.tempdbl Then

            If GetDist2d(InPoints1, tArea(InPoints1.tempdbl)) < GetDist2d(InPoints2, tArea(InPoints2.tempdbl)) Then
                AreaGoesInside = True
            Else
                AreaGoesInside = False
            End If


            If t1Areas.Count = 0 Then t1Areas.Add(InPoints1)
            If AreaGoesInside = True Then
                t1Areas.Add(tArea(InPoints1.tempdbl))
            Else

                t1Areas.Add(tArea(CInt(InPoints2.tempdbl) + 1))
            End If

            ' Start and end indices are adjacent, which gives the forward walk an empty range and
            ' Nothing. The retry, with a direction below the start, walks the ring backwards
            ' instead.
            tIPntPList = VertizesBetween(tArea, InPoints1.tempdbl, InPoints2.tempdbl + 1, InPoints1.tempdbl + 1, False, True, False)
            If InPoints1.tempdbl = InPoints2.tempdbl Then
                If tIPntPList Is Nothing Then
                    tIPntPList = VertizesBetween(tArea, InPoints1.tempdbl, InPoints2.tempdbl + 1, InPoints1.tempdbl - 1, False, True, False)
                End If
            End If
            If t2Areas.Count > 0 Then
                If CmpPoint(tIPntPList(tIPntPList.Count - 1), t2Areas(t2Areas.Count - 1)) Then
                    tIPntPList.Reverse()
                End If
            End If

            If Not tIPntPList Is Nothing Then
                If AreaGoesInside = False Then tIPntPList.Reverse()
                For Each tIPnt As TORTERIOPoint In tIPntPList
                    t1Areas.Add(tIPnt)
                Next
            End If
            If AreaGoesInside = True Then
                t1Areas.Add(tArea(CInt(InPoints2.tempdbl) + 1))
            Else
                t1Areas.Add(tArea(InPoints1.tempdbl))
            End If

            If t1Areas.Count > 1 Then
                If CmpPoint(t1Areas(0), t1Areas(1)) Then
                    t1Areas.Remove(t1Areas(0))
                End If
            End If

            If Not CmpPoint(t1Areas(t1Areas.Count - 1), InPoints2) = True AndAlso Not CmpPoint(t1Areas(0), InPoints2) = True Then
                t1Areas.Add(InPoints2)
            End If
        End If


        ' The second piece begins at the second point and takes the vertices outside the first
        ' piece's range, walking backwards with wrap-around. The list is reversed when it would
        ' start at the first point.
        If InPoints1.tempdbl < InPoints2.tempdbl Then


            If t2Areas.Count = 0 Then t2Areas.Add(InPoints2)

            tIPntPList = VertizesBetween(tArea, InPoints1.tempdbl + 1, InPoints2.tempdbl, InPoints1.tempdbl, False, True, False)
            If Not tIPntPList Is Nothing Then
                If CmpPoint(tIPntPList(0), InPoints1) = True Then
                    tIPntPList.Reverse()
                End If
                For Each tIPnt As TORTERIOPoint In tIPntPList
                    t2Areas.Add(tIPnt)
                Next

            End If

            If t2Areas.Count > 1 Then
                If CmpPoint(t2Areas(0), t2Areas(1)) Then
                    t2Areas.Remove(t2Areas(0))
                End If
            End If


            ' Closes the second piece with the point it started from, unless it already ends or
            ' begins there.
            If Not CmpPoint(t2Areas(t2Areas.Count - 1), InPoints2) = True Then
                If Not (CmpPoint(t2Areas(0), InPoints2)) Then
                    t2Areas.Add(InPoints2)
                End If
            End If
        Else
            If InPoints2.tempdbl < InPoints1.tempdbl Then

                If t2Areas.Count = 0 Then t2Areas.Add(InPoints2)

                tIPntPList = VertizesBetween(tArea, InPoints2.tempdbl + 1, InPoints1.tempdbl, InPoints2.tempdbl, False, True, False)
                If Not tIPntPList Is Nothing Then
                    If CmpPoint(tIPntPList(tIPntPList.Count - 1), t2Areas(t2Areas.Count - 1)) Then
                        tIPntPList.Reverse()
                    End If
                    For Each tIPnt As TORTERIOPoint In tIPntPList
                        t2Areas.Add(tIPnt)
                    Next

                End If

                If t2Areas.Count > 1 Then
                    If CmpPoint(t2Areas(0), t2Areas(1)) Then
                        t2Areas.Remove(t2Areas(0))
                    End If
                End If


                If Not CmpPoint(t2Areas(t2Areas.Count - 1), InPoints1) = True Then
                    If Not (CmpPoint(t2Areas(0), InPoints1)) Then
                        t2Areas.Add(InPoints1)
                    End If
                End If

            End If
        End If

        ' With a cut path, its interior points are appended to both pieces; the first and last
        ' points are left out because they are the cut points. The path is oriented so that it
        ' continues from the end of each piece.
        If Not tInLinePoints Is Nothing Then

            Dim tp1, tp2 As TORTERIOPoint
            tp1 = tInLinePoints(0)
            tp2 = tInLinePoints(tInLinePoints.Count - 1)
            Dim p1 As TORTERIOPoint = IIf(CmpPoint(tp1, tp2), tInLinePoints(tInLinePoints.Count - 2), tInLinePoints(tInLinePoints.Count - 1))

            If t2Areas.Count = 0 Then t2Areas.Add(tInLinePoints(0))

            ' If the piece's end is farther from the path's start than the piece's start is, the
            ' path is reversed so it runs back towards the piece's start. Reversal changes the
            ' caller's list, so the first piece below sees the order left here.
            If GetDist2d(t2Areas(t2Areas.Count - 1), tInLinePoints(0)) > GetDist2d(t2Areas(0), tInLinePoints(0)) Then
                tInLinePoints.Reverse()
            Else
                'Turn the line if necessary
                If t2Areas.Count > 1 AndAlso tInLinePoints.Count > 1 Then
                    tp1 = tInLinePoints(0)
                    tp2 = tInLinePoints(tInLinePoints.Count - 1)
                    ' A closed path has equal ends, so distance cannot orient it. The path is
                    ' appended to a trial copy, and if the copy's total turning is not a single
                    ' turn (Loop_Find), the path is reversed.
                    If CmpPoint(tp1, tp2) = True Then

                        Dim tTempArea2 As TORTERIOPointList = t2Areas.clonepar
                        For tt As Integer = 1 To tInLinePoints.Count - 2
                            tTempArea2.Add(tInLinePoints(tt))
                        Next
                        PolygonVertizesCorrection(tTempArea2)

                        If Loop_Find(tTempArea2) Then
                            tInLinePoints.Reverse()
                        End If
                    End If

                End If

            End If

            For tp As Integer = 1 To tInLinePoints.Count - 2
                t2Areas.Add(tInLinePoints(tp))
            Next

            tp1 = tInLinePoints(0)
            tp2 = tInLinePoints(tInLinePoints.Count - 1)


            p1 = IIf(CmpPoint(tp1, tp2), tInLinePoints(tInLinePoints.Count - 2), tInLinePoints(tInLinePoints.Count - 1))

            If GetDist2d(t1Areas(t1Areas.Count - 1), tInLinePoints(0)) > GetDist2d(t1Areas(0), tInLinePoints(0)) Then
                tInLinePoints.Reverse()
            Else
                'Turn the line if necessary
                If t1Areas.Count > 1 AndAlso tInLinePoints.Count > 1 Then
                    tp1 = tInLinePoints(0)
                    tp2 = tInLinePoints(tInLinePoints.Count - 1)

                    If CmpPoint(tp1, tp2) = True Then

                        Dim tTempArea1 As TORTERIOPointList = t1Areas.clonepar
                        For tl As Integer = 1 To tInLinePoints.Count - 2
                            tTempArea1.Add(tInLinePoints(tl))
                        Next
                        PolygonVertizesCorrection(tTempArea1)

                        If Loop_Find(tTempArea1) Then
                            tInLinePoints.Reverse()
                        End If
                    End If

                End If

            End If

            For tp As Integer = 1 To tInLinePoints.Count - 2
                t1Areas.Add(tInLinePoints(tp))
            Next
        End If

        ' Both pieces are closed and stripped of there-and-back spikes, then returned as a pair
        ' with the first piece first.
        If Not t1Areas.Count = 0 AndAlso Not t2Areas.Count = 0 Then

            AreaCut = New List(Of TORTERIOPointList)
            PolygonVertizesCorrection(t1Areas)
            PolygonVertizesCorrection(t2Areas)
            t1Areas = RemoveSpikesFromPoly(t1Areas)
            t2Areas = RemoveSpikesFromPoly(t2Areas)
            AreaCut.Add(t1Areas)
            AreaCut.Add(t2Areas)

        End If

L0:     If (Err.Number <> 0) Then
            AreaCut = Nothing
            Err.Clear()
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Returns True when the ring's total turning from Loop_Val is not ±2π within Tolerance, which
    ''' AreaCut uses to tell that appending a path made the ring cross itself. A square turns 2π and
    ''' gives False; a figure-eight's turns cancel to about 0 and give True.
    ''' </summary>
    Public Function Loop_Find(vertizes As TORTERIOPointList) As Boolean
        Dim loop0 = Loop_Val(vertizes)
        Dim loop1 = 2 * System.Math.PI
        If Abs(loop0) > loop1 - Tolerance AndAlso Abs(loop0) < loop1 + Tolerance Then
            Loop_Find = False
        Else
            Loop_Find = True
        End If


    End Function

    ''' <summary>
    ''' Sums the signed turn from each edge direction to the next, each folded into [−π, π], then
    ''' adds the turn from the last edge back to the first. For (0,0),(1,0),(1,1),(0,1),(0,0) the
    ''' directions are 0, π/2, π and 3π/2. The turns are 0, π/2, π/2, π/2 and, closing, −3π/2 + 2π =
    ''' π/2, totalling 2π; a clockwise ring gives −2π. Starting from the first edge's own direction
    ''' makes the first turn 0. Needs at least two points.
    ''' </summary>
    Public Function Loop_Val(vertizes As TORTERIOPointList) As Double

        Dim ax As Double = AngleFromXAxis(vertizes(0), vertizes(1))
        Dim ax1 As Double
        Dim ftt As Double = 0
        Dim akt As Double
        For tx As Integer = 0 To vertizes.Count - 2
            ax1 = AngleFromXAxis(vertizes(tx), vertizes(cun(tx, 1, 0, vertizes.Count - 1)))
            akt = (ax1 - ax) 'proper rotation
            If akt > Math.PI Then akt -= 2 * Math.PI Else If akt < -Math.PI Then akt += 2 * PI
            ftt += akt
            ax = ax1
        Next

        ax1 = AngleFromXAxis(vertizes(0), vertizes(1))
        akt = (ax1 - ax) 'proper rotation
        If akt > Math.PI Then akt -= 2 * Math.PI Else If akt < -Math.PI Then akt += 2 * PI


        ftt += akt
        Loop_Val = ftt
    End Function

    ''' <summary>
    ''' Returns the first polygon in CheckAreas with a different ID whose outline matches
    ''' newVertizes in the CmpAreaSoft sense. Returns Nothing when there is none or CheckAreas is
    ''' Nothing.
    ''' </summary>
    Function findEqualPoly(newVertizes As TORTERIOPolygon, CheckAreas As List(Of TORTERIOPolygon)) As TORTERIOPolygon
        findEqualPoly = Nothing
        If Not CheckAreas Is Nothing Then
            For Each tArea In CheckAreas
                If tArea.ID <> newVertizes.ID Then
                    If CmpAreaSoft(tArea.Points, newVertizes.Points) = True Then
                        Return tArea
                    End If
                End If
            Next
        End If
    End Function


    ''' <summary>
    ''' Returns True as soon as the midpoint of an edge of tInArea lies inside tOutArea and off its
    ''' outline. Edges lying along the outline do not count, so an inner ring that only shares
    ''' boundary gives False.
    ''' </summary>
    Private Function AreaInArea(tOutArea As TORTERIOPointList, tInArea As TORTERIOPointList, Optional OutAreaExtents As TORTERIOPointList = Nothing) As Boolean
        AreaInArea = False
        Dim i As Integer

        Dim MidPnt As TORTERIOPoint

        For i = 0 To tInArea.Count - 2
            MidPnt = GetMidPoint(tInArea(i), tInArea(i + 1))
            If PointOnArea(tOutArea, MidPnt) = False Then
                If PointInArea(MidPnt, tOutArea) = True Then
                    AreaInArea = True
                    Exit For
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Keeps only contact points that start or end a jump; tempdbl holds each point's index on the
    ''' area ring and tempstr its index on the line. Consecutive points whose area indices and whose
    ''' line indices both differ by at most 1, or by Count − 1 (the wrap to the closing entry), lie
    ''' where line and area run together, and they are left out. With PntCnt1 10, area indices 2 and
    ''' 9 differ by 7 and both points are kept; indices 2 and 3 are not a jump.
    ''' </summary>
    Public Function FilterUseLessCutPnts(CutPnts As TORTERIOPointList, PntCnt1 As Integer, pntCnt2 As Integer, closedCutLine As Boolean) As TORTERIOPointList
        Try
            If CutPnts.Count < 3 Then
                Return CutPnts
            End If
            Dim NewCutLine As New TORTERIOPointList

            Dim testPnt As TORTERIOPoint
            ' For a closed cut line the comparison starts from the last point, so the pair
            ' wrapping from last to first is tested as well.
            If closedCutLine Then
                testPnt = New TORTERIOPoint(CutPnts(CutPnts.Count - 1).x, CutPnts(CutPnts.Count - 1).y, 0)
                testPnt.tempdbl = CutPnts(CutPnts.Count - 1).tempdbl
                testPnt.tempstr = CutPnts(CutPnts.Count - 1).tempstr
            Else
                testPnt = New TORTERIOPoint(CutPnts(0).x, CutPnts(0).y, 0)
                testPnt.tempdbl = CutPnts(0).tempdbl
                testPnt.tempstr = CutPnts(0).tempstr
            End If

            For i As Integer = 0 To CutPnts.Count - 1
                Dim dxa, dxb As Integer
                ' The absolute differences are stored in Integer variables. tempstr must parse as
                ' a number; otherwise CDbl throws and the catch returns the input unchanged.
                dxa = Abs(testPnt.tempdbl - CutPnts(i).tempdbl)
                dxb = Abs(CDbl(testPnt.tempstr) - CDbl(CutPnts(i).tempstr))
                If (dxa > 1 AndAlso dxa < (PntCnt1 - 1)) OrElse (dxb > 1 AndAlso dxb < (pntCnt2 - 1)) Then
                    If NewCutLine.Count = 0 OrElse CmpPoint(NewCutLine(NewCutLine.Count - 1), testPnt) = False Then NewCutLine.Add(testPnt)
                    NewCutLine.Add(CutPnts(i))
                    testPnt = CutPnts(i)
                Else
                    testPnt = CutPnts(i)
                End If
            Next
            If NewCutLine Is Nothing = True OrElse NewCutLine.Count = 0 Then
                Return CutPnts
            End If
            ' A duplicated closing point at the front is removed, and a result longer than the
            ' input is rejected in favour of the input.
            If CmpPoint(NewCutLine(0), NewCutLine(NewCutLine.Count - 1)) Then NewCutLine.RemoveAt(0)
            If NewCutLine.Count > CutPnts.Count Then
                Return CutPnts
            Else
                Return NewCutLine
            End If


        Catch ex As Exception
            Return CutPnts
        End Try

    End Function

    ''' <summary>
    ''' Cuts the area uArea with the polyline uLine and returns the pieces. Returns Nothing when no
    ''' section of the line crosses the area's interior, or on a runtime error. Steps: clone both
    ''' inputs; record contact points (area index in tempdbl, line index in tempstr) and filter
    ''' them; take the first consecutive pair whose line section passes through the inside; split
    ''' with the private AreaCut; split pieces that now cross themselves; recurse on each piece with
    ''' the same line.
    ''' </summary>
    Public Function AreaCut(ByRef uArea As TORTERIOPointList, ByRef uLine As TORTERIOPointList, Optional ChildstoCut As TORTERIOPointList = Nothing, Optional allchilds As Boolean = False, Optional doCutting As Boolean = False, Optional Depth As Integer = 0) As List(Of TORTERIOPointList)
        ' CutCount is Static, so it keeps counting across all calls and recursion levels; it only
        ' feeds the debug output.
        Static CutCount As Integer

        Dim tArea As TORTERIOPointList = uArea.clonepar
        Dim tLine As TORTERIOPointList = uLine.clonepar


        Dim tIPointList As TORTERIOPointList = New TORTERIOPointList

        Dim j, i As Integer
        Dim InPoint As TORTERIOPoint
        Dim Cnt1 As Integer
        Dim subline As Boolean

        Dim InlinePntsList As TORTERIOPointList
        Dim AreaCutList As List(Of TORTERIOPointList)
        Dim ResChangingCounter As Integer
        Dim tt1, tt2 As TORTERIOPoint
        Dim cnt2 As Integer

        ' subline tells whether the cutting line is closed, which decides how line indices wrap
        ' below.
        tt1 = tLine(0)
        tt2 = tLine(tLine.Count - 1)
        subline = CmpPoint(tt1, tt2)

        On Error GoTo L5

        AreaCut = Nothing

        Dim tCutCounter As Integer = 0

        ' For a closed line, the points are rotated until the start is not strictly inside the
        ' area, at most once per point. Each step shifts every point one place left and sets the
        ' last to the new first, so [p0, p1, p2, p0] becomes [p1, p2, p0, p1] and the ring stays
        ' closed.
        If Tolerance > GetDist2d(tLine(0), tLine(tLine.Count - 1)) Then
            While PointInArea(tLine(0), tArea) = True AndAlso PointOnArea(tArea, tLine(0)) = False AndAlso tCutCounter < tLine.Count
                For i = 1 To tLine.Count - 1
                    tLine(i - 1) = tLine(i)
                Next

                tLine(tLine.Count - 1) = tLine(0)
                tCutCounter += 1
            End While
        End If

        Dim test As String = ""
        For test1 = 0 To tLine.Count - 1
            test = ""
            InPoint = Nothing


            For test2 = 0 To tArea.Count - 1

                ' Intersection mode: each area edge is crossed with each line edge, both wrapping
                ' at the end. A later hit on the same line edge replaces an earlier one in
                ' InPoint, and the index text in test stays empty in this mode.
                If doCutting = True Then
                    InPoint = IntersectionVector(tArea(test2), tArea((test2 + 1) Mod tArea.Count), tLine(test1), tLine((test1 + 1) Mod tLine.Count), False, False, True)
                Else
                    ' Shared-vertex mode: a vertex common to area and line counts as a contact
                    ' only where the next or the previous points of the two differ, i.e. where the
                    ' line leaves or joins the area boundary. Where both neighbours also coincide,
                    ' area and line run together and the vertex is skipped.
                    If CmpPoint(tArea(test2), tLine(test1)) Then
                        If test2 < tArea.Count - 1 AndAlso test1 < tLine.Count - 1 Then
                            If CmpPoint(tArea(test2 + 1), tLine(test1 + 1)) = False Then GoTo L1
                        End If
                        If test2 > 0 AndAlso test1 > 0 AndAlso CmpPoint(tArea(test2 - 1), tLine(test1 - 1)) = False Then GoTo L1
                        Continue For
L1:
                        ' The contact copies the area vertex and records the area index in tempdbl
                        ' and the line index as text in tempstr. test lists every area index that
                        ' matched this line vertex, separated by semicolons.
                        InPoint = New TORTERIOPoint(tArea(test2).x, tArea(test2).y, tArea(test2).z, tArea(test2).rotation)
                        InPoint.tempdbl = test2
                        InPoint.tempstr = test1.ToString
                        test &= CStr(test2) & ";"
                        Continue For

                    End If

                End If
            Next
            If Not InPoint Is Nothing Then
                If test.EndsWith(";") = True Then
                    test = test.Remove(test.Length - 1)
                End If
                ' When one line vertex matched several area vertices, one index is chosen, e.g.
                ' between 0 and 8 in a 9-entry ring whose entry 8 repeats entry 0. For each
                ' candidate, the angle differences between its neighbouring area edges and the
                ' neighbouring line edges are summed for both pairings, and the smaller sum is
                ' kept. The candidate with the lowest score wins.
                Dim strArr As String() = test.Split(";"c)
                If strArr.Length > 1 Then
                    Dim ft As Integer = -1
                    Dim dist As Double = Double.MaxValue
                    For ts As Integer = 0 To strArr.Length - 1
                        Dim ax1 As Double = AngleFromXAxis(InPoint, tArea(cun(CInt(strArr(ts)), -1, 0, tArea.Count - 2)))
                        Dim ax2 As Double = AngleFromXAxis(InPoint, tArea(cun(CInt(strArr(ts)), 1, 0, tArea.Count - 2)))

                        Dim tCnt1 = test1 - 1
                        Dim tCnt2 = test1 + 1
                        ' Neighbours on a closed line wrap around, skipping the closing duplicate.
                        ' At the ends of an open line the missing neighbour gets Double.MaxValue,
                        ' so any pairing that uses it scores too high to win.
                        If subline Then
                            If tCnt1 < 0 Then tCnt1 = tLine.Count - 2
                            If tCnt2 > tLine.Count - 1 Then tCnt2 = 1
                        Else
                            If tCnt1 < 0 Then tCnt1 = -1
                            If tCnt2 > tLine.Count - 1 Then tCnt2 = -1
                        End If

                        Dim ax3, ax4 As Double
                        If tCnt1 >= 0 Then ax3 = AngleFromXAxis(InPoint, tLine(tCnt1)) Else ax3 = Double.MaxValue
                        If tCnt2 >= 0 Then ax4 = AngleFromXAxis(InPoint, tLine(tCnt2)) Else ax4 = Double.MaxValue
                        Dim s1 As Double = Abs(ax1 - ax3)
                        Dim s2 As Double = Abs(ax2 - ax4)
                        Dim s3 As Double = Abs(ax1 - ax4)
                        Dim s4 As Double = Abs(ax2 - ax3)
                        Dim sgg As Double
                        If s1 + s2 > s3 + s4 Then sgg = s3 + s4 Else sgg = s1 + s2
                        If sgg < dist Then
                            dist = sgg
                            ft = CInt(strArr(ts))
                        End If
                    Next

                    InPoint.tempdbl = ft

                End If
                tIPointList.Add(InPoint)
                InPoint = Nothing

            End If
        Next

        ResChangingCounter = -1
        InlinePntsList = Nothing

        If tIPointList.Count > 1 Then

            Dim t1 As TORTERIOPoint = tIPointList(0)
            Dim t2 As TORTERIOPoint = tIPointList(tIPointList.Count - 1)
            ' Drops a last contact that repeats the first unless it is the line's start, so a
            ' closed ring's duplicate does not form a zero-length pair.
            If CmpPoint(t1, t2) = True AndAlso CmpPoint(t1, tLine(0)) = False Then tIPointList.RemoveAt(tIPointList.Count - 1)
        End If
        tIPointList = FilterUseLessCutPnts(tIPointList, tArea.Count, tLine.Count, CmpPoint(tLine(0), tLine(tLine.Count - 1)))
        tt1 = tLine(0)
        tt2 = tLine(tLine.Count - 1)
        Dim lastcutCnt As Integer
        ' For a closed line the last contact also pairs with the first: with four contacts, pairs
        ' 0 to 3 are tried; for an open line, pairs 0 to 2.
        lastcutCnt = tIPointList.Count - CInt(IIf(CmpPoint(tt1, tt2), 1, 2))

        For cnt1 = 0 To lastcutCnt
            Dim tttest As Integer = CInt(tIPointList(cnt1).tempstr)
            ' AndAlso binds tighter than OrElse, so the pair is adjacent either when the next
            ' contact's line index is one higher, or when this one is at Count − 2 and the next at
            ' 0. An adjacent pair is joined by one straight line piece, so its midpoint decides:
            ' it must be strictly inside the area and, by the tighter OT tests, not on its outline
            ' or a vertex.
            If tttest = CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr) - 1 _
               OrElse tttest = tLine.Count - 2 AndAlso CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr) = 0 Then

                InlinePntsList = Nothing

                'The in Line is between in and out point, trying cutting..

                Dim TestPnt As TORTERIOPoint = GetMidPoint(tIPointList(cnt1), tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)))
                If PointInArea(TestPnt, tArea) = True AndAlso PointOnAreaOT(tArea, TestPnt) = False AndAlso PointOnPolyVertizeOT(tArea, TestPnt) = False Then
                    ResChangingCounter = cnt1
                    Exit For
                End If
            Else

                'Its not a "Zero" Cut, both PntCnts are not near arond each other.
                'A Cut is possible, but not sure if the in line goes true the inarea,
                'to proof it, we chrck if inside the Area is minimum 1 Point, if Yes, cut it..

                j = CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr) - CInt(tIPointList(cnt1).tempstr)
                cnt2 = CInt(tIPointList(cnt1).tempstr)
                Dim cnt3 As Integer = CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr)
                If cnt1 = tIPointList.Count - 1 Then
                    j *= -1
                End If

                If j > 0 Then
                    j = cnt2 + 1
                Else
                    If j < 0 Then
                        j = cnt2 - 1
                    Else
                        j = 0
                    End If
                End If

                InlinePntsList = VertizesBetween(tLine, cnt2, cnt3, j, False, subline, True)


                ' The first pair whose line section enters the area decides the cut.
                If LineGoesTrueArea(InlinePntsList, tArea) = True Then
                    ResChangingCounter = cnt1
                    Exit For
                End If

            End If
        Next


        ' A second pass repeats the tests; for closed lines it also tries the section taken the
        ' other way round the ring between the same two contacts.
        If ResChangingCounter = -1 Then
            InlinePntsList = Nothing
            For cnt1 = 0 To tIPointList.Count - tIPointList.Count - CInt(IIf(CmpPoint(tLine(0), tLine(tLine.Count - 1)), 1, 2))
                If CInt(tIPointList(cnt1).tempstr) = CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr) - 1 Then
                    InlinePntsList = Nothing


                    If (PointInArea(GetMidPoint(tIPointList(cnt1), tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1))), tArea) = True _
                        AndAlso PointOnAreaOT(tArea, GetMidPoint(tIPointList(cnt1), tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)))) = False _
                        AndAlso PointOnPolyVertizeOT(tArea, GetMidPoint(tIPointList(cnt1), tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)))) = False) Then
                        ResChangingCounter = cnt1
                        Exit For
                    End If
                    If CmpPoint(tLine(0), tLine(tLine.Count - 1)) = True Then 'if points in the outarea then we must also check this
                        Dim cnt3 As Integer = CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr)
                        cnt2 = CInt(tIPointList(cnt1).tempstr)
                        j = cnt3 - cnt2
                        If j > 0 Then
                            j = cnt3 + 1
                        Else
                            If j < 0 Then
                                j = cnt3 - 1
                            Else
                                j = 0
                            End If
                        End If
                        InlinePntsList = VertizesBetween(tLine, cnt3, cnt2, j, False, subline, True)
                        InlinePntsList.Reverse()
                        If LineGoesTrueArea(InlinePntsList, tArea) = True Then
                            ResChangingCounter = cnt1
                            Exit For
                        End If
                    End If
                Else

                    j = CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr) - CInt(tIPointList(cnt1).tempstr)
                    If j > 0 Then
                        j = CInt(tIPointList(cnt1).tempstr) + 1
                    Else
                        If j < 0 Then
                            j = CInt(tIPointList(cnt1).tempstr) - 1
                        Else
                            j = 0
                        End If

                    End If

                    InlinePntsList = VertizesBetween(tLine, CInt(tIPointList(cnt1).tempstr), CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr), j, False, subline, True)
                    If LineGoesTrueArea(InlinePntsList, tArea) = True Then
                        ResChangingCounter = cnt1
                        Exit For
                    End If
                    If CmpPoint(tLine(0), tLine(tLine.Count - 1)) = True Then 'if points in the outarea then we must also check this

                        Dim cnt3 As Integer = CInt(tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)).tempstr)
                        cnt2 = CInt(tIPointList(cnt1).tempstr)
                        j = cnt3 - cnt2
                        If j > 0 Then
                            j = cnt3 + 1
                        Else
                            If j < 0 Then
                                j = cnt3 - 1
                            Else
                                j = 0
                            End If

                        End If
                        InlinePntsList = VertizesBetween(tLine, cnt3, cnt2, j, False, subline, True)

                        If Not InlinePntsList Is Nothing AndAlso InlinePntsList.Count > 1 Then
                            InlinePntsList.Reverse()
                            If LineGoesTrueArea(InlinePntsList, tArea) = True Then
                                ResChangingCounter = cnt1
                                Exit For
                            End If
                        Else

                            Dim InnerPoint As TORTERIOPoint =
                            GetMidPoint(tIPointList(cnt1), tIPointList(cun(cnt1, 1, 0, tIPointList.Count - 1)))

                            If PointInArea(InnerPoint, tArea) = True AndAlso PointOnArea(tArea, InnerPoint) = False _
                            AndAlso PointOnPolyVertizeOT(tArea, InnerPoint) = False Then

                                ResChangingCounter = cnt1
                                Exit For

                            End If

                        End If

                    End If
                End If
            Next
        End If
        ' No section of the line passes through the area, so the result stays Nothing.
        If ResChangingCounter = -1 Then
            Return AreaCut
        End If

        If Not tIPointList Is Nothing Then
            If tIPointList.Count > 1 Then


                If Not InlinePntsList Is Nothing AndAlso InlinePntsList.Count > 0 Then
                    ' Splits at the chosen pair. Passing the line section makes both pieces follow
                    ' the line rather than a straight edge between the contacts.
                    AreaCutList = AreaCut(tArea, tIPointList(ResChangingCounter + 0), tIPointList(cun(ResChangingCounter, 1, 0, tIPointList.Count - 1)), InlinePntsList)
                Else
                    AreaCutList = AreaCut(tArea, tIPointList(ResChangingCounter + 0), tIPointList(cun(ResChangingCounter, 1, 0, tIPointList.Count - 1)), Nothing)

                End If
                AreaCutList = KillDoubleAreasVert(AreaCutList)
                CutCount += 1
                Debug.Print("Schnitt: " & CutCount)


                If Not AreaCutList Is Nothing AndAlso AreaCutList.Count > 0 Then
                    Dim SplitList As New List(Of TORTERIOPointList)
                    ' A piece can cross itself after the split; SelfCut splits such pieces and its
                    ' parts replace them. For Each reads the collection once, so assigning
                    ' AreaCutList inside the loop does not change which items are visited.
                    For Each cList As TORTERIOPointList In AreaCutList
                        Dim ChList As List(Of TORTERIOPointList) = SelfCut(cList)
                        If ChList Is Nothing OrElse Not ChList.Count > 1 Then
                            SplitList.Add(cList)
                        Else
                            For Each chPoly As TORTERIOPointList In ChList
                                SplitList.Add(chPoly)
                            Next
                        End If
                        AreaCutList = SplitList
                    Next
                End If


                If Not AreaCutList Is Nothing AndAlso AreaCutList.Count > 0 Then
                    For Each cList As TORTERIOPointList In AreaCutList

                        PolygonVertizesCorrection(cList)
                        cList = KilldoublePoints(cList)
                        ' Pieces with area at or below Tolerance are dropped. A piece equal to the
                        ' line or to the area being cut is kept as it is, since cutting it again
                        ' with the same line would repeat this call. Other pieces are cut again
                        ' one level deeper, and a piece with no further cut is kept whole.
                        If CalcArea(cList) > Tolerance Then
                            If Not cmpArea(cList, tLine) AndAlso Not cmpArea(cList, tArea) Then

                                Dim AreaCutList2 As List(Of TORTERIOPointList) = AreaCut(cList, tLine, ChildstoCut, False, doCutting, Depth + 1)
                                If Not AreaCutList2 Is Nothing Then
                                    If AreaCut Is Nothing Then AreaCut = New List(Of TORTERIOPointList)
                                    For Each cList2 As TORTERIOPointList In AreaCutList2
                                        AreaCut.Add(cList2)
                                    Next

                                Else
                                    If AreaCut Is Nothing Then AreaCut = New List(Of TORTERIOPointList)
                                    AreaCut.Add(cList)
                                End If

                            Else
                                If AreaCut Is Nothing Then AreaCut = New List(Of TORTERIOPointList)
                                AreaCut.Add(cList)

                            End If
                        End If

                    Next

                Else
                    If Not AreaCutList Is Nothing AndAlso AreaCutList.Count = 1 Then
                        Return AreaCutList
                    End If
                End If

            End If

        End If

' Any runtime error above arrives here and makes the result Nothing.
L5:

        If (Err.Number <> 0) Then
            AreaCut = Nothing
            Err.Clear()
        End If
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Tests whether the line section, from index 1 on, passes through the area's interior. Returns
    ''' False as soon as an edge midpoint lies outside or on the outline while the vertex before it
    ''' is not an area vertex; otherwise True when at least one vertex or midpoint was inside. The
    ''' loop stops once LGIdx reaches Count − 2 but runs at least once: a 5-point section checks
    ''' vertices 1 and 2, a 3-point section only vertex 1 and the midpoint of 1 and 2.
    ''' </summary>
    Private Function LineGoesTrueArea(tLine As TORTERIOPointList, tArea As TORTERIOPointList) As Boolean
        Dim LGIdx As Integer = 1 'Point Idx from start, we shift to middle points distance
        Dim InTrueLine As Boolean = True

        Dim InAreaPnts As Integer = 0

        Dim t2 As TORTERIOPoint
        LineGoesTrueArea = False

        ' A Nothing or single-point section cannot cross anything.
        If tLine Is Nothing OrElse tLine.Count <= 1 Then
            Exit Function
        End If
        While InTrueLine = True

            If tLine.Count > 2 Then
                t2 = GetMidPoint(tLine(LGIdx), tLine(LGIdx + 1))
            Else

                t2 = GetMidPoint(tLine(0), tLine(1))

            End If


            ' A vertex strictly inside the area, and not on one of its vertices, counts at once
            ' without checking the midpoint.
            If PointInArea(tLine(LGIdx), tArea) = True Then
                If PointOnPolyVertize(tArea, tLine(LGIdx)) = False Then
                    GoTo L1 'Point should not be on Area Vertize
                End If
            End If
            If Not (PointInArea(t2, tArea) = True AndAlso PointOnArea(tArea, t2) = False) Then
                If PointOnPolyVertize(tArea, tLine(LGIdx)) = False Then
                    LineGoesTrueArea = False
                    Exit Function ' if Point2 is out of the Area, wrong cut, or the MiddlePoint of the Line...
                End If
            Else
L1:             InAreaPnts += 1
            End If


            LGIdx += 1
            If LGIdx >= tLine.Count - 2 Then
                InTrueLine = False
            End If

        End While
        If InAreaPnts > 0 Then LineGoesTrueArea = True
    End Function

    ''' <summary>
    ''' Points match when their planar distance is strictly below Tolerance; z is ignored.
    ''' </summary>
    Public Function CmpPoint(ByRef Pnt1 As TORTERIOPoint, ByRef Pnt2 As TORTERIOPoint) As Boolean
        Dim dist As Double = GetDist2d(Pnt1, Pnt2)

        Return dist < Tolerance

    End Function
    ''' <summary>
    ''' Tighter match on an axis-aligned box of half-width Tolerance / 10, bounds included: with
    ''' Tolerance 0.01, x and y may each differ by up to 0.001.
    ''' </summary>
    Public Function CmpPointOT(Pnt1 As TORTERIOPoint, Pnt2 As TORTERIOPoint) As Boolean

        Dim dist2 As Double = Tolerance / 10
        CmpPointOT = (Pnt1.x - dist2) <= Pnt2.x AndAlso (Pnt1.x + dist2 >= Pnt2.x) AndAlso ((Pnt1.y - dist2) <= Pnt2.y) AndAlso ((Pnt1.y + dist2) >= Pnt2.y)
    End Function

    ''' <summary>
    ''' Steps index a by d inside [gu, go] and wraps to the other bound when it leaves the range:
    ''' cun(5, 1, 0, 5) = 0 and cun(0, −1, 0, 5) = 5. The wrap lands on the bound itself, so steps
    ''' larger than 1 do not wrap by their remainder.
    ''' </summary>
    Private Function cun(a As Integer, d As Integer, gu As Integer, go As Integer) As Integer
        cun = a + d
        If cun > go Then cun = gu Else If cun < gu Then cun = go
    End Function
    ''' <summary>
    ''' Returns the direction from p1 to p2 in [0, 2π) by correcting the arctangent for the
    ''' quadrant: (−1, −1) gives π/4 + π = 5π/4, and (1, −1) gives −π/4 + 2π = 7π/4. The positive x
    ''' direction with DeltaY 0, and identical points, match none of the cases and return the
    ''' function's default value 0.
    ''' </summary>
    Public Function AngleFromXAxis(p1 As TORTERIOPoint, p2 As TORTERIOPoint) As Double
        Dim ReVal As Double
        Dim DeltaX, DeltaY As Double


        DeltaX = p2.x - p1.x
        DeltaY = p2.y - p1.y

        If Not DeltaX = 0 Then
            ReVal = Math.Atan(DeltaY / DeltaX)

        End If
        If DeltaX = 0 AndAlso DeltaY > 0 Then
            Return Math.PI / 2
        End If

        If DeltaX = 0 AndAlso DeltaY < 0 Then
            Return Math.PI * 3 / 2
        End If


        If DeltaY = 0 AndAlso DeltaX < 0 Then
            Return Math.PI
        End If

        If DeltaX > 0 AndAlso DeltaY > 0 Then
            Return ReVal
        End If
        If DeltaX < 0 AndAlso DeltaY > 0 Then
            Return ReVal + Math.PI
        End If
        If DeltaX < 0 AndAlso DeltaY < 0 Then
            Return ReVal + Math.PI
        End If
        If DeltaX > 0 AndAlso DeltaY < 0 Then
            Return ReVal + 2 * Math.PI
        End If
    End Function


    ''' <summary>
    ''' Makes two rings share vertices wherever they touch. For every edge of the first ring against
    ''' every edge of the second, it finds a contact point (a vertex of one lying inside an edge of
    ''' the other, or a crossing of the two edges) and inserts it into both rings in order along the
    ''' edge. New crossing points get tempdbl −1 so KilldoublePointsONeg prefers them, and both
    ''' ByRef lists are replaced with the results. Returns 0 without contacts, otherwise 1, raised
    ''' to 2 and kept there once an inserted point differs from the endpoints of the edges involved.
    ''' </summary>
    Function AddAlignmentPoints(ByRef ArVert1Ext As TORTERIOPointList, ByRef ArVert2Ext As TORTERIOPointList) As Integer

        Dim i, i2 As Integer
        Dim tlst As TORTERIOPointList = Nothing
        Dim EtherX, toInsert, tp1 As TORTERIOPoint

        AddAlignmentPoints = 0
        Dim AreaVert1 As TORTERIOPointList = New TORTERIOPointList
        Dim AreaVert2 As TORTERIOPointList = New TORTERIOPointList
        Dim tAreaVert1 As TORTERIOPointList = New TORTERIOPointList
        ' tempstr of every input point is cleared because it serves below as the "X" marker of
        ' inserted points.
        For Each ptp As TORTERIOPoint In ArVert1Ext
            ptp.tempstr = ""
            AreaVert1.Add(ptp)
        Next

        For Each ptp As TORTERIOPoint In ArVert2Ext
            ptp.tempstr = ""
            AreaVert2.Add(ptp)
        Next

        ' The second ring's last point is re-appended after each rebuild if the rebuilt list does
        ' not end there, keeping the ring's end in place.
        Dim tCntArea1 As TORTERIOPoint = AreaVert2(AreaVert2.Count - 1)

        ' Any exception ends the method with the count reached so far; the ByRef lists are only
        ' replaced after both loops finish.
        Try


            If (AreaVert1 Is Nothing = False AndAlso AreaVert1.Count >= 2) Then
                If (AreaVert2 Is Nothing = False AndAlso Not AreaVert2.Count < 2) Then



                    ' The first ring is rebuilt point by point into tAreaVert1. The second ring is
                    ' rebuilt into tlst for every edge of the first, so points inserted for one
                    ' edge are present when the next edge is tested.
                    For i = 0 To AreaVert1.Count - 1
                        Dim tavp1 As TORTERIOPoint = AreaVert1(i)
                        Dim tavp2 As TORTERIOPoint = AreaVert1((i + 1) Mod AreaVert1.Count)
                        tAreaVert1.Add(New TORTERIOPoint(tavp1.x, tavp1.y, tavp1.z))

                        tlst = New TORTERIOPointList

                        For i2 = 0 To AreaVert2.Count - 1
                            Dim tipavp1 = AreaVert2(i2)
                            Dim tipavp2 = AreaVert2((i2 + 1) Mod AreaVert2.Count)
                            tlst.Add(tipavp1.clone())
                            Dim ether As TORTERIOPoint
                            ether = Nothing : EtherX = Nothing
                            Dim NewExtInLine = False
                            ' Three kinds of contact, tried in order. First: the start of the
                            ' first-ring edge lies on the second-ring edge, away from its ends.
                            ' Second: the start of the second-ring edge lies on the first-ring
                            ' edge. Third: the edges cross; that crossing is computed at a tenfold
                            ' tighter tolerance and checked again on both edges.
                            If NormalDist(tipavp1, tipavp2, tavp1, EtherX, True) < Tolerance AndAlso EtherX IsNot Nothing _
                                AndAlso PointOnLine(tipavp1, tipavp2, EtherX) AndAlso PointOnLine(tavp1, tavp2, EtherX) _
                                AndAlso CmpPoint(tipavp1, EtherX) = False AndAlso CmpPoint(tipavp2, EtherX) = False Then
                                ether = tavp1.clone
                            ElseIf NormalDist(tavp1, tavp2, tipavp1, EtherX, True) < Tolerance AndAlso EtherX IsNot Nothing _
                                AndAlso PointOnLine(tavp1, tavp2, EtherX) AndAlso PointOnLine(tipavp1, tipavp2, EtherX) _
                                AndAlso CmpPoint(tavp1, EtherX) = False AndAlso CmpPoint(tavp2, EtherX) = False Then
                                ether = tipavp1.clone
                            Else

                                If PossibleIntersection(tipavp1, tipavp2, tavp1, tavp2, True, False, True) Then


                                    Tolerance /= 10
                                    ether = IntersectionVector(tipavp1, tipavp2, tavp1, tavp2, False, False, False)
                                    Tolerance *= 10

                                    If Not (ether Is Nothing) Then
                                        If Not (PointOnLine(tipavp1, tipavp2, ether) AndAlso PointOnLine(tavp1, tavp2, ether)) Then ether = Nothing ' Second   validation

                                    End If

                                    If Not ether Is Nothing Then
                                        ether = ether.clone
                                        NewExtInLine = True
                                    End If
                                End If

                            End If


                            ' Identical edges, in either direction, give no contact.
                            If ((CmpPoint(tavp1, tipavp1) = False OrElse CmpPoint(tavp2, tipavp2) = False) AndAlso (CmpPoint(tavp1, tipavp2) = False OrElse CmpPoint(tavp2, tipavp1) = False)) Then
                                If Not ether Is Nothing Then

                                    ' The contact is snapped to an existing vertex of either ring
                                    ' within Tolerance, so both rings receive exactly the same
                                    ' coordinates.
                                    tp1 = GetPointWithinTolerance(ether, AreaVert2)

                                    If tp1 Is Nothing Then tp1 = GetPointWithinTolerance(ether, AreaVert1)
                                    If tp1 Is Nothing Then tp1 = ether
                                    If AddAlignmentPoints < 2 Then AddAlignmentPoints = 1
                                    tp1.tempstr = "X"


                                    ' When the last entry is already an inserted contact, several
                                    ' contacts fall on this edge. The search walks back to the
                                    ' last unmarked point (the edge start) and inserts the new
                                    ' contact among the marked ones by distance from it: [S, X at
                                    ' distance 5] plus a new contact at distance 2 becomes [S,
                                    ' new, X].
                                    If Not CmpPoint(tlst(tlst.Count - 1), ether) Then
                                        If tlst.Count > 0 AndAlso tlst(tlst.Count - 1).tempstr = "X" Then

                                            Dim toInsertIndex As Integer = 0
                                            Dim disttotest As Double

                                            Do Until tlst.Count - 1 - toInsertIndex = 0 OrElse tlst(tlst.Count - 1 - toInsertIndex).tempstr <> "X"
                                                toInsertIndex += 1
                                            Loop
                                            'end search for the last non "X" Point
                                            EtherX = tlst(IIf(tlst.Count - 1 - toInsertIndex < 0, tlst.Count - 1, tlst.Count - 1 - toInsertIndex))
                                            toInsertIndex = 0
                                            disttotest = GetDist2d(tp1, EtherX)
                                            Do While tlst(tlst.Count - 1 - toInsertIndex).tempstr = "X" AndAlso GetDist2d(tlst(tlst.Count - 1 - toInsertIndex), EtherX) > disttotest

                                                toInsertIndex += 1
                                            Loop

                                            toInsert = New TORTERIOPoint(tp1.x, tp1.y, tp1.z)
                                            toInsert.tempstr = "X"
                                            If NewExtInLine = True Then toInsert.tempdbl = -1

                                            tlst.Insert(tlst.Count - toInsertIndex, toInsert)
                                            If AddAlignmentPoints < 2 Then
                                                AddAlignmentPoints = IIf(CmpPoint(toInsert, tipavp1) OrElse CmpPoint(toInsert, tipavp2), 1, 2)
                                            End If
                                        Else
                                            toInsert = New TORTERIOPoint(tp1.x, tp1.y, tp1.z)
                                            toInsert.tempstr = "X"
                                            If NewExtInLine = True Then toInsert.tempdbl = -1

                                            tlst.Add(toInsert)

                                            If AddAlignmentPoints < 2 Then AddAlignmentPoints = IIf(CmpPoint(toInsert, tipavp1) OrElse CmpPoint(toInsert, tipavp2), 1, 2)
                                        End If
                                    Else
                                        ' The contact coincides with the last entry; a new
                                        ' crossing replaces that entry, keeping its marker and
                                        ' taking tempdbl −1.
                                        If NewExtInLine = True Then
                                            toInsert = New TORTERIOPoint(tp1.x, tp1.y, tp1.z)
                                            toInsert.tempstr = tlst(tlst.Count - 1).tempstr

                                            toInsert.tempdbl = -1
                                            tlst.RemoveAt(tlst.Count - 1)

                                            tlst.Add(toInsert)
                                        End If
                                    End If

                                    ' The same ordered insertion along the edge, applied to the
                                    ' rebuilt first ring.
                                    If Not CmpPoint(tAreaVert1(tAreaVert1.Count - 1), ether) Then
                                        If tAreaVert1.Count > 0 AndAlso tAreaVert1(tAreaVert1.Count - 1).tempstr = "X" Then
                                            If AddAlignmentPoints < 2 Then AddAlignmentPoints = 1
                                            Dim toInsertIndex As Integer = 0
                                            Do Until tAreaVert1(tAreaVert1.Count - 1 - toInsertIndex).tempstr <> "X"
                                                toInsertIndex += 1
                                            Loop
                                            EtherX = tAreaVert1(tAreaVert1.Count - 1 - toInsertIndex)
                                            toInsertIndex = 0
                                            Dim disttotest As Double = GetDist2d(tp1, EtherX)
                                            Do While tAreaVert1(tAreaVert1.Count - 1 - toInsertIndex).tempstr = "X" AndAlso GetDist2d(tAreaVert1(tAreaVert1.Count - 1 - toInsertIndex), EtherX) > disttotest

                                                toInsertIndex += 1
                                            Loop
                                            'end search for the last non "X" Point

                                            toInsert = New TORTERIOPoint(tp1.x, tp1.y, tp1.z)
                                            toInsert.tempstr = "X"

                                            If NewExtInLine = True Then toInsert.tempdbl = -1
                                            tAreaVert1.Insert(tAreaVert1.Count - toInsertIndex, toInsert)
                                            If AddAlignmentPoints < 2 Then AddAlignmentPoints = IIf(CmpPoint(toInsert, tipavp1) OrElse CmpPoint(toInsert, tipavp2), 1, 2)
                                            If AddAlignmentPoints < 2 Then AddAlignmentPoints = IIf(CmpPoint(toInsert, tavp1) OrElse CmpPoint(toInsert, tavp2), 1, 2)

                                        Else
                                            toInsert = New TORTERIOPoint(tp1.x, tp1.y, tp1.z)
                                            toInsert.tempstr = "X"
                                            If NewExtInLine = True Then toInsert.tempdbl = -1

                                            tAreaVert1.Add(toInsert)
                                            If AddAlignmentPoints < 2 Then AddAlignmentPoints = IIf(CmpPoint(toInsert, tavp1) OrElse CmpPoint(toInsert, tavp2), 1, 2)
                                        End If
                                    Else
                                        If NewExtInLine = True Then
                                            toInsert = New TORTERIOPoint(tp1.x, tp1.y, tp1.z)
                                            toInsert.tempstr = tAreaVert1(tAreaVert1.Count - 1).tempstr
                                            toInsert.tempdbl = -1
                                            tAreaVert1.RemoveAt(tAreaVert1.Count - 1)
                                            tAreaVert1.Add(toInsert)
                                        End If
                                    End If

                                End If

                            End If


                        Next
                        AreaVert2 = tlst
                        If AreaVert2.Count = 0 OrElse Tolerance < GetDist2d(AreaVert2(AreaVert2.Count - 1), tCntArea1) Then
                            AreaVert2.Add(New TORTERIOPoint(tCntArea1.x, tCntArea1.y, tCntArea1.z))
                        End If
                    Next
                    ' Closes the rebuilt first ring with its original last point.
                    tAreaVert1.Add(AreaVert1(AreaVert1.Count - 1))
                    Dim tlp1 As TORTERIOPoint = ArVert1Ext(ArVert1Ext.Count - 1)

                    Dim tlp2 As TORTERIOPoint = ArVert2Ext(ArVert2Ext.Count - 1)


                    ArVert1Ext = New TORTERIOPointList
                    ArVert2Ext = New TORTERIOPointList
                    AreaVert1 = tAreaVert1

                    ' Duplicates are merged at a hundredth of Tolerance, so only points at
                    ' practically the same place collapse, and crossing points with tempdbl −1
                    ' win.
                    Tolerance /= 100

                    AreaVert1 = KilldoublePointsONeg(AreaVert1)
                    AreaVert2 = KilldoublePointsONeg(AreaVert2)
                    Tolerance *= 100
                    ' Copies back and clears markers, stopping at the first point after the start
                    ' that matches the ring's original last point; anything collected beyond the
                    ' ring's end is dropped.
                    For Each pPnt As TORTERIOPoint In AreaVert1
                        pPnt.tempstr = ""
                        ArVert1Ext.Add(pPnt)
                        If ArVert1Ext.Count > 1 AndAlso CmpPoint(ArVert1Ext(ArVert1Ext.Count - 1), tlp1) = True Then
                            Exit For
                        End If
                    Next
                    For Each pPnt As TORTERIOPoint In AreaVert2
                        pPnt.tempstr = ""
                        ArVert2Ext.Add(pPnt)
                        If ArVert2Ext.Count > 1 AndAlso CmpPoint(ArVert2Ext(ArVert2Ext.Count - 1), tlp2) = True Then
                            Exit For
                        End If
                    Next

                End If
            End If
        Catch ex As Exception
        End Try


    End Function


    ''' <summary>
    ''' Returns the first vertex within Tolerance of tPnt, or Nothing.
    ''' </summary>
    Private Function GetPointWithinTolerance(tPnt As TORTERIOPoint, tPoly As TORTERIOPointList) As TORTERIOPoint
        GetPointWithinTolerance = Nothing
        For i1 As Integer = 0 To tPoly.Count - 1
            If CmpPoint(tPnt, tPoly(i1)) = True Then
                Return tPoly(i1)
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns True when Pnt lies on segment g1–g2. Pnt must first be inside the segment's box
    ''' widened by Tolerance, and then have a slope equal within Tolerance, lie on an axis-parallel
    ''' segment, or sit at an endpoint. Double division by zero gives infinity, so two vertical
    ''' slopes match through IsInfinity. Pnt equal to g1 gives 0/0 = NaN, which no comparison
    ''' accepts, leaving it to the CmpPoint checks. With g1 (0,0), g2 (2,2) and Pnt (1, 1.00005),
    ''' slopes 1 and 1.00005 match for Tolerance 0.001.
    ''' </summary>
    Public Function PointOnLine(g1 As TORTERIOPoint, g2 As TORTERIOPoint, Pnt As TORTERIOPoint) As Boolean
        If CmpBE(g1.x, g2.x, Pnt.x) = True AndAlso CmpBE(g1.y, g2.y, Pnt.y) = True Then

            Dim lgw As Double = (g2.y - g1.y) / (g2.x - g1.x)

            Dim ltw As Double = (Pnt.y - g1.y) / (Pnt.x - g1.x)
            If CmpVal(lgw, ltw) = True OrElse (Double.IsInfinity(lgw) AndAlso Double.IsInfinity(ltw)) Then Return True
            If CmpVal(g1.x, g2.x) = True AndAlso CmpVal(Pnt.x, g2.x) = True AndAlso CmpBE(g1.y, g2.y, Pnt.y) = True Then Return True
            If CmpVal(g1.y, g2.y) = True AndAlso CmpVal(Pnt.y, g2.y) = True AndAlso CmpBE(g1.x, g2.x, Pnt.x) = True Then Return True

            If CmpPoint(g1, Pnt) Then Return True
            If CmpPoint(g2, Pnt) Then Return True
        End If
    End Function

    ''' <summary>
    ''' Same test as PointOnLine with Tolerance divided by 10 for the duration, so every helper it
    ''' calls sees the smaller value; Tolerance is multiplied back before returning.
    ''' </summary>
    Public Function PointOnLineOT(g1 As TORTERIOPoint, g2 As TORTERIOPoint, Pnt As TORTERIOPoint) As Boolean
        Tolerance /= 10
        Dim ReVal = False
        If CmpBE(g1.x, g2.x, Pnt.x) = True AndAlso CmpBE(g1.y, g2.y, Pnt.y) = True Then

            Dim lgw As Double = (g2.y - g1.y) / (g2.x - g1.x)

            Dim ltw As Double = (Pnt.y - g1.y) / (Pnt.x - g1.x)
            If CmpVal(lgw, ltw) = True OrElse (Double.IsInfinity(lgw) AndAlso Double.IsInfinity(ltw)) Then
                ReVal = True
            ElseIf CmpVal(g1.x, g2.x) = True AndAlso CmpVal(Pnt.x, g2.x) = True AndAlso CmpBE(g1.y, g2.y, Pnt.y) = True Then
                ReVal = True
            ElseIf CmpVal(g1.y, g2.y) = True AndAlso CmpVal(Pnt.y, g2.y) = True AndAlso CmpBE(g1.x, g2.x, Pnt.x) = True Then
                ReVal = True
            Else
                ReVal = (CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt))

            End If

        End If
        Tolerance *= 10
        PointOnLineOT = ReVal
    End Function


    ''' <summary>
    ''' Collapses consecutive points within Tolerance into one. When the later of two matching
    ''' points has tempdbl −1 (a crossing added by AddAlignmentPoints), it replaces the kept one.
    ''' Returns a new list, or Nothing for Nothing input or on an exception.
    ''' </summary>
    Public Function KilldoublePointsONeg(vertizes As TORTERIOPointList) As TORTERIOPointList
        Try
            Dim RestVert As New TORTERIOPointList
            If vertizes Is Nothing Then Return Nothing

            For Each pvor In vertizes
                If RestVert.Count = 0 Then
                    RestVert.Add(pvor)
                ElseIf CmpPoint(RestVert(RestVert.Count - 1), pvor) = True Then
                    If pvor.tempdbl = -1 Then
                        RestVert.RemoveAt(RestVert.Count - 1)
                        RestVert.Add(pvor)
                    End If

                Else
                    RestVert.Add(pvor)
                End If

            Next
            Return RestVert
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Removes each point within Tolerance of the last kept one, keeping the first of each run,
    ''' into a new list. The first and last entries of a closed ring are not neighbours in the list,
    ''' so the closing point survives. With OnlyLastTwo only the final entry is checked and removed
    ''' from the given list itself, which is then returned; that path needs at least two points,
    ''' otherwise the exception yields Nothing.
    ''' </summary>
    Public Function KilldoublePoints(vertizes As TORTERIOPointList, Optional OnlyLastTwo As Boolean = False) As TORTERIOPointList


        Try
            Dim RestVert As New TORTERIOPointList
            If vertizes Is Nothing Then Return Nothing
            If OnlyLastTwo = True Then
                If CmpPoint(vertizes(vertizes.Count - 2), vertizes(vertizes.Count - 1)) Then
                    vertizes.RemoveAt(vertizes.Count - 1)
                End If
                RestVert = vertizes
            Else
                Dim i As Integer = 0
                For Each pvor In vertizes
                    i += 1
                    If RestVert.Count = 0 OrElse CmpPoint(pvor, RestVert(RestVert.Count - 1)) = False Then
                        RestVert.Add(pvor)
                    End If

                Next
            End If


            Return RestVert
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the point at distance dist to the left of direction PointRotation, along
    ''' PointRotation + π/2: rotation 0 and dist 3 move the point 3 up. CSng narrows the coordinates
    ''' to single precision.
    ''' </summary>
    Public Function PointNormalDist(P1 As TORTERIOPoint, PointRotation As Double, dist As Double) As TORTERIOPoint
        Dim newPoint As TORTERIOPoint
        newPoint = New TORTERIOPoint(CSng(P1.x + (dist * Math.Cos(PointRotation + PI / 2))), CSng(P1.y + (dist * Math.Sin(PointRotation + PI / 2))))

        Return newPoint
    End Function
    ''' <summary>
    ''' Cheap filter before IntersectionVector. If two segments touch, every endpoint of one is
    ''' within the sum of both lengths of every endpoint of the other, so a larger endpoint distance
    ''' rules out contact. True only means contact is not ruled out.
    ''' </summary>
    Private Function PossibleIntersection(g11 As TORTERIOPoint, g12 As TORTERIOPoint, g21 As TORTERIOPoint, g22 As TORTERIOPoint, Optional Ext1 As Boolean = True, Optional Ext2 As Boolean = False, Optional GetEndpoints As Boolean = True) As Boolean
        Dim Dist1 As Double = GetDist2d(g11, g12)
        Dist1 += GetDist2d(g21, g22)

        If GetDist2d(g11, g21) > Dist1 Then Return False
        If GetDist2d(g11, g22) > Dist1 Then Return False
        If GetDist2d(g12, g21) > Dist1 Then Return False
        If GetDist2d(g11, g22) > Dist1 Then Return False
        Return True

    End Function


    ''' <summary>
    ''' Values match when they differ by strictly less than Tolerance.
    ''' </summary>
    Public Function CmpVal(Val1 As Double, Val2 As Double) As Boolean
        CmpVal = (Val1 > Val2 - Tolerance) AndAlso (Val1 < Val2 + Tolerance)
    End Function

    ''' <summary>
    ''' Same segment in either direction, endpoint by endpoint.
    ''' </summary>
    Public Function cmpLines(P11 As TORTERIOPoint, P12 As TORTERIOPoint, P21 As TORTERIOPoint, P22 As TORTERIOPoint) As Boolean
        cmpLines = (CmpPoint(P11, P21) AndAlso CmpPoint(P12, P22)) OrElse (CmpPoint(P11, P22) AndAlso CmpPoint(P12, P21))
    End Function

    ''' <summary>
    ''' True when CheckVal lies between Val1 and Val2, in either order, with the range widened by
    ''' Tolerance at both ends: CmpBE(5, 1, 0.9995) with Tolerance 0.001 is True.
    ''' </summary>
    Public Function CmpBE(Val1 As Double, Val2 As Double, CheckVal As Double) As Boolean
        If Val1 < Val2 Then
            If (CheckVal > Val1 - Tolerance AndAlso CheckVal < Val2 + Tolerance) Then
                Return True
            End If
        Else
            If (CheckVal < Val1 + Tolerance AndAlso CheckVal > Val2 - Tolerance) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' As CmpBE with the range widened by twice the tolerance; NormalDist uses it as a quick box
    ''' prefilter.
    ''' </summary>
    Public Function CmpBEDoubleTol(Val1 As Double, Val2 As Double, CheckVal As Double) As Boolean
        If Val1 < Val2 Then
            If (CheckVal > Val1 - 2 * Tolerance AndAlso CheckVal < Val2 + 2 * Tolerance) Then
                Return True
            End If
        Else
            If (CheckVal < Val1 + 2 * Tolerance AndAlso CheckVal > Val2 - 2 * Tolerance) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the perpendicular distance from Pnt to segment gp1–gp2 and puts the foot of the
    ''' perpendicular in vPoint. Returns −1 with vPoint Nothing when the foot falls outside the
    ''' segment. The foot is where a unit-length perpendicular through Pnt, extended, meets the
    ''' segment. For segment (0,0)–(10,0), Pnt (3,4) has foot (3,0) and distance 4; Pnt (12,4) has
    ''' foot (12,0), off the segment, and gives −1. With inTol, points outside the segment's box
    ''' widened by 2·Tolerance return −1 at once.
    ''' </summary>
    Public Function NormalDist(ByRef gp1 As TORTERIOPoint, ByRef gp2 As TORTERIOPoint, ByRef Pnt As TORTERIOPoint, ByRef vPoint As TORTERIOPoint, Optional inTol As Boolean = False) As Double
        If inTol AndAlso (CmpBEDoubleTol(gp1.x, gp2.x, Pnt.x) = False) Then vPoint = Nothing : Return -1
        If inTol AndAlso (CmpBEDoubleTol(gp1.y, gp2.y, Pnt.y) = False) Then vPoint = Nothing : Return -1

        Dim t2Point As TORTERIOPoint
        Dim t3Width As Double

        t3Width = AngleFromXAxis(gp1, gp2) + PI / 2

        t2Point = Polarpoint(Pnt, t3Width, 1)

        vPoint = IntersectionVector(Pnt, t2Point, gp1, gp2, True, False, False)
        If Not vPoint Is Nothing Then
            If PointOnLine(gp1, gp2, vPoint) = True Then
                Return GetDist2d(Pnt, vPoint)
            Else
                vPoint = Nothing
                Return -1
            End If
        Else
            Return -1
        End If

    End Function


    ''' <summary>
    ''' Returns the point at distance d from P in direction w, in radians from the x axis; z is 0.
    ''' </summary>
    Public Function Polarpoint(P As TORTERIOPoint, w As Double, d As Double) As TORTERIOPoint
        Dim ret As New TORTERIOPoint(0, 0, 0)

        ret.x = P.x + (Math.Cos(w) * d)
        ret.y = P.y + (Math.Sin(w) * d)
        Return (ret)
    End Function

    ''' <summary>
    ''' Returns the crossing of segment g11–g12 with segment g21–g22 as a new point, or Nothing. It
    ''' solves for Dist1, the fraction along the first segment (0 at g11, 1 at g12), and N2, the
    ''' fraction along the second. Ext1 and Ext2 let the crossing lie beyond the respective segment;
    ''' otherwise it must lie within it, allowing Tolerance as a length. For (0,0)–(4,0) and
    ''' (1,−1)–(1,1): Nd = 2, N1 = 1, N2 = 0.5 and Dist1 = 0.25, giving (1,0).
    ''' </summary>
    Public Function IntersectionVector(g11 As TORTERIOPoint, g12 As TORTERIOPoint, g21 As TORTERIOPoint, g22 As TORTERIOPoint, Optional Ext1 As Boolean = True, Optional Ext2 As Boolean = False, Optional GetEndpoints As Boolean = True) As TORTERIOPoint
        Dim x, y, dx, dy, N1, N2, Nd, Dist1 As Double
        Dim ParaLine, ParaLine2 As Boolean
        Dim refdx As Double = 0.001
        Dim iPoint As TORTERIOPoint = Nothing

        dx = g12.x - g11.x
        ' The x-based form divides by the first segment's dx; when dx is 0.001 or less, the
        ' y-based form is used instead.
        If Math.Abs(dx) > refdx Then
            Nd = g22.y - g21.y - (g12.y - g11.y) * ((g22.x - g21.x) / (g12.x - g11.x))
            If Not Nd = 0 Then
                N1 = g11.y - g21.y + (g12.y - g11.y) * ((g21.x - g11.x) / (g12.x - g11.x))
                N2 = N1 / Nd

                Dist1 = (g21.x - g11.x) / dx + ((g22.x - g21.x) * N2 / dx)
            Else
                ParaLine = True
            End If

        Else
            ParaLine = True
        End If
        ' ParaLine marks a nearly vertical first segment or a zero x-based denominator, and the
        ' y-based form then solves again. ParaLine2 marks a case neither form can solve, such as
        ' parallel segments or a degenerate first segment, which yields no crossing.
        If ParaLine = True Then
            dy = g12.y - g11.y
            If Not dy = 0 Then
                Nd = g22.x - g21.x - (g12.x - g11.x) * ((g22.y - g21.y) / dy)
                If Not Nd = 0 Then
                    N1 = g11.x - g21.x + (g12.x - g11.x) * ((g21.y - g11.y) / dy)
                    N2 = N1 / Nd
                    Dist1 = (g21.y - g11.y) / dy + ((g22.y - g21.y) * N2 / dy)
                Else
                    ParaLine2 = True
                End If
            Else
                If ParaLine AndAlso g12.y - g11.y = 0 Then
                    ParaLine2 = True
                End If
            End If
        End If
        ' Fractions times segment lengths give distances, so Tolerance works in length units: in
        ' the example, 0.25 × 4 = 1 on the first segment and 0.5 × 2 = 1 on the second.
        Dim d1 As Double
        Dim gg As Double = GetDist2d(g12, g11)
        d1 = Dist1 * gg

        Dim d2 As Double
        Dim ggg As Double = GetDist2d(g22, g21)
        d2 = N2 * ggg

        If (d1 >= (-Tolerance) AndAlso d1 <= (gg + Tolerance) OrElse Ext1) AndAlso (d2 >= (-Tolerance) AndAlso d2 <= (ggg + Tolerance) OrElse Ext2) AndAlso Not ParaLine2 Then


            x = g11.x + (g12.x - g11.x) * Dist1
            y = g11.y + (g12.y - g11.y) * Dist1

            iPoint = New TORTERIOPoint(x, y, 0)

        End If
        ' With GetEndpoints, collinear or touching segments without a computed crossing return an
        ' endpoint of one segment that lies inside the other, away from its ends; later matches
        ' override earlier ones.
        If iPoint Is Nothing Then
            If GetEndpoints = True Then
                If PointOnLine(g11, g12, g21) AndAlso Not CmpPoint(g11, g21) AndAlso Not CmpPoint(g12, g21) Then
                    iPoint = g21
                End If
                If PointOnLine(g11, g12, g22) AndAlso Not CmpPoint(g11, g22) AndAlso Not CmpPoint(g12, g22) Then
                    iPoint = g22
                End If

                If PointOnLine(g21, g22, g11) AndAlso Not CmpPoint(g21, g11) AndAlso Not CmpPoint(g22, g11) Then
                    iPoint = g11
                End If
                If PointOnLine(g21, g22, g12) AndAlso Not CmpPoint(g21, g12) AndAlso Not CmpPoint(g22, g12) Then
                    iPoint = g12
                End If
            End If
        End If
        ' A copy is returned, so the caller does not receive one of the input point objects.
        If Not iPoint Is Nothing Then iPoint = New TORTERIOPoint(iPoint.x, iPoint.y, iPoint.z)
        Return iPoint
    End Function

    ''' <summary>
    ''' Planar distance; z is ignored.
    ''' </summary>
    Public Function GetDist2d(P1 As TORTERIOPoint, P2 As TORTERIOPoint) As Double

        GetDist2d = Sqrt((P2.x - P1.x) * (P2.x - P1.x) + (P2.y - P1.y) * (P2.y - P1.y))
    End Function


    ''' <summary>
    ''' Runs AddAlignmentPoints for every ordered pair of different arcs whose LL–UR boxes overlap
    ''' within Tolerance, and stores the updated point lists back. Each pair is processed in both
    ''' orders.
    ''' </summary>
    Public Function AddAllAlignmentPoints(tpntLists As List(Of TORTERIOArc)) As List(Of TORTERIOArc)
        Dim Counter1, Counter2 As Integer
        For Counter1 = 0 To tpntLists.Count - 1
            For Counter2 = 0 To tpntLists.Count - 1
                If Not Counter1 = Counter2 Then
                    Dim t1 As TORTERIOArc = tpntLists(Counter1)
                    Dim t2 As TORTERIOArc = tpntLists(Counter2)
                    With t1
                        If t1.UR.x <= t2.LL.x - TORTERIOMath.Tolerance Then GoTo L1
                        If t1.UR.y <= t2.LL.y - TORTERIOMath.Tolerance Then GoTo L1
                        If t1.LL.x >= t2.UR.x + TORTERIOMath.Tolerance Then GoTo L1
                        If t1.LL.y >= t2.UR.y + TORTERIOMath.Tolerance Then GoTo L1
                    End With
                    Dim tL1, tL2 As TORTERIOPointList
                    tL1 = t1.points
                    tL2 = t2.points

                    TORTERIOMath.AddAlignmentPoints(tL1, tL2)

                    tpntLists(Counter1).points = tL1
                    tpntLists(Counter2).points = tL2
L1:
                End If
            Next
        Next
        Return tpntLists
    End Function

    ''' <summary>
    ''' Box test against LL and UR, widened by Tolerance, before the full angle-sum test.
    ''' </summary>
    Public Function PointInpoly(tPoint As TORTERIOPoint, poly As TORTERIOArc) As Boolean
        With poly
            If tPoint.x < .LL.x - Tolerance Then Return False
            If tPoint.y < .LL.y - Tolerance Then Return False
            If tPoint.x > .UR.x + Tolerance Then Return False
            If tPoint.y > .UR.y + Tolerance Then Return False

        End With
        Return PointInArea(tPoint, poly.points)
    End Function

    ''' <summary>
    ''' Sums the signed change of viewing angle from tPoint to consecutive vertices, each change
    ''' folded into (−π, π] and including the step back to the first vertex, then divides by π. A
    ''' point inside a simple ring sees a full turn, giving ±2; outside, the changes cancel to 0.
    ''' For the square (0,0),(1,0),(1,1),(0,1),(0,0) seen from (0.5,0.5), the angles are 5π/4, 7π/4,
    ''' π/4, 3π/4, 5π/4: four steps of π/2, sum 2, result True. From (2,0.5) the sum is 0 and the
    ''' result False. Sums that are not an even whole number give False.
    ''' </summary>
    Public Function PointInArea(tPoint As TORTERIOPoint, Vertizes As TORTERIOPointList) As Boolean
        Dim tSumAngle As Double = 0
        Dim i As Integer
        Dim StartAngle As Double = AngleFromXAxis(tPoint, Vertizes(0))
        Dim tAngleLast As Double = StartAngle
        Dim tAngleCurrent As Double
        Dim t1 As Double

        For i = 0 To Vertizes.Count - 2


            tAngleCurrent = tAngleLast
            tAngleLast = AngleFromXAxis(tPoint, Vertizes(i + 1))
            t1 = tAngleLast - tAngleCurrent
            If t1 <= -PI Then
                t1 = t1 + 2 * PI
            Else
                If t1 > PI Then
                    t1 += -2 * PI
                End If

            End If
            tSumAngle = tSumAngle + t1
        Next
        t1 = StartAngle - tAngleLast


        If t1 <= -PI Then
            t1 += 2 * PI
        Else
            If t1 > PI Then
                t1 -= 2 * PI
            End If

        End If
        tSumAngle = tSumAngle + t1
        tSumAngle = tSumAngle / PI

        If Abs(tSumAngle) < 0.0001 Then
            Return False
        Else
            If Abs(Math.Round(tSumAngle, 6)) Mod 2 < 0.0001 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' True if the point lies in any of the polygons.
    ''' </summary>
    Public Function PisinPoly(Pnt As TORTERIOPoint, polys As List(Of TORTERIOArc)) As Boolean
        PisinPoly = False
        For Each tpoly As TORTERIOArc In polys

            If PointInpoly(Pnt, tpoly) = True Then
                PisinPoly = True
            End If


        Next
    End Function

    ''' <summary>
    ''' Keeps polygons with more than two points whose outline does not match, by CmpAreaSoft, a
    ''' polygon already kept; the first of matching polygons wins. Nothing input gives Nothing.
    ''' </summary>
    Public Function KillDoublePolys(ByRef tAreas As List(Of TORTERIOArc)) As List(Of TORTERIOArc)
        Dim tNewAreas As New List(Of TORTERIOArc)
        Dim t1 As Boolean

        Try


            If tAreas Is Nothing Then Return Nothing

            For Each poly As TORTERIOArc In tAreas

                If poly.points.Count > 2 Then
                    t1 = False
                    For Each tNewpoly As TORTERIOArc In tNewAreas

                        If CmpAreaSoft(poly.points, tNewpoly.points) = True Then
                            t1 = True
                        End If

                    Next

                    If t1 = False Then tNewAreas.Add(poly)
                End If
            Next

            Return tNewAreas
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same filter for point lists: lists of two points or fewer are dropped, and the first of
    ''' matching outlines is kept. Nothing input, or an exception, gives Nothing.
    ''' </summary>
    Public Function KillDoubleAreasVert(ByRef tAreas As List(Of TORTERIOPointList)) As List(Of TORTERIOPointList)


        Dim tNewAreas As New List(Of TORTERIOPointList)
        Dim t1 As Boolean


        Try

            If tAreas Is Nothing Then
                Return Nothing
            End If

            For Each Area As TORTERIOPointList In tAreas

                If Area.Count > 2 Then
                    t1 = False
                    For Each tNewArea As TORTERIOPointList In tNewAreas

                        If CmpAreaSoft(Area, tNewArea) = True Then
                            t1 = True
                        End If

                    Next

                    If t1 = False Then tNewAreas.Add(Area)
                End If
            Next

            Return tNewAreas
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' True when both lists have the same count and each point of Area1 has a point of Area2 within
    ''' Tolerance on both axes. Order and start point do not matter, so the same square starting at
    ''' another corner matches. An exception leaves the default False.
    ''' </summary>
    Public Function cmpArea(Area1 As TORTERIOPointList, Area2 As TORTERIOPointList) As Boolean

        Try

            If Area1.Count <> Area2.Count Then
                cmpArea = False
                Exit Function
            End If
            Dim t1 As Boolean = True
            For Each p1 As TORTERIOPoint In Area1
                Dim t2 As Boolean = False
                For Each p2 As TORTERIOPoint In Area2
                    If p1.x > p2.x - Tolerance AndAlso p1.x < p2.x + Tolerance AndAlso p1.y > p2.y - Tolerance AndAlso p1.y < p2.y + Tolerance Then
                        t2 = True
                    End If
                Next
                If t2 = False Then
                    t1 = False
                    Exit For
                End If
            Next
            cmpArea = t1
        Catch ex As Exception


        End Try
    End Function

    ''' <summary>
    ''' True when every vertex of each list lies on the other's outline within Tolerance, checked
    ''' both ways. Counts may differ, so a square with an extra vertex in the middle of one edge
    ''' matches the plain square.
    ''' </summary>
    Public Function CmpAreaSoft(Area1 As TORTERIOPointList, area2 As TORTERIOPointList) As Boolean


        Dim t1 As Boolean = True
        For i As Integer = 0 To Area1.Count - 1
            Dim Pnt As TORTERIOPoint = Area1(i)
            If Not PointOnArea(area2, Pnt) Then
                t1 = False
                Exit For
            End If
        Next

        If t1 = True Then 'second stage check
            For i As Integer = 0 To area2.Count - 1
                Dim Pnt As TORTERIOPoint = area2(i)
                If Not PointOnArea(Area1, Pnt) Then
                    t1 = False
                    Exit For
                End If
            Next
        End If

        Return t1

    End Function


    ''' <summary>
    ''' True when tPnt lies within Tolerance of some edge. NormalDist returns −1 when the foot is
    ''' off an edge or the point is outside its widened box, and CmpVal(−1, 0) holds only for a
    ''' Tolerance above 1.
    ''' </summary>
    Public Function PointOnArea(ByRef tArea As TORTERIOPointList, ByRef tPnt As TORTERIOPoint) As Boolean
        PointOnArea = False
        Dim t1Point, t2Point As TORTERIOPoint
        For i As Integer = 0 To tArea.Count - 2
            t1Point = tArea(i)
            t2Point = tArea(i + 1)

            If CmpVal(NormalDist(t1Point, t2Point, tPnt, Nothing, True), 0) = True Then
                PointOnArea = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' True when some polygon's outline matches Poly by CmpAreaSoft.
    ''' </summary>
    Public Function polyIsInList(Poly As TORTERIOPointList, polys As List(Of TORTERIOArc)) As Boolean
        polyIsInList = False
        For Each polyInList As TORTERIOArc In polys

            If CmpAreaSoft(polyInList.points, Poly) = True Then
                polyIsInList = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' True when both points lie inside one polygon's box and each equals some vertex of that
    ''' polygon; the two vertices need not be adjacent.
    ''' </summary>
    Public Function LineOnPoly(P1 As TORTERIOPoint, P2 As TORTERIOPoint, Polys As List(Of TORTERIOArc)) As Boolean
        LineOnPoly = False
        For Each poly In Polys


            If P1.x >= poly.LL.x - Tolerance AndAlso P1.y >= poly.LL.y - Tolerance AndAlso _
               P1.x <= poly.UR.x + Tolerance AndAlso P1.y <= poly.UR.y + Tolerance AndAlso _
               P2.x >= poly.LL.x - Tolerance AndAlso P2.y >= poly.LL.y - Tolerance AndAlso _
               P2.x <= poly.UR.x + Tolerance AndAlso P2.y <= poly.UR.y + Tolerance Then
                Dim tP1 As Boolean = False
                Dim tP2 As Boolean = False
                For i As Integer = 0 To poly.points.Count - 1
                    If CmpPoint(P1, poly.points(i)) Then tP1 = True
                    If CmpPoint(P2, poly.points(i)) Then tP2 = True
                Next
                If tP1 = True AndAlso tP2 = True Then Return True
            End If
        Next

    End Function

    ''' <summary>
    ''' Counts the vertices of poly that lie on the outline; a closed ring's repeated start point
    ''' counts twice.
    ''' </summary>
    Public Function IsOnOutline(poly As TORTERIOPointList, outlinePoly As TORTERIOPointList) As Integer
        IsOnOutline = 0
        For Each pPnt In poly
            If PointOnArea(outlinePoly, pPnt) Then IsOnOutline += 1

        Next
    End Function


    ''' <summary>
    ''' Shoelace area. Coordinates are taken relative to the first vertex, each vertex contributes
    ''' x_l · (y_(l−1) − y_(l+1)), and the last step uses vertex 0 as its successor; half the
    ''' absolute sum is returned. For (0,0),(2,0),(2,2),(0,2),(0,0) the terms are −4, −4, 0 and 0,
    ''' so the area is 4. Lists of two points or fewer give 0, a Nothing list leaves the default 0,
    ''' and an exception gives −1.
    ''' </summary>
    Public Function CalcArea(ByVal tVertizes As TORTERIOPointList) As Double
        Try
            Dim tA As Double = 0

            If Not tVertizes Is Nothing Then
                If tVertizes.Count > 2 Then

                    Dim X1, x2, y2, y3, y4 As Double
                    Err.Clear()

                    X1 = tVertizes(0).x
                    y4 = tVertizes(0).y
                    Dim l As Integer
                    For l = 1 To (tVertizes.Count - 1)

                        If l = (tVertizes.Count - 1) Then
                            x2 = tVertizes(l).x - X1
                            y2 = tVertizes(l - 1).y - y4
                            y3 = tVertizes(0).y - y4
                        Else
                            x2 = tVertizes(l).x - X1
                            y2 = tVertizes(l - 1).y - y4
                            y3 = tVertizes(l + 1).y - y4
                        End If
                        tA = tA + x2 * (y2 - y3)

                    Next l
                    CalcArea = Math.Abs(tA / 2)
                Else
                    Return 0
                End If
            End If
        Catch ex As Exception
            Err.Clear()
            CalcArea = -1
        End Try
    End Function

    ''' <summary>
    ''' Merges two polygons through AreaConnect3 on copies, the first with consecutive duplicates
    ''' removed, and strips there-and-back spikes from each resulting outline.
    ''' </summary>
    Public Function AreaConnect2(tArea1 As TORTERIOPointList, tArea2 As TORTERIOPointList, Optional clean As Boolean = True) As List(Of TORTERIOPointList)


        Dim tSplitLine As Boolean = False
        Dim uArea1 As TORTERIOPointList = ClonePList(tArea1)
        Dim uArea2 As TORTERIOPointList = ClonePList(tArea2)
        uArea1 = KilldoublePoints(uArea1)

        Dim result = AreaConnect3(uArea1, uArea2, clean, tSplitLine)

        If Not result Is Nothing AndAlso result.Count > 0 Then
            For rcnt As Integer = 0 To result.Count - 1
                result(rcnt) = RemoveSpikesFromPoly(result(rcnt))
            Next

        End If
        Return result

    End Function

    ''' <summary>
    ''' Merges two rings that share boundary into one outline. Matching vertices of the first ring
    ''' are linked to partners on the second by writing each partner's index into tempstr. The walk
    ''' then follows the first ring's free part, crosses to the second ring at a shared stretch,
    ''' follows its free part and returns, counting visits in tempdbl so that no vertex is taken
    ''' twice. MultipleConnections is set when shared vertices form more than one separate run.
    ''' Returns Nothing when the boxes are apart, when the rings meet at one point or less, or on a
    ''' runtime error.
    ''' </summary>
    Public Function AreaConnect3(uArea1 As TORTERIOPointList, uArea2 As TORTERIOPointList, Optional clean As Boolean = True, Optional ByRef MultipleConnections As Boolean = False) As List(Of TORTERIOPointList)
        Dim Connection2, Connection1, con2, StartCnt1, StartCnt2, con5 As Integer
        Dim ChangingVertizes1 As TORTERIOPointList = ClonePList(uArea1)
        Dim ChangingVertizes2 As TORTERIOPointList = ClonePList(uArea2)
        Dim testcount, testcount3, CountStartX, ext11, ext22 As Integer
        Dim plist As TORTERIOPointList = Nothing


        AreaConnect3 = Nothing

        Dim adj, ada, adjal, adja As Double

        On Error GoTo L10
        con2 = con5


        ' With clean, markers left by earlier calls are erased, because a non-empty tempstr or
        ' non-zero tempdbl means linked or visited below.
        If clean Then
            For testcount = 0 To ChangingVertizes1.Count - 1
                ChangingVertizes1(testcount).tempstr = ""
                ChangingVertizes1(testcount).tempdbl = 0
            Next

            For testcount = 0 To ChangingVertizes2.Count - 1
                ChangingVertizes2(testcount).tempstr = ""
                ChangingVertizes2(testcount).tempdbl = 0
            Next
        End If
        Dim Extents1 As TORTERIOPoint() = GetAreaExtents(ChangingVertizes1)
        Dim Extents2 As TORTERIOPoint() = GetAreaExtents(ChangingVertizes2)
        ' Boxes that do not overlap within tolerance cannot share boundary.
        If Not PossibleCut(Extents1, Extents2) Then
            Return Nothing
        End If
        Dim CompleteExt As TORTERIOPoint()

        CompleteExt = GetAreaExtents(ChangingVertizes1)


        Dim tGeoCounter As Integer = 0
        ' Each ring is rotated, staying closed, until its start lies on one of the lines through
        ' its bounding box and off the other ring's outline, so the walk starts on free outer
        ' boundary. The rotation stops after one pass over the points.
        While tGeoCounter < ChangingVertizes1.Count AndAlso (PointOnPolyExtends(ChangingVertizes1(0), CompleteExt) = False OrElse PointOnArea(ChangingVertizes2, ChangingVertizes1(0)) = True)

            For testcount = 0 To ChangingVertizes1.Count - 2
                ChangingVertizes1(testcount) = ChangingVertizes1(testcount + 1)
            Next
            tGeoCounter += 1
            ChangingVertizes1(ChangingVertizes1.Count - 1) = ChangingVertizes1(0)

        End While

        CompleteExt = GetAreaExtents(ChangingVertizes2)
        tGeoCounter = 0
        While tGeoCounter <= ChangingVertizes2.Count AndAlso (PointOnPolyExtends(ChangingVertizes2(0), CompleteExt) = False OrElse PointOnArea(ChangingVertizes1, ChangingVertizes2(0)) = True)

            For testcount = 0 To ChangingVertizes2.Count - 2
                ChangingVertizes2(testcount) = ChangingVertizes2(testcount + 1)
            Next
            ChangingVertizes2(ChangingVertizes2.Count - 1) = ChangingVertizes2(0)
            tGeoCounter += 1
        End While

        CompleteExt = GetAreaExtents(ChangingVertizes2)
        Dim tPointList As New TORTERIOPointList

        Dim adduj As Boolean = False

        For testcount = 0 To ChangingVertizes1.Count - 2

            con2 = con5

            Dim tstpnt As TORTERIOPoint = ChangingVertizes1(testcount)
            If tstpnt.tempdbl <> 0 Then GoTo L2
            ' Only first-ring vertices inside the second ring's box, widened by Tolerance, can be
            ' shared.
            If (CmpBE(CompleteExt(0).x, CompleteExt(1).x, tstpnt.x) = True) AndAlso (CmpBE(CompleteExt(0).y, CompleteExt(1).y, tstpnt.y) = True) Then

                StartCnt2 = ChangingVertizes2.Count - 2
                For testcount3 = 0 To StartCnt2

                    ' A fresh second-ring vertex at the same place becomes a partner only when an
                    ' edge leaving the vertex on one ring points the same way, within Tolerance,
                    ' as an edge leaving it on the other. That means the rings share that edge; a
                    ' single touching corner is not linked.
                    If ChangingVertizes2(testcount3).tempstr = "" AndAlso ChangingVertizes2(testcount3).tempdbl = 0 Then
                        If GetDist2d(tstpnt, ChangingVertizes2(testcount3)) < Tolerance Then
                            adj = AngleFromXAxis(tstpnt, ChangingVertizes1(cun(testcount, 1, 0, ChangingVertizes1.Count - 2))) Mod (2 * PI)
                            ada = AngleFromXAxis(tstpnt, ChangingVertizes1(cun(testcount, -1, 0, ChangingVertizes1.Count - 2))) Mod (2 * PI)
                            adjal = AngleFromXAxis(ChangingVertizes2(testcount3), ChangingVertizes2(cun(testcount3, 1, 0, ChangingVertizes2.Count - 2))) Mod (2 * PI)
                            adja = AngleFromXAxis(ChangingVertizes2(testcount3), ChangingVertizes2(cun(testcount3, -1, 0, ChangingVertizes2.Count - 2))) Mod (2 * PI)

                            If (Math.Abs(adj - adjal) < Tolerance OrElse Math.Abs(adj - adja) < Tolerance OrElse Math.Abs(ada - adjal) < Tolerance) OrElse Math.Abs(ada - adja) < Tolerance Then
                                con5 += 1

                                ' The partner indices are stored as text in tempstr and read back
                                ' later with Val.
                                ChangingVertizes1(testcount).tempstr = testcount3.ToString
                                ChangingVertizes2(testcount3).tempstr = testcount.ToString
                                Dim t4pnt As TORTERIOPoint = ChangingVertizes1(testcount).clone()
                                t4pnt.tempdbl = testcount
                                If tPointList Is Nothing Then tPointList = New TORTERIOPointList
                                tPointList.Add(t4pnt)

                                ' CountStartX records 1 at the first link and 2 after a vertex
                                ' without a link; a link after that means a second, separate
                                ' shared run.
                                If CountStartX = 0 Then
                                    CountStartX = 1
                                ElseIf CountStartX = 2 Then
                                    MultipleConnections = True
                                End If

                                Exit For


                            End If
                        End If


                    Else
                        ' This branch handles an already linked second-ring vertex at the same
                        ' place as this first-ring vertex, where that spot is also among the
                        ' connection points. That means the first ring passes this spot twice: the
                        ' two indices are kept in tPointList, and the loop between them is cut out
                        ' before merging. A third such meeting clears the pair again.
                        If CmpPoint(ChangingVertizes1(testcount), ChangingVertizes2(testcount3)) Then
                            Dim t3pt As TORTERIOPoint = Nothing
                            If Not tPointList Is Nothing AndAlso tPointList.Count > 0 Then
                                For Each CoPnt As TORTERIOPoint In tPointList

                                    If GetDist2d(CoPnt, ChangingVertizes1(testcount)) < TORTERIOMath.Tolerance Then
                                        t3pt = CoPnt
                                        Exit For
                                    End If
                                Next

                            End If
                            If Not t3pt Is Nothing Then
                                If Not adduj Then
                                    tPointList = New TORTERIOPointList
                                    tPointList.Add(t3pt)
                                    Dim t4pntf As TORTERIOPoint = ChangingVertizes1(testcount).clone()
                                    t4pntf.tempdbl = testcount
                                    tPointList.Add(t4pntf)
                                    adduj = True
                                Else
                                    tPointList = Nothing
                                    adduj = False
                                End If
                            End If


                        End If

                    End If

                Next

                If con5 = con2 Then
                    If CountStartX = 1 Then CountStartX = 2
                End If

            End If

L2:

        Next
        If Not adduj Then

            If con5 <= 1 Then
                'This means the cutline for the area 2 will not be existing. if the area 2 is touching external area 1 only on one point.
            Else
                ' When nearly every vertex of the first ring is shared, the rings are swapped so
                ' the walk starts on the ring with more free boundary.
                If con5 >= ChangingVertizes1.Count - 1 Then
                    Dim ap1 = ChangingVertizes1

                    ChangingVertizes1 = ChangingVertizes2
                    ChangingVertizes2 = ap1

                End If


                Connection1 = 0
                Connection2 = 0
                StartCnt1 = 0
                StartCnt2 = 0
                ext11 = 1
                ext22 = 1


                If plist Is Nothing Then plist = New TORTERIOPointList


                ' Finds the first unlinked, unvisited vertex of the first ring. StartCnt1 becomes
                ' −1 when there is none, and the result is then Nothing.
                While (Not ChangingVertizes1(StartCnt1).tempstr = "" Or Not ChangingVertizes1(StartCnt1).tempdbl = 0)
                    StartCnt1 += ext11

                    If Not StartCnt1 < ChangingVertizes1.Count Then
                        StartCnt1 = -1
                        Exit While
                    End If

                End While
                If StartCnt1 >= 0 Then

                    ' Follows the first ring while the current or the next vertex is unlinked,
                    ' adding each unvisited vertex. Stops at two consecutive linked vertices (the
                    ' start of a shared run) or at a vertex already visited.
                    While ChangingVertizes1(StartCnt1).tempstr = "" OrElse ChangingVertizes1((StartCnt1 + ext11) Mod (ChangingVertizes1.Count - 1)).tempstr = ""

                        If ChangingVertizes1(StartCnt1).tempdbl > 0 Then Exit While

                        If plist.Count = 0 OrElse GetDist2d(plist(plist.Count - 1), ChangingVertizes1(StartCnt1)) > Tolerance Then
                            plist.Add(ChangingVertizes1(StartCnt1))
                            ChangingVertizes1(StartCnt1).tempdbl += 1

                        End If
                        StartCnt1 = cun(StartCnt1, ext11, 0, ChangingVertizes1.Count - 2)

                    End While

                    ' Crosses to the second ring at the partner of the linked vertex.
                    Connection2 = Val(ChangingVertizes1(StartCnt1).tempstr)

                    ' If the next vertices of both rings coincide, the rings run the same way
                    ' along the shared run, so the second ring is walked backwards to move away
                    ' from it.
                    If Tolerance > GetDist2d(ChangingVertizes1((StartCnt1 + 1) Mod (ChangingVertizes1.Count - 1)), ChangingVertizes2((Connection2 + 1) Mod (ChangingVertizes2.Count - 1))) Then
                        ext22 = -1
                    Else
                        ext22 = 1
                    End If
                    If plist.Count > 0 Then
                        If Connection2 < ChangingVertizes2.Count AndAlso GetDist2d(plist(plist.Count - 1), ChangingVertizes2(Connection2)) > Tolerance Then
                            plist.Add(ChangingVertizes2(Connection2))
                            ChangingVertizes2(Connection2).tempdbl += 1

                        End If

                        Connection2 = cun(Connection2, ext22, 0, ChangingVertizes2.Count - 2)

                    Else
                        ' With nothing collected yet, the start moves along the second ring past
                        ' linked vertices.
                        While ChangingVertizes2(Connection2).tempstr <> ""

                            Connection2 = cun(Connection2, ext22, 0, ChangingVertizes2.Count - 1)

                        End While
                    End If


                    ' Follows the second ring over its free part until reaching a visited vertex
                    ' or the other end of the shared run, then crosses back to the first ring at
                    ' that vertex's partner.
                    While ChangingVertizes2(Connection2).tempstr = "" Or ChangingVertizes2(cun(Connection2, ext22, 0, ChangingVertizes2.Count - 2)).tempstr = "" Or ChangingVertizes2(Connection2).tempstr = StartCnt1.ToString

                        If ChangingVertizes2(Connection2).tempdbl > 0 Then Exit While

                        If plist.Count = 0 OrElse GetDist2d(plist(plist.Count - 1), ChangingVertizes2(Connection2)) > Tolerance Then
                            plist.Add(ChangingVertizes2(Connection2))
                            ChangingVertizes2(Connection2).tempdbl += 1
                        End If


                        Connection2 = cun(Connection2, ext22, 0, ChangingVertizes2.Count - 2)
                    End While

                    Connection1 = Val(ChangingVertizes2(Connection2).tempstr)

                    ' The first ring continues forward when the vertex after the partner is free,
                    ' otherwise backward; a visited partner is stepped past first.
                    If ChangingVertizes1(cun(Connection1, 1, 0, ChangingVertizes1.Count - 1)).tempstr = "" Then
                        ext11 = 1
                    Else
                        ext11 = -1
                    End If


                    If ChangingVertizes1(Connection1).tempdbl > 0 Then
                        Connection1 += ext11
                        If Connection1 < 0 Then
                            Connection1 = ChangingVertizes1.Count - 1
                        End If
                        If Connection1 > ChangingVertizes1.Count - 1 Then Connection1 = 0
                    End If
                    ' Collects unvisited first-ring vertices until reaching a visited one, which
                    ' brings the outline back to where the walk began.
                    While Connection1 <= ChangingVertizes1.Count - 1 And Connection1 >= 0 AndAlso ChangingVertizes1(Connection1).tempdbl = 0

                        If ChangingVertizes1(Connection1).tempdbl > 0 Then Exit While


                        If plist.Count = 0 OrElse GetDist2d(plist(plist.Count - 1), ChangingVertizes1(Connection1)) > Tolerance Then
                            plist.Add(ChangingVertizes1(Connection1))
                            ChangingVertizes1(Connection1).tempdbl += 1
                        End If
                        Connection1 = cun(Connection1, ext11, 0, ChangingVertizes1.Count - 1)
                    End While

                    If ChangingVertizes1(Connection1).tempdbl <= 0 Then
                        If plist.Count = 0 OrElse GetDist2d(plist(plist.Count - 1), ChangingVertizes1(Connection1)) > Tolerance Then
                            plist.Add(ChangingVertizes1(Connection1))
                            ChangingVertizes1(Connection1).tempdbl += 1
                        End If

                    End If

                    If AreaConnect3 Is Nothing Then AreaConnect3 = New List(Of TORTERIOPointList)
                    PolygonVertizesCorrection(ChangingVertizes1)
                    PolygonVertizesCorrection(ChangingVertizes2)
                    AreaConnect3.Add(plist)
                    ' Markers on the working copies are reset after the merge.
                    If clean Then
                        For testcount = 0 To ChangingVertizes1.Count - 1
                            con2 = con5
                            For testcount3 = 0 To ChangingVertizes2.Count - 1
                                ChangingVertizes1(testcount).tempstr = ""
                                ChangingVertizes2(testcount3).tempstr = ""
                                ChangingVertizes1(testcount).tempdbl = 0
                                ChangingVertizes2(testcount3).tempdbl = 0

                            Next
                        Next
                    End If


                Else
                    AreaConnect3 = Nothing
                End If
            End If
        Else 'adduj = true

            ' The first ring touched itself, so the vertices strictly between the two recorded
            ' indices are cut out: with indices 3 and 7, entries 0–3 and 7 onwards remain. The
            ' trimmed ring is merged again, and if that merge gives nothing, the trimmed ring
            ' alone is returned.
            Dim changedArea As New TORTERIOPointList

            For et As Integer = 0 To CInt(tPointList(0).tempdbl)
                changedArea.Add(ChangingVertizes1(et))

            Next
            For et As Integer = CInt(tPointList(1).tempdbl) To ChangingVertizes1.Count - 1
                changedArea.Add(ChangingVertizes1(et))

            Next
            Dim res As New List(Of TORTERIOPointList)
            changedArea = KilldoublePoints(changedArea)
            Dim conRes As List(Of TORTERIOPointList) = AreaConnect3(changedArea, ChangingVertizes2)

            If Not conRes Is Nothing AndAlso conRes.Count > 0 Then
                res.Add(conRes(0))
            Else
                res.Add(changedArea)

            End If
            Return res

        End If

L10:
        If (Err.Number <> 0) Then
            AreaConnect3 = Nothing
            Err.Clear()
        End If
        On Error GoTo 0

    End Function
    ''' <summary>
    ''' Returns a new list holding clone() of each point; a Nothing list throws in the For Each.
    ''' </summary>
    Public Function ClonePList(list As TORTERIOPointList) As TORTERIOPointList
        Dim uList As New TORTERIOPointList
        For Each pPnt As TORTERIOPoint In list
            uList.Add(pPnt.clone)
        Next
        Return uList
    End Function

    ''' <summary>
    ''' Repeatedly removes every vertex whose previous and next neighbours coincide (the tip of a
    ''' there-and-back spike) until a pass removes nothing. For A, B, C, B, D the tip C goes, the
    ''' two Bs then collapse into one, and A, B, D remains. The given list object is closed in place
    ''' first. When two points or fewer remain, the short list is returned; on an exception the
    ''' input is returned.
    ''' </summary>
    Public Function RemoveSpikesFromPoly(tVertizes As TORTERIOPointList) As TORTERIOPointList
        Try
            Dim tVertizesList As New TORTERIOPointList
            Dim last As Boolean = False
            Dim change As Boolean = True
            PolygonVertizesCorrection(tVertizes)
            While change
                tVertizesList = New TORTERIOPointList
                change = False
                ' Vertex 0's two neighbours are found through the wrap. When vertex 0 is not a
                ' spike, it is added here and again by the loop, and KilldoublePoints merges the
                ' two copies.
                If CmpPoint(tVertizes(tVertizes.Count - 1), tVertizes(1)) = False Then tVertizesList.Add(tVertizes(0))

                For i As Integer = 0 To tVertizes.Count - 1
                    If CmpPoint(tVertizes(cun(i, -1, 0, tVertizes.Count - 1)), tVertizes(cun(i, 1, 0, tVertizes.Count - 1))) = True Then
                        last = True
                        change = True
                    Else
                        If last = True Then
                            last = False
                            tVertizesList.Add(tVertizes(i))
                        Else
                            tVertizesList.Add(tVertizes(i))
                        End If
                    End If
                Next
                PolygonVertizesCorrection(tVertizesList)
                tVertizesList = KilldoublePoints(tVertizesList)
                tVertizes = tVertizesList
                If tVertizes.Count <= 2 Then
                    tVertizes = Nothing
                    change = False
                End If
            End While
            Return tVertizesList
        Catch ex As Exception

            Return tVertizes

        End Try

    End Function

    ''' <summary>
    ''' True when the point's x is within Tolerance of the box's minimum or maximum x, or its y of
    ''' the minimum or maximum y. The other coordinate is not bounded, so this tests the four full
    ''' lines through the box sides.
    ''' </summary>
    Public Function PointOnPolyExtends(tPoint As TORTERIOPoint, extends As TORTERIOPoint()) As Boolean

        If Math.Abs(tPoint.x - extends(0).x) < Tolerance Then Return True
        If Math.Abs(tPoint.x - extends(1).x) < Tolerance Then Return True
        If Math.Abs(tPoint.y - extends(0).y) < Tolerance Then Return True
        If Math.Abs(tPoint.y - extends(1).y) < Tolerance Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Bounding boxes (index 0 minimum, 1 maximum) overlap when neither lies entirely beside the
    ''' other on x or y. Each box is widened by Tolerance, so a gap of up to 2·Tolerance still
    ''' counts as overlap.
    ''' </summary>
    Public Function PossibleCut(Extends1 As TORTERIOPoint(), Extends2 As TORTERIOPoint()) As Boolean
        If Extends2(1).x + Tolerance < Extends1(0).x - Tolerance OrElse Extends2(0).x - Tolerance > Extends1(1).x + Tolerance Then Return False

        If Extends2(1).y + Tolerance < Extends1(0).y - Tolerance OrElse Extends2(0).y - Tolerance > Extends1(1).y + Tolerance Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Returns an array with the minimum x and y in element 0 and the maximum in element 1. Dim
    ''' Extends(4) creates five elements, of which 2 to 4 stay Nothing; lists with fewer than two
    ''' points return the array with all elements Nothing.
    ''' </summary>
    Public Function GetAreaExtents(ByRef Vertizes As TORTERIOPointList) As TORTERIOPoint()
        GetAreaExtents = Nothing
        Dim MinWert As New TORTERIOPoint(Double.MaxValue, Double.MaxValue, 0)
        Dim MaxWert As New TORTERIOPoint(Double.MinValue, Double.MinValue, 0)
        Dim gPoint As TORTERIOPoint

        Dim Extends(4) As TORTERIOPoint
        If Not Vertizes Is Nothing Then
            If Vertizes.Count > 1 Then
                For Each gPoint In Vertizes
                    If gPoint.x < MinWert.x Then MinWert.x = gPoint.x
                    If gPoint.y < MinWert.y Then MinWert.y = gPoint.y

                    If gPoint.x > MaxWert.x Then MaxWert.x = gPoint.x
                    If gPoint.y > MaxWert.y Then MaxWert.y = gPoint.y
                Next
                Extends.SetValue(MinWert, 0)

                Extends.SetValue(MaxWert, 1)

            End If
        End If

        Return Extends


    End Function

    ''' <summary>
    ''' Closes the list in place by appending a copy of the first point when the last point is
    ''' farther away than Tolerance; the Integer result stays at its default 0.
    ''' </summary>
    Public Function PolygonVertizesCorrection(ByRef tVertizes As TORTERIOPointList) As Integer
        If tVertizes.Count > 1 Then
            If GetDist2d(tVertizes(0), tVertizes(tVertizes.Count - 1)) > Tolerance Then
                tVertizes.Add(New TORTERIOPoint(tVertizes(0).x, tVertizes(0).y, tVertizes(0).z))
            End If
        End If

    End Function

    ''' <summary>
    ''' Numbers the polygons by position, then repeatedly merges the first remaining polygon with
    ''' all others through DisolvePoly. Every polygon whose token (Key, ID and semicolon) appears in
    ''' the result's TempStr is removed, so progress needs that list to name at least the first
    ''' remaining polygon. Returns the merged polygons, or the input list on an exception.
    ''' </summary>
    Public Function GetDissolvedPolys(ByRef GeomObjects As List(Of TORTERIOPolygon)) As List(Of TORTERIOPolygon)
        Try

            For Y0 As Integer = 0 To GeomObjects.Count - 1
                GeomObjects(Y0).ID = Y0

            Next

            Dim cur1 As List(Of TORTERIOPolygon) = GeomObjects
            GetDissolvedPolys = New List(Of TORTERIOPolygon)
            While cur1.Count > 0


                Dim res As TORTERIOPolygon = DisolvePoly(cur1(0), cur1)


                Dim new2 = New List(Of TORTERIOPolygon)
                For Each oPoly In cur1
                    If res.TempStr.Contains(Key & oPoly.ID & ";") = False Then
                        new2.Add(oPoly)
                    End If
                Next
                GetDissolvedPolys.Add(res)
                cur1 = new2
            End While


        Catch ex As Exception
            Return GeomObjects
        End Try

    End Function

    ''' <summary>
    ''' Grows BaseArea by merging in each polygon not already inside or on it. Both orientations of
    ''' the other polygon are tried and the larger merged outline is kept, and the method recurses
    ''' while any merge happened. TempStr "NE" marks polygons tried in the current pass and is reset
    ''' at the start of every call, so each deeper pass tries all of them again. At depth 0 the
    ''' result's TempStr is replaced by the Key tokens of every polygon lying inside or on the
    ''' result.
    ''' </summary>
    Public Function DisolvePoly(ByRef BaseArea As TORTERIOPolygon, GeomObjects As List(Of TORTERIOPolygon), Optional Depth As Integer = 0) As TORTERIOPolygon
        Dim Ext1 As String = "NE"

        Dim AddAreaFound As Boolean = False
        Dim ResultPoly As TORTERIOPolygon
        For Each poly In GeomObjects
            poly.TempStr = ""
        Next
        If Depth = 0 Then
            BaseArea.TempStr = Ext1
        End If
        Dim newb As New TORTERIOPolygon(BaseArea.Points)
        Dim i As Integer = 0
        For Each CommitedPoly In GeomObjects
            If CommitedPoly.TempStr = Ext1 Then Continue For


            If IsInOnArea(BaseArea.Points, CommitedPoly.Points) = True Then
                'Is already included skip
            Else
                i += 1
                CommitedPoly.TempStr = Ext1
                Dim ConnectedAreaList As List(Of TORTERIOPointList) = AreaConnect2(newb.Points, CommitedPoly.Points)
                ConnectedAreaList = SortPolysbyArea(ConnectedAreaList)
                Dim PrivatePoly = newb.Points.clonepar
                PrivatePoly.Reverse()
                ' AreaConnect3 walks the rings by direction, so the other polygon is also merged
                ' with its point order reversed.
                Dim tallPnts = CommitedPoly.Points.clonepar
                tallPnts.Reverse()
                Dim ConnectedAreaList2 As List(Of TORTERIOPointList) = AreaConnect2(newb.Points, tallPnts)
                ConnectedAreaList2 = SortPolysbyArea(ConnectedAreaList2)

                ' SortPolysbyArea orders ascending, so index 0 is the smallest outline each call
                ' produced; of the two candidates, the larger is taken.
                If (Not ConnectedAreaList Is Nothing AndAlso ConnectedAreaList.Count > 0) OrElse Not (ConnectedAreaList2 Is Nothing) AndAlso ConnectedAreaList2.Count > 0 Then

                    AddAreaFound = True

                    If ConnectedAreaList2 Is Nothing OrElse ConnectedAreaList2.Count = 0 Then
                        newb.Points = ConnectedAreaList(0)
                    ElseIf ConnectedAreaList Is Nothing OrElse ConnectedAreaList.Count = 0 Then
                        newb.Points = ConnectedAreaList2(0)
                    ElseIf CalcArea(ConnectedAreaList(0)) > CalcArea(ConnectedAreaList2(0)) Then
                        newb.Points = ConnectedAreaList(0)
                    Else
                        newb.Points = ConnectedAreaList2(0)
                    End If

                End If

            End If


        Next

        ' Recursion ends when a pass merges nothing. newb is a new TORTERIOPolygon built from
        ' BaseArea's points, so merging replaces newb's points, not BaseArea's.
        If (newb.Points Is Nothing = False AndAlso AddAreaFound = True) Then
            newb = DisolvePoly(newb, GeomObjects, Depth + 1)
            ResultPoly = newb
        Else
            ResultPoly = BaseArea
        End If
        If Depth = 0 Then
            ResultPoly.TempStr = ""
            For Each poly In GeomObjects
                If IsInOnArea(ResultPoly.Points, poly.Points) = True Then
                    ResultPoly.TempStr &= Key & poly.ID & ";"
                End If

            Next
        End If
        Return ResultPoly

    End Function


    ''' <summary>
    ''' Wraps each list in a TORTERIOPolygon to sort by its area, then unwraps the result; Nothing
    ''' or empty input gives Nothing.
    ''' </summary>
    Public Function SortPolysbyArea(tPolys As List(Of TORTERIOPointList)) As List(Of TORTERIOPointList)

        If Not tPolys Is Nothing AndAlso tPolys.Count > 0 Then
            Dim uPolys As List(Of TORTERIOPolygon) = New List(Of TORTERIOPolygon)
            For Each poly As TORTERIOPointList In tPolys
                uPolys.Add(New TORTERIOPolygon(poly))

            Next
            Dim sPolys As List(Of TORTERIOPolygon) = SortPolysbyArea(uPolys)

            SortPolysbyArea = New List(Of TORTERIOPointList)
            For Each poly As TORTERIOPolygon In sPolys
                SortPolysbyArea.Add(poly.Points)
            Next
        Else
            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' Insertion sort by ascending area. A For loop that completes leaves its counter one past the
    ''' end, so a polygon larger than all others is appended. Equal areas keep their input order:
    ''' areas 5, 2, 5 give 2, 5 (first), 5 (second). Empty input returns Nothing.
    ''' </summary>
    Public Function SortPolysbyArea(tPolys As List(Of TORTERIOPolygon)) As List(Of TORTERIOPolygon)
        Dim SortedList As List(Of TORTERIOPolygon) = Nothing
        Dim AreaListCount As Integer

        For Each poly As TORTERIOPolygon In tPolys
            If SortedList Is Nothing Then SortedList = New List(Of TORTERIOPolygon)
            For AreaListCount = 0 To SortedList.Count - 1
                If (SortedList(AreaListCount).area > poly.area) Then
                    Exit For
                End If
            Next
            SortedList.Insert(AreaListCount, poly)

        Next

        Return SortedList

    End Function

    ''' <summary>
    ''' Returns False as soon as a vertex of InnerArea lies strictly inside OuterArea, off its
    ''' outline, or an edge midpoint lies neither inside nor on it. Otherwise True, including for
    ''' rings that only share boundary.
    ''' </summary>
    Public Function IsCompInArea(OuterArea As TORTERIOPointList, InnerArea As TORTERIOPointList, Optional OutAreaExtents As TORTERIOPoint() = Nothing) As Boolean
        IsCompInArea = True
        For i As Integer = 0 To InnerArea.Count - 2
            If (PointInArea(InnerArea(i), OuterArea) AndAlso PointOnArea(OuterArea, InnerArea(i)) = False) _
                OrElse PointInOnArea(GetMidPoint(InnerArea(i), InnerArea(i + 1)), OuterArea) = 0 Then
                IsCompInArea = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' True when every vertex and edge midpoint of InnerArea lies inside or on OuterArea and at
    ''' least one of them lies strictly inside; a ring lying entirely along the outline gives False.
    ''' </summary>
    Public Function IsInAndOnArea(OuterArea As TORTERIOPointList, InnerArea As TORTERIOPointList) As Boolean
        IsInAndOnArea = True
        Dim OnCondAchieved As Boolean = False

        For i As Integer = 0 To InnerArea.Count - 2
            Dim tPnt = GetMidPoint(InnerArea(i), InnerArea(i + 1))

            If Not OnCondAchieved Then
                If PointInArea(InnerArea(i), OuterArea) AndAlso PointOnArea(OuterArea, InnerArea(i)) = False OrElse PointInArea(tPnt, OuterArea) AndAlso PointOnArea(OuterArea, tPnt) = False Then
                    OnCondAchieved = True
                End If
            End If
            If ((PointInOnArea(InnerArea(i), OuterArea) = 0) OrElse PointInOnArea(tPnt, OuterArea) = 0) Then
                IsInAndOnArea = False
                Exit For
            End If


        Next
        If OnCondAchieved = False Then IsInAndOnArea = False

    End Function

    ''' <summary>
    ''' True when every vertex of InnerArea except its closing duplicate lies inside OuterArea or on
    ''' one of its vertices, and at most one of them touches the outline or a vertex. Fewer than
    ''' three points give False.
    ''' </summary>
    Public Function IsInAreaExcept1Pnt(OuterArea As TORTERIOPointList, InnerArea As TORTERIOPointList) As Boolean
        IsInAreaExcept1Pnt = True
        Dim OuterAreafalse As Integer = 0
        If InnerArea.Count < 3 Then

            IsInAreaExcept1Pnt = False
        Else
            For i As Integer = 0 To InnerArea.Count - 2

                If PointInArea(InnerArea(i), OuterArea) = False AndAlso Not PointOnPolyVertize(OuterArea, InnerArea(i)) Then

                    IsInAreaExcept1Pnt = False
                    Exit For
                End If

                If PointOnArea(OuterArea, InnerArea(i)) = False AndAlso Not PointOnPolyVertize(OuterArea, InnerArea(i)) Then
                    Continue For
                End If

                If OuterAreafalse = 1 Then
                    IsInAreaExcept1Pnt = False
                    Exit For
                End If
                OuterAreafalse += 1
            Next
        End If
    End Function

    ''' <summary>
    ''' Integer form of inside-or-on: 1 or 0.
    ''' </summary>
    Public Function PointInOnArea(tPoint As TORTERIOPoint, Vertizes As TORTERIOPointList) As Integer
        Return If(PointInArea(tPoint, Vertizes) OrElse PointOnArea(Vertizes, tPoint), 1, 0)
    End Function


    ''' <summary>
    ''' Planar midpoint; z is set to 0.
    ''' </summary>
    Public Function GetMidPoint(ByRef Pnt1 As TORTERIOPoint, ByRef Pnt2 As TORTERIOPoint) As TORTERIOPoint
        Return New TORTERIOPoint((Pnt1.x + Pnt2.x) / 2, (Pnt1.y + Pnt2.y) / 2, 0)

    End Function

    ''' <summary>
    ''' Like PointOnArea with a tenth of the tolerance; the ≥ 0 check excludes NormalDist's −1
    ''' off-edge result.
    ''' </summary>
    Public Function PointOnAreaOT(ByRef tArea As TORTERIOPointList, ByRef tPnt As TORTERIOPoint) As Boolean
        PointOnAreaOT = False
        Dim t1Point, t2Point As TORTERIOPoint
        Dim Dist1 As Double
        For i As Integer = 0 To tArea.Count - 2
            t1Point = tArea(i)
            t2Point = tArea(i + 1)

            Dist1 = NormalDist(t1Point, t2Point, tPnt, Nothing, True)
            If Dist1 >= 0 AndAlso Dist1 < (Tolerance / 10) Then
                PointOnAreaOT = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' True when any vertex matches within the CmpPointOT box.
    ''' </summary>
    Public Function PointOnPolyVertizeOT(ByRef tPoly As TORTERIOPointList, ByRef tPoint As TORTERIOPoint) As Boolean
        PointOnPolyVertizeOT = False
        For Each Pnt As TORTERIOPoint In tPoly
            If CmpPointOT(Pnt, tPoint) = True Then
                PointOnPolyVertizeOT = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' True when every vertex except the last (the closing duplicate) is inside or on OuterArea;
    ''' edge midpoints are not tested.
    ''' </summary>
    Public Function IsInOnArea(OuterArea As TORTERIOPointList, InnerArea As TORTERIOPointList, Optional OutAreaExtents As TORTERIOPoint() = Nothing) As Boolean
        IsInOnArea = True
        For i As Integer = 0 To InnerArea.Count - 2
            If PointInOnArea(InnerArea(i), OuterArea) = 0 Then
                IsInOnArea = False
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Drops each vertex lying within Tolerance of the chord from the last kept vertex to the
    ''' following input vertex; the first and last input points are kept at this stage. With
    ''' Tolerance 0.001, (0,0), (1, 0.00001), (2,0) becomes (0,0), (2,0). Errors return the input.
    ''' </summary>
    Public Function SimplifyLine(line As TORTERIOPointList) As TORTERIOPointList
        Try


            Dim newline As New TORTERIOPointList
            newline.Add(line(0))
            For i As Integer = 1 To line.Count - 2
                Dim dist As Double = NormalDist(newline(newline.Count - 1), line(i + 1), line(i), Nothing)
                If dist > Tolerance Then
                    newline.Add(line(i))
                End If
            Next
            newline.Add(line(line.Count - 1))
            ' For a closed ring the start vertex is checked as well, against the chord from the
            ' vertex before the closing point to vertex 1. If it is redundant, the start and the
            ' closing copy are removed and the ring is closed again with a clone of the new first
            ' vertex.
            Dim dist1 = NormalDist(newline(newline.Count - 2), newline(1), newline(0), Nothing)
            If dist1 < Tolerance Then
                newline.RemoveAt(0)
                newline.RemoveAt(newline.Count - 1)
                newline.Add(newline(0).clone)
            End If
            Return newline
        Catch ex As Exception
            Return line
        End Try

    End Function

    ''' <summary>
    ''' Chooses a label position inside tPoly, away from its outline and from any child polygons.
    ''' Scan lines across the bounding box are cut by the outline; pieces inside are kept and pieces
    ''' inside children removed. Each piece's midpoint is scored by its clearance (GetPntBewertung),
    ''' and among the best candidates GetPntBewertung3 picks the most central one. Returns Nothing
    ''' when no candidate scores.
    ''' </summary>
    Public Function GetPolygonAnnpoint(tPoly As TORTERIOPolygon, Optional Childs As List(Of TORTERIOPolygon) = Nothing) As TORTERIOPoint

        Dim width1, Angle, Dist, angdelta As Double
        Dim BoundingPoints As TORTERIOPointList = New TORTERIOPointList
        Dim extents1 As TORTERIOPoint() = GetAreaExtents(tPoly.Points)

        BoundingPoints.Add(extents1(0).clone)
        BoundingPoints.Add(New TORTERIOPoint(extents1(1).x, extents1(0).y, 0))

        angdelta = GetDist2d(BoundingPoints(0), BoundingPoints(1))
        angdelta /= 100
        Dist = GetDist2d(BoundingPoints(0), BoundingPoints(1))

        Dim LineList As New List(Of TORTERIOPointList)
        Dim tPoint1 As TORTERIOPoint
        Dim tPoint2 As TORTERIOPoint
        Dim tPList As TORTERIOPointList


        ' First set: with Angle still 0, 101 vertical lines start from the bottom edge, a
        ' hundredth of the box width apart, each as long as the width.
        For i As Integer = 0 To 100
            tPoint1 = New TORTERIOPoint(BoundingPoints(0).x + angdelta * i * Cos(Angle), BoundingPoints(0).y + angdelta * i * Sin(Angle), 0)
            tPoint2 = New TORTERIOPoint(tPoint1.x + Dist * Sin(Angle), tPoint1.y + Dist * Cos(Angle), 0)

            tPList = New TORTERIOPointList
            tPList.Add(tPoint1)
            tPList.Add(tPoint2)
            LineList.Add(tPList)
        Next

        ' Second set: with Angle π/2, the start steps upward by the same spacing and each line
        ' runs horizontally, again as long as the box width.
        Angle = PI / 2

        angdelta = GetDist2d(BoundingPoints(0), BoundingPoints(1))
        angdelta /= 100


        For i As Integer = 0 To 100
            tPoint1 = New TORTERIOPoint(BoundingPoints(0).x + angdelta * i * Cos(Angle), BoundingPoints(0).y + angdelta * i * Sin(Angle), 0)
            tPoint2 = New TORTERIOPoint(tPoint1.x + Dist * Sin(Angle), tPoint1.y + Dist * Cos(Angle), 0)

            tPList = New TORTERIOPointList
            tPList.Add(tPoint1)
            tPList.Add(tPoint2)
            LineList.Add(tPList)
        Next


        Dim splitlineA As New List(Of TORTERIOPointList)
        Dim splitline2 As New List(Of TORTERIOPointList)


        ' SplitLine cuts each scan line at the outline; pieces inside or on the polygon are kept.
        For Each aline As TORTERIOPointList In LineList

            splitlineA = SplitLine(aline, tPoly.Points)


            If Not splitlineA Is Nothing AndAlso splitlineA.Count > 0 Then


                For Each bline In splitlineA
                    If IsInOnArea(tPoly.Points, bline) = True Then
                        splitline2.Add(bline)
                    End If
                Next
            End If
        Next

        Dim AllLines As New List(Of TORTERIOPointList)
        If Not Childs Is Nothing Then
            For Each abl As TORTERIOPointList In splitline2
                Dim ClineList As List(Of TORTERIOPointList) = SplitLineMulti(abl, Childs)
                For Each xbl As TORTERIOPointList In ClineList
                    AllLines.Add(xbl)
                Next
            Next


        End If


        Dim AllLinesNoCh As New List(Of TORTERIOPointList)
        ' This loop only has pieces to test when Childs is given, since AllLines stays empty
        ' otherwise; a piece whose midpoint lies inside a child is dropped.
        For Each abl As TORTERIOPointList In AllLines
            Dim t1, t2 As TORTERIOPoint
            t1 = abl(0)
            t2 = abl(1)
            Dim t6 As TORTERIOPoint = GetMidPoint(t1, t2)
            Dim testb As Boolean = False
            For Each ch As TORTERIOPolygon In Childs
                If PointInArea(t6, ch.Points) = True Then
                    testb = True
                    Exit For
                End If
            Next
            If testb = False Then AllLinesNoCh.Add(abl)
        Next
        If Not Childs Is Nothing Then
            AllLines = AllLinesNoCh
        Else
            AllLines = splitline2
        End If
        Dim BestPoint As TORTERIOPoint = Nothing
        Dim maxwidth As Double = 0
        Dim tbwidth As Double

        Dim tWidthPnt As TORTERIOPoint
        Dim testwidthlist As New TORTERIOPointList
        For Each linetoTestAarea As TORTERIOPointList In AllLines
            Dim t3 As TORTERIOPoint = GetMidPoint(linetoTestAarea(0), linetoTestAarea(1))

            tbwidth = 0

            width1 = GetPntBewertung(t3, tPoly.Points, Childs)

            ' The 10 % window uses the running maximum, so early candidates can enter with lower
            ' scores; the loop below filters again against the final maximum.
            If width1 > maxwidth - maxwidth * 0.1 Then
                If width1 > maxwidth Then maxwidth = width1
                tWidthPnt = t3.clone
                tWidthPnt.tempdbl = width1

                testwidthlist.Add(tWidthPnt)
            End If

        Next

        Dim testwidth As Double
        ' A single candidate is used directly. Otherwise the candidate with the most balanced
        ' directions wins, and a point needs at least one such direction to be chosen.
        If testwidthlist.Count = 1 Then
            BestPoint = testwidthlist(0)
        Else
            testwidth = 0
            For Each tpnt As TORTERIOPoint In testwidthlist
                If tpnt.tempdbl > maxwidth - maxwidth * 0.1 Then
                    tbwidth = GetPntBewertung3(tpnt, tPoly.Points, 40)
                    If tbwidth > testwidth Then
                        BestPoint = tpnt
                        testwidth = tbwidth
                    End If
                End If
            Next
        End If

        Return BestPoint
    End Function
    ''' <summary>
    ''' Counts directions through tPnt along which it sits in the middle of the polygon. In each
    ''' direction, two opposite rays as long as the box diagonal are cut with the outline, and the
    ''' direction counts when the distance to one hit is 46 % to 54 % of the distance between both
    ''' hits. An odd tAngCount is raised by 1. tAngCount 40 gives steps of π/20 and 21 directions
    ''' from 0 to π, the last repeating the first line with the rays swapped.
    ''' </summary>
    Public Function GetPntBewertung3(tPnt As TORTERIOPoint, tVerts As TORTERIOPointList, tAngCount As Integer) As Integer


        Dim tNum As Integer = 0
        Dim aExts As TORTERIOPoint() = GetAreaExtents(tVerts)
        Dim adist As Double = GetDist2d(aExts(0), aExts(1))
        If tAngCount Mod 2 <> 0 Then tAngCount += 1
        Dim ang1 = 2 * PI / tAngCount
        Dim abList1, abList2 As TORTERIOPointList
        Dim tP1 = New TORTERIOPoint(tPnt.x + adist, tPnt.y, tPnt.z)
        Dim tP2 = New TORTERIOPoint(tPnt.x - adist, tPnt.y, tPnt.z)
        Dim tpnt1, tPnt2 As TORTERIOPoint
        Dim tDist1 As Double = 0
        Dim tDist3 As Double
        For i As Integer = 0 To CInt(tAngCount / 2)

            tpnt1 = RotateVector(tPnt.clone, tP1.clone, i * ang1)
            tPnt2 = RotateVector(tPnt.clone, tP2.clone, i * ang1)


            abList1 = New TORTERIOPointList

            abList1.Add(tPnt.clone)
            abList1.Add(tpnt1)

            abList2 = New TORTERIOPointList

            abList2.Add(tPnt.clone)
            abList2.Add(tPnt2)

            tpnt1 = IntersectionWithArea(abList1, tVerts)
            tPnt2 = IntersectionWithArea(abList2, tVerts)
            If Not tPnt2 Is Nothing AndAlso Not tpnt1 Is Nothing Then
                tDist3 = GetDist2d(tPnt2, tpnt1)
                tDist1 = GetDist2d(tPnt, tPnt2)
                If tDist1 > tDist3 * 0.46 AndAlso tDist1 < tDist3 * 0.54 Then
                    tNum = tNum + 1
                End If
            End If

        Next
        GetPntBewertung3 = tNum

    End Function

    ''' <summary>
    ''' Rotates Varpoint counterclockwise about FixPoint by Angle radians: (2,0) about (1,0) by π/2
    ''' gives (1,1). z is set to 0.
    ''' </summary>
    Public Function RotateVector(FixPoint As TORTERIOPoint, Varpoint As TORTERIOPoint, Angle As Double) As TORTERIOPoint
        Dim tPoint As New TORTERIOPoint(Varpoint.x - FixPoint.x, Varpoint.y - FixPoint.y, 0)

        Try


            Dim nx = tPoint.x
            Dim ny = tPoint.y

            tPoint.x = (nx * Cos(Angle)) - (ny * Sin(Angle))
            tPoint.y = (nx * Sin(Angle)) + (ny * Cos(Angle))
            tPoint.x += FixPoint.x
            tPoint.y += FixPoint.y
        Catch ex As Exception

        End Try
        Return tPoint
    End Function

    ''' <summary>
    ''' Returns the crossing of segment tLine(0)–tLine(1) with the ring's edges that is nearest to
    ''' tLine(0), or Nothing when nothing is hit. Hits at the segment's own endpoints are ignored,
    ''' so a ray starting on the outline does not find its own start.
    ''' </summary>
    Public Function IntersectionWithArea(tLine As TORTERIOPointList, Area As TORTERIOPointList) As TORTERIOPoint


        Dim tPoint As TORTERIOPoint
        Dim tPoint2 As TORTERIOPoint = Nothing
        Dim tdist As Double
        Dim mindist As Double = Double.MaxValue
        For j11 As Integer = 0 To Area.Count - 2
            tPoint = IntersectionVector(tLine(0), tLine(1), Area(j11), Area(j11 + 1), False, False, False)
            If Not tPoint Is Nothing Then
                If PointOnPolyVertize(tLine, tPoint) = False AndAlso PointOnLine(tLine(0), tLine(1), tPoint) Then
                    tdist = GetDist2d(tLine(0), tPoint)
                    If tdist < mindist Then
                        mindist = tdist
                        tPoint2 = tPoint
                    End If

                End If
            End If

        Next
        Return tPoint2
    End Function

    ''' <summary>
    ''' True when some vertex is within Tolerance of the point.
    ''' </summary>
    Public Function PointOnPolyVertize(ByRef tPoly As TORTERIOPointList, ByRef tPoint As TORTERIOPoint) As Boolean
        PointOnPolyVertize = False
        For Each Pnt As TORTERIOPoint In tPoly
            If CmpPoint(Pnt, tPoint) = True Then
                PointOnPolyVertize = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Clearance of tPnt: the smallest distance to any vertex, or to an edge where the
    ''' perpendicular foot lies on that edge, then reduced by the clearance to each child outline.
    ''' For (1,1) in the square from 0 to 4, the edge distances are 1, 3, 3 and 1, so the result is
    ''' 1.
    ''' </summary>
    Public Function GetPntBewertung(tPnt As TORTERIOPoint, tVerts As TORTERIOPointList, tchilds As List(Of TORTERIOPolygon)) As Double
        Dim width1 As Double = Double.MaxValue
        Dim width2 As Double
        Dim tdist As Double
        Dim tHpoint As TORTERIOPoint
        Dim twidth As Double
        For i1 As Integer = 0 To tVerts.Count - 2
            tdist = GetDist2d(tPnt, tVerts(i1))
            width2 = NormalDist(tVerts(i1), tVerts(i1 + 1), tPnt, tHpoint)
            If Not tHpoint Is Nothing Then
                If PointOnLine(tVerts(i1), tVerts(i1 + 1), tHpoint) = True Then
                    If width2 < tdist Then tdist = width2
                End If
            End If
            If tdist < width1 Then width1 = tdist

        Next


        twidth = width1


        If Not tchilds Is Nothing AndAlso tchilds.Count > 0 Then
            For Each ch1 In tchilds
                tdist = GetPntBewertung(tPnt, ch1.Points, Nothing)
                If tdist < twidth Then twidth = tdist
            Next
        End If


        Return twidth

    End Function

    ''' <summary>
    ''' Splits a segment by each child outline in turn. Every piece left by the previous child is
    ''' split again, a piece actually split into more than one part is replaced by its parts, and
    ''' the list after the last child is returned.
    ''' </summary>
    Public Function SplitLineMulti(tLine As TORTERIOPointList, tSplitLines As List(Of TORTERIOPolygon)) As List(Of TORTERIOPointList)
        Dim Line1 As List(Of TORTERIOPointList)
        Line1 = New List(Of TORTERIOPointList)
        Line1.Add(tLine)
        Dim Line3 As List(Of TORTERIOPointList)
        Dim Line2 As List(Of TORTERIOPointList) = New List(Of TORTERIOPointList)
        Line2.Add(tLine)

        SplitLineMulti = New List(Of TORTERIOPointList)

        For Each tSplitLine In tSplitLines
            For Each aLine In Line1

                Line3 = SplitLine(aLine, tSplitLine.Points)
                If Not Line3 Is Nothing AndAlso Line3.Count > 1 Then
                    Line2.Remove(aLine)
                    For Each tS As TORTERIOPointList In Line3
                        Line2.Add(tS)

                    Next
                End If

            Next
            Line1 = New List(Of TORTERIOPointList)
            For Each tS As TORTERIOPointList In Line2
                Line1.Add(tS)

            Next


        Next

        SplitLineMulti = Line2
    End Function

    ''' <summary>
    ''' Splits the two-point segment tLine at its crossings with the polyline tSplitLine. The first
    ''' crossing inside the segment, away from its ends, splits it in two, and with doRek each half
    ''' is split again against the whole polyline. For (0,0)–(10,0) across a square spanning x 2 to
    ''' 4, a first hit at x = 4 gives 0–4 and 4–10, and recursing on 0–4 gives 0–2 and 2–4: result
    ''' 0–2, 2–4, 4–10. Without a crossing, the result holds one copy of tLine.
    ''' </summary>
    Public Function SplitLine(tLine As TORTERIOPointList, tSplitLine As TORTERIOPointList, Optional doRek As Boolean = True) As List(Of TORTERIOPointList)


        Dim InPoint As TORTERIOPoint
        Dim tLineList As TORTERIOPointList
        SplitLine = New List(Of TORTERIOPointList)

        For i As Integer = 0 To tSplitLine.Count - 2
            InPoint = IntersectionVector(tLine(0), tLine(1), tSplitLine(i), tSplitLine(i + 1), False, False, False)
            If Not InPoint Is Nothing Then
                If Not PointOnPolyVertize(tLine, InPoint) AndAlso PointOnLine(tLine(0), tLine(1), InPoint) Then

                    tLineList = New TORTERIOPointList
                    tLineList.Add(tLine(0).clone)
                    tLineList.Add(InPoint.clone)
                    SplitLine.Add(tLineList)

                    tLineList = New TORTERIOPointList
                    tLineList.Add(InPoint.clone)
                    tLineList.Add(tLine(1).clone)
                    SplitLine.Add(tLineList)

                    ' A split producing a piece no longer than Tolerance is discarded, and the
                    ' search continues with the next edge.
                    SplitLine = killZeroLines(SplitLine)
                    If SplitLine.Count = 2 Then

                        Exit For
                    Else
                        SplitLine = New List(Of TORTERIOPointList)
                    End If
                End If

            End If


        Next


        If Not SplitLine Is Nothing AndAlso SplitLine.Count = 2 Then


            Dim tLines As List(Of TORTERIOPointList) = Nothing

            Dim ZeroList As List(Of TORTERIOPointList) = New List(Of TORTERIOPointList)

            If doRek Then tLines = SplitLine(SplitLine.Item(0), tSplitLine)

            If Not tLines Is Nothing AndAlso tLines.Count > 0 Then
                For Each tLn In tLines
                    ZeroList.Add(tLn)
                Next
            Else
                ZeroList.Add(SplitLine.Item(0))

            End If


            If doRek Then tLines = SplitLine(SplitLine.Item(1), tSplitLine)
            If Not tLines Is Nothing AndAlso tLines.Count > 0 Then
                For Each tLn In tLines
                    ZeroList.Add(tLn)
                Next
            Else
                ZeroList.Add(SplitLine.Item(1))

            End If
            SplitLine = ZeroList
        Else

            SplitLine.Add(tLine.clonepar)
        End If


    End Function
    ''' <summary>
    ''' Keeps lines whose first two points are more than Tolerance apart.
    ''' </summary>
    Private Function killZeroLines(tLines As List(Of TORTERIOPointList)) As List(Of TORTERIOPointList)
        Dim aLines As New List(Of TORTERIOPointList)
        For Each tLine As TORTERIOPointList In tLines

            If GetDist2d(tLine(0), tLine(1)) > Tolerance Then aLines.Add(tLine)
        Next
        Return aLines
    End Function

    ''' <summary>
    ''' Keeps areas whose CalcArea exceeds Tolerance, which also drops lists where CalcArea failed
    ''' with −1. Nothing input throws and gives Nothing.
    ''' </summary>
    Public Function KillZeroAreas(ByRef tareas As List(Of TORTERIOPointList)) As List(Of TORTERIOPointList)

        Dim tList As New List(Of TORTERIOPointList)

        Try


            For Cnt As Integer = 0 To tareas.Count - 1
                If CalcArea(tareas(Cnt)) > Tolerance Then
                    tList.Add(tareas(Cnt))
                End If


            Next

            Return tList


        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns the original point objects of the ring strictly between StartPoint and EndPoint, or
    ''' including both with WithIntPnts. Dir at or above StartPoint walks forward, below it
    ''' backwards, wrapping modulo Count − 1 so the closing duplicate is skipped. Walking forward
    ''' overwrites each returned point's tempdbl with its index, and MarkEl writes "X" into tempstr.
    ''' Returns Nothing for an empty range or an error.
    ''' </summary>
    Public Function VertizesBetween(ByRef Vertizes As TORTERIOPointList, StartPoint As Integer, EndPoint As Integer, Dir As Integer, Optional MarkEl As Boolean = False, Optional closed As Boolean = True, Optional WithIntPnts As Boolean = False) As TORTERIOPointList
        VertizesBetween = Nothing
        On Error GoTo L0
        Dim PlusArr As Integer
        Dim cnt2 As Integer
        Dim WithIntPnts2 As Integer
        WithIntPnts2 = 0
        If WithIntPnts = True Then WithIntPnts2 = 1

        ' The closing duplicate's index is treated as index 0.
        If StartPoint = Vertizes.Count - 1 Then
            StartPoint = 0

        End If


        ' Forward example with 9 entries (8 distinct): StartPoint 6, EndPoint 2 and Dir 7 make
        ' EndPoint 10, and PlusArr 1 to 3 yields indices 7, 0 and 1.
        If Dir >= StartPoint Then


            If EndPoint < StartPoint Then
                EndPoint += Vertizes.Count - 1
            End If

            For PlusArr = 1 - WithIntPnts2 To EndPoint - StartPoint - 1 + WithIntPnts2
                cnt2 = (StartPoint + PlusArr) Mod (Vertizes.Count - CInt(IIf(closed, 1, 0)))

                If VertizesBetween Is Nothing Then VertizesBetween = New TORTERIOPointList

                VertizesBetween.Add(Vertizes(cnt2))
                VertizesBetween.Item(VertizesBetween.Count - 1).tempdbl = cnt2
                If MarkEl = True Then Vertizes(cnt2).tempstr = "X"
            Next

        Else
            ' Backward example: StartPoint 2, EndPoint 6 and Dir 1 make StartPoint 10, and PlusArr
            ' 1 to 3 yields indices 1, 0 and 7. On a closed ring, equal start and end walk all the
            ' way round, and Dir equal to EndPoint yields nothing.
            If EndPoint > StartPoint Then
                StartPoint += Vertizes.Count - 1
            End If
            If closed AndAlso EndPoint = StartPoint Then
                StartPoint += Vertizes.Count - 1
            End If
            If StartPoint - EndPoint > 0 Then


                If Not EndPoint = Dir Then

                    For PlusArr = 1 - WithIntPnts2 To StartPoint - EndPoint - 1 + WithIntPnts2
                        cnt2 = (StartPoint - PlusArr) Mod (Vertizes.Count - 1)

                        If VertizesBetween Is Nothing Then VertizesBetween = New TORTERIOPointList

                        VertizesBetween.Add(Vertizes(cnt2))
                        If MarkEl = True Then Vertizes(cnt2).tempstr = "X"
                    Next
                End If
            End If

        End If

L0:
        If (Err.Number <> 0) Then
            VertizesBetween = Nothing
            Err.Clear()
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Splits a ring at its first repeated vertex, a pinch point, into the loop between the two
    ''' occurrences (the island) and the rest (the coast), then recurses on both, keeping recursive
    ''' pieces with area above Tolerance. For A, B, C, B, D, A the island is B, C, B and the coast
    ''' A, B, D, A. The search stops before the closing entry, so the ring's own closure is not
    ''' taken as a pinch. A ring without a pinch yields an empty list, and the calling level then
    ''' keeps that piece whole. An exception gives Nothing.
    ''' </summary>
    Public Function CleanIslandLines(tpoly As TORTERIOPolygon) As List(Of TORTERIOPolygon)

        Try
            Dim tPolyListOut As List(Of TORTERIOPolygon) = New List(Of TORTERIOPolygon)
            Dim upolyTheIsland As New TORTERIOPolygon
            Dim upolyTheCoast As New TORTERIOPolygon
            Dim IslStart As Integer = -1, IslEnd As Integer = -1
            For Cnt1 As Integer = 0 To tpoly.Points.Count - 2
                For Cnt2 As Integer = Cnt1 + 1 To tpoly.Points.Count - 2
                    If CmpPoint(tpoly.Points(Cnt1), tpoly.Points(Cnt2)) = True Then
                        IslStart = Cnt1
                        IslEnd = Cnt2
                        Exit For
                    End If
                Next
                If IslStart > -1 Then Exit For
            Next

            If IslStart > 0 Then
                For Cnt1 As Integer = 0 To IslStart
                    upolyTheCoast.Points.Add(tpoly.Points(Cnt1))
                Next
                For Cnt1 As Integer = IslStart To IslEnd
                    upolyTheIsland.Points.Add(tpoly.Points(Cnt1))
                Next
                For Cnt1 As Integer = IslEnd + 1 To tpoly.Points.Count - 1

                    upolyTheCoast.Points.Add(tpoly.Points(Cnt1))
                Next

            ElseIf IslStart = 0 Then

                ' Pinch at index 0: the island runs from the start to the repeat, and the coast
                ' takes the remaining entries.
                For Cnt1 As Integer = 0 To IslEnd
                    upolyTheIsland.Points.Add(tpoly.Points(Cnt1))
                Next

                For Cnt1 As Integer = IslEnd + 1 To tpoly.Points.Count - 1

                    upolyTheCoast.Points.Add(tpoly.Points(Cnt1))
                Next

            End If
            If upolyTheIsland.Points.Count > 0 Then
                Dim outpolyTheIsland As List(Of TORTERIOPolygon) = CleanIslandLines(upolyTheIsland)
                If Not outpolyTheIsland Is Nothing AndAlso outpolyTheIsland.Count > 0 Then
                    For Cnt1 As Integer = 0 To outpolyTheIsland.Count - 1
                        If outpolyTheIsland(Cnt1).area > Tolerance Then
                            tPolyListOut.Add(outpolyTheIsland(Cnt1))
                        End If
                    Next
                Else
                    tPolyListOut.Add(upolyTheIsland)
                End If

                Dim outpolyTheCoast As List(Of TORTERIOPolygon) = CleanIslandLines(upolyTheCoast)
                If Not outpolyTheCoast Is Nothing AndAlso outpolyTheCoast.Count > 0 Then
                    For Cnt1 As Integer = 0 To outpolyTheCoast.Count - 1
                        If outpolyTheCoast(Cnt1).area > Tolerance Then
                            tPolyListOut.Add(outpolyTheCoast(Cnt1))
                        End If

                    Next
                Else
                    tPolyListOut.Add(upolyTheCoast)
                End If

            End If
            Return tPolyListOut

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


End Module
