''' <summary>
''' RSBOLAP_BICS_CONSUMER proxy that holds only the inherited connection, with an empty constructor.
''' </summary>
Friend Class RSBOLAP_BICS_CONSUMERrfc
    Inherits BExRFCProxy
    Implements IRSBOLAP_BICS_CONSUMER

    Friend Sub New()
    End Sub
End Class
