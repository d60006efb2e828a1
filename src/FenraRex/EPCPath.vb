' Path finding for an evacuation model: an EPCPath holds an ordered list of gates, and
' FindPotentialPaths joins the model's potential paths between consecutive gates into one polyline
' in PotPnts. Length and InvertPoints work on that polyline, so FindPotentialPaths must run before
' them. CalcWidth works on Pnts instead and stores the smallest width in Minwidth.
' EPCPotentialNode is one cell of a grid whose potential values spread out from cell to cell,
' diagonal steps and straight steps each adding their own configured cost. EPCPotentialPath
' carries the points between two gates, or between a room and a gate.
Imports TORTERIO.GeomKernel
Public Class EPCPath
    ''' <summary>
    ''' Anzahl und Portionen des Weges
    ''' </summary>
    Public Property gates As List(Of EPCGate)
    Public Property Pnts As TORTERIOPointList
    ''' <summary>
    ''' Länge des Pfades in mm
    ''' </summary>
    Private _Length As Double = -1
    Public ReadOnly Property Length As Double
        Get
            ' A positive value is cached, so later changes to PotPnts are not seen here.
            If _Length > 0 Then Return _Length
            If PotPnts Is Nothing OrElse PotPnts.Count <= 0 Then Return _Length
            _Length = 0
            ' Sums GetDist2d over consecutive point pairs; for three points with pair distances 5
            ' and 6 the result is 11, and a single point gives 0.
            For i As Integer = 0 To PotPnts.Count - 2
                _Length += TORTERIOMath.GetDist2d(PotPnts(i), PotPnts(i + 1))
            Next
            Return _Length
        End Get
    End Property
    ''' <summary>
    ''' Returns a new path through Clone, so it gets the same gates and the reversed PotPnts, and
    ''' its length cache is recomputed from the reversed points.
    ''' </summary>
    Public Function InvertPoints() As EPCPath
        Dim tpnts As New TORTERIOPointList
        For i As Integer = PotPnts.Count - 1 To 0 Step -1
            tpnts.Add(PotPnts(i))
        Next
        Dim Result = Clone()
        Result.PotPnts = tpnts
        Return Result
    End Function
    Public Property Minwidth As Double = 0
    Public Property PotPnts As TORTERIOPointList

    Public Sub New()
        gates = New List(Of EPCGate)
    End Sub

    ''' <summary>
    ''' Only Pnts is set here; the parameterless constructor is the one that creates the gate list.
    ''' </summary>
    Public Sub New(tpnts As TORTERIOPointList)
        Pnts = tpnts
    End Sub

    ''' <summary>
    ''' Prüft ob der Pfad bereits den Raum durchquert
    ''' </summary>
    Public Function WasAllreadyinRoom(RoomID As String) As Boolean
        For Each gate In gates
            If gate.ToRoomID = RoomID Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Clonefunktion für Pfade
    ''' </summary>
    Function Clone() As EPCPath
        Dim Result As New EPCPath

        For Each gate In gates
            Result.gates.Add(gate)
        Next

        Return Result
    End Function


    ''' <summary>
    ''' Takes the minimum of EPCModel.GetWidthForPoint over the points of Pnts.clonepar and keeps it
    ''' in Minwidth; with no points the result stays Double.MaxValue.
    ''' </summary>
    Function CalcWidth(tconfig As cConfig, tmodel As EPCModel) As Double
        Dim checkpnts = Pnts.clonepar
        Dim width As Double = Double.MaxValue

        For Each pnt In checkpnts
            Dim twidth As Double = EPCModel.GetWidthForPoint(tconfig, tmodel, pnt)
            If twidth < width Then
                width = twidth
            End If
        Next

        Minwidth = width

        Return width
    End Function

    ''' <summary>
    ''' Needs at least one gate, because the polyline starts at the first gate's position; the
    ''' return value is always Nothing and the result is left in PotPnts.
    ''' </summary>
    Function FindPotentialPaths(tmodel As EPCModel, tconfig As cConfig) As Object
        PotPnts = New TORTERIOPointList
        PotPnts.Add(gates(0).Position)
        For i As Integer = 0 To gates.Count - 2
            Dim currentpath As EPCPotentialPath
            ' When the next gate is a start gate, the model is asked for a path toward that gate's
            ' room rather than toward the gate itself.
            If TypeOf (gates(i + 1)) Is EPCStartgate Then
                currentpath = tmodel.GetPotPath(gates(i), gates(i + 1).RoomID)
            Else
                currentpath = tmodel.GetPotPath(gates(i), gates(i + 1))
            End If
            ' A pair with no potential path adds no points, so the polyline goes straight from the
            ' last point to the next segment.
            If currentpath IsNot Nothing Then
                ' Each segment is turned to face the current end of the polyline: if the end is at
                ' (0,0) and the segment runs from (10,0) to (1,0), its first point is 10 away and
                ' its last is 1 away, so it is added in reverse, starting at (1,0).
                If TORTERIOMath.GetDist2d(PotPnts(PotPnts.Count - 1), currentpath.Points(0)) > TORTERIOMath.GetDist2d(PotPnts(PotPnts.Count - 1), currentpath.Points(currentpath.Points.Count - 1)) Then
                    For k As Integer = currentpath.Points.Count - 1 To 0 Step -1
                        PotPnts.Add(currentpath.Points(k))
                    Next

                Else
                    For k As Integer = 0 To currentpath.Points.Count - 1
                        PotPnts.Add(currentpath.Points(k))
                    Next
                End If
            End If
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' One point of a route, linked to the next one through NextSegmentPoint; the constructor sets only
''' Position.
''' </summary>
Public Class EPCPathSegmentPoint
    Property NextSegmentPoint As EPCPathSegmentPoint
    ''' <summary>
    ''' Anzahl der Personen die sich auf dem Streckenelement auf dem Fluchtweg befinden.
    ''' </summary>
    Property PersCnt As Integer
    ''' <summary>
    ''' Position des Segmentpunktes
    ''' </summary>
    Property Position As TORTERIOPoint
    ''' <summary>
    ''' Flag das angibt ob das Segmentpunktpunkt an der Startposition in einem Raum liegt
    ''' Wird benötigt um später nach dem Vermaßen die Start- und Endpositionen der Personen im Raum zu finden.
    ''' </summary>
    Property isStartPointFromRoom As String
    ''' <summary>
    ''' Falls temporär vorhanden die komplette Liste mit Türen vom diesem Segmentpunkt nach oben (=Zuflucht)
    ''' </summary>
    Property Gates As List(Of EPCGate)

    Property Width As Double
    Property WidthPntL As TORTERIOPoint
    Property WidthPntR As TORTERIOPoint

    Public Sub New(tposition As TORTERIOPoint)
        Position = tposition
    End Sub
