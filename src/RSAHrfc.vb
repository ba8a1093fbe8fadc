''' <summary>
''' RSAH proxy that keeps only its connection; the constructor and InitPrepare do nothing.
''' </summary>
Friend Class RSAHrfc
    Inherits BExRFCProxy
    Implements IRSAH

    Friend Sub New()
    End Sub

    Public Sub InitPrepare()
    End Sub
End Class
