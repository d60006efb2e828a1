' Builds an escape-route analysis for a floor plan and draws the results back into the drawing.
' Room outline curves, room blocks, gate blocks, start blocks, person blocks, furniture blocks and
' wall hatches are read from model space into an EPCModel. The EPCModel then marks safe gates,
' finds paths, potentials and widths, and the commands draw these as polylines, scaled blocks and
' attribute values. ModelfromDoc builds the model, UpdateModelfromDoc adds person counts to it,
' and getHatchOutlines turns hatch loops into curves for furniture and walls. The field tmodel
' keeps the last built model between commands, so the Excel export reuses whatever an earlier
' command left there. Each command does its drawing work in one transaction that is committed only
' as its last step.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.GeomKernel
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports System.IO
Imports System.Collections.Specialized
Imports OfficeOpenXml
Public Class cMain
    ''' <summary>
    ''' Written by TORTERIO_CAEM_RouteFromSafePointAll, TORTERIO_CAEM_PotentialMapAll and
    ''' TORTERIO_CAEM_FindSafegates, and read by TORTERIO_CAEM_auswertung and UpdateModelfromDoc. It
    ''' is never cleared, so it reflects the drawing as it was when one of those commands last ran.
    ''' Inside ModelfromDoc a local variable of the same name hides this field.
    ''' </summary>
    Dim tmodel As EPCModel = Nothing

    ''' <summary>
    ''' Opens model space for write and then commits without creating or changing any entity, so
    ''' running this command leaves the drawing as it was.
    ''' </summary>
    <CommandMethod("FenraRex", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub GeosiExportPnts()
        Dim TrAct As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing

        Try


            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)

            TrAct.Commit()


        Catch ex As Exception
            ' Any exception ends up here and is shown as a message box. Commit was never reached,
            ' so the Dispose in the Finally block aborts the transaction and every change made in
            ' it is rolled back. All commands below share this pattern.
            MsgBox(ex.ToString)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Puts one start block inside each room outline. Every curve on the room polyline layer is
    ''' flattened into a TORTERIOPolygon. The start block is then inserted at that polygon's
    ''' GetAnnPnt point, on the start-block layer.
    ''' </summary>
    <CommandMethod("TORTERIO_CAEM_GenerateGates", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub TORTERIO_CAEM_GenerateGates()
        Dim TrAct As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim tconfig As New cConfig

        Try


            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)


            ' The layer id returned here is passed to every block insertion below, so all new
            ' start blocks land on tconfig.StartBlockLayer with color index 7.
            Dim tInsertlayerid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.StartBlockLayer, 7, -1, 0, "", True, True, 0)


            ' The "*" type filter together with the room layer selects every entity on that layer.
            ' Entities that are not curves are skipped in the loop below, so text or blocks on the
            ' layer are ignored.
            Dim tsel As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(Doc.Editor, "*", tconfig.RoomPolyLayer, True, False, "")
            Dim POLYCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tsel, TrAct, OpenMode.ForRead)
            Dim tPolys As New List(Of TORTERIOPolygon)
            If Not tsel Is Nothing Then
                If tsel.Count > 0 Then
                    For Each Ent As Entity In POLYCol
                        If TypeOf Ent Is Curve Then
                            Dim tCurve As Curve = DirectCast(Ent, Curve)
                            ' The curve becomes a point list, with tconfig.Tolerance passed for
                            ' both precision arguments. Only X and Y are copied into the
                            ' TORTERIOPoint, so any elevation of the outline is dropped.
                            Dim t = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(tCurve, tconfig.Tolerance, tconfig.Tolerance)
                            Dim tPnts As New TORTERIOPointList
                            For Each p As Point3d In t
                                tPnts.Add(New TORTERIOPoint(p.X, p.Y))
                            Next
                            Dim tPolygon = New TORTERIOPolygon(tPnts)
                            tPolys.Add(tPolygon)
                        End If
                    Next

                    ' Insertion runs in a second pass, after all polygons are built. Each block
                    ' gets unit scale and zero rotation.
                    For Each tPolygon In tPolys
                        Dim tAnnPnt As TORTERIOPoint = tPolygon.GetAnnPnt
                        TORTERIOAcTools.BlockRefInsert(TrAct, Ms, tconfig.StartBlockName, New Point3d(tAnnPnt.x, tAnnPnt.y, 0), tInsertlayerid, New Scale3d(1, 1, 1), 0, True, MsgTypes.All)
                    Next
                End If
            End If
            TrAct.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Erases every entity on the seven result layers written by
    ''' TORTERIO_CAEM_RouteFromSafePointAll and TORTERIO_CAEM_PotentialMapAll. The potential marker
    ''' blocks on tconfig.Pot_MarkblockLayer are not part of this list, so they stay in the drawing.
    ''' The erases only take effect when the caller commits the transaction passed in.
    ''' </summary>
    Sub DeleteOldLines(ta As Transaction, doc As Document, tconfig As cConfig)
        EraseByLayer(doc, ta, tconfig.DirectPolyLayer)
        EraseByLayer(doc, ta, tconfig.PotPolyLayer)
        EraseByLayer(doc, ta, tconfig.PotBest2PolyLayer)
        EraseByLayer(doc, ta, tconfig.VirtualGateLayer)
        EraseByLayer(doc, ta, tconfig.PotNodesPolyLayer)
        EraseByLayer(doc, ta, tconfig.PotNodesGesPolyLayer)
        EraseByLayer(doc, ta, tconfig.PotBestPolyLayer)

    End Sub
    Private Sub EraseByLayer(doc As Document, ta As Transaction, Layername As String)
        Dim tsel As SelectionSet

        ' Selects every entity on the layer, of any type. When the layer holds nothing, the
        ' selection is Nothing and the method returns without erasing.
        tsel = TORTERIOAcTools.getSelectionSet(doc.Editor, Layername, True, False, "")
        If Not tsel Is Nothing Then
            ' Objects are opened ForWrite here because Erase needs write access.
            Dim POLYCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tsel, ta, OpenMode.ForWrite)

            For Each Line As Entity In POLYCol
                Line.Erase()

            Next
        End If


    End Sub
    ''' <summary>
    ''' Adjusts the room outlines against each other with TORTERIOMath.AddAlignmentPoints. It then
    ''' replaces the old outline curves with closed lightweight polylines built from the adjusted
    ''' point lists.
    ''' </summary>
    <CommandMethod("TORTERIO_CAEM_GenAlignmentPoints", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub TORTERIO_CAEM_GenAlignmentPoints()
        Dim TrAct As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim tconfig As New cConfig

        Try

            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)

            ' Sets the shared TORTERIOMath tolerance to the configured value before the alignment
            ' calls below run. The value also stays in effect for later TORTERIOMath calls.
            TORTERIOMath.Tolerance = tconfig.Tolerance
            Dim tsel As SelectionSet = TORTERIOAcTools.getSelectionSet(Doc.Editor, tconfig.RoomPolyLayer, True, False, "")
            If Not tsel Is Nothing Then
                Dim POLYCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tsel, TrAct, OpenMode.ForWrite)
                Dim PlgList As New List(Of TORTERIOPolygon)
                For Each Ent As Entity In POLYCol
                    If TypeOf Ent Is Curve Then
                        Dim acplcurv As Curve = DirectCast(Ent, Curve)
                        Dim t = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(acplcurv, tconfig.Tolerance, tconfig.Tolerance)
                        Dim RN As New TORTERIOPointList

                        For Each tval As Point3d In t
                            RN.Add(New TORTERIOPoint(tval.X, tval.Y))
                        Next
                        PlgList.Add(New TORTERIOPolygon(RN))
                    End If
                Next

                ' Visits every ordered pair of different polygons, so each pair is handled in both
                ' directions. Example: 3 polygons give 3 × 2 = 6 calls, (0,1), (0,2), (1,0),
                ' (1,2), (2,0) and (2,1). Later calls see the point lists already changed by
                ' earlier ones.
                For i1 = 0 To PlgList.Count - 1
                    For i2 = 0 To PlgList.Count - 1
                        If i1 <> i2 Then
                            Dim p1 As TORTERIOPolygon = PlgList(i1)
                            Dim p2 As TORTERIOPolygon = PlgList(i2)
                            TORTERIOMath.AddAlignmentPoints(p1.Points, p2.Points)
                        End If
                    Next
                Next
                ' The old curves are erased only after every polygon has been built from them. Any
                ' non-curve entity on the room layer is erased as well and is not redrawn.
                EraseByLayer(Doc, TrAct, tconfig.RoomPolyLayer)
                For Each plg In PlgList
                    Dim Acp As New Polyline
                    Acp.Layer = tconfig.RoomPolyLayer
                    ' lastd holds the previous point, so a vertex is skipped when it lies at
                    ' exactly zero distance from the one before it. Example: (1,1), (1,1), (2,1)
                    ' produce two vertices. Points that are merely close, not identical, are all
                    ' kept.
                    Dim lastd As TORTERIOPoint = Nothing
                    For i = 0 To plg.Points.Count - 1
                        If lastd Is Nothing OrElse TORTERIOMath.GetDist2d(lastd, plg.Points(i)) <> 0 Then
                            ' Every vertex gets bulge 0 and width 0, so each segment of the
                            ' redrawn outline is straight, even where the original curve had arcs.
                            Acp.AddVertexAt(Acp.NumberOfVertices, New Point2d(plg.Points(i).x, plg.Points(i).y), 0, 0, 0)
                        End If
                        lastd = plg.Points(i)

                    Next
                    ' Closed draws the last edge back to vertex 0, so the point list does not need
                    ' to repeat its first point for the outline to be closed.
                    Acp.Closed = True
                    Ms.AppendEntity(Acp)
                    TrAct.AddNewlyCreatedDBObject(Acp, True)
                Next

            End If




            TrAct.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Only clears the computed result layers through DeleteOldLines. It builds no model and leaves
    ''' the tmodel field untouched.
    ''' </summary>
    <CommandMethod("TORTERIO_CAEM_FluchtwegUpdatel", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub TORTERIO_CAEM_FluchtwegUpdatel()
        Dim TrAct As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim tconfig As New cConfig

        Try

            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)

            DeleteOldLines(TrAct, Doc, tconfig)

            TrAct.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the full analysis. It clears old results, builds the model, adds person counts and
    ''' inserts virtual gate blocks. It then marks safe gates, computes paths, potentials, segments
    ''' and widths, and finally writes everything back as blocks, polylines and room attributes.
    ''' </summary>
    <CommandMethod("TORTERIO_CAEM_RouteFromSafePointAll", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub TORTERIO_CAEM_RouteFromSafePointAll()
        Dim TrAct As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim tconfig As New cConfig

        Try

            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)

            ' Old results are erased first, so each run redraws them from scratch instead of
            ' stacking new copies on top of old ones.
            DeleteOldLines(TrAct, Doc, tconfig)
            tmodel = ModelfromDoc(Doc, TrAct, tconfig) 'Erzeuge Model
            ' UpdateModelfromDoc runs only after the model exists, because it finds rooms both by
            ' ID and by point in that model. The model it returns is stored back in the field.
            tmodel = UpdateModelfromDoc(Doc, TrAct, tconfig, tmodel)

            ' Each virtual gate gets a gate block on the virtual gate layer, color index 5. The
            ' gate's FromRoomID and ToRoomID are written into the ZU_RAUM_ID_INNEN and
            ' ZU_RAUM_ID_AUSSEN attributes, so the connection shows in the drawing.
            Dim Virtgatelayerid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.VirtualGateLayer, 5, -1, 0, "", True, True, 0)
            For Each gate In tmodel.Gates
                If gate.isVirtualGate Then
                    Dim blid As ObjectId = TORTERIOAcTools.BlockRefInsert(TrAct, Ms, tconfig.GateBlockName, New Point3d(gate.Position.x, gate.Position.y, 0), Virtgatelayerid, New Scale3d(1, 1, 1), 0, True, MsgTypes.All)
                    Dim tblk As BlockReference = TrAct.GetObject(blid, OpenMode.ForWrite)
                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, tblk.AttributeCollection, "ZU_RAUM_ID_INNEN", gate.FromRoomID, False, False)
                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, tblk.AttributeCollection, "ZU_RAUM_ID_AUSSEN", gate.ToRoomID, False, False)

                End If
            Next
            ' FindSafeGate runs before the coloring loop and before FindsafePaths. Gates with a
            ' block are then recolored: color index 3 for safe gates and 7 for all others. Gates
            ' whose getBlock returns Nothing are left as they are.
            tmodel.FindSafeGate(tconfig)
            For Each gat In tmodel.Gates
                Dim tblk As BlockReference = gat.getBlock(TrAct)
                If Not tblk Is Nothing Then
                    If gat.isSafeGate Then
                        tblk.ColorIndex = 3
                    Else
                        tblk.ColorIndex = 7
                    End If
                End If
            Next
            ' The model calls from here to CalcPotWidths run in this fixed order. The drawing code
            ' below reads what they leave behind: gate PersCount, PotentialSegNodes, room
            ' EPCPotNodes and BestPaths.
            Dim tPaths As List(Of EPCPath) = tmodel.FindsafePaths()
            For Each troom In tmodel.Rooms
                troom.GenPotentialsForroom(tconfig, tmodel)
            Next
            For Each tpath In tPaths
                tpath.FindPotentialPaths(tmodel, tconfig)
            Next
            tmodel.SegmentPaths(tconfig)
            tmodel.CalcPotWidths(tconfig)

            ' Writes each gate's computed person count into the attribute named by
            ' tconfig.GateBlockPersAttName. Gates without a block are skipped.
            For Each gat In tmodel.Gates
                Dim tb = gat.getBlock(TrAct)
                If Not tb Is Nothing Then
                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, tb.AttributeCollection, tconfig.GateBlockPersAttName, gat.PersCount, False, False)
                End If
            Next


            ' Each node that has a next node gets one POTSegment block. The block's X scale is the
            ' distance to the next node, its Y scale is the person count, and its rotation is the
            ' angle of that line. Example: length 4 and 25 persons give Scale3d(4, 25, 1). Nodes
            ' with no next node draw nothing.
            For Each SegPoint In tmodel.PotentialSegNodes
                If Not SegPoint.NextSegmentPoint Is Nothing Then
                    ' createLayer is called again for every segment with the same arguments. The
                    ' returned id is used for this segment's block.
                    Dim Layerid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.PotNodesPolyLayer, 6, -1, 0, "", True, True, 0)
                    Dim tLen As Double = TORTERIOMath.GetDist2d(SegPoint.Position, SegPoint.NextSegmentPoint.Position)
                    Dim tAngle As Double = TORTERIOMath.AngleFromXAxis(SegPoint.Position, SegPoint.NextSegmentPoint.Position)
                    Dim tPersCnt As Integer = SegPoint.PersCnt
                    Dim blkid As ObjectId = TORTERIOAcTools.BlockRefInsert(TrAct, Ms, "POTSegment", New Point3d(SegPoint.Position.x, SegPoint.Position.y, 0), Layerid, New Scale3d(tLen, tPersCnt, 1), tAngle, True, MsgTypes.All)


                    ' Both attribute references are then reset to height 0.1, width factor 1 and
                    ' rotation 0. This undoes the block's non-uniform scale and rotation on the
                    ' label text. BREITE shows the node width with two decimals, so 1.2 becomes
                    ' "1.20".
                    Dim tblk As BlockReference = TrAct.GetObject(blkid, OpenMode.ForWrite)
                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, tblk.AttributeCollection, "PERSONEN", tPersCnt, False, False)
                    Dim ACatr As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, tblk.AttributeCollection, "PERSONEN", OpenMode.ForWrite)
                    ACatr.Height = 0.1
                    ACatr.WidthFactor = 1
                    ACatr.Rotation = 0
                    Dim ACatr2 As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, tblk.AttributeCollection, "BREITE", OpenMode.ForWrite)
                    ACatr2.Height = 0.1
                    ACatr2.WidthFactor = 1
                    ACatr2.Rotation = 0
                    ACatr2.TextString = SegPoint.Width.ToString("0.00")
                End If

            Next

            For Each tRo In tmodel.Rooms
                ' Rooms with a missing node list, or fewer than two nodes, are skipped, because a
                ' polyline needs at least two vertices.
                If Not tRo.EPCPotNodes Is Nothing AndAlso tRo.EPCPotNodes.Count >= 2 Then

                    Dim NewPoly As New Polyline
                    For padd = 0 To tRo.EPCPotNodes.Count - 1
                        Dim SegPoint = tRo.EPCPotNodes(padd)
                        ' The end width of each vertex comes from the next node's person count, so
                        ' the line tapers from one node to the next. Example: 50 persons followed
                        ' by 25 persons gives widths 1.0 to 0.5. The last node has no successor
                        ' and uses its own count.
                        Dim SegPointn = If(padd < tRo.EPCPotNodes.Count - 1, tRo.EPCPotNodes(padd + 1), tRo.EPCPotNodes(padd))
                        NewPoly.AddVertexAt(padd, New Point2d(SegPoint.Position.x, SegPoint.Position.y), 0, SegPoint.PersCnt * 0.02, SegPointn.PersCnt * 0.02)
                    Next
                    Dim Layerid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.PotNodesGesPolyLayer, 5, -1, 0, "", True, True, 0)
                    NewPoly.LayerId = Layerid
                    Ms.AppendEntity(NewPoly)
                    TrAct.AddNewlyCreatedDBObject(NewPoly, True)

                End If
            Next
            ' AddVertexAt(0, ...) puts each point in front, so the polyline's vertex order is the
            ' reverse of PotPnts. The same prepending is used in the two drawing loops that
            ' follow. Best paths are drawn with a constant width of 0.2.
            For Each gpath In tmodel.BestPaths
                Dim NewPoly As New Polyline
                For Each gatp In gpath.PotPnts
                    NewPoly.AddVertexAt(0, New Point2d(gatp.x, gatp.y), 0, 0, 0)
                Next
                Dim Layerid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.PotBestPolyLayer, 6, -1, 0, "", True, True, 0)
                NewPoly.LayerId = Layerid
                NewPoly.ConstantWidth = 0.2
                Ms.AppendEntity(NewPoly)
                TrAct.AddNewlyCreatedDBObject(NewPoly, True)

            Next
            For Each tRoom In tmodel.Rooms
                ' GetBestPaths is asked for two paths per room, which go on the PotBest2 layer. A
                ' room that returns Nothing draws nothing.
                Dim tpths = tRoom.GetBestPaths(tmodel, 2)
                If Not tpths Is Nothing Then
                    For Each gpath In tpths
                        Dim NewPoly As New Polyline
                        For Each gatp In gpath.PotPnts
                            NewPoly.AddVertexAt(0, New Point2d(gatp.x, gatp.y), 0, 0, 0)
                        Next
                        Dim Layerid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.PotBest2PolyLayer, 4, -1, 0, "", True, True, 0)
                        NewPoly.LayerId = Layerid
                        NewPoly.ConstantWidth = 0.2
                        Ms.AppendEntity(NewPoly)
                        TrAct.AddNewlyCreatedDBObject(NewPoly, True)
                    Next
                End If
            Next
            ' Draws each path found by FindsafePaths as a straight polyline through its gate
            ' positions, with zero width, on the direct path layer.
            For Each tPath In tPaths
                Dim NewPoly As New Polyline
                For Each gatp In tPath.gates
                    NewPoly.AddVertexAt(0, New Point2d(gatp.Position.x, gatp.Position.y), 0, 0, 0)
                Next
                Dim Layerid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.DirectPolyLayer, 2, -1, 0, "", True, True, 0)
                NewPoly.LayerId = Layerid
                Ms.AppendEntity(NewPoly)
                TrAct.AddNewlyCreatedDBObject(NewPoly, True)


            Next
            ' Only entries that really are EPCStartgate are handled, and only if their FromRoomID
            ' matches a room. FW_ANZAHL receives the path count, or 0 when Paths is Nothing.
            ' FW_LAENGE_n and FW_BREITE_n receive the length and minimum width of the n-th path in
            ' sorted order, with one decimal. Example: three paths fill suffixes 1 to 3, and a
            ' length of 12.34 is written as "12.3".
            For Each tStartgate As EPCGate In tmodel.Startgates
                If TypeOf tStartgate Is EPCStartgate Then
                    Dim startgate As EPCStartgate = tStartgate
                    Dim tparentroom As EPCRoom = tmodel.GetRoomByID(startgate.FromRoomID)
                    If Not tparentroom Is Nothing Then
                        If Not startgate.Paths Is Nothing Then
                            TORTERIOAcTools.BlockRefSetAttValue(TrAct, tparentroom.blk.AttributeCollection, "FW_ANZAHL", startgate.Paths.Count, False, False)
                        Else
                            TORTERIOAcTools.BlockRefSetAttValue(TrAct, tparentroom.blk.AttributeCollection, "FW_ANZAHL", 0, False, False)
                        End If


                        Dim tsortedpaths As List(Of EPCPath) = startgate.GetPathsSortedByLength
                        If Not tsortedpaths Is Nothing Then
                            For ipath = 0 To tsortedpaths.Count - 1
                                TORTERIOAcTools.BlockRefSetAttValue(TrAct, tparentroom.blk.AttributeCollection, "FW_LAENGE_" & (ipath + 1), tsortedpaths(ipath).Length.ToString("0.0"), False, False)
                                TORTERIOAcTools.BlockRefSetAttValue(TrAct, tparentroom.blk.AttributeCollection, "FW_BREITE_" & (ipath + 1), tsortedpaths(ipath).Minwidth.ToString("0.0"), False, False)
                            Next
                        End If

                    End If

                End If
            Next


            ' Only rooms with a positive safe-destination person count are written. Rooms with
            ' zero keep whatever value their StiegenhausPersAttName attribute already had.
            For Each troom In tmodel.Rooms
                If troom.EPCSafeDestPersCount > 0 Then
                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, troom.blk.AttributeCollection, tconfig.StiegenhausPersAttName, troom.EPCSafeDestPersCount, False, False)
                End If
            Next


            TrAct.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick one destination block and draws every path that GenPathsFromSafeGate
    ''' finds from it, each as a polyline through its gate positions.
    ''' </summary>
    <CommandMethod("TORTERIO_CAEM_RouteFromSafePoint", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub TORTERIO_CAEM_RouteFromSafePoint()
        Dim TrAct As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim tconfig As New cConfig

        Try

            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)


            ' If the prompt is cancelled, or returns any status other than OK, nothing is drawn
            ' and the empty transaction is simply committed.
            Dim PR As PromptEntityResult = Doc.Editor.GetEntity("Zielblock auswählen")
            If PR.Status = PromptStatus.OK Then
                Dim Ent As Entity = TrAct.GetObject(PR.ObjectId, OpenMode.ForWrite)
                If TypeOf Ent Is BlockReference Then
                    Dim tbloc As BlockReference = Ent
                    ' The layer check ignores case, so "dest" and "DEST" both match. A block on
                    ' any other layer only shows the message.
                    If tbloc.Layer.ToUpper = tconfig.DestBlockLayer.ToUpper Then
                        Dim tgte As EPCGate = EPCGate.GateFromBlk(TrAct, tbloc, tconfig)
                        ' This model is local: it is not stored in tmodel and gets no person
                        ' counts from UpdateModelfromDoc.
                        Dim tModell As EPCModel = ModelfromDoc(Doc, TrAct, tconfig) 'Erzeuge Model
                        Dim tpths As List(Of EPCPath) = tModell.GenPathsFromSafeGate(tgte)
                        For Each tpath In tpths
                            Dim NewPoly As New Polyline
                            For Each gate In tpath.gates
                                ' Vertices are put in front, so each polyline runs in the reverse
                                ' order of tpath.gates. No layer or width is set on these
                                ' polylines.
                                NewPoly.AddVertexAt(0, New Point2d(gate.Position.x, gate.Position.y), 0, 0, 0)

                            Next
                            Ms.AppendEntity(NewPoly)
                            TrAct.AddNewlyCreatedDBObject(NewPoly, True)
                        Next
                    Else
                        MsgBox("Falscher block gewählt")
                    End If
                Else
                    MsgBox("Kein block gewählt")
                End If

            End If



            TrAct.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Computes the potential grid for each room. For each room it draws the room's paths with
    ''' their minimum widths, then inserts one colored marker block per reachable grid node,
    ''' carrying its potential value.
    ''' </summary>
    <CommandMethod("TORTERIO_CAEM_PotentialMapAll", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub TORTERIO_CAEM_PotentialMapAll()
        Dim TrAct As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim tconfig As New cConfig

        Try

            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)

            tmodel = ModelfromDoc(Doc, TrAct, tconfig) 'Erzeuge Model
            Dim i As Integer = 0
            If tmodel.Rooms.Count > 0 Then

                For Each troom In tmodel.Rooms

                    ' Returns a two-dimensional grid of nodes. Cells may be Nothing, and nodes
                    ' that no value reached hold Double.MaxValue. Both kinds are skipped in both
                    ' grid passes below.
                    Dim tpnts As EPCPotentialNode(,) = troom.GenPotentialForroom(tconfig, tmodel)

                    ' Only paths with at least two points are drawn, each with width 0.2. Their
                    ' minimum width goes into a text of height 0.2, color index 2, on the same
                    ' layer.
                    If Not troom.PathsInroom Is Nothing AndAlso troom.PathsInroom.Count > 0 Then
                        For Each tpth In troom.PathsInroom
                            If Not tpth Is Nothing AndAlso tpth.Pnts.Count > 1 Then
                                Dim Layerid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.PotPolyLayer, 7, -1, 0, "", True, True, 0)
                                Dim NewPoly As New Polyline
                                For Each Npnt In tpth.Pnts
                                    NewPoly.AddVertexAt(0, New Point2d(Npnt.x, Npnt.y), 0, 0.2, 0.2)
                                Next
                                NewPoly.LayerId = Layerid
                                Ms.AppendEntity(NewPoly)
                                TrAct.AddNewlyCreatedDBObject(NewPoly, True)
                                Dim tcnt As New DBText
                                tcnt.Height = 0.2
                                tcnt.TextString = tpth.Minwidth.ToString("0.0")
                                tcnt.ColorIndex = 2
                                ' The label sits at Pnts(0), which is the polyline's last vertex,
                                ' because the vertices were put in front.
                                tcnt.Position = New Point3d(tpth.Pnts(0).x, tpth.Pnts(0).y, 0)
                                tcnt.LayerId = Layerid
                                Ms.AppendEntity(tcnt)
                                TrAct.AddNewlyCreatedDBObject(tcnt, True)
                            End If

                        Next

                    End If
                    i += 1
                    ' Reports progress as a running count of the rooms finished out of the total
                    ' room count.
                    Doc.Editor.WriteMessage(i & " from " & tmodel.Rooms.Count & " done")
                    Dim maxx As Integer = tpnts.GetLength(0) - 1
                    Dim maxy As Integer = tpnts.GetLength(1) - 1
                    ' maxpot is reset for each room, so marker colors are scaled within each room,
                    ' not across the whole drawing.
                    Dim maxpot As Double = 0
                    For ix = 0 To maxx
                        For iy = 0 To maxy
                            Dim tpot As EPCPotentialNode = tpnts(ix, iy)
                            If Not tpot Is Nothing Then
                                If tpot.PotVal < Double.MaxValue Then
                                    If tpot.PotVal > maxpot Then
                                        maxpot = tpot.PotVal
                                    End If
                                End If
                            End If
                        Next
                    Next
                    Dim lid As ObjectId = TORTERIOAcTools.createLayer(TrAct, Doc.Database, tconfig.Pot_MarkblockLayer, 7, -1, 0, "", True, True, 0)
                    For ix = 0 To maxx
                        For iy = 0 To maxy
                            Dim tpot As EPCPotentialNode = tpnts(ix, iy)
                            If Not tpot Is Nothing Then
                                If tpot.PotVal < Double.MaxValue Then
                                    ' Markers use a uniform scale of Pot_size on every axis and no
                                    ' rotation. The POTVAL attribute stores the raw potential
                                    ' value.
                                    Dim blkid As ObjectId = TORTERIOAcTools.BlockRefInsert(TrAct, Ms, tconfig.Pot_Markblock, New Point3d(tpot.x, tpot.y, 0), lid, New Scale3d(tconfig.Pot_size, tconfig.Pot_size, tconfig.Pot_size), 0, True, MsgTypes.All)
                                    Dim tblk As BlockReference = TrAct.GetObject(blkid, OpenMode.ForWrite)
                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, tblk.AttributeCollection, "POTVAL", tpot.PotVal, False, False)

                                    ' The color is chosen from the node's percentage of the room's
                                    ' maximum potential. Example: a value of 30 in a room whose
                                    ' maximum is 120 gives 25.
                                    tblk.Color = TORTERIOMath.GetColorByValue(tpot.PotVal / maxpot * 100)

                                End If
                            End If
                        Next
                    Next
                Next
            End If

            TrAct.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Turns a 1-based column number into spreadsheet letters for up to two letters. Values up to
    ''' 26 map to a single letter, so 1 gives "A" and 26 gives "Z".
    ''' </summary>
    Public Shared Function ExcelCnt(ByVal val As Long) As String


        If val > 26 Then

            ' The first letter comes from the floored quotient of (val − 1) / 26, the second from
            ' the remainder. Example: 27 gives 26/26 = 1 → "A" and 26 Mod 26 = 0 → "A", so "AA".
            ' 52 gives Int(51/26) = 1 → "A" and 51 Mod 26 = 25 → "Z", so "AZ". 100 gives "CV".
            Return Chr(64 + Int((val - 1) / 26)) & Chr(65 + (val - 1) Mod 26)

        Else

            Return Chr(64 + val) ' if val <= 26

        End If

    End Function

    ''' <summary>
    ''' Exports the room block attributes into an Excel sheet. Header row 1 of the "Raeume" sheet
    ''' names the attribute tags, and each room fills one row below it.
    ''' </summary>
    <CommandMethod("TORTERIO_CAEM_auswertung", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub TORTERIO_CAEM_auswertung()
        Dim TrAct As Transaction = Nothing
        Dim exFile As ExcelPackage = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim tconfig As New cConfig

        Try

            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)

            ' Uses the model from an earlier command when there is one. That model may be older
            ' than the current drawing. A fresh model is built only when none exists yet.
            If tmodel Is Nothing Then
                tmodel = ModelfromDoc(Doc, TrAct, tconfig)
            End If
            Dim nam As String = Doc.Name
            ' The workbook takes the drawing's path with the extension swapped. Example: floor.dwg
            ' becomes floor.xlsx, in the same folder as the drawing.
            Dim tfil As New FileInfo(nam.Replace(Path.GetExtension(nam), ".xlsx"))

            ' The package is opened with Raumvorlage.xlsx from the program's directory as its
            ' template, so the header row normally comes from that template.
            exFile = New ExcelPackage(tfil, New FileInfo(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Raumvorlage.xlsx")))

            Dim excSheet As ExcelWorksheet = Nothing

            ' find out whether the sheet already exists:
            If exFile.Workbook.Worksheets.Any(Function(Sheet) Sheet.Name = "Raeume") Then
                ' Frage: Besitzt die Arbeitsmappe das gesuchte Arbeitsblatt bereits ab?
                excSheet = exFile.Workbook.Worksheets("Raeume") ' Ja -> Dann wähle es zur Bearbeitung aus
            Else
                excSheet = exFile.Workbook.Worksheets.Add("Raeume") ' ansonsten wird es hinzugefügt.
            End If


            ' Maps each header text to its column letter. StringDictionary stores keys in lower
            ' case and compares them without regard to case. A repeated header, even in other
            ' casing, throws, and the catch then skips saving.
            Dim tempattlist As New StringDictionary
            Dim currowindex As Integer = 2
            ' Scans columns A to CV in row 1 and stops at the first cell whose value is Nothing.
            ' Only headers to the left of the first empty cell are used.
            For i1 = 1 To 100


                ' The cell address is the column letter followed by row 1. Example: i1 = 3 gives
                ' "C1".
                Dim acattname As String = excSheet.Cells(ExcelCnt(i1) & 1).Value

                If acattname Is Nothing Then
                    Exit For
                Else
                    tempattlist.Add(acattname, ExcelCnt(i1))
                End If

            Next

            ' Rows start at 2, right below the headers, with one row per room in the model's room
            ' order.
            For Each troom In tmodel.Rooms
                Dim tblk As BlockReference = troom.blk


                For Each akey In tempattlist.Keys
                    Dim atval As String = TORTERIOAcTools.BlockRefGetAttValue(TrAct, tblk.AttributeCollection, akey)
                    ' Numeric text is stored as a number through Val, which reads a period as the
                    ' decimal point, so "12.5" becomes 12.5. All other text is stored as it is.
                    If IsNumeric(atval) Then
                        excSheet.Cells(tempattlist(akey) & currowindex).Value = Val(atval)
                    Else
                        excSheet.Cells(tempattlist(akey) & currowindex).Value = atval
                    End If
                Next
                currowindex += 1
            Next
            ' The workbook is saved before the transaction commits, so the file is written even if
            ' the commit fails afterwards.
            exFile.Save()

            TrAct.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not exFile Is Nothing Then
                exFile.Dispose()
            End If
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the model, lets FindSafeGate mark the safe gates, and for each safe gate that has a
    ''' block sets its SAFEGATE attribute to "JA" and colors it with index 3. Gates that are not
    ''' safe are not touched, so marks from earlier runs stay.
    ''' </summary>
    <CommandMethod("TORTERIO_CAEM_FindSafegates", CommandFlags.Modal Or CommandFlags.NoPaperSpace)>
    Public Sub TORTERIO_CAEM_FindSafegates()
        Dim TrAct As Transaction = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim tconfig As New cConfig

        Try

            Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
            TrAct = Doc.Database.TransactionManager.StartTransaction
            Dim Ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database, OpenMode.ForWrite)


            tmodel = ModelfromDoc(Doc, TrAct, tconfig)
            tmodel.FindSafeGate(tconfig)
            For Each gat In tmodel.Gates
                ' Virtual gates have no block to mark.
                If gat.isSafeGate AndAlso Not gat.isVirtualGate Then
                    Dim tb = gat.getBlock(TrAct)
                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, tb.AttributeCollection, "SAFEGATE", "JA", False, False)
                    tb.ColorIndex = 3
                End If
            Next
            TrAct.Commit()


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds person counts to the rooms of a model that has already been built. It first sets each
    ''' room's count from its room block's person attribute. It then adds each person block's count
    ''' to the room that contains that block's insertion point.
    ''' </summary>
    Function UpdateModelfromDoc(doc As Document, ta As Transaction, tconfig As cConfig, Curmodel As EPCModel) As EPCModel
        Dim tsel As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, tconfig.PersBlockName, tconfig.PersBlockLayer, True, False, "")
        Dim blkscol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tsel, ta, OpenMode.ForWrite)

        Dim tselrooms As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, "*", tconfig.RoomBlockLayer, True, False, "")
        Dim roomblkscol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tselrooms, ta, OpenMode.ForWrite)

        For Each tblk As BlockReference In roomblkscol

            ' The room is looked up in the tmodel field by the block's room ID attribute, while
            ' person blocks below use Curmodel. The only caller passes the field itself, so both
            ' refer to the same model.
            Dim troom As EPCRoom = tmodel.GetRoomByID(TORTERIOAcTools.BlockRefGetAttValue(ta, tblk.AttributeCollection, tconfig.RoomIDAtt))
            If Not troom Is Nothing Then
                ' Assigning here, rather than adding, resets the count on every run before the
                ' person blocks are added. Val turns text that is not a number into 0.
                troom.PersCount = Val(TORTERIOAcTools.BlockRefGetAttValue(ta, tblk.AttributeCollection, tconfig.RoomPersAnz))
            End If
        Next
        If Not blkscol Is Nothing AndAlso blkscol.Count > 0 Then

            For Each tblk As BlockReference In blkscol
                ' A person block whose insertion point lies in no room is ignored.
                Dim troom As EPCRoom = Curmodel.GetRoom2Point(New TORTERIOPoint(tblk.Position.X, tblk.Position.Y))
                If Not troom Is Nothing Then
                    ' CDbl throws on text that is not a number. The exception reaches the calling
                    ' command, which rolls back its whole transaction.
                    troom.PersCount += CDbl(TORTERIOAcTools.BlockRefGetAttValue(ta, tblk.AttributeCollection, tconfig.PersBlockPersCntAtt))
                End If
            Next
        End If
        Return Curmodel


    End Function

    ''' <summary>
    ''' Builds an EPCModel from the drawing in a fixed order: gates and start gates from blocks,
    ''' rooms from outline curves matched to room blocks, then virtual gates, then furniture
    ''' polygons from hatches inside furniture blocks, then wall polygons from hatches. Each
    ''' furniture and wall polygon is added to Moebel with its room ID.
    ''' </summary>
    Function ModelfromDoc(doc As Document, ta As Transaction, tconfig As cConfig) As EPCModel
        Dim gatelist As New List(Of EPCGate)
        Dim tmodel As New EPCModel
        ' This sets the shared tolerance used by all later TORTERIOMath calls, including those in
        ' other commands.
        TORTERIOMath.Tolerance = tconfig.Tolerance
        Dim tstartgatelist As List(Of EPCStartgate) = New List(Of EPCStartgate)


        Dim tGateSel As SelectionSet
        Dim tselrooms As SelectionSet
        Dim tselpolys As SelectionSet
        tGateSel = TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, tconfig.GateBlockName, tconfig.GateBlockLayer, True, False, "")


        ' Start blocks are only read when at least one gate block exists. Without gates, Gates and
        ' Startgates keep whatever EPCModel starts with.
        If Not tGateSel Is Nothing AndAlso tGateSel.Count > 0 Then
            Dim tGateCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tGateSel, ta, OpenMode.ForRead)

            For Each blk As BlockReference In tGateCol


                Dim tnewgate As EPCGate = EPCGate.GateFromBlk(ta, blk, tconfig)
                gatelist.Add(tnewgate)
            Next

            tmodel.Gates = gatelist


            Dim tselstartblocks As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, tconfig.StartBlockName, tconfig.StartBlockLayer, True, False, "")
            If Not tselstartblocks Is Nothing AndAlso tselstartblocks.Count > 0 Then
                Dim tStartCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tselstartblocks, ta, OpenMode.ForRead)
                For Each blk As BlockReference In tStartCol

                    Dim tnewgate = EPCGate.GateFromBlk(ta, blk, tconfig)
                    tstartgatelist.Add(tnewgate)

                Next
                tmodel.Startgates = tstartgatelist
            End If


        End If

        tselrooms = TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, "*", tconfig.RoomBlockLayer, True, False, "")
        tselpolys = TORTERIOAcTools.getSelectionSet_ByObjectType(doc.Editor, "*", tconfig.RoomPolyLayer, True, False, "")

        ' Rooms are built only when the drawing has both room blocks and room outlines. Otherwise
        ' Rooms keeps whatever EPCModel starts with.
        If Not tselrooms Is Nothing AndAlso tselrooms.Count > 0 AndAlso Not tselpolys Is Nothing AndAlso tselpolys.Count > 0 Then
            Dim tBlckCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tselrooms, ta, OpenMode.ForRead)
            Dim tPolysCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tselpolys, ta, OpenMode.ForRead)
            tmodel.Rooms = New List(Of EPCRoom)

            For Each Ent As Entity In tPolysCol
                If TypeOf Ent Is Curve Then
                    Dim acplcurv As Curve = DirectCast(Ent, Curve)
                    Dim t = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(acplcurv, tconfig.Tolerance, tconfig.Tolerance)
                    Dim RN As New TORTERIOPointList
                    Dim blk As BlockReference = Nothing

                    For Each tval As Point3d In t
                        RN.Add(New TORTERIOPoint(tval.X, tval.Y))
                    Next
                    ' Each outline takes the first room block whose insertion point lies inside
                    ' it. An outline with no such block is dropped. The same block can match more
                    ' than one outline, because each outline searches all blocks again.
                    For Each room As BlockReference In tBlckCol
                        Dim tpos As New TORTERIOPoint(room.Position.X, room.Position.Y)
                        If TORTERIOMath.PointInArea(tpos, RN) Then
                            blk = room

                            Exit For
                        End If

                    Next
                    If Not blk Is Nothing Then
                        Dim newroom As New EPCRoom(blk, RN, ta, tconfig)
                        tmodel.Rooms.Add(newroom)
                    End If
                End If
            Next

        End If
        ' Virtual gates are generated after the rooms exist and before the furniture and walls are
        ' added.
        tmodel.GenerateVirtualGates(tconfig)
        Dim tselMoebel As SelectionSet
        tselMoebel = TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, "*", tconfig.Moebellayer, True, False, "")
        If Not tselMoebel Is Nothing AndAlso tselMoebel.Count > 0 Then
            Dim tmoeb As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tselMoebel, ta, OpenMode.ForRead)
            For Each moeb As BlockReference In tmoeb
                ' Each furniture block is exploded into separate entities. Only hatches among them
                ' contribute polygons. Every exploded entity is erased after it has been
                ' processed.
                Dim dboc As DBObjectCollection = TORTERIOAcTools.BlockRefExplode(ta, doc.Database, moeb)
                Dim hatchlist As New List(Of TORTERIOPolygon)
                For Each blkent As Entity In dboc
                    If TypeOf blkent Is Hatch Then
                        Dim thatch As Hatch = CType(blkent, Hatch)
                        Dim oc = getHatchOutlines(ta, thatch)
                        For Each blkent2 As Entity In oc
                            If TypeOf blkent2 Is Curve Then
                                Dim acplcurv As Curve = DirectCast(blkent2, Curve)
                                ' Furniture outlines are segmented more finely than room outlines,
                                ' with Pot_size / 10 as precision. Example: Pot_size 0.5 gives
                                ' 0.05.
                                Dim t = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(acplcurv, tconfig.Pot_size / 10, tconfig.Pot_size / 10)
                                Dim RN As New TORTERIOPointList
                                For Each tval As Point3d In t
                                    RN.Add(New TORTERIOPoint(tval.X, tval.Y))
                                Next
                                TORTERIOMath.PolygonVertizesCorrection(RN)
                                Dim newpl As New TORTERIOPolygon(RN)
                                ' Polygons whose area is not above tconfig.Tolerance are dropped,
                                ' so degenerate hatch loops add nothing.
                                If newpl.area > tconfig.Tolerance Then hatchlist.Add(newpl)
                            End If
                            ' The loop curves from getHatchOutlines are temporary objects and are
                            ' disposed once their points have been read.
                            blkent2.Dispose()
                        Next

                    End If
                    blkent.Erase()
                Next
                If hatchlist.Count > 0 Then
                    Dim tatc = moeb.AttributeCollection
                    ' The room ID comes from the furniture block's ZU_RAUM_ID attribute, not from
                    ' its position.
                    Dim tempRoomid = TORTERIOAcTools.BlockRefGetAttValue(ta, tatc, "ZU_RAUM_ID")

                    For Each newpl In hatchlist
                        ' A polygon with more than three points whose first and last points differ
                        ' is closed by appending a copy of its first point.
                        If newpl.Points.Count > 3 AndAlso Not TORTERIOMath.CmpPoint(newpl.Points(0), newpl.Points(newpl.Points.Count - 1)) Then 'then close the polygon
                            newpl.Points.Add(New TORTERIOPoint(newpl.Points(0).x, newpl.Points(0).y))
                        End If

                        newpl.Points = TORTERIOMath.KilldoublePoints(newpl.Points, False)

                        ' The polygon is offset by tconfig.Moebeloffset, and the offset replaces
                        ' the points only when it has at least as many points as the cleaned list.
                        Dim newellist = TORTERIOMath.PolyOffset(newpl.Points, tconfig.Moebeloffset, 0.0001)
                        If Not newellist Is Nothing AndAlso newellist.Count >= newpl.Points.Count Then   '' only accept Poly if the original poly is reduced othervise it is an Polygon that goes in front of the offset Polygon
                            newpl.Points = newellist
                        End If

                    Next

                    ' Each furniture block with at least one usable hatch becomes one EPCMoebel
                    ' holding all of its polygons.
                    Dim nmoeb As New EPCMoebel(hatchlist, tempRoomid)
                    tmodel.Moebel.Add(nmoeb)

                End If
            Next
        End If


        Dim tselWalls As SelectionSet
        ' Only hatch entities on the inner wall layer are read, and they are opened for write.
        tselWalls = TORTERIOAcTools.getSelectionSet_ByObjectType(doc.Editor, "Hatch", tconfig.InnenwandLayer, True, False, "")
        If Not tselWalls Is Nothing AndAlso tselWalls.Count > 0 Then
            Dim Hatchlist As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tselWalls, ta, OpenMode.ForWrite)
            For Each Hach As Hatch In Hatchlist
                For Each outline In getHatchOutlines(ta, Hach)
                    Dim RN As New TORTERIOPointList
                    Dim tTP As Point3dCollection = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(outline, tconfig.Tolerance, tconfig.Tolerance)
                    For Each tval As Point3d In tTP
                        RN.Add(New TORTERIOPoint(tval.X, tval.Y, 0))
                    Next
                    ' Duplicate points are removed before the room lookup. The wall is assigned to
                    ' the room that contains its first remaining point. Walls whose first point
                    ' lies in no room are not added.
                    RN = TORTERIOMath.KilldoublePoints(RN, False)
                    Dim troom As EPCRoom = tmodel.GetRoom2Point(RN(0))
                    If Not troom Is Nothing AndAlso Not RN Is Nothing Then
                        Dim wall As New EPCMoebel(RN, troom.ID)
                        tmodel.Moebel.Add(wall)
                    End If
                Next


            Next
        End If

        Return tmodel
    End Function

    ''' <summary>
    ''' Converts each hatch loop into curves that are not added to the database. Any exception
    ''' returns an empty collection instead of a partial one.
    ''' </summary>
    Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch) As DBObjectCollection

        ' Any exception in this method returns an empty collection instead of a partial one.
        Try
            Dim ObjCol As New DBObjectCollection
            If Not TrAct Is Nothing AndAlso Not Hatch Is Nothing Then
                If Hatch.NumberOfLoops > 0 Then

                    For HC = 0 To Hatch.NumberOfLoops - 1
                        Dim HL As HatchLoop = Hatch.GetLoopAt(HC)
                        ' A polyline loop becomes one lightweight polyline that keeps each
                        ' vertex's bulge, so its arc segments stay arcs.
                        If HL.IsPolyline = True Then
                            Dim ACP As New Polyline
                            For Each PL As BulgeVertex In HL.Polyline
                                ACP.AddVertexAt(ACP.NumberOfVertices, New Point2d(PL.Vertex.X, PL.Vertex.Y), PL.Bulge, 0, 0)
                            Next
                            ObjCol.Add(ACP)
                        Else
                            ' When the loop's first curve is closed, each curve of the loop
                            ' becomes its own entity. Otherwise the whole loop is chained into one
                            ' polyline below.
                            If HL.Curves(0).IsClosed = True Then
                                For Each Crv As Curve2d In HL.Curves
                                    ' An exception while converting one curve is swallowed, so
                                    ' that curve simply has no entity in the result.
                                    Try
                                        ' The exact runtime type names are compared, so only these
                                        ' four curve types produce an entity, and derived types
                                        ' match none of them.
                                        Dim CT2 As String = Crv.GetType.ToString
                                        Dim Found As Boolean
                                        Found = CT2 = GetType(LineSegment2d).ToString
                                        If Found = True Then
                                            Dim LN2d As LineSegment2d = CType(Crv, LineSegment2d)
                                            Dim ACP As New Polyline
                                            ACP.AddVertexAt(0, New Point2d(LN2d.StartPoint.X, LN2d.StartPoint.Y), 0, 0, 0)
                                            ACP.AddVertexAt(1, New Point2d(LN2d.EndPoint.X, LN2d.EndPoint.Y), 0, 0, 0)
                                            ObjCol.Add(ACP)
                                        Else
                                            Found = CT2 = GetType(CircularArc2d).ToString
                                            If Found = True Then
                                                Dim CAC2d As CircularArc2d = CType(Crv, CircularArc2d)
                                                ' The arc's sweep is reduced by 2π while it is
                                                ' larger than 2π. A sweep within 1e-6 of zero is
                                                ' skipped, one within 1e-6 of 2π becomes a Circle,
                                                ' and any other becomes an Arc. Example: from 0 to
                                                ' 2π gives a circle, while from 0 to 3π reduces to π
                                                ' and gives an arc.
                                                Dim EndA As Double = CAC2d.EndAngle - CAC2d.StartAngle
                                                Do While EndA > 360.0 * Math.PI / 180
                                                    EndA -= 360.0 * Math.PI / 180
                                                Loop
                                                If Math.Abs(EndA) > 0.000001 Then
                                                    If Math.Abs(EndA - 360.0 * Math.PI / 180) > 0.000001 Then
                                                        Dim CAC As Arc
                                                        Dim EndangleN As Double = CAC2d.EndAngle
                                                        Dim StartAngleN As Double = CAC2d.StartAngle
                                                        Dim tnvector As New Vector3d(0, 0, 1)
                                                        ' For clockwise arcs, both angles are shifted by −π
                                                        ' and the normal is flipped to −Z.
                                                        If CAC2d.IsClockWise Then
                                                            StartAngleN = CAC2d.StartAngle - 180 * (Math.PI / 180)
                                                            EndangleN = CAC2d.EndAngle - 180 * (Math.PI / 180)
                                                            tnvector = New Vector3d(0, 0, -1)
                                                        End If
                                                        CAC = New Arc(New Point3d(CAC2d.Center.X, CAC2d.Center.Y, 0), tnvector, CAC2d.Radius, StartAngleN, EndangleN)
                                                        ObjCol.Add(CAC)
                                                    Else
                                                        Dim CAC As New Circle(New Point3d(CAC2d.Center.X, CAC2d.Center.Y, 0), New Vector3d(0, 0, 1), CAC2d.Radius)
                                                        ObjCol.Add(CAC)
                                                    End If
                                                End If
                                            Else
                                                Found = CT2 = GetType(NurbCurve2d).ToString
                                                If Found = True Then
                                                    Dim NrbC2D As NurbCurve2d = CType(Crv, NurbCurve2d)
                                                    Dim Pts As New Point3dCollection
                                                    ' The Spline is rebuilt from the curve's control
                                                    ' points, knots and weights, with periodic set to
                                                    ' false and fit tolerances of 1e-6.
                                                    For C As Integer = 0 To NrbC2D.NumControlPoints - 1
                                                        Dim PT As Point2d = NrbC2D.GetControlPointAt(C)
                                                        Pts.Add(New Point3d(PT.X, PT.Y, 0))
                                                    Next
                                                    Dim kn As New DoubleCollection
                                                    For C As Integer = 0 To NrbC2D.Knots.Count - 1
                                                        kn.Add(NrbC2D.Knots(C))
                                                    Next
                                                    Dim wl As New DoubleCollection
                                                    For C As Integer = 0 To NrbC2D.NumWeights - 1
                                                        wl.Add(NrbC2D.GetWeightAt(C))
                                                    Next
                                                    Dim ACSp As New Spline(NrbC2D.Degree, NrbC2D.IsRational, NrbC2D.IsClosed, False, Pts, kn, wl, 0.000001, 0.000001)
                                                    ObjCol.Add(ACSp)
                                                Else
                                                    Found = CT2 = GetType(EllipticalArc2d).ToString
                                                    If Found = True Then
                                                        Dim ElA2d As EllipticalArc2d = CType(Crv, EllipticalArc2d)
                                                        ' The major axis vector is the unit MajorAxis scaled
                                                        ' by MajorRadius, and the radius ratio is minor over
                                                        ' major. Example: radii 4 and 2 give a ratio of 0.5.
                                                        ' Start and end angles are set again after
                                                        ' construction.
                                                        Dim EllP As New Ellipse(New Point3d(ElA2d.Center.X, ElA2d.Center.Y, 0), New Vector3d(0, 0, 1), New Vector3d(ElA2d.MajorAxis.X, ElA2d.MajorAxis.Y, 0) * ElA2d.MajorRadius, ElA2d.MinorRadius / ElA2d.MajorRadius, ElA2d.StartAngle, ElA2d.EndAngle)
                                                        EllP.StartAngle = ElA2d.StartAngle
                                                        EllP.EndAngle = ElA2d.EndAngle
                                                        ObjCol.Add(EllP)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try

                                Next
                            Else
                                ' An open loop becomes one polyline. Each curve is segmented with
                                ' precision 0.01, and every point except its last is appended.
                                ' Example: two curves of three points each give four vertices, and
                                ' the end of each curve is not added.
                                Dim tpoly As New Polyline
                                Dim cnt As Integer = 0
                                For Each Crv As Curve2d In HL.Curves
                                    Dim tppnts = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Crv, 0.01, 0.01)
                                    For i2 = 0 To tppnts.Count - 2
                                        tpoly.AddVertexAt(cnt, New Point2d(tppnts(i2).X, tppnts(i2).Y), 0, 0, 0)
                                        cnt += 1
                                    Next
                                Next
                                ObjCol.Add(tpoly)
                            End If
                        End If
                    Next


                End If
            End If
            ' Curves in the returned collection are not added to any database, so the caller must
            ' dispose them, as the furniture loop in ModelfromDoc does.
            Return ObjCol
        Catch ex As Exception
            Return New DBObjectCollection
        End Try

    End Function


End Class
