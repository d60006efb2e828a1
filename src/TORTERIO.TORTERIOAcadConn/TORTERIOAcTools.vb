Imports System.Globalization
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>
''' Drawing helpers: model space, layers, selections, block references and their attributes.
''' </summary>
Public Module TORTERIOAcTools

    Public Function getModelSpace(tr As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        Return tr.GetObject(bt(BlockTableRecord.ModelSpace), mode)
    End Function

    ''' <summary>
    ''' Id of the layer, created with colorIndex when the drawing lacks it; an existing layer is
    ''' left as it is. Line weight, transparency, line type, plot and on/off settings and the plot
    ''' style are accepted for the callers' sake and not applied.
    ''' </summary>
    Public Function createLayer(tr As Transaction, db As Database, layerName As String, colorIndex As Short, lineWeight As Integer, transparency As Integer, linetypeName As String, isPlottable As Boolean, isOn As Boolean, plotStyle As Integer) As ObjectId
        Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForWrite)
        If lt.Has(layerName) Then Return lt(layerName)
        Dim layer As New LayerTableRecord With {.Name = layerName, .Color = Color.FromColorIndex(ColorMethod.ByAci, colorIndex)}
        Dim id = lt.Add(layer)
        tr.AddNewlyCreatedDBObject(layer, True)
        Return id
    End Function

    ''' <summary>Entities of any type on the layer (wildcards allowed); Nothing when none.</summary>
    Public Function getSelectionSet(ed As Editor, layerName As String, inModelSpace As Boolean, inPaperSpace As Boolean, layoutName As String) As SelectionSet
        Return SelectByFilter(ed, "*", Nothing, layerName, inModelSpace, inPaperSpace, layoutName)
    End Function

    ''' <summary>Entities of the type (DXF name such as "Hatch" or "LWPOLYLINE", wildcards allowed) on the layer; Nothing when none.</summary>
    Public Function getSelectionSet_ByObjectType(ed As Editor, objectType As String, layerName As String, inModelSpace As Boolean, inPaperSpace As Boolean, layoutName As String) As SelectionSet
        Return SelectByFilter(ed, objectType, Nothing, layerName, inModelSpace, inPaperSpace, layoutName)
    End Function

    ''' <summary>Block references of the named blocks (wildcards allowed) on the layer; Nothing when none.</summary>
    Public Function getSelectionSet_ByBlockNames(ed As Editor, blockNames As String, layerName As String, inModelSpace As Boolean, inPaperSpace As Boolean, layoutName As String) As SelectionSet
        Return SelectByFilter(ed, "INSERT", blockNames, layerName, inModelSpace, inPaperSpace, layoutName)
    End Function

    ''' <summary>
    ''' Model space alone unless paper space is asked for too; a layout name narrows the
    ''' selection to that layout.
    ''' </summary>
    Private Function SelectByFilter(ed As Editor, objectType As String, blockNames As String, layerName As String, inModelSpace As Boolean, inPaperSpace As Boolean, layoutName As String) As SelectionSet
        Dim values As New List(Of TypedValue) From {New TypedValue(DxfCode.Start, objectType), New TypedValue(DxfCode.LayerName, layerName)}
        If blockNames IsNot Nothing Then values.Add(New TypedValue(DxfCode.BlockName, blockNames))
        If inModelSpace AndAlso Not inPaperSpace Then
            values.Add(New TypedValue(DxfCode.LayoutName, "Model"))
        ElseIf layoutName <> "" Then
            values.Add(New TypedValue(DxfCode.LayoutName, layoutName))
        End If
        Dim result = ed.SelectAll(New SelectionFilter(values.ToArray()))
        Return If(result.Status = PromptStatus.OK, result.Value, Nothing)
    End Function

    ''' <summary>The selected objects opened in mode; empty for Nothing.</summary>
    Public Function SelectionSet_to_DBObjectCollection(ss As SelectionSet, tr As Transaction, mode As OpenMode) As DBObjectCollection
        Dim objects As New DBObjectCollection
        If ss IsNot Nothing Then
            For Each id In ss.GetObjectIds()
                objects.Add(tr.GetObject(id, mode))
            Next
        End If
        Return objects
    End Function

    ''' <summary>
    ''' Appends a reference to the drawing's block definition blockName to space and returns its
    ''' id. With withAttributes it gets one attribute reference per attribute definition, placed as
    ''' the reference places the block. A missing definition is reported as msgType asks and gives
    ''' ObjectId.Null.
    ''' </summary>
    Public Function BlockRefInsert(tr As Transaction, space As BlockTableRecord, blockName As String, position As Point3d, layerId As ObjectId, scale As Scale3d, rotation As Double, withAttributes As Boolean, msgType As MsgTypes) As ObjectId
        Dim bt As BlockTable = tr.GetObject(space.Database.BlockTableId, OpenMode.ForRead)
        If Not bt.Has(blockName) Then
            ReportMessage("Block definition """ & blockName & """ not found.", msgType)
            Return ObjectId.Null
        End If
        Dim definition As BlockTableRecord = tr.GetObject(bt(blockName), OpenMode.ForRead)
        Dim br As New BlockReference(position, definition.ObjectId) With {.ScaleFactors = scale, .Rotation = rotation, .LayerId = layerId}
        Dim id = space.AppendEntity(br)
        tr.AddNewlyCreatedDBObject(br, True)
        If withAttributes Then
            For Each entId As ObjectId In definition
                Dim ad = TryCast(tr.GetObject(entId, OpenMode.ForRead), AttributeDefinition)
                If ad IsNot Nothing Then
                    Dim ar As New AttributeReference
                    ar.SetAttributeFromBlock(ad, br.BlockTransform)
                    br.AttributeCollection.AppendAttribute(ar)
                    tr.AddNewlyCreatedDBObject(ar, True)
                End If
            Next
        End If
        Return id
    End Function

    ''' <summary>
    ''' Writes value (text or number, numbers with a decimal point) into the attribute with the tag,
    ''' any case. onlyIfEmpty keeps text already there; reportMissing writes a console line when no
    ''' attribute has the tag. True when written.
    ''' </summary>
    Public Function BlockRefSetAttValue(tr As Transaction, attributes As AttributeCollection, tag As String, value As Object, onlyIfEmpty As Boolean, reportMissing As Boolean) As Boolean
        Dim ar = BlockRefGetAttRef(tr, attributes, tag, OpenMode.ForWrite)
        If ar Is Nothing Then
            If reportMissing Then ReportMessage("Attribute """ & tag & """ not found.", MsgTypes.Console)
            Return False
        End If
        If onlyIfEmpty AndAlso ar.TextString <> "" Then Return False
        ar.TextString = Convert.ToString(value, CultureInfo.InvariantCulture)
        Return True
    End Function

    ''' <summary>Text of the attribute with the tag (any case); "" when there is none.</summary>
    Public Function BlockRefGetAttValue(tr As Transaction, attributes As AttributeCollection, tag As String) As String
        Dim ar = BlockRefGetAttRef(tr, attributes, tag, OpenMode.ForRead)
        Return If(ar Is Nothing, "", ar.TextString)
    End Function

    ''' <summary>The attribute reference with the tag (any case), opened in mode; Nothing when there is none.</summary>
    Public Function BlockRefGetAttRef(tr As Transaction, attributes As AttributeCollection, tag As String, mode As OpenMode) As AttributeReference
        For Each id As ObjectId In attributes
            Dim ar As AttributeReference = tr.GetObject(id, mode)
            If String.Equals(ar.Tag, tag, StringComparison.OrdinalIgnoreCase) Then Return ar
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Explodes the reference into model space: the parts are appended and added to the
    ''' transaction, so the caller erases them when done.
    ''' </summary>
    Public Function BlockRefExplode(tr As Transaction, db As Database, br As BlockReference) As DBObjectCollection
        Dim parts As New DBObjectCollection
        br.Explode(parts)
        Dim ms = getModelSpace(tr, db, OpenMode.ForWrite)
        For Each part As Entity In parts
            ms.AppendEntity(part)
            tr.AddNewlyCreatedDBObject(part, True)
        Next
        Return parts
    End Function

End Module
