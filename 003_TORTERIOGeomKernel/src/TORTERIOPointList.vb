Public Class TORTERIOPointList
    Inherits List(Of TORTERIOPoint)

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
