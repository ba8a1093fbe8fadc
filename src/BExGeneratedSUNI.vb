Imports System.Collections.Generic

Namespace SUNI
    ''' <summary>
    ''' Proxy of the function group SUNI: each method hands its parameters to the back end by name.
    ''' </summary>
    Public Class BExGeneratedSUNI
        Inherits Global.SAP.Connector.SAPClient

        Public Sub FUNCTION_EXISTS(ByVal FUNCNAME As String, ByRef RETURNXT As String, ByRef RETURNMSG As String, ByRef REMOTE As String, ByRef PARAMETER As String)
            Dim lParams As New Dictionary(Of String, Object) From {{"FUNCNAME", FUNCNAME}, {"RETURNXT", RETURNXT}, {"RETURNMSG", RETURNMSG}, {"REMOTE", REMOTE}, {"PARAMETER", PARAMETER}}
            SAPInvoke("FUNCTION_EXISTS", lParams)
            RETURNXT = lParams("RETURNXT")
            RETURNMSG = lParams("RETURNMSG")
            REMOTE = lParams("REMOTE")
            PARAMETER = lParams("PARAMETER")
        End Sub
    End Class
End Namespace
