' A stand-in for AutoCAD's .NET API (not AutoCAD): the open drawings.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace ApplicationServices

    Public NotInheritable Class Document
        Friend Sub New(name As String)
            Me.Name = name
            Database = New Database()
            Editor = New Editor(Database)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
    End Class

    Public NotInheritable Class DocumentCollection
        Friend Sub New()
        End Sub

        Public Property MdiActiveDocument As Document

        ''' <summary>Opens a new empty drawing named templateFileName and makes it the active one.</summary>
        Public Function Add(templateFileName As String) As Document
            MdiActiveDocument = New Document(templateFileName)
            Return MdiActiveDocument
        End Function
    End Class

    ''' <summary>Holds no lock: the stand-in has a single thread and no other user.</summary>
    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Private Sub New()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace ApplicationServices.Core

    Public NotInheritable Class Application
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

End Namespace
