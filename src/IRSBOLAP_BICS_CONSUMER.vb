''' <summary>
''' Marks the RSBOLAP_BICS_CONSUMER proxy; it adds nothing to IRFC's connection.
''' </summary>
Public Interface IRSBOLAP_BICS_CONSUMER
    Inherits IRFC
End Interface
