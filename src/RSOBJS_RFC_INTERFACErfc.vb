''' <summary>
''' RSOBJS_RFC_INTERFACE proxy that holds only the inherited connection, with an empty constructor.
''' </summary>
Friend Class RSOBJS_RFC_INTERFACErfc
    Inherits BExRFCProxy
    Implements IRSOBJS_RFC_INTERFACE

    Friend Sub New()
    End Sub
End Class
