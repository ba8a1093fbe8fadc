''' <summary>
''' Marks the RSBOLAP_BICS proxy; it adds nothing to IRFC's connection.
''' </summary>
Public Interface IRSBOLAP_BICS
    Inherits IRFC
End Interface
