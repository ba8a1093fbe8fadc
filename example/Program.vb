Imports com.sap.bi.et.common
Imports com.sap.bi.et.Communication

''' <summary>
''' Logs on through the logon dialog, prints the connection's information, sends one command to the
''' back end, prints its answer and logs off.
''' </summary>
Module Program
    Sub Main()
        Dim lConnection As BExSAPConnection = CommunicationFactory.LogOn()
        If lConnection Is Nothing Then
            Console.WriteLine("Logon failed")
            Environment.Exit(1)
        End If
        Console.WriteLine(lConnection.TraceInfoStringLong)

        Dim lCommand As New BExParameter
        lCommand.Add("APPLICATION", "SERVICES")
        lCommand.Add("CMD", "GET_SYSTEM_INFORMATION")
        Dim lAnswer As String = Nothing
        Dim lWorkbook() As Byte = Nothing
        Dim lMessages As RSR_XLS_RFC.BICS_PROV_T_MESSAGE = Nothing
        CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(lCommand.ToString, lAnswer, lWorkbook, lMessages)
        Console.WriteLine("Answer to " & lCommand.ToString & ":")
        Console.WriteLine(lAnswer)

        CommunicationFactory.LogOff()
    End Sub
End Module
