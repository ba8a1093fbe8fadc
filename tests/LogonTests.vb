Imports com.sap.bi.et.common
Imports com.sap.bi.et.Communication
Imports Xunit

''' <summary>
''' Jobs 1 to 9, 17 and 18: logons, system information, log-off, work without a back end, settings
''' and connection events.
''' </summary>
Public Class LogonTests
    Inherits BExTestBase

    <Fact>
    Public Sub LogOnThroughTheDialog()
        Dim lChanged As BExCommunicationEventArgs = Nothing
        ' Records the argument of the last MainConnectionChanged event, so the test can check
        ' which connection was announced.
        Dim lHandler As CommunicationFactory.MainConnectionChangedEventHandler = Sub(e) lChanged = e
        AddHandler CommunicationFactory.MainConnectionChanged, lHandler
        Dim lBackEndError As Boolean = True
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOn(New IntPtr(1), True, False, lBackEndError)
        RemoveHandler CommunicationFactory.MainConnectionChanged, lHandler

        Assert.False(lBackEndError)
        Assert.True(CommunicationFactory.Connected)
        Assert.Same(lCon, CommunicationFactory.SAPConnection)
        Assert.Same(lCon, lChanged.SAPConnection)
        ' The user comes from the logon entry of systems.xml, which the logon-control stub fills
        ' in for a non-silent logon.
        Assert.Equal("ANNA", lCon.BWUser)
        Assert.True(lCon.IsGUIAttached)
        ' Later logons are expected to follow the argument: without one the connection is not
        ' GUI-attached, and with True it is.
        Assert.False(CommunicationFactory.LogOn().IsGUIAttached)
        Assert.True(CommunicationFactory.LogOn(True).IsGUIAttached)
    End Sub

    <Fact>
    Public Sub BackEndErrorAfterTheControlConnected()
        ' Throwing from the RFCStarted handler makes the first back-end call after the control's
        ' logon fail.
        Dim lFail As CommunicationFactory.RFCStartedEventHandler = Sub(iName, iTag) Throw New InvalidOperationException("back end down")
        Dim lBackEndError As Boolean
        Dim lCon As BExSAPConnection
        AddHandler CommunicationFactory.RFCStarted, lFail
        Try
            lCon = CommunicationFactory.LogOn(New IntPtr(1), False, False, lBackEndError)
        Finally
            ' Removed in Finally so that the failing handler cannot reach later tests, even if
            ' LogOn itself throws.
            RemoveHandler CommunicationFactory.RFCStarted, lFail
        End Try

        Assert.Null(lCon)
        Assert.True(lBackEndError)
        Assert.False(CommunicationFactory.Connected)
    End Sub

    <Fact>
    Public Sub LogOnAgainWithTheSavedSettings()
        ' LogOn with only a window handle is expected to take both of these saved user settings.
        CommunicationFactory.BExUserSettings.LogOnWithGUIAttached = True
        CommunicationFactory.BExUserSettings.KeepStatInfo = True
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOn(New IntPtr(1))

        Assert.True(lCon.IsGUIAttached)
        Assert.True(CommunicationFactory.KeepStatisticInfo)
    End Sub

    <Fact>
    Public Sub LogonsSaveTheSettings()
        ' Deletes the settings file in every isolated store first, so the contents asserted next
        ' can only come from this test's logons.
        IsolatedFile("BExCommunication.xml", True)
        CommunicationFactory.LogOn(New IntPtr(1), True, True)
        Assert.Contains("<LogOnWithGuiAttached>true</LogOnWithGuiAttached>", IsolatedFile("BExCommunication.xml"))
        Assert.Contains("<KeepStatInfo>true</KeepStatInfo>", IsolatedFile("BExCommunication.xml"))

        ' Saved before the attempt, so a failed logon keeps them too.
        CommunicationFactory.LogOnWithParameters(New IntPtr(1), False, "ANNA", "BWP", "", 0, "", "", "p:CN=ANNA", "9")
        Assert.Contains("<LogOnWithGuiAttached>false</LogOnWithGuiAttached>", IsolatedFile("BExCommunication.xml"))
        Assert.False(CommunicationFactory.BExUserSettings.KeepStatInfo)
    End Sub

    <Fact>
    Public Sub LogOnWithParameters()
        ' BW3 is system number 01, reached on localhost with client 200 and language EN.
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOnWithParameters(New IntPtr(1), False, "ANNA", "BW3", "localhost", 1, "200", "EN", "", "")
        Assert.Equal("BW3", lCon.BWSystem)
        Assert.True(CommunicationFactory.Connected)

        ' An SNC logon never connects here, and on a 64-bit process there is no second try without SNC.
        Assert.Equal(8, IntPtr.Size)
        Assert.Null(CommunicationFactory.LogOnWithParameters(New IntPtr(1), False, "ANNA", "BW3", "localhost", 1, "200", "EN", "p:CN=ANNA", "9"))
    End Sub

    <Fact>
    Public Sub LogOnWithALoggedOnControlConnection()
        ' Default is not set on the control, so the connection starts empty and the non-silent
        ' Logon fills it from systems.xml.
        Dim lControl As SAPLogonCtrl.Connection = New SAPLogonCtrl.SAPLogonControlClass().NewConnection
        lControl.Logon(New IntPtr(1), False)
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOn(lControl)

        ' LogOn must wrap the given control connection itself, not open a connection of its own.
        Assert.Same(lControl, lCon.ComConnection)
        Assert.Equal("BWP", lCon.BWSystem)
        Assert.True(CommunicationFactory.Connected)
    End Sub

    <Theory>
    <InlineData(0, "MYSAPSSO2=\w+ ")>
    <InlineData(1, "USER=ANNA PASSWD=Tulip-7 ")>
    Public Sub LogOnPresetWithTicketElsePassword(ByVal iSysNr As Short, ByVal iCredentials As String)
        ' The empty user and password leave the credentials to the preset logon.
        Dim lDest As SAP.Connector.Destination = Dest(iSysNr, "", "")
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOnPreset(lDest, New IntPtr(1))

        Assert.True(CommunicationFactory.Connected)
        Assert.Equal("ANNA", lCon.BWUser)
        ' For BWP the connection string must carry a ticket, e.g. "MYSAPSSO2=abc GUI=…", whose
        ' trailing blank the pattern needs; for BW3 it carries the user and password instead.
        Assert.Matches(iCredentials, lCon.Connection.ConnectionString)
    End Sub

    <Fact>
    Public Sub LogOnWithDestinationOrConnectionString()
        Assert.Equal("BWP", CommunicationFactory.LogOn(Dest(0)).BWSystem)
        ' The connection-string form gives no SYSID or CLIENT; the connector stub reads missing
        ' keys as empty strings.
        CommunicationFactory.LogOn("ASHOST=localhost SYSNR=01 USER=ANNA PASSWD=Tulip-7")
        Assert.Equal("BW3", CommunicationFactory.SAPConnection.BWSystem)
        Assert.True(CommunicationFactory.Connected)
    End Sub

    <Fact>
    Public Sub FailedLogonsKeepTheEarlierConnection()
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOn(Dest(0))
        ' A wrong password, and a system with neither information function (ForeignSystem).
        Assert.Null(CommunicationFactory.LogOn(Dest(0, "ANNA", "wrong")))
        Assert.Same(lCon, CommunicationFactory.SAPConnection)
        Assert.Null(CommunicationFactory.LogOn(Dest(2)))
        Assert.Same(lCon, CommunicationFactory.SAPConnection)
        Assert.False(CommunicationFactory.Connected)
    End Sub

    <Fact>
    Public Sub ReadTheSystemInformation()
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOn(Dest(0))

        ' The short trace string joins several fields with slashes, e.g. the client 100, the
        ' system BWP, the host, the server version 75000 and the language EN, with the GUI flag
        ' last.
        Assert.Equal("BWPCLNT100/100/BWP/localhost/75000/EN/GUI=False", lCon.TraceInfoStringShort)
        Assert.Contains("AppServer         = localhost", lCon.TraceInfoStringLong)
        Assert.True(lCon.isUnicodeABAPStack)
        Assert.True(lCon.BWIsCustomerSystem)
        Assert.True(lCon.WithHTTP)
        Assert.False(lCon.CanChangePFCGRoles)
        ' CheckServerVersion is expected to pass when the server version is at least the argument:
        ' here 75000 against 70007.
        Assert.True(lCon.CheckServerVersion("70007"))
        Assert.Equal("5", lCon.CustomPropertyGet("ver_min_ana"))
        ' A property the system does not set reads as an empty string, not Nothing.
        Assert.Equal("", lCon.CustomPropertyGet("VER_MIN_WAD"))
    End Sub

    <Fact>
    Public Sub ReadTheSystemInformationOfA3xSystem()
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOn(Dest(1))

        Assert.Equal("BW3CLNT200/200/BW3/localhost/30B00/EN/GUI=True", lCon.TraceInfoStringShort)
        ' The release is the system attribute that the connector stub reads from its session's
        ' system entry.
        Assert.Equal("46C", lCon.Connection.SystemRelease)
        Assert.False(lCon.isUnicodeABAPStack)
        Assert.True(lCon.WADStartAuth)
        Assert.True(lCon.ShowFolders)
        Assert.Equal("https://localhost:44300", lCon.HttpsPrefix)
        Assert.Equal("", lCon.CustomPropertyGet("VER_MIN_ANA"))
    End Sub

    <Fact>
    Public Sub TextPoolIsRenewedForAnotherVersionOrLanguage()
        IsolatedFile("BExTextPool.xml", True)
        Assert.False(BExTextPool.IsCacheFileAvailable)
        CommunicationFactory.LogOn(Dest(1))
        Assert.True(BExTextPool.IsCacheFileAvailable)
        Assert.Contains("<TARGETID>SYSAPRL</TARGETID>", IsolatedFile("BExTextPool.xml"))

        ' Another server version, then only another language: each renews the file.
        CommunicationFactory.LogOn(Dest(0))
        Assert.DoesNotContain("SYSAPRL", IsolatedFile("BExTextPool.xml"))
        ' Same system and version as the logon before, but another user whose language is DE; the
        ' file must still be rewritten.
        CommunicationFactory.LogOn(Dest(0, "BEN", "Maple-3"))
        Assert.Contains("<Language>DE</Language>", IsolatedFile("BExTextPool.xml"))
    End Sub

    <Fact>
    Public Sub LogOffLogsTheControlOff()
        Dim lChanged As BExCommunicationEventArgs = Nothing
        ' LogOn without arguments goes through the logon control, so the connection exposes the
        ' control connection it used.
        Dim lControl As SAPLogonCtrl.Connection = CommunicationFactory.LogOn().ComConnection
        Dim lHandler As CommunicationFactory.MainConnectionChangedEventHandler = Sub(e) lChanged = e
        AddHandler CommunicationFactory.MainConnectionChanged, lHandler
        CommunicationFactory.LogOff()
        RemoveHandler CommunicationFactory.MainConnectionChanged, lHandler

        ' LogOff must also log the control connection off, which the stub then reports as "0".
        Assert.Equal("0", lControl.IsConnected)
        Assert.False(CommunicationFactory.Connected)
        Assert.Null(CommunicationFactory.SAPConnection)
        Assert.Null(lChanged.SAPConnection)
    End Sub

    <Fact>
    Public Sub LogOffAnotherConnection()
        Dim lOther As SAP.Connector.SAPConnection = CommunicationFactory.LogOn(Dest(1)).Connection
        Dim lCon As BExSAPConnection = CommunicationFactory.LogOn(Dest(0))
        ' Logs off only the first, non-main connection; the main one must stay.
        CommunicationFactory.LogOff(lOther)

        ' Once its session is gone, the connector stub answers ApplicationServer with an empty
        ' string.
        Assert.Equal("", lOther.ApplicationServer)
        Assert.Equal("localhost", lCon.Connection.ApplicationServer)
        Assert.Same(lCon, CommunicationFactory.SAPConnection)

        Dim lChanged As BExCommunicationEventArgs = Nothing
        Dim lHandler As CommunicationFactory.MainConnectionChangedEventHandler = Sub(e) lChanged = e
        AddHandler CommunicationFactory.MainConnectionChanged, lHandler
        ' Logging off the main connection's own connector object must clear SAPConnection and
        ' announce Nothing.
        CommunicationFactory.LogOff(lCon.Connection)
        RemoveHandler CommunicationFactory.MainConnectionChanged, lHandler
        Assert.False(CommunicationFactory.Connected)
        Assert.Null(CommunicationFactory.SAPConnection)
        Assert.Null(lChanged.SAPConnection)
    End Sub

    <Fact>
    Public Sub WorkWithoutABackEnd()
        Dim lFake As BExSAPConnection = CommunicationFactory.LogonFake()
        Assert.Same(lFake, CommunicationFactory.SAPConnection)
        ' The fake connection carries a fixed connection string but does not count as connected.
        Assert.Contains("ASHOST=appserver01.example", lFake.Connection.ConnectionString)
        Assert.False(CommunicationFactory.Connected)

        Dim lInfo As BExSAPConnection.MEMBERS
        ' With server version 41B00, the version checks below pass for 40A00 and fail for 70007;
        ' codepage 4102 is expected to count as Unicode.
        lInfo.SERVER_VERSION = "41B00"
        lInfo.DB_CODEPAGE = "4102"
        Dim lCon As BExSAPConnection = CommunicationFactory.SimulateSystem(Dest(0), lInfo)
        Assert.Same(lCon, CommunicationFactory.SAPConnection)
        Assert.True(lCon.CheckServerVersion("40A00"))
        Assert.False(lCon.CheckServerVersion("70007"))
        Assert.True(lCon.isUnicodeABAPStack)
        Assert.False(CommunicationFactory.Connected)
    End Sub

    <Theory>
    <InlineData("4103", True)>
    <InlineData("4105", False)>
    <InlineData("1100", False)>
    Public Sub UnicodeOnlyForTheFourUnicodeCodepages(ByVal iCodepage As String, ByVal iUnicode As Boolean)
        ' Only the codepage is set; the other fields of the structure keep their defaults.
        Dim lInfo As BExSAPConnection.MEMBERS
        lInfo.DB_CODEPAGE = iCodepage
        Assert.Equal(iUnicode, CommunicationFactory.SimulateSystem(Dest(0), lInfo).isUnicodeABAPStack)
    End Sub

    <Fact>
    Public Sub TellListenersAboutConnections()
        Dim lValid, lInvalid As BExCommunicationEventArgs
        Dim lOnValid As BExSAPConnection.NewValidConnectionEventHandler = Sub(e) lValid = e
        Dim lOnInvalid As BExSAPConnection.InvalidateConnectionEventHandler = Sub(e) lInvalid = e
        AddHandler BExSAPConnection.NewValidConnection, lOnValid
        AddHandler BExSAPConnection.InvalidateConnection, lOnInvalid
        ' The events are raised directly through the shared RaiseEvent_ methods, on a fake
        ' connection that needs no back end.
        Dim lCon As BExSAPConnection = BExSAPConnection.GenerateFakeConnection
        BExSAPConnection.RaiseEvent_NewValidConnection(lCon)
        BExSAPConnection.RaiseEvent_InvalidateConnection(lCon)
        ' Removed before the assertions so that a failure leaves no handler on the shared events.
        RemoveHandler BExSAPConnection.NewValidConnection, lOnValid
        RemoveHandler BExSAPConnection.InvalidateConnection, lOnInvalid

        Assert.Same(lCon, lValid.SAPConnection)
        Assert.Same(lCon, lInvalid.SAPConnection)
    End Sub
End Class
