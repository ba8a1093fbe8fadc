''' <summary>
''' Holds only the inherited connection; the constructor and the shared Prepare do nothing.
''' </summary>
Friend Class RS_BEX_REPORT_RFCrfc
    Inherits BExRFCProxy
    Implements IRS_BEX_REPORT_RFC

    Friend Sub New()
    End Sub

    Public Shared Sub Prepare()
    End Sub
End Class
