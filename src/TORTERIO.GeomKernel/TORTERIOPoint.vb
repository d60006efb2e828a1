''' <summary>
''' A mutable 3D point with a rotation, a source tag and two scratch fields. Its constructors chain,
''' each one setting a few more fields on top of the shorter one, and clone and CloneList build new
''' copies.
''' </summary>
Public Class TORTERIOPoint
    Public x As Double
    Public y As Double
    Public z As Double
    Public rotation As Double
    Public tempstr As String
    Public tempdbl As Double
    Public Source As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal tx As Double, ByVal ty As Double)
        MyClass.New()
        x = tx
        y = ty
        z = 0
    End Sub

    Public Sub New(ByVal tx As Double, ByVal ty As Double, ByVal tz As Double)
        MyClass.New(tx, ty)
        z = tz
    End Sub

    Public Sub New(ByVal tx As Double, ByVal ty As Double, ByVal tz As Double, ByVal tsource As String)
        MyClass.New(tx, ty, tz)
        Source = tsource
    End Sub

    Public Sub New(ByVal tx As Double, ByVal ty As Double, ByVal tz As Double, ByVal ttempstr As String, ByVal ttempdouble As Double, ByVal tsource As String)
        MyClass.New(tx, ty, tz, tsource)
        tempstr = ttempstr
        tempdbl = ttempdouble
    End Sub

    ''' <summary>
    ''' The copy keeps x, y, z and Source, but tempstr becomes an empty string, tempdbl becomes 0,
    ''' and rotation is left at its default.
    ''' </summary>
    Public Function clone() As TORTERIOPoint
        Return New TORTERIOPoint(x, y, z, "", 0, Source)
    End Function

    ''' <summary>
    ''' Returns a plain List, not a TORTERIOPointList; clonepar gives that type.
    ''' </summary>
    Public Shared Function CloneList(ByVal lst As List(Of TORTERIOPoint)) As List(Of TORTERIOPoint)
        ' Each point is cloned, so editing a point in the result leaves the input list's points
        ' unchanged, and the order is kept.
        Dim temp As New List(Of TORTERIOPoint)
        For Each point As TORTERIOPoint In lst
            temp.Add(point.clone)
        Next
        Return temp
    End Function

End Class
