''' <summary>
''' RZX2 proxy that keeps only its connection; the constructor and InitPrepare do nothing.
''' </summary>
Friend Class RZX2rfc
    Inherits BExRFCProxy
    Implements IRZX2

    Friend Sub New()
    End Sub

    Public Sub InitPrepare()
    End Sub
End Class
