''' <summary>
''' Reports messages to the user on the channels a caller asks for.
''' </summary>
Public Module TORTERIOMessaging

    <Flags>
    Public Enum MsgTypes
        Console = 1
        MsgBox = 2
        All = Console Or MsgBox
    End Enum

    ''' <summary>
    ''' Writes message as a line to standard output and/or shows it in a message box, as msgType
    ''' asks.
    ''' </summary>
    Public Sub ReportMessage(message As String, msgType As MsgTypes)
        If (msgType And MsgTypes.Console) <> 0 Then System.Console.WriteLine(message)
        If (msgType And MsgTypes.MsgBox) <> 0 Then Interaction.MsgBox(message)
    End Sub

End Module
