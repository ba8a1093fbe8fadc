''' <summary>
''' RRXWS proxy that holds just the inherited connection, with an empty constructor.
''' </summary>
Friend Class RRXWSstandalone
    Inherits BExRFCProxy
    Implements IRRXWS

    Friend Sub New()
    End Sub
End Class
