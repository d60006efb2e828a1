' Models one room of an AutoCAD drawing, built from a block reference and its outline polygon, and
' derives escape paths through it. The constructor reads the room's attributes, stores the outline
' and its bounding box, and computes a dominant wall direction. GenPotentialForroom and
' GenPotentialsForroom lay a grid of potential nodes over the bounding box, leave out cells
' outside the outline or covered by this room's Moebel, and let EPCModel spread potentials from
' gate nodes. The resulting paths go into PathsInroom or into EPCModel.Potentialpaths. The other
' methods find neighbour rooms, gates and the best paths.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.GeomKernel
Imports System.Runtime.InteropServices
Public Class EPCRoom

    ''' <summary>
    ''' Outline vertices of the room; the grid, rotation and neighbour tests all read this list.
    ''' </summary>
    Public Points As TORTERIOPointList
    Public ID As String
    Public Name As String
    Public blk As BlockReference
    ''' <summary>
    ''' Filled by GenPotentialForroom; CalcRoomwidth walks it to set each path's Minwidth.
    ''' </summary>
    Public PathsInroom As List(Of EPCPath)
    Public Property PersCount As Integer
    ''' <summary>
    ''' Lower-left and upper-right corners of the outline's bounding box, copied from the point list
    ''' in the constructor; the potential grid spans this box.
    ''' </summary>
    Public Property ExtLL As TORTERIOPoint
    Public Property ExtUR As TORTERIOPoint
    Public Property EPCPotNodes As List(Of EPCPathSegmentPoint)
    Public Property EPCSafeDestPersCount As Integer = 0
    Public rotation As Double
    ''' <summary>
    ''' Attributes are read through the open transaction ta, using the names from tconfig. Points
    ''' must be assigned before getRoomrotation runs, because that method reads it.
    ''' </summary>
    Sub New(tblk As BlockReference, tpoints As TORTERIOPointList, ta As Transaction, tconfig As cConfig)
        Dim s As String
        blk = tblk
        ID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, tblk.AttributeCollection, tconfig.RoomIDAtt)
        Name = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, tblk.AttributeCollection, tconfig.RoomNameAtt)
        s = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, tblk.AttributeCollection, tconfig.RoomPersAnz)
        ' A missing or non-numeric person-count attribute gives 0 rather than an error.
        PersCount = If(IsNumeric(s), CInt(s), 0)
        Points = tpoints
        PathsInroom = New List(Of EPCPath)
        ExtLL = tpoints.LL
        ExtUR = tpoints.UR
        getRoomrotation()
    End Sub

    ''' <summary>
    ''' Builds a length histogram over whole degrees from consecutive vertex pairs, folding opposite
    ''' directions together with Mod π. For a 10×4 rectangle, rots(0) gets 20 and rots(90) gets 8,
    ''' so rotation is 0.
    ''' </summary>
    Private Sub getRoomrotation()
        Dim rots(360) As Double
        For i = 0 To Points.Count - 2
            Dim angle = TORTERIOMath.AngleFromXAxis(Points(i), Points(i + 1))
            angle = angle Mod Math.PI
            Dim index = CInt(angle / Math.PI * 180)
            rots(index) += TORTERIOMath.GetDist2d(Points(i), Points(i + 1))
        Next


        Dim maxlen As Double = 0
        Dim maxindex As Integer = -1
        For i = 0 To rots.Length - 1
            ' The strict comparison keeps the lowest degree when two bins tie.
            If rots(i) > maxlen Then
                maxlen = rots(i)
                maxindex = i
            End If
        Next

        ' Converts the winning degree bin back to radians.
        rotation = maxindex / 180 * Math.PI
    End Sub


    ''' <summary>
    ''' If the list contains this room, it also qualifies, since every vertex matches itself.
    ''' </summary>
    Public Function GetNeigborrooms(Roomlist As List(Of EPCRoom)) As List(Of EPCRoom)
        GetNeigborrooms = New List(Of EPCRoom)
        For Each troom In Roomlist
            If CheckIfIsNeighbor(troom) Then
                GetNeigborrooms.Add(troom)
            End If
        Next
    End Function
    Public Function GetGatesinRoom(tmodel As EPCModel) As List(Of EPCGate)
        GetGatesinRoom = New List(Of EPCGate)
        For Each tgate In tmodel.Gates
            ' A gate belongs to the room when either its from-side or its to-side ID equals this
            ' room's ID.
            If tgate.ToRoomID = Me.ID OrElse tgate.FromRoomID = Me.ID Then
                GetGatesinRoom.Add(tgate)
            End If
        Next
    End Function
    ''' <summary>
    ''' Counts vertex pairs closer than the tolerance. One shared vertex is enough; otherwise the
    ''' function returns the Boolean default, False.
    ''' </summary>
    Private Function CheckIfIsNeighbor(troom As EPCRoom) As Boolean
        Dim common As Integer = 0
        For i = 0 To Points.Count - 1
            For z = 0 To troom.Points.Count - 1
                If TORTERIOMath.GetDist2d(Points(i), troom.Points(z)) < TORTERIOMath.Tolerance Then
                    common += 1
                End If
            Next
        Next
        If common > 0 Then
            CheckIfIsNeighbor = True
        End If
    End Function

    Public Function GenPotentialForroom(tconfig As cConfig, tmodel As EPCModel) As EPCPotentialNode(,)
        ' CInt rounds the cell count, and the array bounds are inclusive. An extent of 10.4 with
        ' Pot_size 0.5 gives 20.8, rounded to 21, so columns 0 to 21 reach LL.x + 10.5.
        Dim width As Integer = CInt(Math.Abs(ExtUR.x - ExtLL.x) / tconfig.Pot_size)
        Dim height As Integer = CInt(Math.Abs(ExtUR.y - ExtLL.y) / tconfig.Pot_size)
        Dim arrPotentialmap(width, height) As EPCPotentialNode
        For ix = 0 To width
            For iy = 0 To height
                Dim ptestpoint = New TORTERIOPoint((ix * tconfig.Pot_size + ExtLL.x), (iy * tconfig.Pot_size + ExtLL.y))
                Dim pointinroom = TORTERIOMath.PointInArea(ptestpoint, Points)
                If pointinroom Then
                    Dim n As New EPCPotentialNode(ptestpoint.x, ptestpoint.y, ix, iy)
                    Dim moebelFilled = False

                    For Each moebel In tmodel.Moebel
                        If moebel.RoomID = Me.ID AndAlso moebel.IsNodeInMoebel(n) Then
                            moebelFilled = True
                            Exit For
                        End If
                    Next
                    ' Cells outside the outline or inside one of this room's Moebel stay Nothing,
                    ' and the later loops skip them.
                    If moebelFilled = False Then
                        arrPotentialmap(ix, iy) = n
                    End If
                End If
            Next
        Next

        Dim tstartpoints As New List(Of EPCPotentialNode)
        For Each gate In tmodel.Gates
            ' Only gates leaving this room seed the potential, each at the node nearest the gate
            ' position within a fixed distance of 1 drawing unit.
            If gate.FromRoomID = Me.ID Then
                Dim mindist As Double = Double.MaxValue
                Dim targpot As EPCPotentialNode = Nothing
                For ix = 0 To width
                    For iy = 0 To height

                        Dim n = arrPotentialmap(ix, iy)
                        If n IsNot Nothing Then
                            Dim dist = TORTERIOMath.GetDist2d(New TORTERIOPoint(n.x, n.y), gate.Position)
                            If dist < 1 AndAlso dist < mindist Then
                                targpot = n
                                mindist = dist
                            End If

                        End If
                    Next
                Next
                If targpot IsNot Nothing Then
                    tstartpoints.Add(targpot)
                End If
            End If
        Next

        ' Every start point writes into the same map, so the potentials from all leaving gates
        ' combine before the worst point is searched.
        For Each tsp In tstartpoints
            tmodel.PotentialFromStartPnt(arrPotentialmap, tsp.ARX, tsp.ARY, tconfig)
        Next
        Dim worstval As Double = 0
        For ix = 0 To width
            For iy = 0 To height
                Dim n = arrPotentialmap(ix, iy)
                If n IsNot Nothing AndAlso n.PotVal < Double.MaxValue Then
                    If n.PotVal > worstval Then worstval = n.PotVal
                End If
            Next
        Next
        ' The path traced from the worst-potential node is optimised against this room before it
        ' is stored.
        Dim tpath = EPCModel.GetPotentialPathFromworstPnt(arrPotentialmap)
        If tpath IsNot Nothing Then
            Dim newpath = tmodel.OptimizePath(tpath, Me)
            If PathsInroom Is Nothing Then PathsInroom = New List(Of EPCPath)
            Me.PathsInroom.Add(New EPCPath(newpath))
        End If

        ' Further paths taken from the shared map are appended, and then widths are computed for
        ' every stored path.
        Dim tpaths = tmodel.GetPotentialPathsinRoom(arrPotentialmap, Me)

        For Each troompath In tpaths
            PathsInroom.Add(troompath)
        Next
        CalcRoomwidth(tconfig, tmodel)
        GenPotentialForroom = arrPotentialmap
    End Function
    ''' <summary>
    ''' Unlike GenPotentialForroom, this handles every gate touching the room and stores the results
    ''' in EPCModel.Potentialpaths rather than in PathsInroom.
    ''' </summary>
    Public Sub GenPotentialsForroom(tconfig As cConfig, tmodel As EPCModel)
        Dim width As Integer = CInt(Math.Abs(ExtUR.x - ExtLL.x) / tconfig.Pot_size)
        Dim height As Integer = CInt(Math.Abs(ExtUR.y - ExtLL.y) / tconfig.Pot_size)
        Dim arrPotentialmap(width, height) As EPCPotentialNode
        For ix = 0 To width
            For iy = 0 To height
                Dim ptestpoint = New TORTERIOPoint((ix * tconfig.Pot_size + ExtLL.x), (iy * tconfig.Pot_size + ExtLL.y))
                Dim pointinroom = TORTERIOMath.PointInArea(ptestpoint, Points)
                If pointinroom Then
                    Dim n As New EPCPotentialNode(ptestpoint.x, ptestpoint.y, ix, iy)
                    Dim moebelFilled = False

                    For Each moebel In tmodel.Moebel
                        If moebel.RoomID = Me.ID AndAlso moebel.IsNodeInMoebel(n) Then
                            moebelFilled = True
                            Exit For
                        End If
                    Next
                    If moebelFilled = False Then
                        arrPotentialmap(ix, iy) = n
                    End If
                End If
            Next
        Next

        Dim tgates = GetGatesinRoom(tmodel)

        For Each gate In tgates
            Dim ngate = tmodel.GetNearestPotNodeToGate(arrPotentialmap, gate)
            If ngate IsNot Nothing Then
                ' Each gate works on its own clone, so potentials from one gate do not leak into
                ' the shared base map.
                Dim arred = EPCPotentialNode.ClonePotentialmap(arrPotentialmap)
                tmodel.PotentialFromStartPnt(arred, ngate.ARX, ngate.ARY, tconfig)
                Dim tpath = EPCModel.GetPotentialPathFromworstPnt(arred)
                If tpath IsNot Nothing Then
                    If tmodel.Potentialpaths Is Nothing Then tmodel.Potentialpaths = New List(Of EPCPotentialPath)
                    ' The path from the worst point to this gate is tagged with the room and the
                    ' gate ID.
                    tmodel.Potentialpaths.Add(New EPCPotentialPath(tpath, Me, gate.ID))
                End If
                For Each tgate In tgates
                    ' Gate pairs at the same position (within tolerance) are skipped, so only
                    ' distinct gate-to-gate paths are traced.
                    If tgate.ID <> gate.ID AndAlso TORTERIOMath.GetDist2d(gate.Position, tgate.Position) > tconfig.Tolerance Then
                        tmodel.PotentialFromStartPnt(arred, ngate.ARX, ngate.ARY, tconfig)
                        Dim endnode = tmodel.GetNearestPotNodeToGate(arred, tgate)
                        tpath = EPCModel.GetPotentialPathFromNode(arred, endnode)
                        If tpath IsNot Nothing Then
                            If tmodel.Potentialpaths Is Nothing Then tmodel.Potentialpaths = New List(Of EPCPotentialPath)
                            ' Tagged with the start and end gate IDs, linking two gates of the
                            ' room.
                            tmodel.Potentialpaths.Add(New EPCPotentialPath(tpath, gate.ID, tgate.ID))
                        End If
                    End If

                Next
            End If

        Next


    End Sub
    Public Sub CalcRoomwidth(tconfig As cConfig, tmodel As EPCModel)
        For Each path In PathsInroom
            path.Minwidth = path.CalcWidth(tconfig, tmodel)
        Next
    End Sub
    ''' <summary>
    ''' Always keeps the shortest path of the start gate, then adds later candidates only while the
    ''' index is below count and only if their first gate differs from that of the shortest path.
    ''' With count = 3, only indices 1 and 2 are examined. If the gate has no sorted list, the
    ''' function returns Nothing.
    ''' </summary>
    Public Function GetBestPaths(tmodel As EPCModel, count As Integer) As List(Of EPCPath)
        Dim startgate = tmodel.GetStartGateInRoom(ID)
        If startgate IsNot Nothing Then
            Dim gatepaths = startgate.GetPathsSortedByLength
            If gatepaths IsNot Nothing Then
                Dim tfinallist = New List(Of EPCPath)
                tfinallist.Add(gatepaths(0))
                If gatepaths.Count > 1 Then
                    For p = 1 To gatepaths.Count - 1
                        If p < count Then
                            If tfinallist.Item(0).gates(0).ID <> gatepaths(p).gates(0).ID Then
                                tfinallist.Add(gatepaths(p))
                            End If
                        End If
                    Next
                End If
                GetBestPaths = tfinallist
            End If

        Else
            Return Nothing
        End If
    End Function
    Public Sub InfosToPath(tnodes As List(Of EPCPathSegmentPoint))

        For Each ntmp In tnodes
        Next


    End Sub


End Class
