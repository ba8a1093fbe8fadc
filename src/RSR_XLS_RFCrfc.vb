' Runs workbook exchange, result-set retrieval and statistics closing as remote function calls
' through one shared generated proxy. Init creates that proxy once, and each instance's
' SAPConnection setter points it at a connection, so all instances use whichever connection was
' set last. Each call raises started and ended events, runs under the communication factory's
' connection lock, and turns a nonzero return code into an ABAP exception. RSR_NET_INTERFACE
' splits outgoing bytes into fixed-size store rows and joins the rows back into one array
' afterwards.
Imports com.sap.bi.et.common

Friend Class RSR_XLS_RFCrfc
    Implements IRSR_XLS_RFC

#Region "INITIALIZE"
    Friend Sub New()
        Init()
    End Sub

    Friend Shared Sub Init()
        ' Locking on the type stops two concurrent constructors from each creating a proxy, and
        ' the null check makes later calls do nothing.
        SyncLock GetType(RSR_XLS_RFCrfc)
            If psFUGR Is Nothing Then
                psFUGR = New RSR_XLS_RFC.BExGeneratedRSR_XLS_RFC
            End If
        End SyncLock
    End Sub

    Private Shared psFUGR As RSR_XLS_RFC.BExGeneratedRSR_XLS_RFC

    Private pConnection As BExSAPConnection
    Public Property SAPConnection() As BExSAPConnection Implements IRFC.SAPConnection
        Get
            Return pConnection
        End Get
        Set(ByVal Value As BExSAPConnection)
            pConnection = Value
            ' Clearing the connection also detaches the shared proxy, which affects every
            ' instance.
            If Value Is Nothing Then
                psFUGR.Connection = Nothing
            Else
                psFUGR.Connection = pConnection.Connection
            End If
        End Set
    End Property
