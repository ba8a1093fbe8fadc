''' <summary>
''' Argument of MainConnectionChanged, NewValidConnection and InvalidateConnection: the connection,
''' or Nothing after a log-off.
''' </summary>
Public Class BExCommunicationEventArgs
    Inherits EventArgs

    Private mConnection As BExSAPConnection

    Public Sub New(ByVal iConnection As BExSAPConnection)
        mConnection = iConnection
    End Sub

    Public ReadOnly Property SAPConnection() As BExSAPConnection
        Get
            Return mConnection
        End Get
    End Property
End Class
