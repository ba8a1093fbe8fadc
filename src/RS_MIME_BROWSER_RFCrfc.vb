''' <summary>
''' Holds only the inherited connection; the constructor and the shared Prepare do nothing.
''' </summary>
Friend Class RS_MIME_BROWSER_RFCrfc
    Inherits BExRFCProxy
    Implements IRS_MIME_BROWSER_RFC

    Friend Sub New()
    End Sub

    Public Shared Sub Prepare()
    End Sub
End Class
