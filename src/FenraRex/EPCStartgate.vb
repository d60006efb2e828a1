''' <summary>
''' A start gate: the gate a path begins from, standing in one room, and holding the paths found
''' from it, which GetPathsSortedByLength orders shortest first.
''' </summary>
Public Class EPCStartgate
    Inherits EPCGate

    Public Property Paths As List(Of EPCPath)
    Public Function GetPathsSortedByLength() As List(Of EPCPath)
        ' Sorts Paths itself. Nothing Paths returns Nothing.
        If Not Paths Is Nothing Then
            Paths.Sort(Function(x As EPCPath, y As EPCPath)
                           Return x.Length.CompareTo(y.Length)
                       End Function)
        End If
        Return Paths
    End Function

End Class
