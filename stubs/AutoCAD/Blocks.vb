' A stand-in for AutoCAD's .NET API (not AutoCAD): text, attributes, block references and hatches.
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.Geometry

Namespace DatabaseServices

    Public Class DBText
        Inherits Entity

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property

        Public Property Position As Point3d
        Public Property Height As Double
        Public Property TextString As String = ""
        Public Property WidthFactor As Double = 1
        Public Property Rotation As Double

        ''' <summary>
        ''' TransformBy is Friend in this stub, so code outside the stub assembly cannot call it,
        ''' whereas AutoCAD's Entity.TransformBy is public.
        ''' </summary>
        Friend Overrides Sub TransformBy(m As Matrix3d)
            Dim along = m.OfVector(New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0))
            Dim up = m.OfVector(New Vector3d(-Math.Sin(Rotation), Math.Cos(Rotation), 0))
            Position = m.OfPoint(Position)
            Rotation = Math.Atan2(along.Y, along.X)
            Height *= up.Length
            If up.Length > 0 Then WidthFactor *= along.Length / up.Length
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property

        Public Property Tag As String = ""
    End Class

    Public Class AttributeReference
        Inherits DBText

        Public Property Tag As String = ""

        ''' <summary>Takes tag, text and look from the definition, placed as the block transform places it.</summary>
        Public Sub SetAttributeFromBlock(attributeDefinition As AttributeDefinition, transform As Matrix3d)
            Tag = attributeDefinition.Tag
            TextString = attributeDefinition.TextString
            Position = attributeDefinition.Position
            Height = attributeDefinition.Height
            WidthFactor = attributeDefinition.WidthFactor
            Rotation = attributeDefinition.Rotation
            TransformBy(transform)
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend attributeIds As New List(Of ObjectId)

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property

        Public Property Position As Point3d
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property Rotation As Double
        Public ReadOnly Property BlockTableRecord As ObjectId

        Public ReadOnly Property Name As String
            Get
                Return DirectCast(BlockTableRecord.GetObjectInternal(), BlockTableRecord).Name
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Maps the definition's coordinates to the drawing's: scale, turn, move.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.Placement(Position, ScaleFactors, Rotation)
            End Get
        End Property

        ''' <summary>Adds copies (in no database) of the definition's entities, placed as this reference places them.</summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            Dim definition As BlockTableRecord = BlockTableRecord.GetObjectInternal()
            For Each id As ObjectId In definition
                Dim part = DirectCast(id.GetObjectInternal().CloneDetached(), Entity)
                If TypeOf part Is BlockReference Then DirectCast(part, BlockReference).attributeIds.Clear()
                part.TransformBy(BlockTransform)
                entitySet.Add(part)
            Next
        End Sub

        ''' <summary>Only maps that keep the XY plane's shapes (uniform scale, mirrors included) keep a nested reference exact.</summary>
        Friend Overrides Sub TransformBy(m As Matrix3d)
            Dim s = m.PlaneScale(New Vector3d(0, 0, 1)), mirror = m.Mirrors
            Dim xAxis = m.OfVector(New Vector3d(1, 0, 0))
            Position = m.OfPoint(Position)
            Rotation = Math.Atan2(xAxis.Y, xAxis.X) - If(mirror, Math.PI, 0) + If(mirror, -Rotation, Rotation)
            ScaleFactors = New Scale3d(If(mirror, -s, s) * ScaleFactors.XFactor, s * ScaleFactors.YFactor, m.OfVector(New Vector3d(0, 0, 1)).Length * ScaleFactors.ZFactor)
        End Sub
    End Class

    ''' <summary>The attribute references of one block reference; enumerates the ids of those not erased.</summary>
    Public NotInheritable Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly owner As BlockReference

        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub

        Public Function AppendAttribute(attributeReference As AttributeReference) As ObjectId
            If owner.Database Is Nothing Then Throw New InvalidOperationException("The block reference is not in a database.")
            Dim id = owner.Database.AddObject(attributeReference)
            owner.attributeIds.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return owner.attributeIds.Where(Function(id) Not id.IsErased).GetEnumerator()
        End Function
    End Class

    <Flags>
    Public Enum HatchLoopTypes
        Polyline = 2
    End Enum

    Public Class BulgeVertex
        Public Sub New(vertex As Point2d, bulge As Double)
            Me.Vertex = vertex
            Me.Bulge = bulge
        End Sub
        Public ReadOnly Property Vertex As Point2d
        Public ReadOnly Property Bulge As Double
    End Class

    Public Class BulgeVertexCollection
        Inherits Collection(Of BulgeVertex)
    End Class

    ''' <summary>One boundary of a hatch: bulge vertices when IsPolyline, else 2D curves.</summary>
    Public Class HatchLoop
        Public Sub New(loopType As HatchLoopTypes)
            Me.LoopType = loopType
        End Sub

        Public ReadOnly Property LoopType As HatchLoopTypes
        Public ReadOnly Property Polyline As New BulgeVertexCollection
        Public ReadOnly Property Curves As New Curve2dCollection

        Public ReadOnly Property IsPolyline As Boolean
            Get
                Return (LoopType And HatchLoopTypes.Polyline) <> 0
            End Get
        End Property

        Friend Function TransformedBy(m As Matrix3d) As HatchLoop
            Dim result As New HatchLoop(LoopType)
            For Each v In Polyline
                result.Polyline.Add(New BulgeVertex(m.Of2d(v.Vertex), m.OfBulge(v.Bulge)))
            Next
            For Each c In Curves
                result.Curves.Add(c.TransformedBy(m))
            Next
            Return result
        End Function
    End Class

    Public Class Hatch
        Inherits Entity
        Private loops As New List(Of HatchLoop)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "HATCH"
            End Get
        End Property

        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return loops.Count
            End Get
        End Property

        Public Sub AppendLoop(hatchLoop As HatchLoop)
            loops.Add(hatchLoop)
        End Sub

        Public Function GetLoopAt(loopIndex As Integer) As HatchLoop
            Return loops(loopIndex)
        End Function

        Friend Overrides Sub TransformBy(m As Matrix3d)
            loops = loops.Select(Function(l) l.TransformedBy(m)).ToList()
        End Sub
    End Class

End Namespace
