''' <summary>
''' Subclass of EPCGate adding no members, so it inherits all behavior unchanged.
''' </summary>
Public Class EPCSafeGate
    Inherits EPCGate

End Class
