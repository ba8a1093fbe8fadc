''' <summary>
''' Marks the RSAH function group's proxy, adding nothing to IRFC.
''' </summary>
Public Interface IRSAH
    Inherits IRFC
End Interface