#End Region

    Public Sub RSR_NET_INTERFACE(ByVal iInput As String, ByRef eOutput As String, ByRef eRaw() As Byte, ByRef etMessage As RSR_XLS_RFC.BICS_PROV_T_MESSAGE) Implements IRSR_XLS_RFC.RSR_NET_INTERFACE


        'We need to chop the data into chunks that fit into the RSWBSTORE structure clustd() field
        Dim lRawTable As New RSR_XLS_RFC.RSRWBSTORETable
        Dim lRaw As New ArrayList
        Dim i As Integer
        Dim chunksize As Integer = 2886
        Dim tmpwbstore As RSR_XLS_RFC.RSRWBSTORE
        Dim y As Integer
        Dim ReturnCode As Integer
        If (Not eRaw Is Nothing) AndAlso eRaw.Length > 0 Then
            ' Worked case: 3000 bytes fills a full first row (i=2886, y=1, and 3000 > 2886
            ' continues), then a row of 114 bytes (i=114, y=2, and 3000 > 3000 stops), giving two
            ' rows. Exactly 2886 bytes stops after one row.
            While eRaw.Length > (y - 1) * chunksize + i
                tmpwbstore = New RSR_XLS_RFC.RSRWBSTORE
                ' Each row gets a new zero-filled array, so a short last chunk is padded with
                ' zeros to the full 2886 bytes.
                Dim lClustd(chunksize - 1) As Byte
                tmpwbstore.Clustd = lClustd


                i = 0
                'Workbook sichern
                Do While i < chunksize
                    If eRaw.Length > y * chunksize + i Then
                        tmpwbstore.Clustd(i) = eRaw(y * chunksize + i)
                    Else
                        Exit Do
                    End If
                    i = i + 1
                Loop

                lRawTable.Add(tmpwbstore)
                y = y + 1
            End While
        End If

        Dim TrcStartTime As Long = Date.Now.Ticks

        CommunicationFactory.RaiseRFCStarted("Rsr_Net_Interface")

        ' Serializes use of the shared proxy and connection across threads.
        SyncLock CommunicationFactory.SAPConnection.LockObject
            psFUGR.Rsr_Net_Interface(iInput, "", eOutput, ReturnCode, etMessage, lRawTable, Nothing)
        End SyncLock

        CommunicationFactory.RaiseRFCEnded("Rsr_Net_Interface")

        ' Ticks are 100 ns each, so dividing by 1,000,000 logs the elapsed time in tenths of a
        ' second.
        Trace.WriteLine("RSR_XLS_RFCtrc: " & ((Date.Now.Ticks - TrcStartTime) / 1000000).ToString)

        ' On failure the method throws before eRaw is rebuilt, so eRaw still holds the caller's
        ' bytes.
        If (ReturnCode <> 0) Then Throw New Global.SAP.Connector.RfcAbapException("X_MESSAGE")

        ' Rows are joined in table order and the padding of the last chunk is kept, so the result
        ' length is a multiple of 2886 plus one extra element.
        For Each s As RSR_XLS_RFC.RSRWBSTORE In lRawTable
            lRaw.AddRange(s.Clustd)
        Next

        'must leave this intact, the .rda seems to require it
        'terminating zero for vb
        eRaw = New Byte(lRaw.Count) {}
        lRaw.CopyTo(eRaw)
        eOutput = BExFileServices.StripBOM(eOutput)
    End Sub

    Public Sub RSR_NET_RESULTSET_GET(ByVal iApplicationName As String, ByVal iDataProviderName As String, ByRef eMaxX As Integer, ByRef eMaxY As Integer, ByRef eEditable As Integer, ByRef etGrid As RSR_XLS_RFC.RRX_XLS_GRIDTable, ByRef etRanges As RSR_XLS_RFC.RRX_RANGESTable, ByRef etSymbols As RSR_XLS_RFC.RSR_XLS_SYMBOLSTable, ByRef etText As RSR_XLS_RFC.RRX_TEXTTable, ByRef etTextSymbols As RSR_XLS_RFC.RRX_TXT_SYMBOLSTable, ByRef etMessage As RSR_XLS_RFC.BICS_PROV_T_MESSAGE) Implements IRSR_XLS_RFC.RSR_NET_RESULTSET_GET
        ' The caller's output tables are replaced with new empty ones before the call.
        etGrid = New RSR_XLS_RFC.RRX_XLS_GRIDTable
        etRanges = New RSR_XLS_RFC.RRX_RANGESTable
        etSymbols = New RSR_XLS_RFC.RSR_XLS_SYMBOLSTable
        etText = New RSR_XLS_RFC.RRX_TEXTTable
        etTextSymbols = New RSR_XLS_RFC.RRX_TXT_SYMBOLSTable
        Dim ReturnCode As Integer

        CommunicationFactory.RaiseRFCStarted("Rsr_Net_Resultset_Get")

        SyncLock CommunicationFactory.SAPConnection.LockObject
            ' The remote parameter order puts eEditable before eMaxX and eMaxY.
            psFUGR.Rsr_Net_Resultset_Get(iApplicationName, iDataProviderName, eEditable, eMaxX, eMaxY, ReturnCode, etGrid, etMessage, etRanges, etSymbols, etText, etTextSymbols, Nothing)
        End SyncLock
        CommunicationFactory.RaiseRFCEnded("Rsr_Net_Resultset_Get")

        If (ReturnCode <> 0) Then Throw New Global.SAP.Connector.RfcAbapException("X_MESSAGE")
    End Sub

    'added 2.7 Statistics

    Public Sub InitPrepare() Implements IRSR_XLS_RFC.InitPrepare
    End Sub

    Public Shared Sub Prepare()
    End Sub

    Public Sub StatisticStepClose(Optional ByVal itStatistikInformation As RSR_XLS_RFC.RSSTA_S_EVENTINPUTTable = Nothing, Optional ByRef etMessage As RSR_XLS_RFC.BICS_PROV_T_MESSAGE = Nothing) Implements IRSR_XLS_RFC.StatisticStepClose
        Dim ReturnCode As Integer

        ' Without a live connection the method returns without sending anything.
        If CommunicationFactory.Connected Then
            CommunicationFactory.RaiseRFCStarted("Rsr_Net_Interface")

            SyncLock CommunicationFactory.SAPConnection.LockObject
                ' Reuses the interface function with empty input, the flag "X" and no raw table,
                ' sending only the statistics table.
                psFUGR.Rsr_Net_Interface("", "X", "", ReturnCode, etMessage, Nothing, itStatistikInformation)
            End SyncLock

            CommunicationFactory.RaiseRFCEnded("Rsr_Net_Interface")

            If (ReturnCode <> 0) Then Throw New Global.SAP.Connector.RfcAbapException("X_MESSAGE")
        End If

    End Sub
End Class
