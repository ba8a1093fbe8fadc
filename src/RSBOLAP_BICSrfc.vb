''' <summary>
''' RSBOLAP_BICS proxy that holds only the inherited connection, with an empty constructor.
''' </summary>
Friend Class RSBOLAP_BICSrfc
    Inherits BExRFCProxy
    Implements IRSBOLAP_BICS

    Friend Sub New()
    End Sub
End Class
