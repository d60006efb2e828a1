Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports FenraRex

''' <summary>
''' Example host: does AutoCAD's part for the plug-in on the AutoCAD stand-in. It opens a new
''' drawing, draws a floor plan into it, makes one cMain for the document (as AutoCAD does for
''' instance commands), runs the commands named on the command line in that order, then lists
''' the drawing. Editor.GetEntity prompts are answered on standard input with an entity handle.
''' Usage: FenraRexHost.exe [--plan 1|2] [--drawing PATH] COMMAND...
''' </summary>
Public Module Program
    Function Main(args As String()) As Integer
        Dim plan As Integer = 1
        Dim drawing As String = Nothing
        Dim commands As New List(Of String)
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i)
                Case "--plan" : i += 1 : plan = CInt(args(i))
                Case "--drawing" : i += 1 : drawing = args(i)
                Case Else : commands.Add(args(i))
            End Select
            i += 1
        End While
        If drawing Is Nothing Then drawing = IO.Path.Combine(IO.Directory.GetCurrentDirectory, "plan" & plan & ".dwg")

        Dim doc As Document = Application.DocumentManager.Add(drawing)
        Plans.DrawPlan(doc, plan)
        Dim plugin As New cMain
        For Each name In commands
            Dim cmd As MethodInfo = FindCommand(name)
            If cmd Is Nothing Then
                Console.Error.WriteLine("Unknown command: " & name)
                Return 2
            End If
            Console.WriteLine("Command: " & name)
            Try
                cmd.Invoke(plugin, Nothing)
            Catch ex As TargetInvocationException
                ' A MsgBox needs an X display; without one it throws out of the command.
                Console.WriteLine("Command " & name & " ended with: " & ex.InnerException.GetBaseException.Message)
            End Try
        Next
        ListDrawing(doc)
        Return 0
    End Function

    ''' <summary>
    ''' The cMain method whose CommandMethod attribute carries this global name, in any case.
    ''' </summary>
    Public Function FindCommand(name As String) As MethodInfo
        Return GetType(cMain).GetMethods.FirstOrDefault(Function(m) m.GetCustomAttributes(Of CommandMethodAttribute).Any(Function(a) String.Equals(a.GlobalName, name, StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>
    ''' Prints every model-space entity: handle, type, layer, colour, then its position or
    ''' vertices, and for a block reference its name and attributes.
    ''' </summary>
    Public Sub ListDrawing(doc As Document)
        Console.WriteLine("Drawing " & doc.Name)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            For Each id As ObjectId In ms
                Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                Dim line As String = ent.Handle.ToString & " " & ent.GetType.Name & " layer=" & ent.Layer & " color=" & ent.ColorIndex
                If TypeOf ent Is Polyline Then
                    Dim pl As Polyline = ent
                    line &= If(pl.Closed, " closed", "") & " vertices=" & String.Join(" ", Enumerable.Range(0, pl.NumberOfVertices).Select(Function(v) Fmt(pl.GetPoint2dAt(v).X, pl.GetPoint2dAt(v).Y)))
                ElseIf TypeOf ent Is BlockReference Then
                    Dim blk As BlockReference = ent
                    line &= " block=" & blk.Name & " at " & Fmt(blk.Position.X, blk.Position.Y)
                    For Each attId As ObjectId In blk.AttributeCollection
                        Dim att As AttributeReference = tr.GetObject(attId, OpenMode.ForRead)
                        If att.TextString <> "" Then line &= " " & att.Tag & "=" & att.TextString
                    Next
                ElseIf TypeOf ent Is DBText Then
                    Dim txt As DBText = ent
                    line &= " text=" & txt.TextString & " at " & Fmt(txt.Position.X, txt.Position.Y)
                End If
                Console.WriteLine(line)
            Next
            tr.Commit()
        End Using
    End Sub

    Private Function Fmt(x As Double, y As Double) As String
        Return "(" & x.ToString("0.###") & "," & y.ToString("0.###") & ")"
    End Function
End Module
