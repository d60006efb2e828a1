Imports System.Collections.Generic
Imports System.Collections.Specialized


Public Class TORTERIOPolygon

    Dim pPoints As TORTERIOPointList
    Public LL As TORTERIOPoint
    Public UR As TORTERIOPoint
    Public ID As Integer
    Public TempStr As String
    Public TempDbl As Double
    Private attributes As StringDictionary
    Private pChildPolygons As List(Of TORTERIOPolygon)

    Sub New()
        ' Assigning through the property rather than the field computes LL and UR at construction.
        MyClass.Points = New TORTERIOPointList
        attributes = New StringDictionary
    End Sub

    ''' <summary>
    ''' The list is kept by reference, so later Add or Remove on it leaves LL and UR stale until
    ''' Points is assigned again or GetAnnPnt runs.
    ''' </summary>
    Public Sub New(ByVal tpoints As TORTERIOPointList)
        MyClass.Points = tpoints
        attributes = New StringDictionary
    End Sub


    Public Property Points() As TORTERIOPointList
        Get
            Points = pPoints
        End Get
        Set(ByVal Value As TORTERIOPointList)
            pPoints = Value

            'Extents updaten
            UpDateExts()
        End Set
    End Property

    ''' <summary>
    ''' For an empty list LL stays at Double.MaxValue and UR at Double.MinValue, so LL lies above
    ''' and right of UR.
    ''' </summary>
    Private Sub UpDateExts()
        LL = New TORTERIOPoint(Double.MaxValue, Double.MaxValue, 0)
        UR = New TORTERIOPoint(Double.MinValue, Double.MinValue, 0)

        'Extents neuberechnen
        For Each point As TORTERIOPoint In pPoints
            ' LL and UR are new objects on each call, so points read from them earlier keep their
            ' old values.
            If point.x > UR.x Then UR.x = point.x
            If point.y > UR.y Then UR.y = point.y
            If point.x < LL.x Then LL.x = point.x
            If point.y < LL.y Then LL.y = point.y
        Next
    End Sub

    ''' <summary>
    ''' Stays Nothing until assigned; neither constructor creates a list.
    ''' </summary>
    Public Property ChildPolygons() As List(Of TORTERIOPolygon)
        Get
            Return pChildPolygons
        End Get
        Set(ByVal Value As List(Of TORTERIOPolygon))
            pChildPolygons = Value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed from the current points on every read.
    ''' </summary>
    Public ReadOnly Property area() As Double
        Get
            Return TORTERIOMath.CalcArea(pPoints)
        End Get
    End Property

    ''' <summary>
    ''' StringDictionary treats keys case-insensitively, so "Name" and "name" share one value.
    ''' </summary>
    Public Sub SettAttribute(ByVal AttName As String, ByVal AttValue As String)
        If attributes.ContainsKey(AttName) Then
            attributes(AttName) = AttValue
        Else
            attributes.Add(AttName, AttValue)
        End If
    End Sub

    Public Function GetAttribute(ByVal AttName As String) As String
        'Wenn kein Wert angegeben wird, leeren String zurückgeben
        If attributes.ContainsKey(AttName) Then
            Return attributes(AttName)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Finds a label point from each edge's midpoint. It keeps the midpoint-based points that fall
    ''' inside the polygon, then picks the one GetPntBewertung3 rates highest. Returns Nothing when
    ''' no candidate survives.
    ''' </summary>
    Public Function GetAnnPnt() As TORTERIOPoint
        Const tolerance As Double = 0.01

        ' Refreshed here because the point list may have been edited in place since Points was
        ' last assigned.
        UpDateExts()
        ' This value is set on TORTERIOMath itself, so it stays 0.01 for every later call that
        ' uses it.
        TORTERIOMath.Tolerance = tolerance

        Dim pnt As TORTERIOPoint
        Dim rotation As Double
        Dim CandList As New List(Of TORTERIOPoint)
        ' Three times the extent diagonal, so rays from any edge midpoint reach past the far side.
        ' Extents (0,0)-(30,40) give a diagonal of 50 and rays of 150.
        Dim dist As Double = TORTERIOMath.GetDist2d(LL, UR) * 3
        Dim pnt2 As TORTERIOPoint
        Dim AnnDir As TORTERIOPoint
        Dim AnnPnt As TORTERIOPoint
        Dim pntList As New TORTERIOPointList
        Dim MaxBew As Double
        Dim AnnPntDouble As Double
        Dim BestCand As TORTERIOPoint
        Dim PntNum As Integer

        ' The Mod wraps the last index to 0, so the closing edge is processed without repeating
        ' the first point.
        For PntNum = 0 To pPoints.Count - 1
            'Linienmittelpunkt berechnen
            pnt = TORTERIOMath.GetMidPoint(Points(PntNum), Points((PntNum + 1) Mod pPoints.Count))
            'der Winkel des Normalvektors wird aus der Winkelbeziehung berechnet
            rotation = TORTERIOMath.AngleFromXAxis(Points(PntNum), Points((PntNum + 1) Mod pPoints.Count))
            'Ein Temporärer Punkt, der in Richtung von Annotation-Point zeigt, wird eingerichtet
            AnnDir = TORTERIOMath.PointNormalDist(pnt, rotation, dist)
            'Ein Temporärer Punkt, der in die entgegengesetrzte Richtung von Annotation-Point zeigt, wird eingerichtet
            'der Temporäre AnnDir-Vektor wird errechnet, analog zu AnnDir nur in entgegengesetzer Richtung vom AnnPnt
            pnt2 = TORTERIOMath.PointNormalDist(pnt, rotation + Math.PI, dist)
            'Liste für Gegenvektor von AnnDir erstellen
            pntList = New TORTERIOPointList

            'Linienmittelpunkt als Startpunkt hinzufügen
            pntList.Add(pnt)
            'zweiten Punkt in entgegengesetzter Richtung hinzufügen
            pntList.Add(pnt2)

            'Schnittpunkt mit dem Polygonbereich berechnen
            pnt2 = TORTERIOMath.IntersectionWithArea(pntList, Points)


            'Liste für AnnDir erstellen
            pntList = New TORTERIOPointList

            'Linienmittelpunkt als Startpunkt hinzufügen
            pntList.Add(pnt)
            'End - oder Zielpunkt in Richtung AnnDir hinzufügen
            pntList.Add(AnnDir)

            'Schnittpunkt mit dem Polygonbereich berechnen
            AnnDir = TORTERIOMath.IntersectionWithArea(pntList, Points)


            ' When only one ray hits the boundary, the candidate is halfway between the edge
            ' midpoint and that hit.
            If pnt2 Is Nothing AndAlso AnnDir IsNot Nothing Then
                AnnPnt = TORTERIOMath.GetMidPoint(pnt, AnnDir)

            ElseIf pnt2 IsNot Nothing AndAlso AnnDir Is Nothing Then
                AnnPnt = TORTERIOMath.GetMidPoint(pnt, pnt2)

            ElseIf pnt2 Is Nothing AndAlso AnnDir Is Nothing Then
                'wenn kein Vektor in AnnDir-Richtung einen Schnitt mit dem Polygon erreicht ist die Verlängerung der Linie kein Kandidat für einen AnnPnt und wird gelöscht
                AnnPnt = Nothing
            Else
                'die vorhandenen vektoren werden als kandidaten näher untersucht
                Dim Pnt3 As TORTERIOPoint
                Dim Pnt4 As TORTERIOPoint

                'die beiden Kandidaten auf ihre Gültigkeit überprüfen
                Pnt3 = TORTERIOMath.GetMidPoint(pnt, AnnDir)
                If Pnt3 IsNot Nothing AndAlso Not TORTERIOMath.PointInArea(Pnt3, Points) Then Pnt3 = Nothing

                Pnt4 = TORTERIOMath.GetMidPoint(pnt, pnt2)
                If Pnt4 IsNot Nothing AndAlso Not TORTERIOMath.PointInArea(Pnt4, Points) Then Pnt4 = Nothing

                'Wenn beide Punkte verworfen wurden, gibt es keinen Kandidaten,
                'ansonst wird der TORTERIOPoint als Kandidat aufgenommen, der näher am Linienmittelpunkt liegt
                If Pnt3 Is Nothing AndAlso Pnt4 Is Nothing Then
                    AnnPnt = Nothing
                ElseIf Pnt3 Is Nothing AndAlso Pnt4 IsNot Nothing Then
                    AnnPnt = Pnt4
                ElseIf Pnt4 Is Nothing AndAlso Pnt3 IsNot Nothing Then
                    AnnPnt = Pnt3
                ElseIf TORTERIOMath.GetDist2d(pnt, Pnt3) < TORTERIOMath.GetDist2d(pnt, Pnt4) Then
                    AnnPnt = Pnt3
                Else
                    AnnPnt = Pnt4
                End If
            End If

            ' Whichever branch produced it, a point becomes a candidate only if it lies inside the
            ' polygon.
            If AnnPnt IsNot Nothing Then
                'the Point is added to the candidates-list
                If TORTERIOMath.PointInArea(AnnPnt, Points) Then CandList.Add(AnnPnt)
            End If
        Next

        MaxBew = 0
        BestCand = Nothing
        Dim tCandList As New List(Of TORTERIOPoint)

        For Each CandPnt As TORTERIOPoint In CandList

            AnnPntDouble = TORTERIOMath.GetPntBewertung(CandPnt, Points, Nothing)

            ' The threshold uses the running maximum, so the result depends on order. Scores 5
            ' then 10 keep both, although 5 is below 0.9 × 10. A score of 0 or less is never kept.
            If AnnPntDouble > 0.9 * MaxBew Then
                'Punkt in Kandidatenliste aufnehmen
                tCandList.Add(CandPnt)
                If AnnPntDouble > MaxBew Then MaxBew = AnnPntDouble
            End If
        Next

        ' Reset because the second pass ranks by GetPntBewertung3, a different score.
        MaxBew = 0

        'Kandidatenliste durchlaufen und den besten Punkt auswählen
        'Test, ob es mehr als einen Kandidaten gibt
        If tCandList.Count = 1 Then
            GetAnnPnt = tCandList(0)
        Else
            For Each CandPnt As TORTERIOPoint In tCandList
                'Der Wert der Distanz der Punkte bei 40 Pixel wird berechnet
                AnnPntDouble = TORTERIOMath.GetPntBewertung3(CandPnt, Points, 40)
                'Höchsten Wert auswählen
                If AnnPntDouble > MaxBew Then
                    BestCand = CandPnt
                    MaxBew = AnnPntDouble
                End If
            Next
            GetAnnPnt = BestCand

        End If
        Return GetAnnPnt

    End Function

End Class
