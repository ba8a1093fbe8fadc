''' <summary>
''' RZX2 proxy that holds just the inherited connection, with an empty constructor.
''' </summary>
Friend Class RZX2standalone
    Inherits BExRFCProxy
    Implements IRZX2

    Friend Sub New()
    End Sub
End Class
