Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports FenraRex
Imports FenraRexHost
Imports OfficeOpenXml
Imports TORTERIO.GeomKernel
Imports TORTERIO.TORTERIOAcadConn
Imports Xunit

' The commands share the active document, the console and TORTERIOMath.Tolerance.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test per command, each run through one cMain on a drawing of the example host, as the
''' host runs it.
''' </summary>
Public Class CommandTests
    Private ReadOnly tconfig As New cConfig
    Private ReadOnly plugin As New cMain
    Private doc As Document

    Shared Sub New()
        ' No test may open a dialog: without an X display a MsgBox throws instead.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
    End Sub

    Private Sub Open(plan As Integer)
        doc = Application.DocumentManager.Add(Path.Combine(Path.GetTempPath, "fenrarex-" & Guid.NewGuid.ToString("N"), "plan" & plan & ".dwg"))
        Directory.CreateDirectory(Path.GetDirectoryName(doc.Name))
        Plans.DrawPlan(doc, plan)
    End Sub

    ''' <summary>Runs the commands as the host does; returns what they wrote to standard output.</summary>
    Private Function Run(ParamArray names() As String) As String
        Dim out As New StringWriter, stdout As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            For Each name In names
                Program.FindCommand(name).Invoke(plugin, Nothing)
            Next
        Finally
            Console.SetOut(stdout)
        End Try
        Return out.ToString
    End Function

    ''' <summary>The host's listing of the drawing, one line per entity.</summary>
    Private Function Listing() As String()
        Dim out As New StringWriter, stdout As TextWriter = Console.Out
        Console.SetOut(out)
        Program.ListDrawing(doc)
        Console.SetOut(stdout)
        Return out.ToString.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).ToArray
    End Function

    ''' <summary>The model-space entities of type T, optionally only those on one layer.</summary>
    Private Function Entities(Of T As Entity)(Optional layer As String = Nothing) As List(Of T)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, doc.Database, OpenMode.ForRead)
            Return ms.Cast(Of ObjectId).Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).OfType(Of T).Where(Function(e) layer Is Nothing OrElse e.Layer = layer).ToList
        End Using
    End Function

    Private Function Blocks(name As String) As List(Of BlockReference)
        Return Entities(Of BlockReference).Where(Function(b) b.Name = name).ToList
    End Function

    Private Function Att(blk As BlockReference, tag As String) As String
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            Return TORTERIOAcTools.BlockRefGetAttValue(tr, blk.AttributeCollection, tag)
        End Using
    End Function

    Private Function Room(id As String) As BlockReference
        Return Blocks(Plans.RoomBlockName).Single(Function(b) Att(b, tconfig.RoomIDAtt) = id)
    End Function

    Private Shared Function Outline(pl As Polyline) As TORTERIOPointList
        Dim pts As New TORTERIOPointList
        pts.AddRange(Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) New TORTERIOPoint(pl.GetPoint2dAt(i).X, pl.GetPoint2dAt(i).Y)))
        pts.Add(pts(0))
        Return pts
    End Function

    <Fact>
    Public Sub FenraRex_LeavesDrawingUnchanged()
        Open(1)
        Dim before = Listing()
        Run("FenraRex")
        Assert.Equal(before, Listing())
    End Sub

    <Fact>
    Public Sub GenerateGates_PutsOneStartBlockInsideEachOutline()
        Open(2)
        Dim outlines = Entities(Of Polyline)(tconfig.RoomPolyLayer).Select(AddressOf Outline).ToList
        Run("TORTERIO_CAEM_GenerateGates")
        Dim generated = Blocks(tconfig.StartBlockName).Where(Function(b) b.Layer = tconfig.StartBlockLayer AndAlso Att(b, "ZU_RAUM_ID_INNEN") = "").ToList
        Assert.Equal(outlines.Count, generated.Count)
        For Each o In outlines
            Assert.Single(generated, Function(b) TORTERIOMath.PointInArea(New TORTERIOPoint(b.Position.X, b.Position.Y), o))
        Next
    End Sub

    <Fact>
    Public Sub GenAlignmentPoints_AddsTouchingCornersToEdges()
        Open(1)
        TORTERIOMath.Tolerance = 0 ' as at the start of an AutoCAD session
        Run("TORTERIO_CAEM_GenAlignmentPoints")
        Dim outlines = Entities(Of Polyline)(tconfig.RoomPolyLayer)
        Assert.Equal(5, outlines.Count)
        Assert.All(outlines, Sub(pl) Assert.True(pl.Closed))
        Dim corridor = Outline(outlines.Single(Function(pl) Outline(pl).Any(Function(p) p.y = 0)))
        For Each x In {5.0, 10, 15}
            Assert.Contains(corridor, Function(p) p.x = x AndAlso p.y = 2)
        Next
    End Sub

    <Fact>
    Public Sub FluchtwegUpdatel_ErasesTheResultLayersOnly()
        Open(1)
        Dim resultLayers = {tconfig.DirectPolyLayer, tconfig.PotPolyLayer, tconfig.PotBest2PolyLayer, tconfig.VirtualGateLayer, tconfig.PotNodesPolyLayer, tconfig.PotNodesGesPolyLayer, tconfig.PotBestPolyLayer}
        Run("TORTERIO_CAEM_GenAlignmentPoints", "TORTERIO_CAEM_RouteFromSafePointAll")
        Dim others = Listing().Where(Function(l) Not resultLayers.Any(Function(r) l.Contains("layer=" & r & " "))).ToArray
        Assert.NotEqual(others.Length, Listing().Length)
        Run("TORTERIO_CAEM_FluchtwegUpdatel")
        Assert.Equal(others, Listing())
    End Sub

    <Fact>
    Public Sub RouteFromSafePointAll_WritesPathsPersonsAndLengths()
        Open(1)
        Run("TORTERIO_CAEM_GenAlignmentPoints", "TORTERIO_CAEM_RouteFromSafePointAll")
        ' Each office's best path runs from its far corner to its door: about 6 m.
        For Each id In {"b1", "b2", "b3"}
            Assert.True(CInt(Att(Room(id), "FW_ANZAHL")) > 0)
            Assert.InRange(CDbl(Att(Room(id), "FW_LAENGE_1")), 5.5, 7)
        Next
        ' Persons: b1 4 on its block and 2 on a person block, b2 3, b3 2, the corridor 1. Buero 2
        ' leaves through the open wall into Buero 3 and on into the staircase, so its door carries none.
        Dim doors = Blocks(tconfig.GateBlockName).Where(Function(b) b.Layer = tconfig.GateBlockLayer).ToDictionary(Function(b) Att(b, "ZU_RAUM_ID_INNEN") & ">" & Att(b, "ZU_RAUM_ID_AUSSEN"))
        Assert.Equal({"6", "0", "2", "1", "0"}, {"b1>gang", "b2>gang", "b3>gang", "gang>st", "b1>b2"}.Select(Function(k) Att(doors(k), tconfig.GateBlockPersAttName)))
        Assert.Equal(7, doors("b1>b2").ColorIndex)
        Assert.Equal(3, doors("b1>gang").ColorIndex)
        Assert.Equal("12", Att(Room("st"), tconfig.StiegenhausPersAttName))
        Assert.NotEmpty(Entities(Of Polyline)(tconfig.PotBestPolyLayer))
        Assert.NotEmpty(Blocks("POTSegment"))
    End Sub

    <Fact>
    Public Sub RouteFromSafePointAll_RoutesEveryRoomWithTheStaircaseDoorDrawnFirst()
        Open(1)
        ' Each door block takes the place and rooms of the one drawn before it, so the staircase
        ' door, drawn last, comes first.
        Dim doors = Blocks(tconfig.GateBlockName)
        Dim was = doors.Select(Function(b) {b.Position, Att(b, "ZU_RAUM_ID_INNEN"), Att(b, "ZU_RAUM_ID_AUSSEN")}).ToList
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            For i = 0 To doors.Count - 1
                Dim door As BlockReference = tr.GetObject(doors(i).ObjectId, OpenMode.ForWrite), prev = was((i + doors.Count - 1) Mod doors.Count)
                door.Position = prev(0)
                TORTERIOAcTools.BlockRefSetAttValue(tr, door.AttributeCollection, "ZU_RAUM_ID_INNEN", prev(1), False, False)
                TORTERIOAcTools.BlockRefSetAttValue(tr, door.AttributeCollection, "ZU_RAUM_ID_AUSSEN", prev(2), False, False)
            Next
            tr.Commit()
        End Using
        Assert.Equal("st", Att(Blocks(tconfig.GateBlockName)(0), "ZU_RAUM_ID_AUSSEN"))
        Run("TORTERIO_CAEM_GenAlignmentPoints", "TORTERIO_CAEM_RouteFromSafePointAll")
        For Each id In {"gang", "b1", "b2", "b3"}
            Assert.True(CInt(Att(Room(id), "FW_ANZAHL")) > 0)
        Next
        Assert.Equal("12", Att(Room("st"), tconfig.StiegenhausPersAttName))
    End Sub

    <Fact>
    Public Sub RouteFromSafePoint_DrawsPathsForADestinationBlockOnly()
        Open(2)
        Dim dest = Blocks(Plans.DestBlockName).Single
        Dim stdin As TextReader = Console.In
        Try
            Console.SetIn(New StringReader(dest.Handle.ToString & vbLf))
            Run("TORTERIO_CAEM_RouteFromSafePoint")
            Dim paths = Entities(Of Polyline)("0")
            Assert.NotEmpty(paths)
            ' Each path runs from a start point through doors to the destination.
            Dim starts = Blocks(tconfig.StartBlockName).Select(Function(b) b.Position.X & "," & b.Position.Y).ToList
            For Each pl In paths
                Assert.Contains(pl.GetPoint2dAt(0).X & "," & pl.GetPoint2dAt(0).Y, starts)
                Assert.Equal(dest.Position.Y, pl.GetPoint2dAt(pl.NumberOfVertices - 1).Y)
            Next

            ' A room outline (no block), then a door (a block on another layer): each is refused
            ' with a MsgBox, which throws here without a display, and the drawing stays as it was.
            Dim before = Listing()
            For Each picked As Entity In {Entities(Of Polyline)(tconfig.RoomPolyLayer)(0), Blocks(tconfig.GateBlockName)(0)}
                Console.SetIn(New StringReader(picked.Handle.ToString & vbLf))
                Assert.Throws(Of TargetInvocationException)(Function() Run("TORTERIO_CAEM_RouteFromSafePoint"))
                Assert.Equal(before, Listing())
            Next
        Finally
            Console.SetIn(stdin)
        End Try
    End Sub

    <Fact>
    Public Sub PotentialMapAll_MarksGrowWithDistanceFromTheDoor()
        Open(1)
        Dim out = Run("TORTERIO_CAEM_PotentialMapAll")
        Assert.Equal(Enumerable.Range(1, 5).Select(Function(i) i & " from 5 done"), out.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.EndsWith("done")))
        ' Going up from b1's door at (2.5, 2) into b1, each straight grid step of 0.5 adds Pot_GerVal.
        Dim marks = Blocks(tconfig.Pot_Markblock).Where(Function(b) b.Position.X = 2.5 AndAlso b.Position.Y >= 2.5 AndAlso b.Position.Y <= 4)
        Assert.Equal({0.5, 1.0, 1.5, 2.0}, marks.OrderBy(Function(b) b.Position.Y).Select(Function(b) CDbl(Att(b, "POTVAL"))))
        ' The open wall at x = 15 is a way out of both Buero 3 and the staircase.
        Dim nextToWall = Blocks(tconfig.Pot_Markblock).Where(Function(b) b.Position.Y = 4.5 AndAlso (b.Position.X = 14.5 OrElse b.Position.X = 15.5))
        Assert.Equal({0.5, 0.5}, nextToWall.Select(Function(b) CDbl(Att(b, "POTVAL"))))
    End Sub

    <Fact>
    Public Sub Auswertung_WritesOneRowPerRoomIntoTheWorkbook()
        Open(2)
        Run("TORTERIO_CAEM_auswertung")
        Using xl As New ExcelPackage(New FileInfo(Path.ChangeExtension(doc.Name, ".xlsx")))
            Dim sheet = xl.Workbook.Worksheets("Raeume")
            Assert.Equal(tconfig.RoomIDAtt, sheet.Cells(1, 1).Value)
            Assert.Equal({"g", "w1", "w2", "o1", "s"}, Enumerable.Range(2, 5).Select(Function(r) sheet.Cells(r, 1).Value))
            Assert.Null(sheet.Cells(7, 1).Value)
            Assert.Equal(5.0, sheet.Cells(4, 3).Value)
        End Using
    End Sub

    <Fact>
    Public Sub FindSafegates_MarksDoorsIntoOrNextToTheStaircase()
        Open(1)
        Run("TORTERIO_CAEM_GenAlignmentPoints", "TORTERIO_CAEM_FindSafegates")
        For Each door In Blocks(tconfig.GateBlockName)
            Dim safe As Boolean = Att(door, "ZU_RAUM_ID_AUSSEN") <> "b2"
            Assert.Equal(If(safe, "JA", ""), Att(door, "SAFEGATE"))
            Assert.Equal(safe, door.ColorIndex = 3)
        Next
    End Sub
End Class
