' A stand-in for AutoCAD's .NET API (not AutoCAD): marking plug-in methods as commands.
Namespace Runtime

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        NoPaperSpace = &H40
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
    End Class

End Namespace
