Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports FenraRex
Imports FenraRexHost
Imports TORTERIO.GeomKernel
Imports TORTERIO.TORTERIOAcadConn
Imports Xunit

''' <summary>
''' The rules of FenraRex's own model classes: gates read from blocks, the path search from a
''' safe gate, obstacles and staircase names.
''' </summary>
Public Class ModelTests
    ''' <summary>
    ''' Holds the block, layer and attribute names that the model classes read. Each test instance
    ''' gets its own.
    ''' </summary>
    Private ReadOnly tconfig As New cConfig

    ''' <summary>
    ''' Every gate built this way sits at the origin, so only its two room IDs tell gates apart.
    ''' </summary>
    Private Shared Function Gate(fromRoom As String, toRoom As String) As EPCGate
        Return New EPCGate With {.FromRoomID = fromRoom, .ToRoomID = toRoom, .Position = New TORTERIOPoint(0, 0)}
    End Function

    ''' <summary>
    ''' The block references are open for read only while tr lasts, so callers use them inside their
    ''' own Using block.
    ''' </summary>
    Private Shared Function ModelSpaceBlocks(tr As Transaction, db As Database) As List(Of BlockReference)
        Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForRead)
        Return ms.Cast(Of ObjectId).Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).OfType(Of BlockReference).ToList
    End Function

    <Fact>
    Public Sub GenPathsFromSafeGate_ReachesEveryStartGateWithoutEnteringARoomTwice()
        ' Corridor c leads out through the safe gate; a and b open onto c and onto each other.
        Dim safe = Gate("c", "stairs")
        ' Rooms a and b each open onto corridor c and onto each other, which gives two routes to
        ' each start room.
        Dim ac = Gate("a", "c"), bc = Gate("b", "c"), ab = Gate("a", "b")
        Dim sa As New EPCStartgate With {.RoomID = "a"}, sb As New EPCStartgate With {.RoomID = "b"}
        ' Only this gate is marked safe, so the search starts here.
        safe.isSafeGate = True
        Dim model As New EPCModel With {.Gates = New List(Of EPCGate) From {safe, ac, bc, ab}, .Startgates = New List(Of EPCStartgate) From {sa, sb}}

        Dim paths = model.GenPathsFromSafeGate(safe)

        ' Lists a path's gates in order as from>to. The trailing "a>" or "b>" is the path's start
        ' gate, which prints an empty ToRoomID.
        Dim route = Function(p As EPCPath) String.Join(" ", p.gates.Select(Function(g) g.FromRoomID & ">" & g.ToRoomID))
        ' a is reached directly through a>c, or via b through b>c and then a>b. No route passes
        ' c>a>b, since that would enter c again. The list is sorted, so the order of the search
        ' does not matter.
        Assert.Equal({"c>stairs a>c a>", "c>stairs b>c a>b a>"}, sa.Paths.Select(route).OrderBy(Function(s) s))
        Assert.Equal({"c>stairs a>c a>b b>", "c>stairs b>c b>"}, sb.Paths.Select(route).OrderBy(Function(s) s))
        ' Each path stored on a start gate is also in the list GenPathsFromSafeGate returns.
        Assert.All(sa.Paths.Concat(sb.Paths), Sub(p) Assert.Contains(p, paths))
        Assert.True(ac.AllWaysFound AndAlso bc.AllWaysFound)
        ' Gates and start gates link up along each path: NextGates toward the exit.
        Assert.Contains(safe, ac.NextGates)
        Assert.Contains(ac, safe.LastGates)
    End Sub

    <Fact>
    Public Sub GateFromBlk_GivesADoorOrAStartGateWithItsRooms()
        ' Plan 1's first door block joins b1 to gang at (2.5,2).
        Dim doc = Application.DocumentManager.Add("gates.dwg")
        Plans.DrawPlan(doc, 1)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            Dim blocks = ModelSpaceBlocks(tr, doc.Database)

            Dim doorBlk = blocks.First(Function(b) b.Name = tconfig.GateBlockName)
            Dim door = EPCGate.GateFromBlk(tr, doorBlk, tconfig)
            Assert.IsNotType(Of EPCStartgate)(door)
            Assert.Equal({"b1", "gang", "2.5", "2"}, {door.FromRoomID, door.ToRoomID, door.Position.x.ToString, door.Position.y.ToString})
            ' Same checks object identity: getBlock returns the very BlockReference open in this
            ' transaction.
            Assert.Same(doorBlk, door.getBlock(tr))

            Dim start = EPCGate.GateFromBlk(tr, blocks.First(Function(b) b.Name = tconfig.StartBlockName), tconfig)
            Assert.IsType(Of EPCStartgate)(start)
            Assert.Equal("b1", start.RoomID)
            ' A gate built in code has no block, so getBlock gives Nothing.
            Assert.Null(Gate("a", "b").getBlock(tr))
        End Using
    End Sub

    <Fact>
    Public Sub GenPotentialForroom_LeadsEachPathInFromItsDoorToTheDoorOut()
        Dim doc = Application.DocumentManager.Add("room.dwg")
        Plans.DrawPlan(doc, 1)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            ' The room block at x = 7.5 is b2, whose outline is the square x 5..10, y 2..7.
            Dim blk = ModelSpaceBlocks(tr, doc.Database).First(Function(b) b.Position.X = 7.5 AndAlso b.Name = Plans.RoomBlockName)
            Dim outline As New TORTERIOPointList From {New TORTERIOPoint(5, 2), New TORTERIOPoint(10, 2), New TORTERIOPoint(10, 7), New TORTERIOPoint(5, 7), New TORTERIOPoint(5, 2)}
            Dim b2 As New EPCRoom(blk, outline, tr, tconfig)
            Dim doorIn = Gate("b1", "b2"), doorOut = Gate("b2", "gang")
            ' doorIn lies on the west wall at (5,4.5), and doorOut lies on the south wall at
            ' (7.5,2).
            doorIn.Position = New TORTERIOPoint(5, 4.5)
            doorOut.Position = New TORTERIOPoint(7.5, 2)
            b2.GenPotentialForroom(tconfig, New EPCModel With {.Rooms = New List(Of EPCRoom) From {b2}, .Gates = New List(Of EPCGate) From {doorIn, doorOut}})
            ' Exactly one path in the room carries gates: doorIn first, then doorOut.
            Assert.Equal({doorIn, doorOut}, b2.PathsInroom.Single(Function(p) p.gates IsNot Nothing).gates)
        End Using
    End Sub

    <Fact>
    Public Sub IsNodeInMoebel_TellsNodesInsideAnyBorder()
        ' A closed 2 by 2 square. (1,1) lies inside it and (3,1) outside, to its right.
        Dim square As New TORTERIOPointList From {New TORTERIOPoint(0, 0), New TORTERIOPoint(2, 0), New TORTERIOPoint(2, 2), New TORTERIOPoint(0, 2), New TORTERIOPoint(0, 0)}
        Dim moebel As New EPCMoebel(square, "a")
        Assert.True(moebel.IsNodeInMoebel(New EPCPotentialNode(1, 1, 0, 0)))
        Assert.False(moebel.IsNodeInMoebel(New EPCPotentialNode(3, 1, 0, 0)))
    End Sub

    <Fact>
    Public Sub CheckIfRoomIsStiege_ReadsTheRoomNameInAnyCase()
        ' The check matches "stiege" inside the name regardless of case. Nothing gives False
        ' instead of throwing.
        Assert.True(tconfig.CheckIfRoomIsStiege("Stiegenhaus"))
        Assert.True(tconfig.CheckIfRoomIsStiege("NEBENSTIEGE"))
        Assert.False(tconfig.CheckIfRoomIsStiege("Gang"))
        Assert.False(tconfig.CheckIfRoomIsStiege(Nothing))
    End Sub
End Class
