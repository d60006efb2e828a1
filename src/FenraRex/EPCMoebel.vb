Imports TORTERIO.GeomKernel

''' <summary>
''' An obstacle in one room (furniture or an inner wall): grid nodes inside any of its borders
''' are left out of the room's potential field.
''' </summary>
Public Class EPCMoebel
    Public Property RoomID As String
    Public Property Borders As List(Of TORTERIOPolygon)

    Public Sub New(tborders As List(Of TORTERIOPolygon), tRoomID As String)
        Borders = tborders
        RoomID = tRoomID
    End Sub

    Public Sub New(tpoints As TORTERIOPointList, tRoomID As String)
        MyClass.New(New List(Of TORTERIOPolygon) From {New TORTERIOPolygon(tpoints)}, tRoomID)
    End Sub

    Public Function IsNodeInMoebel(node As EPCPotentialNode) As Boolean
        Dim tpnt As New TORTERIOPoint(node.x, node.y)
        Return Borders.Any(Function(border) TORTERIOMath.PointInArea(tpnt, border.Points))
    End Function
End Class
