''' <summary>
''' RRXWS proxy that keeps only its connection; the constructor and InitPrepare do nothing.
''' </summary>
Friend Class RRXWSrfc
    Inherits BExRFCProxy
    Implements IRRXWS

    Friend Sub New()
    End Sub

    Public Sub InitPrepare()
    End Sub
End Class
