''' <summary>
''' Marks the RSWAD function group's proxy, adding nothing to IRFC.
''' </summary>
Public Interface IRSWAD
    Inherits IRFC
End Interface
