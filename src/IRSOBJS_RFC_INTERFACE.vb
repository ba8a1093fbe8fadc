''' <summary>
''' Marks the RSOBJS_RFC_INTERFACE proxy; nothing beyond IRFC's connection property.
''' </summary>
Public Interface IRSOBJS_RFC_INTERFACE
    Inherits IRFC
End Interface
