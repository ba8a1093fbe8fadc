''' <summary>
''' Adds nothing to RZX0standalone, so it likewise returns no messages or control texts.
''' </summary>
Friend Class RZX0gui
    Inherits RZX0standalone
End Class
