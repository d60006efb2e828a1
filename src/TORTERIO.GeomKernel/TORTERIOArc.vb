''' <summary>
''' Keeps a point list together with its bounding box: assigning points through the property, which
''' both constructors also do, rescans every point to rebuild LL and UR. LL and UR are public
''' fields, so editing the list afterwards leaves them stale until points is assigned again.
''' </summary>
Public Class TORTERIOArc
    Private pPoints As List(Of TORTERIOPoint)
    Public LL As TORTERIOPoint
    Public UR As TORTERIOPoint
    Public Source As String


    Sub New(ByVal tpoints As System.Collections.Generic.List(Of TORTERIOPoint))
        MyClass.points = tpoints
    End Sub

    Sub New(ByVal tpoints As List(Of TORTERIOPoint), ByVal tSource As String)
        MyClass.points = tpoints
        Me.Source = tSource
    End Sub

    Public Property points() As List(Of TORTERIOPoint)
        Get
            Return pPoints
        End Get
        Set(ByVal Value As List(Of TORTERIOPoint))
            pPoints = Value

            'Extents updaten
            UpdateExt()
        End Set
    End Property

    Private Sub UpdateExt()
        ' Each corner starts at the opposite extreme so the first point overwrites it; for
        ' example, (1,5) and (3,2) give LL (1,2) and UR (3,5). An empty list keeps these start
        ' values.
        LL = New TORTERIOPoint(Double.MaxValue, Double.MaxValue, 0)
        UR = New TORTERIOPoint(Double.MinValue, Double.MinValue, 0)

        'Extents neuberechnen
        For Each point As TORTERIOPoint In pPoints
            If point.x < LL.x Then LL.x = point.x
            If point.y < LL.y Then LL.y = point.y
            If point.x > UR.x Then UR.x = point.x
            If point.y > UR.y Then UR.y = point.y
        Next

    End Sub

End Class
