''' <summary>
''' RSWAD proxy that keeps only its connection; the constructor and InitPrepare do nothing.
''' </summary>
Friend Class RSWADrfc
    Inherits BExRFCProxy
    Implements IRSWAD

    Friend Sub New()
    End Sub

    Public Sub InitPrepare()
    End Sub
End Class
