' Holds the rooms, gates, start gates and obstacles of a floor plan and derives escape routes from
' them. FindSafeGate flags gates whose target room is unknown, passes the config's
' CheckIfRoomIsStiege test, or has a neighbor that passes it. FindsafePaths depends on those flags
' and grows gate chains outward from each flagged gate. Grid routines fill a potential field with
' PotentialFromStartPnt and follow it downhill, each step going to the lowest strictly lower
' neighbor. SegmentPaths merges each room's best path into shared PotentialSegNodes, sums person
' counts along the chains and into safe target rooms, fills the EPCPotNodes lists that
' CalcPotWidths reads, and sets the global TORTERIOMath.Tolerance that later CmpPoint lookups use.
Imports TORTERIO.GeomKernel

Public Class EPCModel
    Public Startgates As List(Of EPCStartgate)
    Public Gates As List(Of EPCGate)
    Public SafeGates As List(Of EPCGate)
    ''' <summary>
    ''' Obstacles inside rooms; IsCuttingSomething treats every polygon in each entry's Borders as
    ''' something a shortcut must not cross.
    ''' </summary>
    Public Moebel As New List(Of EPCMoebel)
    ''' <summary>
    ''' GenPathsFromSafeGate points these at the very Startgates and Gates list objects, not at
    ''' copies, since assigning a List copies only the reference.
    ''' </summary>
    Private CalcStartGates As List(Of EPCStartgate)
    Private CalcGates As List(Of EPCGate)
    Public Rooms As List(Of EPCRoom)
    ''' <summary>
    ''' One simplified, inverted best path per room that has one; SegmentPaths rebuilds this list on
    ''' each call and then edits the point lists in place.
    ''' </summary>
    Private pBestPaths As List(Of EPCPath)
    Private pSegPaths As List(Of EPCPath)
    Public Property Potentialpaths As List(Of EPCPotentialPath)
    ''' <summary>
    ''' Shared nodes, one per distinct position within 0.001, rebuilt by SegmentPaths; each links
    ''' onward through NextSegmentPoint and carries the summed person count of every room whose
    ''' chain passes it.
    ''' </summary>
    Public Property PotentialSegNodes As List(Of EPCPathSegmentPoint)
    Public ReadOnly Property BestPaths As List(Of EPCPath)
        Get
            Return pBestPaths
        End Get
    End Property
    ''' <summary>
    ''' Returns the first room whose ID equals the lowercased argument, or Nothing when none does,
    ''' because a Function that ends without Return yields its default.
    ''' </summary>
    Public Function GetRoomByID(id As String) As EPCRoom
        For Each troom In Rooms
            ' Only the argument is lowercased, so a stored ID must already be lowercase to match.
            If troom.ID = id.ToLower Then
                Return troom
            End If
        Next
    End Function
    Public Function GetStartGateInRoom(RoomId As String) As EPCStartgate
        For Each star In Startgates
            If star.RoomID.ToLower = RoomId.ToLower Then
                Return star
            End If
        Next
    End Function
    ''' <summary>
    ''' Needs FindSafeGate to have set isSafeGate first; with no flagged gates the result is an
    ''' empty list. Each call reruns GenPathsFromSafeGate, which appends to the gates' LastGates and
    ''' NextGates again.
    ''' </summary>
    Public Function FindsafePaths() As List(Of EPCPath)
        FindsafePaths = New List(Of EPCPath)
        For Each ggate In Gates
            If ggate.isSafeGate Then
                Dim tpaths As List(Of EPCPath) = GenPathsFromSafeGate(ggate)
                FindsafePaths.AddRange(tpaths)
            End If
        Next
        ' Collapses runs of the same gate ID into one entry, so gates A, A, B, A become A, B, A;
        ' only an immediate repeat is dropped.
        For Each path In FindsafePaths
            Dim newgates As New List(Of EPCGate)
            Dim lastgate As EPCGate = Nothing
            For Each ggate In path.gates
                If lastgate Is Nothing OrElse lastgate.ID <> ggate.ID Then
                    newgates.Add(ggate)
                    lastgate = ggate
                End If
                ' Replacing path.gates inside the loop does not disturb it, because For Each took
                ' its enumerator from the original list; the last assignment leaves the full
                ' filtered list.
                path.gates = newgates
            Next
        Next
    End Function
    ''' <summary>
    ''' Flags are only ever set, never cleared, so a second call keeps earlier results.
    ''' SafeGateToroomID gets the ID of the room that passed the test, where there is one.
    ''' </summary>
    Public Function FindSafeGate(tconfig As cConfig)
        For Each tgate In Gates
            If tgate.ToRoomID = "630001-001-101-000-003" Then
                Debug.Print("")
            End If
            Dim troom As EPCRoom = GetRoomByID(tgate.ToRoomID)
            Dim safegatefound As Boolean = False
            ' OrElse stops before troom.Name when the room is missing, so a gate leading to no
            ' known room counts as safe and its SafeGateToroomID is left untouched.
            If troom Is Nothing OrElse tconfig.CheckIfRoomIsStiege(troom.Name) Then
                safegatefound = True
                If Not troom Is Nothing Then
                    tgate.SafeGateToroomID = troom.ID
                End If
            Else
                Dim neigbors As List(Of EPCRoom) = troom.GetNeigborrooms(Rooms)
                If neigbors.Count > 0 Then
                    ' All neighbors are checked without stopping, so when several pass the test
                    ' SafeGateToroomID ends up holding the last one in list order.
                    For Each n In neigbors
                        If tconfig.CheckIfRoomIsStiege(n.Name) Then
                            safegatefound = True
                            tgate.SafeGateToroomID = n.ID
                        End If
                    Next
                End If
            End If
            If safegatefound Then
                tgate.isSafeGate = True
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets Width on each node of a room's EPCPotNodes to the narrowest cross-section
    ''' GetWidthForPoint finds there. Rooms with no list or only one node are skipped.
    ''' </summary>
    Public Sub CalcPotWidths(tconfig As cConfig)
        For Each troom In Rooms
            If Not troom.EPCPotNodes Is Nothing AndAlso troom.EPCPotNodes.Count > 1 Then
                For i = 0 To troom.EPCPotNodes.Count - 1
                    Dim Point1 As EPCPathSegmentPoint = troom.EPCPotNodes(i)
                    Point1.Width = GetWidthForPoint(tconfig, Me, Point1.Position)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Works in passes: pick and simplify each room's best path, splice points where paths meet,
    ''' create deduplicated nodes, link them and add person counts, walk each room's chain, then sum
    ''' gate counts into safe target rooms. Counts are added onto existing totals, and nothing here
    ''' resets them.
    ''' </summary>
    Public Sub SegmentPaths(tconfig As cConfig)
        pBestPaths = New List(Of EPCPath)
        For Each troom In Rooms
            ' Only the first path GetBestPaths returns is used; a room with none is left out of
            ' pBestPaths and gets no chain later.
            Dim troompaths As List(Of EPCPath) = troom.GetBestPaths(Me, 1)
            If Not troompaths Is Nothing AndAlso troompaths.Count > 0 Then
                troompaths(0).PotPnts = OptimizePath(troompaths(0).PotPnts)
                pBestPaths.Add(troompaths(0).InvertPoints)
            End If
        Next
        ' Sets the library-wide tolerance that CmpPoint uses below and in later lookups such as
        ' GetGatetoPoint.
        TORTERIOMath.Tolerance = tconfig.Tolerance
        ' For every ordered pair of distinct paths, a point of PathA lying inside a segment of
        ' PathB is inserted into PathB, so paths that meet mid-segment share a vertex. For
        ' example, PathB (0,0)-(10,0) and a PathA point (4,0) give PathB (0,0),(4,0),(10,0). Later
        ' pairs see earlier insertions.
        For i = 0 To pBestPaths.Count - 1
            For j = 0 To pBestPaths.Count - 1
                If i <> j Then
                    Dim PathA As EPCPath = pBestPaths(i)
                    Dim PathB As EPCPath = pBestPaths(j)
                    Dim newPointList As New TORTERIOPointList
                    For z = 0 To PathB.PotPnts.Count - 2
                        newPointList.Add(PathB.PotPnts(z))
                        For a = 0 To PathA.PotPnts.Count - 1
                            If TORTERIOMath.CmpPoint(PathA.PotPnts(a), PathB.PotPnts(z)) OrElse TORTERIOMath.CmpPoint(PathA.PotPnts(a), PathB.PotPnts(z + 1)) Then
                            ElseIf TORTERIOMath.PointOnLine(PathB.PotPnts(z), PathB.PotPnts(z + 1), PathA.PotPnts(a)) Then
                                newPointList.Add(PathA.PotPnts(a))
                            End If
                        Next
                    Next
                    newPointList.Add(PathB.PotPnts(PathB.PotPnts.Count - 1))
                    PathB.PotPnts = newPointList
                End If
            Next
        Next
        ' Positions are matched within 0.001 by GetPointByPosition, so a point that several paths
        ' share becomes one node.
        PotentialSegNodes = New List(Of EPCPathSegmentPoint)
        For Each Path In pBestPaths
            For a = 0 To Path.PotPnts.Count - 1
                Dim pnt = Path.PotPnts(a)
                Dim npoint As EPCPathSegmentPoint = GetPointByPosition(pnt, PotentialSegNodes)
                If npoint Is Nothing Then
                    npoint = New EPCPathSegmentPoint(pnt)
                    ' The start tag, naming the room of the path's last gate, is set only on a
                    ' newly created node; if an earlier path already made a node at that position,
                    ' this room's tag is not set there.
                    If a = 0 Then
                        npoint.isStartPointFromRoom = Path.gates(Path.gates.Count - 1).RoomID
                    End If
                    PotentialSegNodes.Add(npoint)
                End If
            Next
        Next
        For Each Path In pBestPaths
            Dim troom As EPCRoom = GetRoomByID(Path.gates(Path.gates.Count - 1).RoomID)
            For a = 0 To Path.PotPnts.Count - 1
                Dim pnt = Path.PotPnts(a)
                Dim npoint_next As TORTERIOPoint = Nothing
                If a < Path.PotPnts.Count - 1 Then
                    npoint_next = Path.PotPnts(a + 1)
                End If
                If Not npoint_next Is Nothing Then
                    Dim epnt = GetPointByPosition(pnt, PotentialSegNodes)
                    Dim nextpnt = GetPointByPosition(npoint_next, PotentialSegNodes)
                    ' Links a node to the next node on its path unless both are one node (a
                    ' repeated point) or that next node already points back to this node. This
                    ' avoids a one- or two-node loop, which would make
                    ' InfosToNextPotpoints recurse without end. Otherwise a later path overwrites
                    ' the link left by an earlier one.
                    If epnt IsNot nextpnt AndAlso (nextpnt.NextSegmentPoint Is Nothing OrElse TORTERIOMath.GetDist2d(nextpnt.NextSegmentPoint.Position, epnt.Position) >= tconfig.Tolerance) Then
                        epnt.NextSegmentPoint = nextpnt
                    End If
                End If
            Next
            ' Each gate on the path gets this room's person count added, so a gate on the paths of
            ' rooms with 5 and 3 persons ends with 8 more.
            If Not troom Is Nothing Then
                For Each tgate In Path.gates
                    tgate.PersCount += troom.PersCount
                Next
            End If
        Next
        ' The first node tagged with a room's ID starts a fresh EPCPotNodes list that
        ' InfosToNextPotpoints extends along the chain; rooms with no tagged node keep their old
        ' list.
        For Each troom In Rooms
            Dim bestStartPoint As EPCPathSegmentPoint = Nothing
            For Each seg In PotentialSegNodes
                If seg.isStartPointFromRoom <> String.Empty AndAlso seg.isStartPointFromRoom = troom.ID Then
                    bestStartPoint = seg
                    Exit For
                End If
            Next
            If Not bestStartPoint Is Nothing Then
                troom.EPCPotNodes = New List(Of EPCPathSegmentPoint)
                troom.EPCPotNodes.Add(bestStartPoint)
                InfosToNextPotpoints(bestStartPoint, troom)
            End If
        Next
        'Persons per safedoor
        For Each gate In Gates
            ' A gate whose SafeGateToroomID was never set is skipped, since VB compares a Nothing
            ' string as equal to String.Empty; FindSafeGate leaves it unset for gates into no
            ' known room.
            If gate.isSafeGate AndAlso gate.SafeGateToroomID <> String.Empty Then
                Dim targetroom As EPCRoom = GetRoomByID(gate.SafeGateToroomID)
                targetroom.EPCSafeDestPersCount += gate.PersCount
            End If
        Next
    End Sub
    ''' <summary>
    ''' Walks the NextSegmentPoint chain from a room's start node toward the exit. It adds the
    ''' room's persons to each node and records the node in the room's EPCPotNodes. Recursion depth
    ''' equals the chain length.
    ''' </summary>
    Private Function InfosToNextPotpoints(tpotpoint As EPCPathSegmentPoint, troom As EPCRoom)
        ' PersCnt is added to, not replaced, so a node on several rooms' chains sums them; with
        ' rooms of 5 and 3 persons whose chains merge, each merged node gains 8.
        tpotpoint.PersCnt += troom.PersCount
        If Not tpotpoint.NextSegmentPoint Is Nothing Then
            troom.EPCPotNodes.Add(tpotpoint.NextSegmentPoint)
            InfosToNextPotpoints(tpotpoint.NextSegmentPoint, troom)
        End If
    End Function
    ''' <summary>
    ''' Uses a fixed 0.001 distance rather than the configured tolerance and returns the first node
    ''' in list order that close, or Nothing.
    ''' </summary>
    Private Function GetPointByPosition(pos As TORTERIOPoint, tnodes As List(Of EPCPathSegmentPoint)) As EPCPathSegmentPoint
        For Each tnode In tnodes
            If TORTERIOMath.GetDist2d(tnode.Position, pos) < 0.001 Then
                Return tnode
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds pairs of opposite-direction virtual gates on edges two neighboring rooms share: one
    ''' pair at the midpoint and, on edges longer than MaxvirtDoordist, more pairs along the edge.
    ''' Gates must hold at least one gate, because the nearest gate's Position is read directly.
    ''' </summary>
    Public Sub GenerateVirtualGates(tconfig As cConfig)
        For Each sroom In Rooms
            Dim neigbors As List(Of EPCRoom) = sroom.GetNeigborrooms(Rooms)
            If Not neigbors Is Nothing OrElse neigbors.Count > 0 Then
                For Each n In neigbors
                    Dim idx = 0
                    If n.ID <> sroom.ID Then
                        ' An edge counts as shared when vertex i of sroom matches vertex j of n
                        ' and the next sroom vertex matches either the next or the previous vertex
                        ' of n, so the outlines may run in the same or opposite order; for j = 0
                        ' the previous vertex wraps to n's last point.
                        For i = 0 To sroom.Points.Count - 2
                            For j = 0 To n.Points.Count - 2
                                If TORTERIOMath.GetDist2d(sroom.Points(i), n.Points(j)) < TORTERIOMath.Tolerance Then
                                    Dim pj As TORTERIOPoint = sroom.Points(i + 1)
                                    Dim pjnext As TORTERIOPoint = n.Points(j + 1)
                                    Dim pjlast As TORTERIOPoint
                                    If j > 0 Then
                                        pjlast = n.Points(j - 1)
                                    Else
                                        pjlast = n.Points(n.Points.Count - 1)
                                    End If
                                    Dim found As Boolean = False
                                    If TORTERIOMath.GetDist2d(pj, pjnext) < TORTERIOMath.Tolerance Then
                                        found = True
                                    ElseIf TORTERIOMath.GetDist2d(pj, pjlast) < TORTERIOMath.Tolerance Then
                                        found = True
                                    End If
                                    If found Then
                                        Dim pit As TORTERIOPoint = sroom.Points(i)
                                        Dim mpoint As TORTERIOPoint = New TORTERIOPoint((sroom.Points(i).x + pj.x) / 2, (sroom.Points(i).y + pj.y) / 2)
                                        ' New gates join Gates at once, so when the same edge is
                                        ' met again from the other room its midpoint lies 0 from a
                                        ' gate and no duplicate pair is made.
                                        Dim pnearestgate As EPCGate = Me.GetNearestGatetoPoint(mpoint)
                                        Dim toGdist As Double = TORTERIOMath.GetDist2d(mpoint, pnearestgate.Position)
                                        ' An edge whose midpoint is within 1.0 of an existing gate
                                        ' gets no virtual gates.
                                        If toGdist > 1.0 Then
                                            Dim gate1 As New EPCGate
                                            gate1.FromRoomID = n.ID
                                            gate1.ToRoomID = sroom.ID
                                            gate1.Position = mpoint
                                            gate1.isVirtualGate = True
                                            Gates.Add(gate1)
                                            Dim gate2 As New EPCGate
                                            gate2.ToRoomID = n.ID
                                            gate2.FromRoomID = sroom.ID
                                            gate2.Position = mpoint
                                            gate2.isVirtualGate = True
                                            Gates.Add(gate2)
                                            Dim newdist As Double = TORTERIOMath.GetDist2d(pit, pj)
                                            If newdist > tconfig.MaxvirtDoordist Then
                                                ' CInt rounds to the nearest integer: an edge of 10
                                                ' with MaxvirtDoordist 3 gives 3 steps of 10/3,
                                                ' placing extra pairs at 3.33, 6.67 and 10 along the
                                                ' edge, the last on the end vertex, besides the
                                                ' midpoint pair.
                                                Dim numsteps As Integer = CInt(newdist / tconfig.MaxvirtDoordist)
                                                Dim tincrement As Double = newdist / numsteps
                                                Dim angle As Double = TORTERIOMath.AngleFromXAxis(pit, pj)
                                                For idx = 0 To numsteps - 1
                                                    ' Each point is laid out on the x axis from pit and
                                                    ' then rotated about pit by the edge's angle, which
                                                    ' puts it on the edge.
                                                    Dim newpoint As New TORTERIOPoint(pit.x + tincrement * (idx + 1), pit.y)
                                                    Dim rpoint As TORTERIOPoint = TORTERIOMath.RotateVector(pit, newpoint, angle)
                                                    gate1 = New EPCGate
                                                    gate1.FromRoomID = n.ID
                                                    gate1.ToRoomID = sroom.ID
                                                    gate1.Position = rpoint
                                                    gate1.isVirtualGate = True
                                                    Gates.Add(gate1)
                                                    gate2 = New EPCGate
                                                    gate2.ToRoomID = n.ID
                                                    gate2.FromRoomID = sroom.ID
                                                    gate2.Position = rpoint
                                                    gate2.isVirtualGate = True
                                                    Gates.Add(gate2)
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the paths found from one safe gate, each listing gates from the safe gate outward.
    ''' The outer loop repeats while a pass adds any path, so it ends only once a pass finds nothing
    ''' new.
    ''' </summary>
    Public Function GenPathsFromSafeGate(Safegate As EPCGate) As List(Of EPCPath)
        GenPathsFromSafeGate = New List(Of EPCPath)
        Dim modelchanged As Boolean = True
        CalcStartGates = Startgates
        CalcGates = Gates
        ' Clears the flags of gates and start gates first so that every search from a safe gate
        ' starts from scratch.
        For Each ggate In Gates.Concat(If(Startgates, New List(Of EPCStartgate)))
            ggate.AllWaysFound = False
        Next
        While modelchanged
            modelchanged = False
            Dim gatesinsaferoom As List(Of EPCGate) = Safegate.GetGatesinRoom(Me, False)
            For Each ggate In gatesinsaferoom
                ' A start gate directly in the safe gate's room gets a two-gate path, which is
                ' also appended to that start gate's own Paths list.
                If TypeOf ggate Is EPCStartgate Then
                    ggate.AllWaysFound = True
                    Dim newpath As New EPCPath
                    newpath.gates.Add(Safegate)
                    newpath.gates.Add(ggate)
                    GenPathsFromSafeGate.Add(newpath)
                    modelchanged = True
                    If CType(ggate, EPCStartgate).Paths Is Nothing Then
                        CType(ggate, EPCStartgate).Paths = New List(Of EPCPath)
                    End If
                    CType(ggate, EPCStartgate).Paths.Add(newpath)
                End If
                ' Start gates in the room of each found gate get a three-gate path: safe gate,
                ' that gate, start gate.
                Dim roomstartgates As List(Of EPCStartgate) = ggate.GetStartGatesInroom(Me)
                If Not roomstartgates Is Nothing AndAlso roomstartgates.Count > 0 Then
                    For Each sg In roomstartgates
                        Dim newpath As New EPCPath
                        newpath.gates.Add(Safegate)
                        newpath.gates.Add(ggate)
                        newpath.gates.Add(sg)
                        sg.AllWaysFound = True
                        GenPathsFromSafeGate.Add(newpath)
                        modelchanged = True
                    Next
                End If
                ' A plain gate that is not safe is handed to getPath with the two-gate path so far
                ' to extend it; a safe gate ends the search there.
                If TypeOf ggate Is EPCGate AndAlso Not TypeOf ggate Is EPCStartgate Then
                    Dim newpath As New EPCPath
                    newpath.gates.Add(Safegate)
                    newpath.gates.Add(ggate)
                    ggate.AllWaysFound = True
                    If Not ggate.isSafeGate Then
                        Dim newgatespaths As List(Of EPCPath) = ggate.getPath(Me, newpath)
                        If Not newgatespaths Is Nothing AndAlso newgatespaths.Count > 0 Then
                            For Each gatepath In newgatespaths
                                GenPathsFromSafeGate.Add(gatepath)
                            Next
                            modelchanged = True
                        End If
                    End If
                End If
            Next
        End While
        ' For a path [S, G, T], S.LastGates gains G and G.LastGates gains T, while T.NextGates
        ' gains G and G.NextGates gains S, so NextGates points toward the safe gate. The lists
        ' grow on every call with no duplicate check.
        If GenPathsFromSafeGate.Count > 0 Then
            For Each ppath In GenPathsFromSafeGate
                For i = 0 To ppath.gates.Count - 2
                    ppath.gates(i).LastGates.Add(ppath.gates(i + 1))
                Next
                For i = ppath.gates.Count - 1 To 1 Step -1
                    ppath.gates(i).NextGates.Add(ppath.gates(i - 1))
                Next
            Next
        End If
    End Function
    ''' <summary>
    ''' Starts at the node with the highest PotVal below Double.MaxValue, the first in row-major
    ''' order on ties, and walks downhill. Returns Nothing when no node has such a value, as the
    ''' Function then ends without Return.
    ''' </summary>
    Public Shared Function GetPotentialPathFromworstPnt(Nodes(,) As EPCPotentialNode) As TORTERIOPointList
        Dim WorstNode As EPCPotentialNode = Nothing
        For a = 0 To Nodes.GetLength(0) - 1
            For b = 0 To Nodes.GetLength(1) - 1
                Dim tNode As EPCPotentialNode = Nodes(a, b)
                If tNode Is Nothing Then
                Else
                    If tNode.PotVal < Double.MaxValue Then
                        If WorstNode Is Nothing OrElse tNode.PotVal > WorstNode.PotVal Then
                            WorstNode = tNode
                        End If
                    End If
                End If
            Next
        Next
        If Not WorstNode Is Nothing Then
            Dim modelchanged As Boolean = True
            Dim newplist As New TORTERIOPointList
            Dim newnodes As New List(Of EPCPotentialNode)
            newplist.Add(New TORTERIOPoint(WorstNode.x, WorstNode.y))
            newnodes.Add(WorstNode)
            ' Each step moves to the neighbor with the lowest PotVal strictly below the current
            ' one; from 7 with neighbors 6, 4 and 9 it goes to 4. Values strictly fall, so no node
            ' repeats and the walk ends at a local minimum.
            While modelchanged
                modelchanged = False
                Dim bestneighbor As EPCPotentialNode = Nothing
                Dim neigbors() As EPCPotentialNode = newnodes(newnodes.Count - 1).findNeigbors(Nodes)
                For Each pnnode In neigbors
                    If pnnode.PotVal < newnodes(newnodes.Count - 1).PotVal Then
                        modelchanged = True
                        If bestneighbor Is Nothing OrElse pnnode.PotVal < bestneighbor.PotVal Then
                            bestneighbor = pnnode
                        End If
                    End If
                Next
                If Not bestneighbor Is Nothing Then
                    newplist.Add(New TORTERIOPoint(bestneighbor.x, bestneighbor.y))
                    newnodes.Add(bestneighbor)
                End If
            End While
            Return newplist
        Else
        End If
    End Function
    ''' <summary>
    ''' Same downhill walk from a given node; the result always begins with that node's point, even
    ''' if it has no lower neighbor.
    ''' </summary>
    Public Shared Function GetPotentialPathFromNode(Nodes(,) As EPCPotentialNode, tStartNode As EPCPotentialNode) As TORTERIOPointList
        Dim modelchanged As Boolean = True
        Dim newplist As New TORTERIOPointList
        Dim newnodes As New List(Of EPCPotentialNode)
        newplist.Add(New TORTERIOPoint(tStartNode.x, tStartNode.y))
        newnodes.Add(tStartNode)
        While modelchanged
            modelchanged = False
            Dim bestneighbor As EPCPotentialNode = Nothing
            Dim neigbors() As EPCPotentialNode = newnodes(newnodes.Count - 1).findNeigbors(Nodes)
            For Each pnnode In neigbors
                If pnnode.PotVal < newnodes(newnodes.Count - 1).PotVal Then
                    modelchanged = True
                    If bestneighbor Is Nothing OrElse pnnode.PotVal < bestneighbor.PotVal Then
                        bestneighbor = pnnode
                    End If
                End If
            Next
            If Not bestneighbor Is Nothing Then
                newplist.Add(New TORTERIOPoint(bestneighbor.x, bestneighbor.y))
                newnodes.Add(bestneighbor)
            End If
        End While
        Return newplist
    End Function

    ''' <summary>
    ''' The first pass drops interior points where the direction stays the same; the second drops a
    ''' point when the straight line from the last kept point to the following point crosses neither
    ''' the room outline nor an obstacle. Example: (0,0),(1,0),(2,0),(2,1) loses (1,0), and (2,0)
    ''' too if the line (0,0)-(2,1) is clear.
    ''' </summary>
    Public Function OptimizePath(path As TORTERIOPointList, troom As EPCRoom) As TORTERIOPointList
        OptimizePath = New TORTERIOPointList
        OptimizePath.Add(path(0))
        For i = 0 To path.Count - 3
            Dim anglea As Double = TORTERIOMath.AngleFromXAxis(path(i), path(i + 1))
            Dim angleb As Double = TORTERIOMath.AngleFromXAxis(path(i + 1), path(i + 2))
            If Not TORTERIOMath.CmpVal(anglea, angleb) Then
                OptimizePath.Add(path(i + 1))
            End If
        Next
        ' With a single point, path(Count - 1) is path(0) again, so that point appears twice in
        ' the result.
        OptimizePath.Add(path(path.Count - 1))
        Dim newpath As New TORTERIOPointList
        newpath.Add(path(0))
        For i = 1 To OptimizePath.Count - 2
            If IsCuttingSomething(newpath(newpath.Count - 1), OptimizePath.Item(i + 1), troom) Then
                newpath.Add(OptimizePath.Item(i))
            End If
        Next
        newpath.Add(OptimizePath.Item(OptimizePath.Count - 1))
        Return newpath
    End Function
    ''' <summary>
    ''' Only the direction pass, with no obstacle check; a one-point path stays one point because of
    ''' the Count check below, while an empty path fails on path(0).
    ''' </summary>
    Public Function OptimizePath(path As TORTERIOPointList) As TORTERIOPointList
        OptimizePath = New TORTERIOPointList

        OptimizePath.Add(path(0))
        For i = 0 To path.Count - 3
            Dim anglea As Double = TORTERIOMath.AngleFromXAxis(path(i), path(i + 1))
            Dim angleb As Double = TORTERIOMath.AngleFromXAxis(path(i + 1), path(i + 2))
            If Not TORTERIOMath.CmpVal(anglea, angleb) Then
                OptimizePath.Add(path(i + 1))
            End If
        Next
        If path.Count > 1 Then
            OptimizePath.Add(path(path.Count - 1))
        End If

    End Function
    ''' <summary>
    ''' True if the segment meets the room outline or any obstacle border; otherwise the function
    ''' ends without Return, which yields False.
    ''' </summary>
    Private Function IsCuttingSomething(SPnt As TORTERIOPoint, EPnt As TORTERIOPoint, troom As EPCRoom) As Boolean
        Dim testline As New TORTERIOPointList
        testline.Add(SPnt)
        testline.Add(EPnt)
        If Not TORTERIOMath.IntersectionWithArea(testline, troom.Points) Is Nothing Then
            Return True
        Else
            For Each mob In Moebel
                For Each mobarea As TORTERIOPolygon In mob.Borders
                    If Not TORTERIOMath.IntersectionWithArea(testline, mobarea.Points) Is Nothing Then
                        Return True
                    End If
                Next
            Next
        End If
    End Function
    ''' <summary>
    ''' For each gate leading into troom, starts at the grid node nearest that gate, walks downhill
    ''' and pairs the entry gate with the gate nearest the walk's end. The grid must hold at least
    ''' one node.
    ''' </summary>
    Public Function GetPotentialPathsinRoom(Nodes(,) As EPCPotentialNode, troom As EPCRoom) As List(Of EPCPath)
        Dim lgates As New List(Of EPCGate)
        GetPotentialPathsinRoom = New List(Of EPCPath)
        For Each ggate In Gates
            If ggate.ToRoomID = troom.ID Then
                lgates.Add(ggate)
            End If
        Next
        If Not lgates Is Nothing AndAlso lgates.Count > 0 Then
            For Each tgate In lgates
                Dim nearestnode As EPCPotentialNode = Nothing
                Dim minval As Double = Double.MaxValue
                For i = 0 To Nodes.GetLength(0) - 1
                    For j = 0 To Nodes.GetLength(1) - 1
                        Dim litnode As EPCPotentialNode = Nodes(i, j)
                        If Not litnode Is Nothing Then
                            Dim newval As Double = TORTERIOMath.GetDist2d(tgate.Position, New TORTERIOPoint(litnode.x, litnode.y))
                            If newval < minval Then
                                minval = newval
                                nearestnode = litnode
                            End If
                        End If
                    Next
                Next
                Dim modelchanged As Boolean = True
                Dim newplist As New TORTERIOPointList
                Dim newnodes As New List(Of EPCPotentialNode)
                newplist.Add(New TORTERIOPoint(nearestnode.x, nearestnode.y))
                newnodes.Add(nearestnode)
                While modelchanged
                    modelchanged = False
                    Dim bestneighbor As EPCPotentialNode = Nothing
                    Dim neigbors() As EPCPotentialNode = newnodes(newnodes.Count - 1).findNeigbors(Nodes)
                    For Each pnnode In neigbors
                        If pnnode.PotVal < newnodes(newnodes.Count - 1).PotVal Then
                            modelchanged = True
                            If bestneighbor Is Nothing OrElse pnnode.PotVal < bestneighbor.PotVal Then
                                bestneighbor = pnnode
                            End If
                        End If
                    Next
                    If Not bestneighbor Is Nothing Then
                        newplist.Add(New TORTERIOPoint(bestneighbor.x, bestneighbor.y))
                        newnodes.Add(bestneighbor)
                    End If
                End While

                Dim newpath As New EPCPath(newplist)
                If newpath.gates Is Nothing Then
                    newpath.gates = New List(Of EPCGate)
                End If
                newpath.gates.Add(tgate)
                Dim mindist As Double = Double.MaxValue
                Dim nextgate As EPCGate
                ' Every gate is a candidate, the entry gate included; since lgates is not empty,
                ' Gates is not either, so nextgate is always assigned.
                For Each sgate In Gates
                    Dim newdist As Double = TORTERIOMath.GetDist2d(New TORTERIOPoint(sgate.Position.x, sgate.Position.y), newplist(newplist.Count - 1))
                    If newdist < mindist Then
                        mindist = newdist
                        nextgate = sgate
                    End If
                Next
                newpath.gates.Add(nextgate)
                GetPotentialPathsinRoom.Add(newpath)
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns the first stored path with matching gate IDs, or Nothing when there is none or
    ''' Potentialpaths is Nothing.
    ''' </summary>
    Public Function GetPotPath(FromGate As EPCGate, Togate As EPCGate) As EPCPotentialPath
        If Not Potentialpaths Is Nothing Then
            For Each potpath In Potentialpaths
                If potpath.FromGateID = FromGate.ID AndAlso potpath.ToGateID = Togate.ID Then
                    Return potpath
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Searches only room lines; the gate argument is matched against ToGateID, so this finds the
    ''' line from room InRoom that ends at that gate.
    ''' </summary>
    Public Function GetPotPath(FromGate As EPCGate, InRoom As String) As EPCPotentialPath
        If Not Potentialpaths Is Nothing Then
            For Each potpath In Potentialpaths
                If potpath.isRoomLine Then
                    If potpath.FromRoom.ID = InRoom AndAlso potpath.ToGateID = FromGate.ID Then
                        Return potpath
                    End If
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Floods the field from the node nearest ToGate, then walks downhill from the node nearest
    ''' FromGate and tags the points with both gate IDs.
    ''' </summary>
    Public Function GetPotentialPathFromGateToGate(Nodes(,) As EPCPotentialNode, troom As EPCRoom, ToGate As EPCGate, FromGate As EPCGate, tconfig As cConfig) As EPCPotentialPath
        Dim ToNode As EPCPotentialNode = GetNearestPotNodeToGate(Nodes, ToGate)
        ' PotentialFromStartPnt writes into the same Nodes array the walk below reads, and the
        ' values stay there for the caller.
        PotentialFromStartPnt(Nodes, ToNode.ARX, ToNode.ARY, tconfig)
        Dim FromNode As EPCPotentialNode = GetNearestPotNodeToGate(Nodes, FromGate)
        Dim modelchanged As Boolean = True
        Dim plist As New TORTERIOPointList
        Dim nodelist As New List(Of EPCPotentialNode)
        plist.Add(New TORTERIOPoint(FromNode.x, FromNode.y))
        nodelist.Add(FromNode)
        While modelchanged
            modelchanged = False
            Dim bestneighbor As EPCPotentialNode = Nothing
            Dim neigbors() As EPCPotentialNode = nodelist(nodelist.Count - 1).findNeigbors(Nodes)
            For Each pnnode In neigbors
                If pnnode.PotVal < nodelist(nodelist.Count - 1).PotVal Then
                    modelchanged = True
                    If bestneighbor Is Nothing OrElse pnnode.PotVal < bestneighbor.PotVal Then
                        bestneighbor = pnnode
                    End If
                End If
            Next
            If Not bestneighbor Is Nothing Then
                plist.Add(New TORTERIOPoint(bestneighbor.x, bestneighbor.y))
                nodelist.Add(bestneighbor)
            End If
        End While

        GetPotentialPathFromGateToGate = New EPCPotentialPath(plist, FromGate.ID, ToGate.ID)
    End Function
    ''' <summary>
    ''' Keeps the earlier gate on ties, since only a strictly smaller distance replaces it; Nothing
    ''' when Gates is empty.
    ''' </summary>
    Public Function GetNearestGatetoPoint(tpont As TORTERIOPoint) As EPCGate
        GetNearestGatetoPoint = Nothing
        Dim minval As Double = Double.MaxValue
        For Each tgate In Gates
            Dim newdist As Double = TORTERIOMath.GetDist2d(tpont, tgate.Position)
            If GetNearestGatetoPoint Is Nothing OrElse newdist < minval Then
                GetNearestGatetoPoint = tgate
                minval = newdist
            End If
        Next
    End Function
    ''' <summary>
    ''' Matches use CmpPoint, i.e. the tolerance last set on TORTERIOMath.
    ''' </summary>
    Public Function GetGatetoPoint(tpont As TORTERIOPoint) As List(Of EPCGate)
        ' Collects every match, so both gates of a pair GenerateVirtualGates puts at one position
        ' come back.
        GetGatetoPoint = New List(Of EPCGate)
        For Each tgate In Gates
            If TORTERIOMath.CmpPoint(tpont, tgate.Position) Then
                GetGatetoPoint.Add(tgate)
            End If
        Next
    End Function
    Public Function GetNearestPotNodeToGate(nodes(,) As EPCPotentialNode, tgate As EPCGate) As EPCPotentialNode
        GetNearestPotNodeToGate = Nothing
        Dim minval As Double = Double.MaxValue
        For i = 0 To nodes.GetLength(0) - 1
            For j = 0 To nodes.GetLength(1) - 1
                Dim litnode As EPCPotentialNode = nodes(i, j)
                If Not litnode Is Nothing Then
                    Dim fdist As Double = TORTERIOMath.GetDist2d(tgate.Position, New TORTERIOPoint(litnode.x, litnode.y))
                    If fdist < minval Then
                        minval = fdist
                        GetNearestPotNodeToGate = litnode
                    End If
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Returns the first room in list order whose outline contains the point, so overlapping rooms
    ''' resolve to the earlier one; Nothing otherwise.
    ''' </summary>
    Public Function GetRoom2Point(tpnt As TORTERIOPoint) As EPCRoom
        If Not Rooms Is Nothing AndAlso Rooms.Count > 0 Then
            For Each troom In Rooms
                If TORTERIOMath.PointInArea(tpnt, troom.Points) Then
                    Return troom
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Spreads values outward in rounds from the start cell, set to 0: each front node's position
    ''' and value go to CalcNeighborPotential, and the nodes it returns, without duplicates, form
    ''' the next front. The loop stops once a round returns none.
    ''' </summary>
    Public Sub PotentialFromStartPnt(tPotAr(,) As EPCPotentialNode, bestx As Integer, besty As Integer, tconfig As cConfig)
        Dim startnode As EPCPotentialNode = tPotAr(bestx, besty)
        startnode.PotVal = 0
        Dim actualnodes As New List(Of EPCPotentialNode)
        actualnodes.Add(startnode)
        While Not actualnodes Is Nothing AndAlso actualnodes.Count > 0
            Dim newnodes As New List(Of EPCPotentialNode)
            For Each anode In actualnodes
                Dim neighbors As List(Of EPCPotentialNode) = startnode.CalcNeighborPotential(tPotAr, anode.ARX, anode.ARY, anode.PotVal, tconfig, 0)
                If Not neighbors Is Nothing AndAlso neighbors.Count > 0 Then
                    For Each newnode In neighbors
                        If Not newnodes.Contains(newnode) Then
                            newnodes.Add(newnode)
                        End If
                    Next
                End If
            Next
            actualnodes = newnodes
        End While
    End Sub
    ''' <summary>
    ''' For each angle from 0 to 180 degrees in 1-degree steps, casts rays of length 1000 both ways
    ''' and measures the distance between their hits on the outline, keeping the minimum. At the
    ''' center of a 10 by 4 rectangle the 90-degree pair hits 4 apart, giving 4. A point in no room
    ''' gives 0.
    ''' </summary>
    Public Shared Function GetWidthForPoint(tconfig As cConfig, tmodel As EPCModel, tpnt As TORTERIOPoint) As Double
        Dim troom As EPCRoom = tmodel.GetRoom2Point(tpnt)
        If Not troom Is Nothing Then
            Dim minwidth As Double = Double.MaxValue
            For i = 0 To 180
                Dim P1 As New TORTERIOPoint(tpnt.x + 1000, tpnt.y)
                Dim P2 As New TORTERIOPoint(tpnt.x - 1000, tpnt.y)
                ' VB's / yields a Double, so i / 180 is not truncated.
                P1 = TORTERIOMath.RotateVector(tpnt, P1, (i / 180) * Math.PI)
                P2 = TORTERIOMath.RotateVector(tpnt, P2, (i / 180) * Math.PI)
                Dim line1 As New TORTERIOPointList
                line1.Add(tpnt)
                line1.Add(P1)
                Dim line2 As New TORTERIOPointList
                line2.Add(tpnt)
                line2.Add(P2)
                Dim pIntersection1 As TORTERIOPoint = TORTERIOMath.IntersectionWithArea(line1, troom.Points)
                Dim pIntersection2 As TORTERIOPoint = TORTERIOMath.IntersectionWithArea(line2, troom.Points)
                ' An angle where either ray misses the outline, such as one farther than 1000
                ' away, is skipped; if all are skipped the result stays Double.MaxValue.
                If Not pIntersection1 Is Nothing AndAlso Not pIntersection2 Is Nothing Then
                    Dim tdist As Double = TORTERIOMath.GetDist2d(pIntersection1, pIntersection2)
                    If tdist < minwidth Then
                        minwidth = tdist
                    End If
                End If
            Next
            Return minwidth
        Else
            Return 0
        End If

    End Function
End Class
