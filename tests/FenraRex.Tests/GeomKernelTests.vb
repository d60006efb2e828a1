Imports TORTERIO.GeomKernel
Imports Xunit

Public Class GeomKernelTests
    <Fact>
    Public Sub PointInArea_FindsPointInsideSquare()
        Dim sq As New TORTERIOPointList From {New TORTERIOPoint(0, 0), New TORTERIOPoint(4, 0), New TORTERIOPoint(4, 4), New TORTERIOPoint(0, 4), New TORTERIOPoint(0, 0)}
        Assert.True(TORTERIOMath.PointInArea(New TORTERIOPoint(1, 1), sq))
        Assert.False(TORTERIOMath.PointInArea(New TORTERIOPoint(5, 1), sq))
    End Sub
End Class
