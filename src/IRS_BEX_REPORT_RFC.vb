''' <summary>
''' Marks the RS_BEX_REPORT_RFC proxy, with only IRFC's connection property.
''' </summary>
Public Interface IRS_BEX_REPORT_RFC
    Inherits IRFC
End Interface
