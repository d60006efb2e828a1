Public Class TORTERIOPointList
    Inherits List(Of TORTERIOPoint)

    ''' <summary>
    ''' Lower left and upper right corner of the points' extents, read from the current points.
    ''' </summary>
    Public ReadOnly Property LL As TORTERIOPoint
        Get
            Return New TORTERIOPoint(Me.Min(Function(p) p.x), Me.Min(Function(p) p.y), 0)
        End Get
    End Property

    Public ReadOnly Property UR As TORTERIOPoint
        Get
            Return New TORTERIOPoint(Me.Max(Function(p) p.x), Me.Max(Function(p) p.y), 0)
        End Get
    End Property

    ''' <summary>
    ''' Deep copy through clone, so each copy's tempstr, tempdbl and rotation are reset.
    ''' </summary>
    Public Function clonepar() As TORTERIOPointList
        Dim d As New TORTERIOPointList

        For Each point As TORTERIOPoint In Me
            d.Add(point.clone)
        Next

        Return d
    End Function

End Class
