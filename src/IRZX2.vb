''' <summary>
''' Marks the RZX2 function group's proxy, adding nothing to IRFC.
''' </summary>
Public Interface IRZX2
    Inherits IRFC
End Interface
