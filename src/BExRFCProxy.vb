''' <summary>
''' Holds the connection of a function-group class whose function modules src/ does not call.
''' </summary>
Friend MustInherit Class BExRFCProxy
    Implements IRFC

    Private pConnection As BExSAPConnection
    Public Property SAPConnection() As BExSAPConnection Implements IRFC.SAPConnection
        Get
            Return pConnection
        End Get
        Set(ByVal Value As BExSAPConnection)
            pConnection = Value
        End Set
    End Property
End Class
