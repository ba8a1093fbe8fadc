''' <summary>
''' Marks the RRXWS function group's proxy, adding nothing to IRFC.
''' </summary>
Public Interface IRRXWS
    Inherits IRFC
End Interface
