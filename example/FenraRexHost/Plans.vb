Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports FenraRex
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>
''' The floor plans the example host draws into a new drawing: what a user would have drawn in
''' AutoCAD before running the commands. Names of layers, blocks and attributes come from cConfig.
''' Room IDs are lower case, as EPCModel.GetRoomByID needs.
''' </summary>
Public Module Plans
    ''' <summary>
    ''' The plan takes every layer, block and attribute name from this default cConfig, so a command
    ''' using default settings finds exactly what the plan drew.
    ''' </summary>
    Private ReadOnly tconfig As New cConfig
    Public ReadOnly RoomBlockName As String = "BS_RAUM"
    Public ReadOnly DestBlockName As String = "BS_FW_ZIEL"
    Public ReadOnly MoebelBlockName As String = "BS_TISCH"

    ''' <summary>
    ''' Plan 1: three offices in a row above a corridor, the staircase at the corridor's end.
    ''' Plan 2: a corridor between two offices on either side, the staircase across its end.
    ''' </summary>
    Public Sub DrawPlan(doc As Document, plan As Integer)
        ' One transaction for the whole plan: the drawing gets nothing unless every step reaches
        ' tr.Commit, and an exception leaves the Using block with the transaction uncommitted.
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            Dim db As Database = doc.Database
            Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
            ' Must run before any Insert: BlockRefInsert returns ObjectId.Null for a block the
            ' drawing lacks, and Insert would then have no reference to open.
            DefineBlocks(tr, db)
            If plan = 1 Then
                ' Arguments are room ID, name, persons, then the lower left and upper right
                ' corners; the corridor runs 20 by 2 from the origin and the offices sit above it
                ' from y 2 to 7.
                Room(tr, db, ms, "gang", "Gang", 1, 0, 0, 20, 2)
                Room(tr, db, ms, "b1", "Buero 1", 4, 0, 2, 5, 7)
                Room(tr, db, ms, "b2", "Buero 2", 3, 5, 2, 10, 7)
                Room(tr, db, ms, "b3", "Buero 3", 2, 10, 2, 15, 7)
                Room(tr, db, ms, "st", "Stiegenhaus", 0, 15, 2, 20, 7)
                ' Each office door sits on the shared wall y = 2 at the office's middle, e.g. 2.5
                ' between x 0 and 5, leading from the office (inner) out to the corridor (outer).
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 2.5, 2, "b1", "gang")
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 7.5, 2, "b2", "gang")
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 12.5, 2, "b3", "gang")
                ' A door on the wall x = 5 between b1 and b2 gives b1 a second way out.
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 5, 4.5, "b1", "b2")
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 17.5, 2, "gang", "st")
                ' The destination block shares the staircase door's point and room pair.
                Door(tr, db, ms, DestBlockName, tconfig.DestBlockLayer, 17.5, 2, "gang", "st")
                ' Each array mixes numbers and a room ID; start blocks get an empty outer room
                ' because a start gate stands in a single room.
                For Each s In {({1.0, 6.0, "b1"}), ({8.5, 5.5, "b2"}), ({13.5, 6.0, "b3"}), ({1.0, 1.0, "gang"})}
                    Door(tr, db, ms, tconfig.StartBlockName, tconfig.StartBlockLayer, s(0), s(1), s(2), "")
                Next
                ' The point (3.5, 5) lies inside b1, which spans x 0 to 5 and y 2 to 7.
                Insert(tr, db, ms, tconfig.PersBlockName, tconfig.PersBlockLayer, 3.5, 5, tconfig.PersBlockPersCntAtt, 2)
                Insert(tr, db, ms, MoebelBlockName, tconfig.Moebellayer, 7, 4.5, "ZU_RAUM_ID", "b2")
                ' A wall 0.2 wide from y 3.5 up to 7, inside b3 (x 10 to 15).
                WallHatch(tr, db, ms, 12, 3.5, 12.2, 7)
            Else
                ' Plan 2: corridor x 4 to 6 and y 0 to 10, west offices split at y = 5, the east
                ' office from x 6 to 10, the staircase y 10 to 13 across the full width.
                Room(tr, db, ms, "g", "Gang", 0, 4, 0, 6, 10)
                Room(tr, db, ms, "w1", "Buero West 1", 2, 0, 0, 4, 5)
                Room(tr, db, ms, "w2", "Buero West 2", 5, 0, 5, 4, 10)
                Room(tr, db, ms, "o1", "Buero Ost", 6, 6, 0, 10, 10)
                Room(tr, db, ms, "s", "Stiege Nord", 0, 0, 10, 10, 13)
                ' West doors on x = 4 at the mid heights 2.5 and 7.5; the east door on x = 6 at 5.
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 4, 2.5, "w1", "g")
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 4, 7.5, "w2", "g")
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 6, 5, "o1", "g")
                ' (5, 10) is the middle of the corridor's top edge, shared with the staircase.
                Door(tr, db, ms, tconfig.GateBlockName, tconfig.GateBlockLayer, 5, 10, "g", "s")
                Door(tr, db, ms, DestBlockName, tconfig.DestBlockLayer, 5, 10, "g", "s")
                For Each s In {({1.0, 1.0, "w1"}), ({1.0, 9.0, "w2"}), ({9.0, 1.0, "o1"})}
                    Door(tr, db, ms, tconfig.StartBlockName, tconfig.StartBlockLayer, s(0), s(1), s(2), "")
                Next
            End If
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' New layers get colour index 7; a layer the drawing already has is returned as it is.
    ''' </summary>
    Private Function Layer(tr As Transaction, db As Database, name As String) As ObjectId
        Return TORTERIOAcTools.createLayer(tr, db, name, 7, -1, 0, "", True, True, 0)
    End Function

    ''' <summary>
    ''' For x1 &lt; x2 and y1 &lt; y2 the corners run anticlockwise; Closed supplies the fourth
    ''' edge, so four vertices suffice.
    ''' </summary>
    Private Function Rectangle(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Polyline
        Dim pl As New Polyline
        For Each p In {New Point2d(x1, y1), New Point2d(x2, y1), New Point2d(x2, y2), New Point2d(x1, y2)}
            pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
        Next
        pl.Closed = True
        Return pl
    End Function

    ''' <summary>
    ''' A null layer ID leaves the entity's layer untouched, as used for block definition contents.
    ''' </summary>
    Private Sub Add(tr As Transaction, owner As BlockTableRecord, ent As Entity, layerId As ObjectId)
        If Not layerId.IsNull Then ent.LayerId = layerId
        ' The entity is appended to its owner before the transaction takes it on as newly created.
        owner.AppendEntity(ent)
        tr.AddNewlyCreatedDBObject(ent, True)
    End Sub

    ''' <summary>
    ''' A block reference with its attributes set from tag/value pairs.
    ''' </summary>
    Private Function Insert(tr As Transaction, db As Database, ms As BlockTableRecord, blockName As String, layerName As String, x As Double, y As Double, ParamArray tagsAndValues() As Object) As BlockReference
        Dim id As ObjectId = TORTERIOAcTools.BlockRefInsert(tr, ms, blockName, New Point3d(x, y, 0), Layer(tr, db, layerName), New Scale3d(1, 1, 1), 0, True, MsgTypes.All)
        Dim blk As BlockReference = tr.GetObject(id, OpenMode.ForWrite)
        ' Pairs are read as tag, value: with six items i takes 0, 2 and 4; a trailing odd item is
        ' ignored, and a tag missing from the block is skipped without a message.
        For i = 0 To tagsAndValues.Length - 2 Step 2
            TORTERIOAcTools.BlockRefSetAttValue(tr, blk.AttributeCollection, tagsAndValues(i), tagsAndValues(i + 1), False, False)
        Next
        Return blk
    End Function

    Private Sub Room(tr As Transaction, db As Database, ms As BlockTableRecord, id As String, name As String, persons As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        Add(tr, ms, Rectangle(x1, y1, x2, y2), Layer(tr, db, tconfig.RoomPolyLayer))
        ' The room block sits at the rectangle's centre, e.g. b1 from (0,2) to (5,7) gives (2.5,
        ' 4.5).
        Insert(tr, db, ms, RoomBlockName, tconfig.RoomBlockLayer, (x1 + x2) / 2, (y1 + y2) / 2, tconfig.RoomIDAtt, id, tconfig.RoomNameAtt, name, tconfig.RoomPersAnz, persons)
    End Sub

    Private Sub Door(tr As Transaction, db As Database, ms As BlockTableRecord, blockName As String, layerName As String, x As Double, y As Double, inner As String, outer As String)
        Insert(tr, db, ms, blockName, layerName, x, y, "ZU_RAUM_ID_INNEN", inner, "ZU_RAUM_ID_AUSSEN", outer)
    End Sub

    Private Function HatchOf(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Hatch
        Dim h As New Hatch
        Dim hl As New HatchLoop(HatchLoopTypes.Polyline)
        ' The first point is repeated to close the loop.
        For Each p In {New Point2d(x1, y1), New Point2d(x2, y1), New Point2d(x2, y2), New Point2d(x1, y2), New Point2d(x1, y1)}
            hl.Polyline.Add(New BulgeVertex(p, 0))
        Next
        h.AppendLoop(hl)
        Return h
    End Function

    Private Sub WallHatch(tr As Transaction, db As Database, ms As BlockTableRecord, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        Add(tr, ms, HatchOf(x1, y1, x2, y2), Layer(tr, db, tconfig.InnenwandLayer))
    End Sub

    ''' <summary>
    ''' The block definitions the plans insert and the commands insert and fill: each a small
    ''' square with its attribute definitions; the furniture block holds a 1.2 by 0.8 hatch.
    ''' </summary>
    Private Sub DefineBlocks(tr As Transaction, db As Database)
        ' Opened for write because every definition below is added to it.
        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
        ' Dictionary initialisation throws on a repeated key, so all these block names must
        ' differ.
        Dim defs As New Dictionary(Of String, String()) From {
            {RoomBlockName, {tconfig.RoomIDAtt, tconfig.RoomNameAtt, tconfig.RoomPersAnz, "FW_ANZAHL", "FW_LAENGE_1", "FW_BREITE_1", "FW_LAENGE_2", "FW_BREITE_2", tconfig.StiegenhausPersAttName}},
            {tconfig.GateBlockName, {"ZU_RAUM_ID_INNEN", "ZU_RAUM_ID_AUSSEN", tconfig.GateBlockPersAttName, "SAFEGATE"}},
            {DestBlockName, {"ZU_RAUM_ID_INNEN", "ZU_RAUM_ID_AUSSEN"}},
            {tconfig.StartBlockName, {"ZU_RAUM_ID_INNEN", "ZU_RAUM_ID_AUSSEN"}},
            {tconfig.PersBlockName, {tconfig.PersBlockPersCntAtt}},
            {tconfig.Pot_Markblock, {"POTVAL"}},
            {"POTSegment", {"PERSONEN", "BREITE"}},
            {MoebelBlockName, {"ZU_RAUM_ID"}}}
        For Each def In defs
            Dim btr As New BlockTableRecord
            btr.Name = def.Key
            bt.Add(btr)
            tr.AddNewlyCreatedDBObject(btr, True)
            ' The furniture block draws a 1.2 by 0.8 hatch centred on its insertion point; every
            ' other block draws a 0.2 square.
            Add(tr, btr, If(def.Key = MoebelBlockName, HatchOf(-0.6, -0.4, 0.6, 0.4), Rectangle(-0.1, -0.1, 0.1, 0.1)), ObjectId.Null)
            For i = 0 To def.Value.Length - 1
                Dim ad As New AttributeDefinition
                ad.Tag = def.Value(i)
                ad.TextString = ""
                ad.Height = 0.1
                ' Tags are stacked downward 0.15 apart to the right of the square, e.g. the third
                ' at y = -0.3.
                ad.Position = New Point3d(0.15, -0.15 * i, 0)
                Add(tr, btr, ad, ObjectId.Null)
            Next
        Next
    End Sub
End Module
