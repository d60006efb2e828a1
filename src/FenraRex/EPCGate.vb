Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.GeomKernel
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' A door between two rooms: from FromRoomID (ZU_RAUM_ID_INNEN) out to ToRoomID
''' (ZU_RAUM_ID_AUSSEN). A virtual gate joins two touching rooms the same way. A start gate
''' (EPCStartgate) stands in the one room FromRoomID.
''' </summary>
Public Class EPCGate
    Public Property ID As Guid = Guid.NewGuid
    Public Property Position As TORTERIOPoint
    Public Property FromRoomID As String
    Public Property ToRoomID As String
    Public Property isSafeGate As Boolean
    Public Property SafeGateToroomID As String
    Public Property isVirtualGate As Boolean
    Public Property AllWaysFound As Boolean
    Public Property PersCount As Integer
    Public Property LastGates As New List(Of EPCGate)
    Public Property NextGates As New List(Of EPCGate)
    Private BlockID As ObjectId = ObjectId.Null

    ''' <summary>
    ''' The room a start gate stands in: the room it leads from.
    ''' </summary>
    Public Property RoomID As String
        Get
            Return FromRoomID
        End Get
        Set(value As String)
            FromRoomID = value
        End Set
    End Property

    ''' <summary>
    ''' The block the gate was read from, open for write; Nothing for a virtual gate.
    ''' </summary>
    Public Function getBlock(tr As Transaction) As BlockReference
        If BlockID.IsNull Then Return Nothing
        Return tr.GetObject(BlockID, OpenMode.ForWrite)
    End Function

    ''' <summary>
    ''' A start block gives an EPCStartgate, any other block a door.
    ''' </summary>
    Public Shared Function GateFromBlk(tr As Transaction, blk As BlockReference, tconfig As cConfig) As EPCGate
        Dim tgate As EPCGate = If(String.Equals(blk.Name, tconfig.StartBlockName, StringComparison.OrdinalIgnoreCase), New EPCStartgate, New EPCGate)
        tgate.BlockID = blk.ObjectId
        tgate.Position = New TORTERIOPoint(blk.Position.X, blk.Position.Y)
        tgate.FromRoomID = TORTERIOAcTools.BlockRefGetAttValue(tr, blk.AttributeCollection, "ZU_RAUM_ID_INNEN")
        tgate.ToRoomID = TORTERIOAcTools.BlockRefGetAttValue(tr, blk.AttributeCollection, "ZU_RAUM_ID_AUSSEN")
        Return tgate
    End Function

    Private Function JoinsRoom(tRoomID As String) As Boolean
        Return FromRoomID = tRoomID OrElse ToRoomID = tRoomID
    End Function

    ''' <summary>
    ''' The gates and start gates in this gate's room (FromRoomID), itself left out. Without
    ''' withFound, gates already marked AllWaysFound are left out too.
    ''' </summary>
    Public Function GetGatesinRoom(tmodel As EPCModel, withFound As Boolean) As List(Of EPCGate)
        Dim tgates As IEnumerable(Of EPCGate) = tmodel.Gates
        If tmodel.Startgates IsNot Nothing Then tgates = tgates.Concat(tmodel.Startgates)
        Return tgates.Where(Function(g) g.ID <> ID AndAlso (withFound OrElse Not g.AllWaysFound) AndAlso g.JoinsRoom(FromRoomID)).ToList
    End Function

    ''' <summary>
    ''' The start gates in this gate's room (FromRoomID).
    ''' </summary>
    Public Function GetStartGatesInroom(tmodel As EPCModel) As List(Of EPCStartgate)
        Return StartGatesIn(tmodel, FromRoomID)
    End Function

    Private Shared Function StartGatesIn(tmodel As EPCModel, tRoomID As String) As List(Of EPCStartgate)
        If tmodel.Startgates Is Nothing Then Return New List(Of EPCStartgate)
        Return tmodel.Startgates.Where(Function(sg) sg.RoomID = tRoomID).ToList
    End Function

    ''' <summary>
    ''' Follows tpath, which ends with this gate, into the room behind it: each start gate there
    ''' ends a path, which is also added to that start gate's Paths; every gate there that is not
    ''' safe leads on into a room the path has not entered yet. Returns the finished paths.
    ''' </summary>
    Public Function getPath(tmodel As EPCModel, tpath As EPCPath) As List(Of EPCPath)
        getPath = New List(Of EPCPath)
        ' Rooms the path has been in: beyond the first gate, the room it came from, then each room
        ' a gate leads into from the room before.
        Dim trooms As New List(Of String) From {tpath.gates(0).ToRoomID, tpath.gates(0).FromRoomID}
        For i = 1 To tpath.gates.Count - 1
            Dim g As EPCGate = tpath.gates(i)
            trooms.Add(If(g.FromRoomID = trooms.Last, g.ToRoomID, g.FromRoomID))
        Next
        Dim troomid As String = trooms.Last
        For Each sg In StartGatesIn(tmodel, troomid)
            Dim newpath As EPCPath = tpath.Clone
            newpath.gates.Add(sg)
            If sg.Paths Is Nothing Then sg.Paths = New List(Of EPCPath)
            sg.Paths.Add(newpath)
            getPath.Add(newpath)
        Next
        For Each g In tmodel.Gates
            If g.ID <> ID AndAlso Not g.isSafeGate AndAlso g.JoinsRoom(troomid) Then
                Dim nextroom As String = If(g.FromRoomID = troomid, g.ToRoomID, g.FromRoomID)
                If Not trooms.Contains(nextroom) Then
                    Dim newpath As EPCPath = tpath.Clone
                    newpath.gates.Add(g)
                    getPath.AddRange(g.getPath(tmodel, newpath))
                End If
            End If
        Next
    End Function
End Class
