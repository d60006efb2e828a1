' A stand-in for AutoCAD's .NET API (not AutoCAD): selecting entities and talking to the user on the console.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices

Namespace EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        OK = 5100
    End Enum

    Public Enum DxfCode
        Start = 0
        BlockName = 2
        LayerName = 8
        LayoutName = 410
    End Enum

    Public Structure TypedValue
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
    End Structure

    ''' <summary>
    ''' Entities pass when they match every value: entity type (DXF name), block name, layer or
    ''' layout, each an AutoCAD wildcard pattern.
    ''' </summary>
    Public NotInheritable Class SelectionFilter
        Private ReadOnly values As TypedValue()

        Public Sub New(value As TypedValue())
            values = value
        End Sub

        Friend Function Matches(entity As Entity) As Boolean
            Return values.All(Function(v) WildcardMatch(FieldOf(entity, v.TypeCode), CStr(v.Value)))
        End Function

        Private Shared Function FieldOf(entity As Entity, code As DxfCode) As String
            Select Case code
                Case DxfCode.Start : Return entity.DxfName
                Case DxfCode.BlockName : Return If(TypeOf entity Is BlockReference, DirectCast(entity, BlockReference).Name, Nothing)
                Case DxfCode.LayerName : Return entity.Layer
                Case DxfCode.LayoutName : Return "Model"
                Case Else : Throw New NotSupportedException("Filter code " & code & " is not supported.")
            End Select
        End Function

        ''' <summary>Comma-separated patterns with * (any run) and ? (any one character), case ignored.</summary>
        Private Shared Function WildcardMatch(text As String, pattern As String) As Boolean
            If text Is Nothing Then Return False
            Return pattern.Split(","c).Any(Function(p) Regex.IsMatch(text, "^" & Regex.Escape(p).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline))
        End Function
    End Class

    Public NotInheritable Class SelectionSet
        Private ReadOnly ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return ids.ToArray()
        End Function
    End Class

    Public NotInheritable Class PromptSelectionResult
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
    End Class

    Public NotInheritable Class PromptEntityResult
        Friend Sub New(status As PromptStatus, id As ObjectId)
            Me.Status = status
            ObjectId = id
        End Sub
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property ObjectId As ObjectId
    End Class

    ''' <summary>The command line, here standard input and output; selections cover model space.</summary>
    Public NotInheritable Class Editor
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        ''' <summary>Status Error and no set when nothing matches.</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ids = ModelSpaceEntities().Where(AddressOf filter.Matches).Select(Function(e) e.ObjectId).ToArray()
            If ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        ''' <summary>Reads the handle (hex) of a model-space entity from a line of standard input:
        ''' an empty line or end of input cancels, an unknown handle is an error.</summary>
        Public Function GetEntity(message As String) As PromptEntityResult
            Console.WriteLine(message)
            Dim line = Console.In.ReadLine()
            If String.IsNullOrWhiteSpace(line) Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
            Dim handle As Long
            If Long.TryParse(line.Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture, handle) Then
                For Each entity In ModelSpaceEntities()
                    If entity.Handle.Value = handle Then Return New PromptEntityResult(PromptStatus.OK, entity.ObjectId)
                Next
            End If
            Return New PromptEntityResult(PromptStatus.Error, ObjectId.Null)
        End Function

        Public Sub WriteMessage(message As String)
            Console.WriteLine(message)
        End Sub

        Private Function ModelSpaceEntities() As IEnumerable(Of Entity)
            Return db.ModelSpace.Cast(Of ObjectId).Select(Function(id) DirectCast(id.GetObjectInternal(), Entity))
        End Function
    End Class

End Namespace
