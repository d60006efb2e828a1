' A stand-in for AutoCAD's .NET API (not AutoCAD): entity and layer colours.
Namespace Colors

    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByAci = 195
    End Enum

    ''' <summary>
    ''' An AutoCAD Color Index (0 by block, 1..255, 256 by layer) or a true colour.
    ''' </summary>
    Public NotInheritable Class Color
        Private ReadOnly index As Short
        Private ReadOnly rgb As Byte()

        Private Sub New(index As Short, rgb As Byte())
            Me.index = index
            Me.rgb = rgb
        End Sub

        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Return New Color(colorIndex, Nothing)
        End Function

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(-1, {red, green, blue})
        End Function

        ''' <summary>
        ''' The index; for a true colour the nearest of the nine standard colours 1..9 (red,
        ''' yellow, green, cyan, blue, magenta, white, dark grey, light grey).
        ''' </summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                If rgb Is Nothing Then Return index
                Dim standard(,) As Integer = {{255, 0, 0}, {255, 255, 0}, {0, 255, 0}, {0, 255, 255}, {0, 0, 255}, {255, 0, 255}, {255, 255, 255}, {128, 128, 128}, {192, 192, 192}}
                Return CShort(Enumerable.Range(0, standard.GetLength(0)).OrderBy(Function(i) Enumerable.Range(0, 3).Sum(Function(k) (standard(i, k) - rgb(k)) ^ 2)).First() + 1)
            End Get
        End Property
    End Class

End Namespace
