Imports com.sap.bi.et.common
Imports com.sap.bi.et.Communication
Imports Xunit

''' <summary>
''' Jobs 10 to 16: communication methods and function-group proxies, preparation, commands,
''' workbooks, result sets, statistics, version checks and back-end messages.
''' </summary>
Public Class FunctionGroupTests
    Inherits BExTestBase

    ''' <summary>
    ''' Builds the input string that RSR_NET_INTERFACE takes: a BExParameter holding the command
    ''' under CMD and the workbook under WORKBOOK, serialised by ToString; the workbook defaults to
    ''' WB1.
    ''' </summary>
    Private Shared Function Command(ByVal iCommand As String, Optional ByVal iWorkbook As String = "WB1") As String
        Dim lParameter As New BExParameter
        lParameter.Add("CMD", iCommand)
        lParameter.Add("WORKBOOK", iWorkbook)
        Return lParameter.ToString
    End Function

    <Fact>
    Public Sub GetTheFunctionGroupProxies()
        ' Every function-group proxy in the list must hand out the very connection object that
        ' LogOn returned, not a copy.
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOn(Dest(0))
        For Each lProxy As IRFC In New IRFC() {CommunicationFactory.RZX0, CommunicationFactory.RZX2, CommunicationFactory.RRXWS, CommunicationFactory.RSWAD, _
                CommunicationFactory.RSAH, CommunicationFactory.RSOBJS_RFC_INTERFACE, CommunicationFactory.RSR_XLS_RFC, CommunicationFactory.RS_BEX_REPORT_RFC, _
                CommunicationFactory.RS_MIME_BROWSER}
            Assert.Same(lCon, lProxy.SAPConnection)
        Next
        ' The two BICS proxies are only required to exist here; their binding is checked after the
        ' second logon below.
        Assert.NotNull(CommunicationFactory.RSBOLAP_BICS)
        Assert.NotNull(CommunicationFactory.RSBOLAP_BICS_CONSUMER)

        ' After a log off and a new logon, the cached proxies are bound to the new connection.
        CommunicationFactory.LogOff()
        lCon = CommunicationFactory.LogOn(Dest(1))
        Assert.Same(lCon, CommunicationFactory.RSBOLAP_BICS.SAPConnection)
        Assert.Same(lCon, CommunicationFactory.RSBOLAP_BICS_CONSUMER.SAPConnection)
        Assert.Same(lCon, CommunicationFactory.RS_BEX_REPORT_RFC.SAPConnection)

        ' SimulateSystem gives a connection without a back end; SetConnection, called with
        ' RSR_XLS_RFC alone, must rebind only that cached proxy to it.
        Dim lSimulated As BExSAPConnection = CommunicationFactory.SimulateSystem(Dest(0), Nothing)
        Call New CommunicationFactory().SetConnection(New CommunicationFactory.EnumFuncGroup() {CommunicationFactory.EnumFuncGroup.RSR_XLS_RFC})
        Assert.Same(lSimulated, CommunicationFactory.RSR_XLS_RFC.SAPConnection)
    End Sub

    <Fact>
    Public Sub OtherCommunicationMethods()
        ' The base constructor sets RFC, so each method change here lasts only for this test.
        CommunicationFactory.SetCommunicationMethod(CommunicationFactory.BExCommunicationMethod.SOAP)
        ' Under SOAP, merely reading an RFC proxy throws; the message names both the method and
        ' the proxy.
        Dim lEx As ExceptionMethodNotSupported = Assert.Throws(Of ExceptionMethodNotSupported)(Function() CommunicationFactory.RZX0)
        Assert.Contains("Soap", lEx.Message)
        Assert.Contains("RZX0", lEx.Message)

        CommunicationFactory.CommunicationMethod = CommunicationFactory.BExCommunicationMethod.Standalone
        ' Standalone treats function groups differently: RSWAD gives Nothing while RSR_XLS_RFC
        ' throws.
        Assert.Null(CommunicationFactory.RSWAD)
        Assert.Throws(Of ExceptionMethodNotSupported)(Function() CommunicationFactory.RSR_XLS_RFC)

        CommunicationFactory.CommunicationMethod = CommunicationFactory.BExCommunicationMethod.File
        Dim lMessages As RZX0.RRX_MESGTable = Nothing
        ' Preset to 4 so that the 0 asserted afterwards shows the File method wrote the return
        ' code instead of leaving it alone.
        Dim lSubrc As Integer = 4
        CommunicationFactory.RZX0.rszxMessagesGet("1", lMessages, lSubrc)
        Assert.Empty(lMessages)
        Assert.Equal(0, lSubrc)
    End Sub

    <Fact>
    Public Sub PrepareFunctionGroupsInTheBackground()
        ' Captures trace output in memory; the background preparation reports each finished load
        ' as a "$ Prepare Load Done" line.
        Dim lListener As New TextWriterTraceListener(New IO.StringWriter)
        Trace.Listeners.Add(lListener)
        CommunicationFactory.PrepareWAD()
        CommunicationFactory.PrepareTW()
        CommunicationFactory.Prepare(CType([Enum].GetValues(GetType(CommunicationFactory.EnumFuncGroup)), CommunicationFactory.EnumFuncGroup()))
        CommunicationFactory.DoInit()
        Dim lDone As Integer
        ' Polls up to 100 times at 100 ms, so about ten seconds, before giving up.
        For i As Integer = 1 To 100
            SyncLock lListener
                lListener.Flush()
                ' Splitting on the marker gives one piece more than it has occurrences, so three
                ' completed loads give 4 pieces and lDone = 3.
                lDone = Split(lListener.Writer.ToString, "$ Prepare Load Done").Length - 1
            End SyncLock
            If lDone = 3 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Removed before the assertion so that a failure does not leave the listener attached for
        ' later tests.
        Trace.Listeners.Remove(lListener)
        Assert.Equal(3, lDone)
    End Sub

    <Theory>
    <InlineData(6000, 3)>
    <InlineData(5772, 2)>
    Public Sub SendAWorkbookInRowsOf2886Bytes(ByVal iSize As Integer, ByVal iRows As Integer)
        CommunicationFactory.LogOn(Dest(0))
        ' For iSize 6000 the rows are 2886 bytes each, so 6000 needs 3 rows (2 rows hold only
        ' 5772) and the expected length is 3 * 2886 + 1 = 8659; for 5772 exactly 2 rows fit and
        ' the length is 5773.
        Dim lWorkbook(iSize - 1) As Byte
        For i As Integer = 0 To iSize - 1
            lWorkbook(i) = CByte(i Mod 251)
        Next
        ' The array is passed ByRef and comes back replaced by the padded rows, so a clone is sent
        ' and the original is kept for comparison.
        Dim lSent() As Byte = lWorkbook.Clone
        Dim lOutput As String = Nothing
        CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(Command("SAVE_WORKBOOK"), lOutput, lSent, Nothing)
        Assert.Equal(iRows * 2886 + 1, lSent.Length)

        Dim lOpened() As Byte = Nothing
        CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(Command("OPEN_WORKBOOK"), lOutput, lOpened, Nothing)
        Assert.Equal(iRows * 2886 + 1, lOpened.Length)
        Assert.Equal(lWorkbook, lOpened.Take(iSize))
        ' The padding after the workbook's own bytes must be all zeros.
        Assert.All(lOpened.Skip(iSize), Sub(b) Assert.Equal(0, b))
        Assert.Equal({"started Rsr_Net_Interface", "ended Rsr_Net_Interface"}, Events.Skip(Events.Count - 2))
    End Sub

    <Fact>
    Public Sub AFailedCommandRaisesXMessageAndLeavesItsMessage()
        CommunicationFactory.LogOn(Dest(0))
        ' Cleared after the logon, so only the events of the failing call remain.
        Events.Clear()
        Dim lMessages As RSR_XLS_RFC.BICS_PROV_T_MESSAGE = Nothing
        Dim lEx As SAP.Connector.RfcAbapException = Assert.Throws(Of SAP.Connector.RfcAbapException)( _
            Sub() CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(Command("OPEN_WORKBOOK", "NONE"), Nothing, Nothing, lMessages))
        Assert.Equal("X_MESSAGE", lEx.ErrorCode)
        ' A call ending in an ABAP exception must still raise RFCEnded after RFCStarted.
        Assert.Equal({"started Rsr_Net_Interface", "ended Rsr_Net_Interface"}, Events)
        ' The message table passed ByRef is filled even though the call throws.
        Assert.Contains("NONE", lMessages.Single.TEXT)

        ' HandleSubRc shows the newest message of the back end's buffer, read through RZX0.
        Dim lBuffer As RZX0.RRX_MESGTable = Nothing
        ' Preset to 4 so the asserted 0 shows that rszxMessagesGet really set the return code.
        Dim lSubrc As Integer = 4
        CommunicationFactory.RZX0.rszxMessagesGet("1", lBuffer, lSubrc)
        Assert.Equal(0, lSubrc)
        Assert.Equal("E", lBuffer.Last.MSGTY)
        Assert.Equal(lMessages.Single.TEXT, lBuffer.Last.TEXT)
    End Sub

    <Fact>
    Public Sub ReadAResultSet()
        CommunicationFactory.LogOn(Dest(0))
        Dim lMaxX, lMaxY, lEditable As Integer
        Dim lGrid As RSR_XLS_RFC.RRX_XLS_GRIDTable = Nothing
        CommunicationFactory.RSR_XLS_RFC.RSR_NET_RESULTSET_GET("APP", "DP_1", lMaxX, lMaxY, lEditable, lGrid, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The result set of data provider DP_1 is expected to be 2 columns by 3 rows, with the
        ' value France in row 2, column 1.
        Assert.Equal(2, lMaxX)
        Assert.Equal(3, lMaxY)
        Assert.Equal("France", lGrid.Single(Function(c) c.ROW = 2 AndAlso c.COL = 1).VALUE)

        Events.Clear()
        ' An unknown data provider ends in an ABAP exception, and the started and ended events
        ' still come as a pair.
        Assert.Throws(Of SAP.Connector.RfcAbapException)(Sub() CommunicationFactory.RSR_XLS_RFC.RSR_NET_RESULTSET_GET("APP", "DP_9", 0, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal({"started Rsr_Net_Resultset_Get", "ended Rsr_Net_Resultset_Get"}, Events)
    End Sub

    <Fact>
    Public Sub CloseAStatisticsStepOnlyWhileConnected()
        CommunicationFactory.LogOn(Dest(0))
        Events.Clear()
        ' While connected, closing a statistics step goes to the back end through
        ' Rsr_Net_Interface.
        CommunicationFactory.RSR_XLS_RFC.StatisticStepClose(New RSR_XLS_RFC.RSSTA_S_EVENTINPUTTable)
        Assert.Equal({"started Rsr_Net_Interface", "ended Rsr_Net_Interface"}, Events)

        ' After LogonFake the factory is not connected, so the same call must raise no RFC event
        ' at all.
        CommunicationFactory.LogonFake()
        Events.Clear()
        CommunicationFactory.RSR_XLS_RFC.StatisticStepClose()
        Assert.Empty(Events)
    End Sub

    <Fact>
    Public Sub CheckTheComponentVersion()
        CommunicationFactory.LogOn(Dest(0))
        Dim lAssembly As Reflection.Assembly = GetType(FunctionGroupTests).Assembly
        Dim lClass, lNumber, lText, lName, lBuild, lNeeded As String
        ' Preset to True so that the False asserted after the first check shows the call cleared
        ' it.
        Dim lDocu As Boolean = True

        ' The test assembly's build is 0; BWP asks ANA for at least 5 and QD for 3.
        Assert.False(CommunicationFactory.CheckComponentVersion(Application.ANA, lClass, lNumber, lText, lDocu, lName, lBuild, lNeeded, lAssembly))
        ' A failing check is expected to report message 001 for ANA and 002 for QD.
        Assert.Equal("001", lNumber)
        Assert.StartsWith("Component tests: Current build 0, needed build 7 Working is not possible", lText)
        Assert.False(lDocu)
        Assert.False(CommunicationFactory.CheckComponentVersion(Application.QD, lClass, lNumber, lText, lDocu, lName, lBuild, lNeeded, lAssembly))
        Assert.Equal("002", lNumber)
        ' Reset so that the Null asserted below shows that a passing check for RD reports no
        ' message number.
        lNumber = Nothing
        Assert.True(CommunicationFactory.CheckComponentVersion(Application.RD, lClass, lNumber, lText, lDocu, lName, lBuild, lNeeded, lAssembly))
        Assert.Null(lNumber)
        ' The shorter overload, which takes only the application and the assembly, must agree with
        ' the full one.
        Assert.True(CommunicationFactory.CheckComponentVersion(Application.RD, lAssembly))
    End Sub
End Class
