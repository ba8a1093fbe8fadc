''' <summary>
''' Thrown by CommunicationFactory's getters when the communication method does not serve the
''' function group.
''' </summary>
Public Class ExceptionMethodNotSupported
    Inherits Exception

    Public Sub New(ByVal iMethod As String, ByVal iFunctionGroup As String)
        MyBase.New("Communication method " & iMethod & " is not supported for function group " & iFunctionGroup)
    End Sub
End Class
