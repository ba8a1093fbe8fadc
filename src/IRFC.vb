''' <summary>
''' A function group's proxy as CommunicationFactory hands it out, bound to one connection.
''' </summary>
Public Interface IRFC
    Property SAPConnection() As BExSAPConnection
End Interface
