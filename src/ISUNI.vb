''' <summary>
''' SUNI proxy: adds a Boolean FUNCTION_EXISTS query by function-module name.
''' </summary>
Public Interface ISUNI
    Inherits IRFC
    Function FUNCTION_EXISTS(ByVal iFuncName As String) As Boolean
End Interface
