Imports Autodesk.AutoCAD.Colors

Partial Public Module TORTERIOMath
    ''' <summary>
    ''' Colour for a share of a highest value, in percent: green at 0 through yellow to red at 100.
    ''' Shares outside 0 to 100 take the nearer end.
    ''' </summary>
    Public Function GetColorByValue(percent As Double) As Color
        If Not percent > 0 Then percent = 0
        If percent > 100 Then percent = 100
        Return Color.FromRgb(CByte(Math.Min(255, 510 * percent / 100)), CByte(Math.Min(255, 510 * (100 - percent) / 100)), 0)
    End Function
End Module