End Class

''' <summary>
''' Grid cell: x and y are its coordinates, ARX and ARY its indices in the node array, and PotVal
''' starts at Double.MaxValue until a propagation step lowers it.
''' </summary>
Public Class EPCPotentialNode
    Public x As Double
    Public y As Double
    Public ARX As Integer
    Public ARY As Integer
    Public PotVal As Double

    Public Sub New(tx As Double, ty As Double, tarX As Integer, tARY As Integer)
        x = tx
        y = ty
        ARX = tarX
        ARY = tARY
        PotVal = Double.MaxValue
    End Sub

    ''' <summary>
    ''' Collects up to eight neighbours around the cell: the row above from left to right, then the
    ''' left and right cells, then the row below. Indices outside the array and empty cells are
    ''' skipped, so a corner cell yields at most three.
    ''' </summary>
    Function findNeigbors(nodes(,) As EPCPotentialNode) As EPCPotentialNode()
        Dim result As New List(Of EPCPotentialNode)
        If ARX > 0 AndAlso ARY > 0 Then
            Dim tnode As EPCPotentialNode = nodes(ARX - 1, ARY - 1)
            If tnode IsNot Nothing Then result.Add(tnode)
        End If
        If ARY > 0 Then
            Dim tnode As EPCPotentialNode = nodes(ARX, ARY - 1)
            If tnode IsNot Nothing Then result.Add(tnode)
        End If
        If ARX < nodes.GetLength(0) - 1 AndAlso ARY > 0 Then
            Dim tnode As EPCPotentialNode = nodes(ARX + 1, ARY - 1)
            If tnode IsNot Nothing Then result.Add(tnode)
        End If
        If ARX > 0 Then
            Dim tnode As EPCPotentialNode = nodes(ARX - 1, ARY)
            If tnode IsNot Nothing Then result.Add(tnode)
        End If
        If ARX < nodes.GetLength(0) - 1 Then
            Dim tnode As EPCPotentialNode = nodes(ARX + 1, ARY)
            If tnode IsNot Nothing Then result.Add(tnode)
        End If

        If ARX > 0 AndAlso ARY < nodes.GetLength(1) - 1 Then
            Dim tnode As EPCPotentialNode = nodes(ARX - 1, ARY + 1)
            If tnode IsNot Nothing Then result.Add(tnode)
        End If
        If ARY < nodes.GetLength(1) - 1 Then
            Dim tnode As EPCPotentialNode = nodes(ARX, ARY + 1)
            If tnode IsNot Nothing Then result.Add(tnode)
        End If
        If ARX < nodes.GetLength(0) - 1 AndAlso ARY < nodes.GetLength(1) - 1 Then
            Dim tnode As EPCPotentialNode = nodes(ARX + 1, ARY + 1)
            If tnode IsNot Nothing Then result.Add(tnode)
        End If


        Return result.ToArray
    End Function


    ''' <summary>
    ''' One relaxation step from the cell at StartX, StartY, which is given by parameter and not
    ''' taken from this node. Diagonal neighbours cost Pot_ScrVal and straight neighbours cost
    ''' Pot_GerVal. A neighbour is updated only if its new value is strictly lower, and only updated
    ''' neighbours are returned, so the caller can go on from them.
    ''' </summary>
    Function CalcNeighborPotential(Nodes(,) As EPCPotentialNode, StartX As Integer, StartY As Integer, potval As Double, tconfig As cConfig, depth As Integer) As List(Of EPCPotentialNode)
        Dim result As New List(Of EPCPotentialNode)
        ' Beyond a potential of 600 the result is Nothing, not an empty list, so callers have to
        ' handle both.
        If potval > 600 Then
            Debug.Print("Sehr weit")
            Return Nothing
        End If
        If StartX > 0 AndAlso StartY > 0 Then
            Dim tnode As EPCPotentialNode = Nodes(StartX - 1, StartY - 1)
            ' Example: with potval 10 and Pot_ScrVal 1.4, an unreached diagonal cell becomes 11.4
            ' and is returned, while one already at 11 is left unchanged.
            If tnode IsNot Nothing AndAlso tnode.PotVal > potval + tconfig.Pot_ScrVal Then
                tnode.PotVal = potval + tconfig.Pot_ScrVal
                result.Add(tnode)
            End If
        End If
        If StartY > 0 Then
            Dim tnode As EPCPotentialNode = Nodes(StartX, StartY - 1)
            If tnode IsNot Nothing AndAlso tnode.PotVal > potval + tconfig.Pot_GerVal Then
                tnode.PotVal = potval + tconfig.Pot_GerVal
                result.Add(tnode)
            End If
        End If
        If StartX < Nodes.GetLength(0) - 1 AndAlso StartY > 0 Then
            Dim tnode As EPCPotentialNode = Nodes(StartX + 1, StartY - 1)
            If tnode IsNot Nothing AndAlso tnode.PotVal > potval + tconfig.Pot_ScrVal Then
                tnode.PotVal = potval + tconfig.Pot_ScrVal
                result.Add(tnode)
            End If
        End If
        If StartX > 0 Then
            Dim tnode As EPCPotentialNode = Nodes(StartX - 1, StartY)
            If tnode IsNot Nothing AndAlso tnode.PotVal > potval + tconfig.Pot_GerVal Then
                tnode.PotVal = potval + tconfig.Pot_GerVal
                result.Add(tnode)
            End If
        End If
        If StartX < Nodes.GetLength(0) - 1 Then
            Dim tnode As EPCPotentialNode = Nodes(StartX + 1, StartY)
            If tnode IsNot Nothing AndAlso tnode.PotVal > potval + tconfig.Pot_GerVal Then
                tnode.PotVal = potval + tconfig.Pot_GerVal
                result.Add(tnode)
            End If
        End If

        If StartX > 0 AndAlso StartY < Nodes.GetLength(1) - 1 Then
            Dim tnode As EPCPotentialNode = Nodes(StartX - 1, StartY + 1)
            If tnode IsNot Nothing AndAlso tnode.PotVal > potval + tconfig.Pot_ScrVal Then
                tnode.PotVal = potval + tconfig.Pot_ScrVal
                result.Add(tnode)
            End If
        End If
        If StartY < Nodes.GetLength(1) - 1 Then
            Dim tnode As EPCPotentialNode = Nodes(StartX, StartY + 1)
            If tnode IsNot Nothing AndAlso tnode.PotVal > potval + tconfig.Pot_GerVal Then
                tnode.PotVal = potval + tconfig.Pot_GerVal
                result.Add(tnode)
            End If
        End If
        If StartX < Nodes.GetLength(0) - 1 AndAlso StartY < Nodes.GetLength(1) - 1 Then
            Dim tnode As EPCPotentialNode = Nodes(StartX + 1, StartY + 1)
            If tnode IsNot Nothing AndAlso tnode.PotVal > potval + tconfig.Pot_ScrVal Then
                tnode.PotVal = potval + tconfig.Pot_ScrVal
                result.Add(tnode)
            End If
        End If


        Return result
    End Function

    ''' <summary>
    ''' Copies coordinates, indices and the current potential, so later relaxation on the copy does
    ''' not touch this node.
    ''' </summary>
    Public Function clone() As EPCPotentialNode
        Dim result As New EPCPotentialNode(x, y, ARX, ARY)
        result.PotVal = PotVal
        Return result
    End Function

    ''' <summary>
    ''' Copies the grid cell by cell; empty cells stay empty, and a propagation can run on the copy
    ''' while the source map keeps its values.
    ''' </summary>
    Public Shared Function ClonePotentialmap(tPotMap(,) As EPCPotentialNode) As EPCPotentialNode(,)
        ' VB array bounds are upper bounds, so each is the source's length less one.
        Dim result(tPotMap.GetLength(0) - 1, tPotMap.GetLength(1) - 1) As EPCPotentialNode
        For i As Integer = 0 To tPotMap.GetLength(0) - 1
            For k As Integer = 0 To tPotMap.GetLength(1) - 1
                Dim tNode = tPotMap(i, k)
                result(i, k) = If(tNode Is Nothing, Nothing, tNode.clone)
            Next
        Next
        Return result
    End Function
End Class

''' <summary>
''' Points between two gates, or between a room and a gate; isRoomLine shows which constructor was
''' used and so whether FromGateID or FromRoom holds the origin.
''' </summary>
Public Class EPCPotentialPath

    Public Property FromGateID As Guid
    Public Property ToGateID As Guid
    Public Property FromRoom As EPCRoom
    Public Property isRoomLine As Boolean

    Public Sub New(tPoints As List(Of TORTERIOPoint), FromGate As Guid, togate As Guid)
        Points = tPoints
        FromGateID = FromGate
        ToGateID = togate
        isRoomLine = False
    End Sub
    ''' <summary>
    ''' FromGateID is not set here; FromRoom holds the origin instead.
    ''' </summary>
    Public Sub New(tPoints As List(Of TORTERIOPoint), tFromRoom As EPCRoom, togate As Guid)
        Points = tPoints
        FromRoom = tFromRoom
        ToGateID = togate
        isRoomLine = True
    End Sub
    Public Property Points As List(Of TORTERIOPoint)
End Class
