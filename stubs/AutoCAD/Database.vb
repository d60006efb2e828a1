' A stand-in for AutoCAD's .NET API (not AutoCAD): the drawing database, its objects and transactions.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Autodesk.AutoCAD.Colors

Namespace DatabaseServices

    ''' <summary>
    ''' AutoCAD's OpenMode also has ForNotify, which this stub leaves out.
    ''' </summary>
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    ''' <summary>
    ''' Holds every object of one drawing by handle. A new database has a block table with model
    ''' space and a layer table with layer "0".
    ''' </summary>
    Public NotInheritable Class Database
        Private ReadOnly objects As New Dictionary(Of Long, DBObject)
        Private nextHandle As Long = 1

        ''' <summary>
        ''' This constructor is Friend, unlike AutoCAD's public Database constructors, so code
        ''' outside the stub cannot build a drawing of its own.
        ''' </summary>
        Friend Sub New()
            TransactionManager = New TransactionManager(Me)
            BlockTableId = AddObject(New BlockTable)
            LayerTableId = AddObject(New LayerTable)
            BlockTable.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            LayerTable.Add(New LayerTableRecord With {.Name = "0"})
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId

        Friend ReadOnly Property BlockTable As BlockTable
            Get
                Return BlockTableId.GetObjectInternal()
            End Get
        End Property

        Friend ReadOnly Property LayerTable As LayerTable
            Get
                Return LayerTableId.GetObjectInternal()
            End Get
        End Property

        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return BlockTable(BlockTableRecord.ModelSpace).GetObjectInternal()
            End Get
        End Property

        ''' <summary>Gives obj the next handle and makes it resolvable through its ObjectId.</summary>
        Friend Function AddObject(obj As DBObject) As ObjectId
            If obj.Database IsNot Nothing Then Throw New InvalidOperationException("The object is already in a database.")
            obj.SetIdentity(Me, nextHandle)
            objects.Add(nextHandle, obj)
            nextHandle += 1
            Return obj.ObjectId
        End Function

        Friend Function GetObjectAt(handle As Long) As DBObject
            Dim obj As DBObject = Nothing
            objects.TryGetValue(handle, obj)
            Return obj
        End Function

        Friend Function TakeSnapshot() As Dictionary(Of Long, DBObject)
            Return objects.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.Snapshot())
        End Function

        ''' <summary>Puts every object back as the snapshot holds it and drops objects added since.</summary>
        Friend Sub Restore(snapshot As Dictionary(Of Long, DBObject))
            For Each handle In objects.Keys.ToList()
                Dim saved As DBObject = Nothing
                If snapshot.TryGetValue(handle, saved) Then
                    objects(handle).CopyFieldsFrom(saved)
                Else
                    objects.Remove(handle)
                End If
            Next
        End Sub
    End Class

    Public NotInheritable Class TransactionManager
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Return New Transaction(db)
        End Function
    End Class

    ''' <summary>
    ''' Remembers the whole database when it starts; disposing it without Commit restores that
    ''' state, whatever was added, erased or changed meanwhile.
    ''' </summary>
    Public NotInheritable Class Transaction
        Implements IDisposable
        Private ReadOnly db As Database
        Private snapshot As Dictionary(Of Long, DBObject)
        Private ended As Boolean

        Friend Sub New(db As Database)
            Me.db = db
            snapshot = db.TakeSnapshot()
        End Sub

        ''' <summary>
        ''' The mode argument is ignored. An object opened ForRead can still be changed or erased
        ''' here, where AutoCAD would throw. Failures here are .NET exceptions, not AutoCAD's
        ''' Runtime.Exception with an error status.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If ended Then Throw New InvalidOperationException("The transaction has ended.")
            Dim obj = id.GetObjectInternal()
            If obj Is Nothing Then Throw New ArgumentException("Null or unknown object id.", NameOf(id))
            If obj.IsErased Then Throw New InvalidOperationException("The object was erased.")
            Return obj
        End Function

        ''' <summary>
        ''' The add argument is ignored and the transaction does not track the object. Rolling back
        ''' still removes it, because Dispose restores the snapshot taken at the start, and that
        ''' snapshot never held the new handle.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If obj.Database IsNot db Then Throw New InvalidOperationException("The object is not in this transaction's database.")
        End Sub

        Public Sub Commit()
            snapshot = Nothing
            ended = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If snapshot IsNot Nothing Then db.Restore(snapshot)
            snapshot = Nothing
            ended = True
        End Sub
    End Class

    Public Structure Handle
        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Long

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Private ReadOnly db As Database
        Private ReadOnly handleValue As Long

        Friend Sub New(db As Database, handle As Long)
            Me.db = db
            handleValue = handle
        End Sub

        Public Shared ReadOnly Property Null As ObjectId

        Public ReadOnly Property IsNull As Boolean
            Get
                Return db Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Dim obj = GetObjectInternal()
                Return obj IsNot Nothing AndAlso obj.IsErased
            End Get
        End Property

        ''' <summary>The object, or Nothing for a null id or one its database no longer holds.</summary>
        Friend Function GetObjectInternal() As DBObject
            Return If(db Is Nothing, Nothing, db.GetObjectAt(handleValue))
        End Function
    End Structure

    Public MustInherit Class DBObject
        Implements IDisposable
        Private db As Database
        Private handleValue As Long
        Private erased As Boolean

        Public ReadOnly Property Database As Database
            Get
                Return db
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(db Is Nothing, ObjectId.Null, New ObjectId(db, handleValue))
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(handleValue)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return erased
            End Get
        End Property

        ''' <summary>
        ''' There is no check that the object was opened for write, which AutoCAD requires before
        ''' Erase.
        ''' </summary>
        Public Sub [Erase]()
            If db Is Nothing Then Throw New InvalidOperationException("The object is not in a database.")
            erased = True
        End Sub

        ''' <summary>The stand-in holds no unmanaged memory, so there is nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Sub SetIdentity(database As Database, handle As Long)
            db = database
            handleValue = handle
        End Sub

        ''' <summary>A copy holding its own lists, so later changes to this object leave it alone.</summary>
        Friend Function Snapshot() As DBObject
            Dim copy = DirectCast(MemberwiseClone(), DBObject)
            copy.CopyFieldsFrom(Me)
            Return copy
        End Function

        ''' <summary>A copy in no database, as Explode hands out.</summary>
        Friend Function CloneDetached() As DBObject
            Dim copy = Snapshot()
            copy.SetIdentity(Nothing, 0)
            copy.erased = False
            Return copy
        End Function

        ''' <summary>Sets every field to source's value (source is of the same type); lists are
        ''' copied, never shared.</summary>
        Friend Sub CopyFieldsFrom(source As DBObject)
            Dim t = source.GetType()
            Do While t IsNot GetType(Object)
                For Each f In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    Dim value = f.GetValue(source)
                    If TypeOf value Is IList AndAlso value.GetType().IsGenericType Then value = Activator.CreateInstance(value.GetType(), value)
                    f.SetValue(Me, value)
                Next
                t = t.BaseType
            Loop
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    ''' <summary>Records by name, without regard to case.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Private recordIds As New List(Of ObjectId)

        Public Function Has(key As String) As Boolean
            Return Not Find(key).IsNull
        End Function

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim id = Find(key)
                If id.IsNull Then Throw New ArgumentException("No record named " & key & ".", NameOf(key))
                Return id
            End Get
        End Property

        Public Function Add(value As SymbolTableRecord) As ObjectId
            If Database Is Nothing Then Throw New InvalidOperationException("The table is not in a database.")
            If Has(value.Name) Then Throw New ArgumentException("Duplicate record name " & value.Name & ".", NameOf(value))
            Dim id = Database.AddObject(value)
            recordIds.Add(id)
            Return id
        End Function

        Private Function Find(key As String) As ObjectId
            For Each id In recordIds
                Dim record As SymbolTableRecord = id.GetObjectInternal()
                If Not record.IsErased AndAlso String.Equals(record.Name, key, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function
    End Class

    Public NotInheritable Class BlockTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public NotInheritable Class LayerTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public NotInheritable Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
    End Class

    ''' <summary>A block definition, or model space; enumerates the ids of its entities not erased.</summary>
    Public NotInheritable Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Private entityIds As New List(Of ObjectId)

        Public Shared ReadOnly Property ModelSpace As String = "*Model_Space"

        Public Function AppendEntity(entity As Entity) As ObjectId
            If Database Is Nothing Then Throw New InvalidOperationException("The block table record is not in a database.")
            If Not Database.LayerTable.Has(entity.Layer) Then Throw New ArgumentException("No layer named " & entity.Layer & ".", NameOf(entity))
            Dim id = Database.AddObject(entity)
            entityIds.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return entityIds.Where(Function(id) Not id.IsErased).GetEnumerator()
        End Function
    End Class

    Public Class DBObjectCollection
        Inherits Collection(Of DBObject)
    End Class

    Public Class ObjectIdCollection
        Inherits Collection(Of ObjectId)
    End Class

End Namespace
