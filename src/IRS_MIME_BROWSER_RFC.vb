''' <summary>
''' Marks the RS_MIME_BROWSER_RFC proxy, with only IRFC's connection property.
''' </summary>
Public Interface IRS_MIME_BROWSER_RFC
    Inherits IRFC
End Interface
