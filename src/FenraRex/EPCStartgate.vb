Public Class EPCStartgate
    Inherits EPCGate

    Public Property Paths As List(Of EPCPath)
    Public Function GetPathsSortedByLength() As List(Of EPCPath)
        ' Same list object as Paths, so sorting reorders Paths itself.
        Dim sortedPathList As List(Of EPCPath) = Paths
        ' Nothing Paths returns Nothing.
        If Not Paths Is Nothing Then
            sortedPathList.Sort(Function(x As EPCPath, y As EPCPath)
                                    Return x.Length.CompareTo(y.Length)
                                End Function)
        End If
        Return sortedPathList
    End Function

End Class
