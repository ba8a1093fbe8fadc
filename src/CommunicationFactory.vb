Imports com.sap.bi.et.common
Imports SAP.Connector

Imports System.Reflection
Imports System.Runtime.InteropServices

#Region "CommunicationFactory"
''' <summary>
''' Zentrale Fabrik für Anmeldung, Verbindung und Kommunikationsobjekte
''' </summary>
Public Class CommunicationFactory
    ''' <summary>
    ''' Chooses which proxy class the getters below create. Every successful LogOnOpen or
    ''' LogOnOpenUsingCOMConnection forces it back to RFC, whatever was set before.
    ''' </summary>
    Public Enum BExCommunicationMethod
        RFC
        File
        GUI
        SOAP
        Standalone
    End Enum

    ''' <summary>
    ''' Used by Prepare, PrepareLoader.PrepareExec and SetConnection. The values skip 7. RRY1 and
    ''' RS_ADOB match no case in PrepareExec or SetConnection, so passing them to either has no
    ''' effect.
    ''' </summary>
    Public Enum EnumFuncGroup
        RSAH = 1
        RZX0 = 2
        RZX2 = 3
        RSWAD = 4
        RRXWS = 5
        RRY1 = 6
        RS_ADOB = 8
        RSOBJS_RFC_INTERFACE = 9
        RSR_XLS_RFC = 10
        RS_BEX_REPORT_RFC = 11
        RS_MIME_BROWSER_RFC = 12
    End Enum


    ''' <summary>
    ''' Per-user logon preferences held in one shared structure. The shared constructor loads them
    ''' once, before any member is first used, and only Save writes them back, so property setters
    ''' alone change nothing on disk.
    ''' </summary>
    Public Class BExUserSettings

        ''' <summary>
        ''' XmlSerializer writes each public field of this structure as an element, so renaming a
        ''' field makes values saved under the old name stop loading.
        ''' </summary>
        Public Structure UserSettings
            Public LogOnWithGuiAttached As Boolean
            Public KeepStatInfo As Boolean
            <System.Xml.Serialization.XmlElement(IsNullable:=False)> Public DisplayMessagesAutomatically As Boolean
        End Structure
        ''' <summary>
        ''' Starts with all fields False and keeps those defaults when the settings file is missing
        ''' or cannot be deserialized.
        ''' </summary>
        Private Shared psUserSettings As UserSettings
        ''' <summary>
        ''' A shared constructor runs before the first access to any shared member, so every
        ''' property read already sees the loaded values.
        ''' </summary>
        Shared Sub New()
            LoadSettings()
        End Sub

        ''' <summary>
        ''' Opens BExCommunication.xml in the per-user, per-assembly isolated store, reads it into a
        ''' byte buffer and deserializes from a memory stream over that buffer. A missing file and
        ''' an InvalidOperationException, which XmlSerializer raises for malformed XML, are only
        ''' traced and leave the defaults. Any other exception escapes the shared constructor and
        ''' surfaces as a TypeInitializationException on first use of the class.
        ''' </summary>
        Private Shared Sub LoadSettings()
            Dim lSer As New System.Xml.Serialization.XmlSerializer(GetType(UserSettings))
            Dim lIsoStream As System.IO.IsolatedStorage.IsolatedStorageFileStream = Nothing
            Try
                lIsoStream = New System.IO.IsolatedStorage.IsolatedStorageFileStream("BExCommunication.xml", IO.FileMode.Open, IO.IsolatedStorage.IsolatedStorageFile.GetUserStoreForAssembly)
                ' A VB array bound is the upper index, so Length - 1 gives exactly Length bytes.
                ' An empty file gives bound -1 and an empty array, whose deserialization then
                ' fails with the handled InvalidOperationException.
                Dim lByte(lIsoStream.Length - 1) As Byte
                lIsoStream.Read(lByte, 0, lIsoStream.Length)
                Dim lMemStream As New System.IO.MemoryStream(lByte)
                psUserSettings = CType(lSer.Deserialize(lMemStream), UserSettings)
            Catch lEx As System.IO.FileNotFoundException
                System.Diagnostics.Trace.WriteLine("CommunicationFactory.UserSettings.LoadSettings: " & lEx.Message)
            Catch lEx As InvalidOperationException
                System.Diagnostics.Trace.WriteLine("CommunicationFactory.UserSettings.LoadSettings: " & lEx.Message)
            End Try
            ' The close sits after the Try so that it also runs after either handled exception.
            ' The stream is still Nothing when the open itself failed.
            If Not lIsoStream Is Nothing Then lIsoStream.Close()
        End Sub

        ''' <summary>
        ''' FileMode.Create truncates or creates the file, so it always holds only the current
        ''' snapshot. The logon methods call this before they try to connect, which means the
        ''' preference is stored even when the logon then fails.
        ''' </summary>
        Friend Shared Sub Save()
            Dim lSer As New System.Xml.Serialization.XmlSerializer(GetType(UserSettings))
            Dim lIsoStream As System.IO.IsolatedStorage.IsolatedStorageFileStream
            lIsoStream = New System.IO.IsolatedStorage.IsolatedStorageFileStream("BExCommunication.xml", IO.FileMode.Create, IO.IsolatedStorage.IsolatedStorageFile.GetUserStoreForAssembly)

            lSer.Serialize(lIsoStream, psUserSettings)
            lIsoStream.Close()
        End Sub


        ''' <summary>
        ''' The getter and setter work only on the in-memory copy. The logon methods set this value
        ''' and then call Save.
        ''' </summary>
        Public Shared Property LogOnWithGUIAttached() As Boolean
            Get
                Return psUserSettings.LogOnWithGuiAttached
            End Get
            Set(ByVal value As Boolean)
                psUserSettings.LogOnWithGuiAttached = value
            End Set
        End Property

        Public Shared Property KeepStatInfo() As Boolean
            Get
                Return psUserSettings.KeepStatInfo
            End Get
            Set(ByVal value As Boolean)
                psUserSettings.KeepStatInfo = value
            End Set
        End Property
        Public Shared Property DisplayMessagesAutomatically() As Boolean
            Get
                Return psUserSettings.DisplayMessagesAutomatically
            End Get
            Set(ByVal value As Boolean)
                psUserSettings.DisplayMessagesAutomatically = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' True after LogOnOpen has opened a connection, and after LogOnOpenUsingCOMConnection when the
    ''' connection reports an application server. False after LogOff, after any failed open, after
    ''' LogonFake and SimulateSystem, and when Nothing is assigned to SAPConnection.
    ''' </summary>
    Public Shared ReadOnly Property Connected() As Boolean
        Get
            Return msConnected
        End Get
    End Property

    Private Shared msConnected As Boolean = False

    Private Shared msConnectionStateChanged As Boolean = True

    ''' <summary>
    ''' Return codes from RFC calls. HandleSubRc treats only RfcErrorCall locally; every other value
    ''' leads to a query of the backend message buffer.
    ''' </summary>
    Public Enum CRfcError
        RfcErrorCall = 20000
        RfcErrorDuringReconnect = 20001
        RfcErrorAfterReconnect = 20002
    End Enum


    Private LogonControls As New Hashtable

    ''' <summary>
    ''' Assigning Nothing clears msConnected. Assigning a connection leaves msConnected as it was,
    ''' does not close the old connection and raises no MainConnectionChanged, unlike LogOff and the
    ''' logon methods.
    ''' </summary>
    Public Shared Property SAPConnection() As BExSAPConnection
        Get
            Return psConnection
        End Get
        Set(ByVal value As BExSAPConnection)
            psConnection = value
            If value Is Nothing Then
                msConnected = False
            End If
        End Set
    End Property

    Private Shared psConnection As BExSAPConnection
    Private Const gcRfcError As Short = -1
    ''' <summary>
    ''' One-letter message types compared in DisplayR3Messages against the MSGTY column of the
    ''' backend message table.
    ''' </summary>
    Private Const RBcMsgError As String = "E"
    Private Const RBcMsgWarning As String = "W"
    Private Const RBcMsgAbort As String = "A"
    Private Const RBcMsgInfo As String = "I"
    Private Const RBcMsgSuccess As String = "S"


    ''' <summary>
    ''' Holds the iKeepStatisticInfo flag passed to the last successful LogOnOpen or
    ''' LogOnOpenUsingCOMConnection. It is separate from BExUserSettings.KeepStatInfo, which only
    ''' records the preference.
    ''' </summary>
    Public Shared ReadOnly Property KeepStatisticInfo() As Boolean
        Get
            Return psKeepStatisticInfo
        End Get
    End Property

    Private Shared psKeepStatisticInfo As Boolean
    Private Shared psCommunicationMethod As BExCommunicationMethod
    ''' <summary>
    ''' Raised with the new connection after a successful open and with Nothing by LogOff. It is not
    ''' raised by failed logons, LogonFake, SimulateSystem or the SAPConnection setter.
    ''' </summary>
    Public Shared Event MainConnectionChanged(ByVal iArgs As BExCommunicationEventArgs)


    ''' <summary>
    ''' The setter goes through SetCommunicationMethod so that a change of method also resets the
    ''' cached proxies.
    ''' </summary>
    Public Shared Property CommunicationMethod() As BExCommunicationMethod
        Get
            Return psCommunicationMethod
        End Get
        Set(ByVal iMethod As BExCommunicationMethod)
            SetCommunicationMethod(iMethod)
        End Set
    End Property

    ''' <summary>
    ''' LOGON Routine, liefert die Connection zurück
    ''' </summary>
    ''' <param name="iForm">Form in der der Logon-Dialog angezeigt werden soll</param>
    ''' <param name="iWithGUI">true: Anmeldung mit Dialog</param>
    Public Overloads Shared Function LogOn(Optional ByVal iForm As Form = Nothing, Optional ByVal iWithGUI As Boolean = False) As BExSAPConnection
        ' Without a form, a fixed handle value of 1 is passed as the parent, the same value the
        ' Boolean overload uses when iWHND is omitted.
        If iForm Is Nothing Then
            Return LogOn(New IntPtr(1), iWithGUI)
        Else
            Return LogOn(iForm.Handle, iWithGUI)
        End If
    End Function
    ''' <summary>
    ''' Closes and forgets the main connection, then raises MainConnectionChanged with Nothing so
    ''' listeners can drop their references. Cached proxies keep the closed connection until their
    ''' next read; under RFC that read sees psConnection Nothing, which differs from the old one,
    ''' and rebinds the proxy to Nothing.
    ''' </summary>
    Public Overloads Shared Sub LogOff()
        If Not psConnection Is Nothing Then
            psConnection.Close()
        End If
        psConnection = Nothing
        msConnected = False
        msConnectionStateChanged = True
        RaiseEvent MainConnectionChanged(New BExCommunicationEventArgs(Nothing))
    End Sub


    ''' <summary>
    ''' LOGON über den Logon-Dialog mit Standard-Fensterhandle
    ''' </summary>
    ''' <param name="iWithGUI"></param>
    ''' <param name="iWHND"></param>
    ''' <param name="iKeepStatInfo">true: Kein Clear des Statistikbuffers nach dem Logon</param>
    ''' <returns></returns>
    Public Overloads Shared Function LogOn(ByVal iWithGUI As Boolean, Optional ByVal iWHND As Integer = 1, Optional ByVal iKeepStatInfo As Boolean = False, Optional ByRef eBackEndError As Boolean = False) As BExSAPConnection
        ' Widens the Integer handle to an IntPtr and forwards, so user settings, the logon control
        ' and eBackEndError behave exactly as in the IntPtr overload.
        Return LogOn(New IntPtr(iWHND), iWithGUI, iKeepStatInfo, eBackEndError)

    End Function

    ''' <summary>
    ''' LOGON anstossen: Zusätzlich wird das Ergebnis in der übergebenen Connection abgelegt
    ''' </summary>
    ''' <returns>true. Die Connection wurde korrekt hergestellt</returns>
    ''' <remarks>Die übergebene Connection enthält das Ergebnis</remarks>
    Public Overloads Shared Function LogOn(ByVal iComConnection As SAPLogonCtrl._CSAPLogonConnection) As BExSAPConnection
        ' The BExSAPConnection starts empty, built from a Nothing string, and receives its data
        ' from the already logged-on COM connection. Settings are not saved and SystemMessages is
        ' not called on this path.
        Dim lBExCon As New BExSAPConnection(CType(Nothing, String))
        Return LogOnOpenUsingCOMConnection(lBExCon, iComConnection)
    End Function

    ''' <summary>
    ''' Like the IntPtr LogOn, but it fills system, server, number, client, user, language and
    ''' optional SNC fields on the control before the logon. On a 4-byte process it may try twice.
    ''' It returns Nothing when the control does not report a connection, and it has no
    ''' eBackEndError output.
    ''' </summary>
    Public Shared Function LogOnWithParameters(ByVal iWHND As IntPtr, ByVal iWithGUI As Boolean, ByVal iUser As String, ByVal iSystemID As String, ByVal iAppServer As String, ByVal iSysNo As Long, ByVal iClient As String, ByVal iLanguage As String, ByVal iSNCName As String, ByVal iSNCQuality As String, Optional ByVal iKeepStatInfo As Boolean = False) As BExSAPConnection
        ' Declared as Object, so members such as Logon and isConnected are resolved at run time on
        ' the COM object.
        Dim CurControl, curObj As Object 'SAPLOGON_CONTROLLib.CInfoCtrl
        Dim lDest As New Destination
        Dim lRez As BExSAPConnection

        ' Preferences are written before the control is created, so they persist even if the logon
        ' below fails.
        BExUserSettings.LogOnWithGUIAttached = iWithGUI
        BExUserSettings.KeepStatInfo = iKeepStatInfo
        BExUserSettings.Save()

        BExTrace.WriteLine(System.Diagnostics.TraceLevel.Verbose, "$ Prior Creation of Logon Control")

        ' CreateObject finds the control by its registered ProgID and throws if it is not
        ' registered. The exception is not caught here.
        curObj = CreateObject("SAP.LogonControl.1")
        curObj.ApplicationName = "BEx"
        curObj.Enable3D()
        ' NewConnection yields the connection object that the following assignments configure and
        ' that Logon later connects.
        CurControl = curObj.NewConnection

        CurControl.System = iSystemID
        CurControl.ApplicationServer = iAppServer
        CurControl.SystemNumber = iSysNo
        CurControl.Client = iClient
        CurControl.User = iUser
        CurControl.Language = iLanguage
        ' An empty SNC name leaves the control's own SNC settings untouched.
        If iSNCName <> "" Then
            CurControl.SNC = True
            CurControl.SNCName = iSNCName
            CurControl.sncquality = iSNCQuality
        End If

        ' Maps the Boolean onto the control's 0/1 RfcWithDialog property.
        If iWithGUI Then
            CurControl.RfcWithDialog = 1
        Else
            CurControl.RfcWithDialog = 0
        End If
        BExTrace.WriteLine(System.Diagnostics.TraceLevel.Verbose, "$ Obtain Connection")

        ' IntPtr.Size is 4 in a 32-bit process, where the handle is passed as Int32. In a 64-bit
        ' process the IntPtr itself is passed.
        If IntPtr.Size = 4 Then
            BExTrace.WriteLine(System.Diagnostics.TraceLevel.Verbose, "$ Logon with 4-Byte Handle")
            CurControl.Logon(iWHND.ToInt32(), True)
            ' If the first logon (second argument True) does not connect, the logon is repeated
            ' with False. SNC is switched off for it only when no SNC name was given, so a logon
            ' asked for with SNC is never repeated unprotected. This second attempt exists only
            ' on the 4-byte branch; the 8-byte branch makes a single attempt.
            If CurControl.isconnected <> "1" Then
                If iSNCName = "" Then
                    CurControl.SNC = False
                    CurControl.SNCName = ""
                    CurControl.sncquality = ""
                End If
                CurControl.Logon(iWHND.ToInt32, False)
            End If
        Else
            BExTrace.WriteLine(System.Diagnostics.TraceLevel.Verbose, "$ Logon with 8-Byte Handle")
            BExTrace.WriteLine("64 Byte System, beware")
            CurControl.Logon(iWHND, False)
        End If


        ' The control reports its state as the string "1". For any other value no BExSAPConnection
        ' is built and Nothing is returned with no further detail.
        If CurControl.isConnected = "1" Then
            ' Ticks are 100-nanosecond units, so dividing by 10^6 traces tenths of a second:
            ' 25,000,000 ticks, which is 2.5 s, appears as 25.
            Dim lTicks As Long = Date.Now.Ticks
            ' The new connection is based on an empty Destination; its real connection data comes
            ' from the control's connection through SetCOMConnection.
            lRez = LogOnOpenUsingCOMConnection(New BExSAPConnection(lDest), CurControl, iKeepStatInfo)
            System.Diagnostics.Trace.WriteLine("CommunicationFactory.LogOn: " & (Date.Now.Ticks - lTicks) / 10 ^ 6)

            Return lRez
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Main interactive logon. A 0/1 flag on the control decides whether a dialog is used, and the
    ''' control's connection is then handed to LogOnOpenUsingCOMConnection. eBackEndError is True
    ''' only when the control connected but opening the backend connection failed. It is False both
    ''' on success and when the control itself reports no connection, so callers can tell the two
    ''' kinds of failure apart.
    ''' </summary>
    Public Overloads Shared Function LogOn(ByVal iWHND As IntPtr, ByVal iWithGUI As Boolean, Optional ByVal iKeepStatInfo As Boolean = False, Optional ByRef eBackEndError As Boolean = False) As BExSAPConnection
        Dim CurControl, curObj As Object
        Dim lDest As New Destination
        ' A ByRef argument can arrive holding the caller's old value, so it is cleared before any
        ' path can return.
        eBackEndError = False

        BExUserSettings.LogOnWithGUIAttached = iWithGUI
        BExUserSettings.KeepStatInfo = iKeepStatInfo
        BExUserSettings.Save()

        Dim lRez As BExSAPConnection
        BExTrace.WriteLine(System.Diagnostics.TraceLevel.Verbose, "$ Prior Creation of Logon Control")

        curObj = CreateObject("SAP.LogonControl.1")
        curObj.ApplicationName = "BEx"
        curObj.Enable3D()
        CurControl = curObj.NewConnection

        If iWithGUI Then
            CurControl.RfcWithDialog = 1
        Else
            CurControl.RfcWithDialog = 0
        End If
        BExTrace.WriteLine(System.Diagnostics.TraceLevel.Verbose, "$ Obtain Connection")

        If IntPtr.Size = 4 Then
            BExTrace.WriteLine(System.Diagnostics.TraceLevel.Verbose, "$ Logon with 4-Byte Handle")
            ' A single attempt with False as the second argument; only LogOnWithParameters repeats
            ' the logon.
            CurControl.Logon(iWHND.ToInt32, False)
        Else
            BExTrace.WriteLine(System.Diagnostics.TraceLevel.Verbose, "$ Logon with 8-Byte Handle")
            BExTrace.WriteLine("64 Byte System, beware")
            CurControl.Logon(iWHND, False)
        End If
        If CurControl.isConnected = "1" Then
            Dim lTicks As Long = Date.Now.Ticks
            ' Only this overload calls SystemMessages on the control, and it does so before the
            ' backend connection is opened.
            CurControl.SystemMessages()
            lRez = LogOnOpenUsingCOMConnection(New BExSAPConnection(lDest), CurControl, iKeepStatInfo)
            System.Diagnostics.Trace.WriteLine("CommunicationFactory.LogOn: " & (Date.Now.Ticks - lTicks) / 10 ^ 6)

            ' LogOnOpenUsingCOMConnection returns Nothing only from its catch block, which marks
            ' the failure as coming from the backend side.
            If lRez Is Nothing Then eBackEndError = True
            Return lRez
        Else
            eBackEndError = False
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Logon mit den gespeicherten Benutzereinstellungen
    ''' </summary>
    ''' <param name="iWHND">Handle des übergeordneten "Vaters"</param>
    ''' <returns>Connection oder Nichts bei Fehler</returns>
    Public Overloads Shared Function LogOn(ByVal iWHND As IntPtr) As BExSAPConnection
        ' Reuses the stored preferences, so a silent re-logon behaves like the user's last
        ' interactive one. eBackEndError cannot be read through this overload.
        Return LogOn(iWHND, BExUserSettings.LogOnWithGUIAttached, BExUserSettings.KeepStatInfo)
    End Function


    ''' <summary>
    ''' Logon mit vorbelegter Destination über das Logon-Control, ohne Benutzerdialog.
    ''' </summary>
    ''' <param name="iDest">Destination mit allen Verbindungsinformationen</param>
    ''' <returns>New Connection</returns>
    ''' <remarks>This command is dangerous because it does not perform significant checks. BE VERY VERY CAREFUL</remarks>
    Public Overloads Shared Function LogOnPreset(ByVal iDest As Destination, ByVal iWHND As IntPtr, Optional ByVal iWithGUI As Boolean = False) As BExSAPConnection
        Dim CurControl As SAPLogonCtrl.Connection
        Dim lDest As New Destination

        Dim lRez As BExSAPConnection
        'Default Parameters einsetzen
        Dim curObj As New SAPLogonCtrl.SAPLogonControlClass
        ' These defaults are set on the control before NewConnection, so the connection it creates
        ' starts from iDest's values.
        curObj.Language = iDest.Language
        curObj.Client = iDest.Client.ToString
        curObj.System = iDest.SAPSystemName
        curObj.MessageServer = iDest.MsgServerHost
        curObj.ApplicationServer = iDest.AppServerHost
        curObj.SystemNumber = iDest.SystemNumber

        curObj.Enabled = False
        curObj.Default = True
        CurControl = curObj.NewConnection

        If IntPtr.Size = 4 Then
            CurControl.Logon(iWHND.ToInt32, False)
        Else
            BExTrace.WriteLine("64 Byte System, beware")
            CurControl.Logon(iWHND, False)
        End If

        ' SAPGui is set only when a GUI is requested; otherwise the Destination keeps its default.
        If iWithGUI Then
            lDest.SAPGui = 1
        End If
        lDest.AppServerHost = CurControl.ApplicationServer
        lDest.SystemNumber = CShort(CurControl.SystemNumber)
        ' An empty ticket means the control holds no ticket, so user and password are used
        ' straight away.
        If CurControl.Ticket = "" Then
            lDest.Username = CurControl.User
            ' The control returns its password in encoded form; PasswordDecode turns it into the
            ' value that Destination.Password takes.
            lDest.Password = PasswordDecode(CurControl.Password)
            lRez = LogOnOpen(New BExSAPConnection(lDest))
        Else
            lDest.MySAP_SSO2 = CurControl.Ticket
            lRez = LogOnOpen(New BExSAPConnection(lDest))
            ' LogOnOpen clears msConnected when it fails, so a rejected ticket leads to a second
            ' LogOnOpen with user and password. For example, a failing ticket gives Connected
            ' False, and the retry clears MySAP_SSO2 so that only the password credentials remain.
            If Not Connected Then
                lDest.MySAP_SSO2 = ""
                lDest.Username = CurControl.User
                lDest.Password = PasswordDecode(CurControl.Password)
                lRez = LogOnOpen(New BExSAPConnection(lDest))
            End If
        End If

        ' The control's own session ends here, after its data has been copied into lDest,
        ' whichever branch ran and whether or not the open succeeded.
        CurControl.Logoff()

        Return lRez
    End Function

    ''' <summary>
    ''' Öffnet eine Verbindung mit bereits vorhandenen Logon-Informationen ohne Benutzerdialog
    ''' </summary>
    ''' <param name="iDest">Enthält die Verbindungs-Information</param>
    ''' <returns>BExSAPConnection enthält Verbindungsdaten nach Abschluss</returns>
    Public Overloads Shared Function LogOn(ByVal iDest As Destination) As BExSAPConnection

        ' No logon control, no dialog and no settings save: iDest must already hold everything the
        ' open needs. The result is Nothing on failure.
        Return LogOnOpen(New BExSAPConnection(iDest))

    End Function

    ''' <summary>
    ''' Öffnet eine Verbindung anhand eines Connection-Strings
    ''' </summary>
    ''' <param name="iConnString">Connection-String</param>
    Public Overloads Shared Sub LogOn(ByVal iConnString As String)

        ' The returned connection is discarded; callers find out the outcome through Connected or
        ' SAPConnection.
        LogOnOpen(New BExSAPConnection(iConnString))

    End Sub

    ''' <summary>
    ''' Logoff der Verbindung
    ''' </summary>
    ''' <param name="iSAPConnection">Verbindung, die geschlossen werden soll</param>
    Public Overloads Shared Sub LogOff(ByVal iSAPConnection As SAPConnection)

        ' The ?. operator gives Nothing when there is no main connection. If iSAPConnection is
        ' also Nothing, the Is test is True and the full LogOff runs; a non-main connection goes
        ' to the Else branch.
        If iSAPConnection Is psConnection?.Connection Then
            LogOff()
        Else
            ' A connection other than the main one is closed and disposed directly, with no event
            ' and no change to the shared state.
            iSAPConnection.Close()
            iSAPConnection.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Erzeugt eine Schein-Verbindung ohne Anmeldung am System
    ''' </summary>
    ''' <returns></returns>
    Public Overloads Shared Function LogonFake() As BExSAPConnection
        ' Replaces the main connection without closing the previous one and without raising
        ' MainConnectionChanged; Connected stays False for the fake connection.
        psConnection = BExSAPConnection.GenerateFakeConnection()
        msConnected = False

        Return psConnection
    End Function

    ''' <summary>
    ''' Öffnet die Verbindung, die über Parameter bzw. andere Quellen
    ''' geöffnet wurde
    ''' </summary>
    ''' <param name="iConnection">Connection, die als SAP-Connection geöffnet werden soll</param>
    ''' <returns>iConnection</returns>
    Private Overloads Shared Function LogOnOpen(ByVal iConnection As BExSAPConnection, Optional ByVal iKeepStatisticInfo As Boolean = False) As BExSAPConnection
        ' Common end of the Destination and connection-string logons. The new connection becomes
        ' psConnection before Open and ObtainSystemInformationandCheckVersion run, so getters
        ' reached during those calls already bind to it. On an ordinary exception the previous
        ' connection is restored, msConnected is cleared and Nothing is returned.
        Dim lOldConnection As BExSAPConnection

        Try
            BExTrace.WriteLine(TraceLevel.Info, "$ Logon using iConnection " & iConnection.Connection.ConnectionString)

            lOldConnection = psConnection
            psConnection = iConnection
            iConnection.Open()
            msConnected = True
            ' Set directly instead of through SetCommunicationMethod, so cached proxies are not
            ' cleared; they are rebound on their next read because psConnection has changed.
            psCommunicationMethod = BExCommunicationMethod.RFC
            iConnection.ObtainSystemInformationandCheckVersion(Nothing, iKeepStatisticInfo)

            psKeepStatisticInfo = iKeepStatisticInfo

            BExTrace.WriteLine(TraceLevel.Info, "$ Successfully obtained connection " & iConnection.Connection.ConnectionString)
        Catch threadAbortEx As System.Threading.ThreadAbortException
            Throw threadAbortEx
        Catch threadInterruptedEx As System.Threading.ThreadInterruptedException
            Throw threadInterruptedEx
        Catch lEx As Exception
            BExTrace.WriteException("$Logon", lEx)
            iConnection = Nothing
            psConnection = lOldConnection
            msConnected = False

            Return Nothing
        End Try
        ' Raised outside the Try, so an exception thrown by a handler reaches the caller after the
        ' new connection has already been stored.
        RaiseEvent MainConnectionChanged(New BExCommunicationEventArgs(iConnection))

        Return iConnection
    End Function

    ''' <summary>
    ''' Erzeugt eine Verbindung, die mit einer bereits bestehenden Verbindung (iComConnection) geöffnet wird
    ''' </summary>
    ''' <param name="iConnection">Noch nicht geöffnete Verbindung (Ziel des Connection-Aufbaus)</param>
    ''' <param name="iComConnection">Quelle des Connection-Aufbaus</param>
    ''' <returns></returns>
    Private Overloads Shared Function LogOnOpenUsingCOMConnection(ByVal iConnection As BExSAPConnection, ByVal iComConnection As SAPLogonCtrl._CSAPLogonConnection, Optional ByVal iKeepStatisticInfo As Boolean = False) As BExSAPConnection
        ' Takes over a connection that the logon control has already opened: SetCOMConnection
        ' replaces Open. msConnected depends only on the application server being non-empty. With
        ' an empty server the connection is still stored, system information is still fetched and
        ' the event is still raised, yet Connected reports False.
        Dim lTicks As Long
        Dim lOldConnection As BExSAPConnection = psConnection
        Try
            BExTrace.WriteLine(TraceLevel.Info, "$ Logon using iConnection " & iConnection.Connection.ConnectionString)
            iConnection.SetCOMConnection(iComConnection)
            psConnection = iConnection
            If iConnection.Connection.ApplicationServer <> "" Then
                msConnected = True
            Else
                msConnected = False
            End If
            psCommunicationMethod = BExCommunicationMethod.RFC
            lTicks = Date.Now.Ticks
            iConnection.ObtainSystemInformationandCheckVersion(Nothing, iKeepStatisticInfo)
            ' The cost of ObtainSystemInformationandCheckVersion alone, in tenths of a second, as
            ' in LogOn.
            System.Diagnostics.Trace.WriteLine("CommunicationFactory.LogOnUsingComConnection (ObtainSystemInfo)): " & (Date.Now.Ticks() - lTicks) / 10 ^ 6)
            psKeepStatisticInfo = iKeepStatisticInfo

            BExTrace.WriteLine(TraceLevel.Info, "$ Successfully obtained connection " & iConnection.Connection.ConnectionString)
            BExTrace.WriteLine(TraceLevel.Info, "$ Connection Information=" & iConnection.TraceInfoStringLong)
        Catch lEx As Exception
            System.Diagnostics.Trace.WriteLine("CommunicationFactory.LogOnUsingComConnection-01: " & lEx.Message & vbCr & lEx.StackTrace)
            BExTrace.WriteException("$Logon", lEx)
            iConnection = Nothing
            ' As in LogOnOpen, the previous main connection becomes current again.
            psConnection = lOldConnection
            msConnected = False
            Return Nothing
        End Try
        ' Event handlers are timed separately, because listeners reacting to the new connection
        ' run synchronously before this method returns.
        lTicks = Date.Now.Ticks
        RaiseEvent MainConnectionChanged(New BExCommunicationEventArgs(iConnection))
        System.Diagnostics.Trace.WriteLine("CommunicationFactory.LogOnUsingComConnection (MainConnectionChangedEvent)): " & (Date.Now.Ticks() - lTicks) / 10 ^ 6)

        Return iConnection

    End Function

    ''' <summary>
    ''' Erlaubt die Verbindung zu einem anderen Kommunikationstyp: RFC/gui/File/soap
    ''' </summary>
    ''' <param name="iMethod">Kommunikationsmethode</param>
    Public Shared Sub SetCommunicationMethod(ByVal iMethod As BExCommunicationMethod)
        ' Only a real change clears the caches, so setting the same method keeps the existing
        ' proxies. psRSBOLAP_BICS_CONSUMER, psRSBOLAP_BICS and psSUNI are not cleared here.
        If iMethod <> psCommunicationMethod Then
            psRZX0 = Nothing
            psRZX2 = Nothing
            psRSWAD = Nothing
            psRRXWS = Nothing
            psRSAH = Nothing
            psRSR_XLS_RFC = Nothing
            psRSOBJS_RFC_INTERFACE = Nothing
            psRS_BEX_REPORT_RFC = Nothing
            psRS_MIME_BROWSER_RFC = Nothing
        End If
        psCommunicationMethod = iMethod
    End Sub

    ''' <summary>
    ''' Bereitet die Funktionsgruppen in einem Hintergrund-Thread vor
    ''' </summary>
    ''' <param name="iFGroups">Gruppen, deren Funktionsbausteine vorbereitet werden</param>
    Public Shared Sub Prepare(ByVal iFGroups() As EnumFuncGroup, Optional ByVal iThreadPriority As System.Threading.ThreadPriority = System.Threading.ThreadPriority.Lowest)
        Dim lIns As PrepareLoader
        lIns = New PrepareLoader
        lIns.fFunctionGroups = iFGroups
        Dim lLoaderThread As System.Threading.Thread
        Try
            lLoaderThread = New System.Threading.Thread(AddressOf lIns.PrepareExec)
        Catch lEx As Exception
            MsgBox("threadcreation: " & lEx.Message)
        End Try
        lLoaderThread.Name = "PrepareRFC"
        Try
            lLoaderThread.IsBackground = True
            lLoaderThread.Priority = iThreadPriority
            lLoaderThread.Start()
        Catch lEx As Exception
            MsgBox("treadsetpriority: " & lEx.Message)
        End Try
    End Sub

    Public Shared Sub PrepareWAD()
        ' The RS_ADOB and RRY1 entries match no case in PrepareExec, so only the other five groups
        ' are actually prepared.
        Prepare(New EnumFuncGroup() {EnumFuncGroup.RZX0, EnumFuncGroup.RSWAD, EnumFuncGroup.RS_ADOB, _
            EnumFuncGroup.RRXWS, EnumFuncGroup.RRY1, EnumFuncGroup.RSAH, EnumFuncGroup.RZX2})
    End Sub
    Public Shared Sub PrepareTW()
        ' Same as PrepareWAD without RSWAD and RS_ADOB.
        Prepare(New EnumFuncGroup() {EnumFuncGroup.RZX0, EnumFuncGroup.RRXWS, EnumFuncGroup.RRY1, EnumFuncGroup.RSAH, EnumFuncGroup.RZX2})
    End Sub


#Region "Communication Method Independent Section (New)"

    ''' <summary>
    ''' An instance method that pushes the current main connection into the proxies of the listed
    ''' groups. Each getter read already rebinds to psConnection, so the assignment sets the same
    ''' reference again; a getter that does not support the current method throws before that. RRY1,
    ''' RS_ADOB, RS_BEX_REPORT_RFC and RS_MIME_BROWSER_RFC match no case and are skipped.
    ''' </summary>
    Public Sub SetConnection(ByVal iFGroups() As CommunicationFactory.EnumFuncGroup)
        For Each lFGroup As CommunicationFactory.EnumFuncGroup In iFGroups
            Select Case lFGroup
                Case EnumFuncGroup.RRXWS
                    RRXWS.SAPConnection = psConnection
                Case EnumFuncGroup.RSAH
                    RSAH.SAPConnection = psConnection
                Case EnumFuncGroup.RZX0
                    RZX0.SAPConnection = psConnection
                Case EnumFuncGroup.RZX2
                    RZX2.SAPConnection = psConnection
                Case EnumFuncGroup.RSWAD
                    RSWAD.SAPConnection = psConnection
                Case EnumFuncGroup.RSOBJS_RFC_INTERFACE
                    RSOBJS_RFC_INTERFACE.SAPConnection = psConnection
                Case EnumFuncGroup.RSR_XLS_RFC
                    RSR_XLS_RFC.SAPConnection = psConnection
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Cached proxy behind RSR_XLS_RFC; SetCommunicationMethod clears it when the method changes.
    ''' </summary>
    Private Shared psRSR_XLS_RFC As IRSR_XLS_RFC
    ''' <summary>
    ''' Proxy-Objekt für Excel-Layout-Generierung - steuerbar über Enumeration
    ''' </summary>
    Public Shared ReadOnly Property RSR_XLS_RFC() As IRSR_XLS_RFC
        Get
            ' As in RZX0, the cached proxy is rebound whenever psConnection has been replaced.
            If psRSR_XLS_RFC Is Nothing OrElse psRSR_XLS_RFC.SAPConnection IsNot psConnection Then
                ' Only RFC is supported; every other method throws. Once bound, a read with an
                ' unchanged connection skips this Select entirely, so the method is checked only
                ' when the cache is empty or the connection has changed.
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RRY1")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RRY1")
                    Case BExCommunicationMethod.RFC
                        If psRSR_XLS_RFC Is Nothing Then
                            psRSR_XLS_RFC = New RSR_XLS_RFCrfc
                        End If
                        psRSR_XLS_RFC.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RRY1")
                    Case BExCommunicationMethod.Standalone
                        Throw New ExceptionMethodNotSupported("GUI", "RRY1")
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RRY1")
                End Select
            End If

            Return psRSR_XLS_RFC
        End Get

    End Property

    ''' <summary>
    ''' SetCommunicationMethod does not reset this cache, so after a method switch with psConnection
    ''' unchanged the getter keeps returning the cached RFC instance without reaching the Select.
    ''' </summary>
    Private Shared psRSBOLAP_BICS_CONSUMER As IRSBOLAP_BICS_CONSUMER
    Public Shared ReadOnly Property RSBOLAP_BICS_CONSUMER() As IRSBOLAP_BICS_CONSUMER
        Get
            If psRSBOLAP_BICS_CONSUMER Is Nothing OrElse psRSBOLAP_BICS_CONSUMER.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RSBOLAP_BICS_CONSUMER")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RSBOLAP_BICS_CONSUMER")
                    Case BExCommunicationMethod.RFC
                        If psRSBOLAP_BICS_CONSUMER Is Nothing Then
                            psRSBOLAP_BICS_CONSUMER = New RSBOLAP_BICS_CONSUMERrfc
                        End If
                        psRSBOLAP_BICS_CONSUMER.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RSBOLAP_BICS_CONSUMER")
                    Case BExCommunicationMethod.Standalone
                        Throw New ExceptionMethodNotSupported("GUI", "RSBOLAP_BICS_CONSUMER")
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RSBOLAP_BICS_CONSUMER")
                End Select
            End If

            Return psRSBOLAP_BICS_CONSUMER
        End Get

    End Property

    ''' <summary>
    ''' Built and rebound like RSBOLAP_BICS_CONSUMER and, like it, not reset by
    ''' SetCommunicationMethod; only RFC creates an instance.
    ''' </summary>
    Private Shared psRSBOLAP_BICS As IRSBOLAP_BICS
    Public Shared ReadOnly Property RSBOLAP_BICS() As IRSBOLAP_BICS
        Get
            If psRSBOLAP_BICS Is Nothing OrElse psRSBOLAP_BICS.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RSBOLAP_BICS_CONSUMER")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RSBOLAP_BICS_CONSUMER")
                    Case BExCommunicationMethod.RFC
                        If psRSBOLAP_BICS Is Nothing Then
                            psRSBOLAP_BICS = New RSBOLAP_BICSrfc
                        End If
                        psRSBOLAP_BICS.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RSBOLAP_BICS_CONSUMER")
                    Case BExCommunicationMethod.Standalone
                        Throw New ExceptionMethodNotSupported("GUI", "RSBOLAP_BICS_CONSUMER")
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RSBOLAP_BICS_CONSUMER")
                End Select
            End If

            Return psRSBOLAP_BICS
        End Get

    End Property

    ''' <summary>
    ''' Only RFC creates an instance; a new main connection rebinds the existing one instead of
    ''' building another.
    ''' </summary>
    Private Shared psRS_BEX_REPORT_RFC As IRS_BEX_REPORT_RFC
    Public Shared ReadOnly Property RS_BEX_REPORT_RFC() As IRS_BEX_REPORT_RFC
        Get
            If psRS_BEX_REPORT_RFC Is Nothing OrElse psRS_BEX_REPORT_RFC.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RS_BEX_REPORT")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RS_BEX_REPORT_RFC")
                    Case BExCommunicationMethod.RFC
                        If psRS_BEX_REPORT_RFC Is Nothing Then
                            psRS_BEX_REPORT_RFC = New RS_BEX_REPORT_RFCrfc
                        End If
                        psRS_BEX_REPORT_RFC.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RS_BEX_REPORT_RFC")
                    Case BExCommunicationMethod.Standalone
                        Throw New ExceptionMethodNotSupported("GUI", "RS_BEX_REPORT_RFC")
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RS_BEX_REPORT_RFC")
                End Select
            End If

            Return psRS_BEX_REPORT_RFC
        End Get

    End Property

    ''' <summary>
    ''' The property name drops the _RFC suffix of its field; only RFC creates an instance.
    ''' </summary>
    Private Shared psRS_MIME_BROWSER_RFC As IRS_MIME_BROWSER_RFC
    Public Shared ReadOnly Property RS_MIME_BROWSER() As IRS_MIME_BROWSER_RFC
        Get
            If psRS_MIME_BROWSER_RFC Is Nothing OrElse psRS_MIME_BROWSER_RFC.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RS_MIME_BROWSER")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RS_MIME_BROWSER_RFC")
                    Case BExCommunicationMethod.RFC
                        If psRS_MIME_BROWSER_RFC Is Nothing Then
                            psRS_MIME_BROWSER_RFC = New RS_MIME_BROWSER_RFCrfc
                        End If
                        psRS_MIME_BROWSER_RFC.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RS_MIME_BROWSER_RFC")
                    Case BExCommunicationMethod.Standalone
                        Throw New ExceptionMethodNotSupported("GUI", "RS_MIME_BROWSER_RFC")
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RS_MIME_BROWSER_RFC")
                End Select
            End If
            Return psRS_MIME_BROWSER_RFC
        End Get
    End Property

    Private Shared psRZX0 As IRZX0
    Public Shared ReadOnly Property RZX0() As IRZX0
        Get
            ' Like the other getters, this one also rebinds the cached proxy whenever
            ' psConnection has been replaced since the last access. The cached instance is
            ' reused and only its SAPConnection changes.
            If psRZX0 Is Nothing OrElse psRZX0.SAPConnection IsNot psConnection Then
                ' SetCommunicationMethod always clears psRZX0 on a change, so the Is Nothing tests
                ' in each branch create an instance of the class that matches the current method.
                ' File and GUI instances are never given SAPConnection here; RFC and Standalone
                ' instances are.
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        If psRZX0 Is Nothing Then
                            psRZX0 = New RZX0file
                        End If
                    Case BExCommunicationMethod.GUI
                        If psRZX0 Is Nothing Then
                            psRZX0 = New RZX0gui
                        End If
                    Case BExCommunicationMethod.RFC
                        If psRZX0 Is Nothing Then
                            psRZX0 = New RZX0rfc
                        End If
                        psRZX0.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RZX0")
                    Case BExCommunicationMethod.Standalone
                        If psRZX0 Is Nothing Then
                            psRZX0 = New RZX0standalone
                        End If
                        psRZX0.SAPConnection = psConnection
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RZX0")
                End Select
            End If
            Return psRZX0
        End Get
    End Property

    ''' <summary>
    ''' Only RFC is supported; any other method, including File and GUI, throws through Case Else.
    ''' </summary>
    Private Shared psRSOBJS_RFC_INTERFACE As IRSOBJS_RFC_INTERFACE
    Public Shared ReadOnly Property RSOBJS_RFC_INTERFACE() As IRSOBJS_RFC_INTERFACE
        Get
            If psRSOBJS_RFC_INTERFACE Is Nothing OrElse psRSOBJS_RFC_INTERFACE.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.RFC
                        If psRSOBJS_RFC_INTERFACE Is Nothing Then
                            psRSOBJS_RFC_INTERFACE = New RSOBJS_RFC_INTERFACErfc
                        End If
                        psRSOBJS_RFC_INTERFACE.SAPConnection = psConnection
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RSOBJS_RFC_INTERFACE")
                End Select
            End If
            Return psRSOBJS_RFC_INTERFACE
        End Get
    End Property
    Private Shared psRRXWS As IRRXWS
    Public Shared ReadOnly Property RRXWS() As IRRXWS
        Get
            ' RFC and Standalone each build their own class and bind it to psConnection; File, GUI
            ' and SOAP throw.
            If psRRXWS Is Nothing OrElse psRRXWS.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RRXWS")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RRXWS")
                    Case BExCommunicationMethod.RFC
                        If psRRXWS Is Nothing Then
                            psRRXWS = New RRXWSrfc
                        End If
                        psRRXWS.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RRXWS")
                    Case BExCommunicationMethod.Standalone
                        If psRRXWS Is Nothing Then
                            psRRXWS = New RRXWSstandalone
                        End If
                        psRRXWS.SAPConnection = psConnection
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RRXWS")
                End Select
            End If

            Return psRRXWS
        End Get

    End Property

    Private Shared psRZX2 As IRZX2
    Public Shared ReadOnly Property RZX2() As IRZX2
        Get
            ' Same pattern as RRXWS: RFC and Standalone are supported, each bound to the current
            ' main connection.
            If psRZX2 Is Nothing OrElse psRZX2.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RZX2")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RZX2")
                    Case BExCommunicationMethod.RFC
                        If psRZX2 Is Nothing Then
                            psRZX2 = New RZX2rfc
                        End If
                        psRZX2.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RZX2")
                    Case BExCommunicationMethod.Standalone
                        If psRZX2 Is Nothing Then
                            psRZX2 = New RZX2standalone
                        End If
                        psRZX2.SAPConnection = psConnection
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RZX2")
                End Select
            End If

            Return psRZX2
        End Get

    End Property

    Private Shared psRSWAD As IRSWAD
    Public Shared ReadOnly Property RSWAD() As IRSWAD
        Get
            ' RFC creates and binds an RSWADrfc; File, GUI and SOAP throw.
            If psRSWAD Is Nothing OrElse psRSWAD.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RSWAD")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RSWAD")
                    Case BExCommunicationMethod.RFC
                        If psRSWAD Is Nothing Then
                            psRSWAD = New RSWADrfc
                        End If
                        psRSWAD.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RSWAD")
                    Case BExCommunicationMethod.Standalone
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RSWAD")
                End Select
            End If
            Return psRSWAD
        End Get
    End Property

    Private Shared psRSAH As IRSAH
    Public Shared ReadOnly Property RSAH() As IRSAH
        Get
            ' Only RFC creates an instance. Standalone has no case of its own, so it falls through
            ' to Case Else and throws.
            If psRSAH Is Nothing OrElse psRSAH.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "RZX2")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "RZX2")
                    Case BExCommunicationMethod.RFC
                        If psRSAH Is Nothing Then
                            psRSAH = New RSAHrfc
                        End If
                        psRSAH.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "RSAH")
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "RSAH")
                End Select
            End If
            Return psRSAH
        End Get
    End Property

    ''' <summary>
    ''' Friend, so only code in this assembly reaches this proxy. It is not reset by
    ''' SetCommunicationMethod.
    ''' </summary>
    Private Shared psSUNI As ISUNI
    Friend Shared ReadOnly Property SUNI() As ISUNI
        Get
            If psSUNI Is Nothing OrElse psSUNI.SAPConnection IsNot psConnection Then
                Select Case psCommunicationMethod
                    Case BExCommunicationMethod.File
                        Throw New ExceptionMethodNotSupported("File", "SUNI")
                    Case BExCommunicationMethod.GUI
                        Throw New ExceptionMethodNotSupported("GUI", "SUNI")
                    Case BExCommunicationMethod.RFC
                        ' The traced time covers the construction of SUNIrfc, when one is needed,
                        ' in tenths of a second.
                        Dim lTicks As Long = Date.Now.Ticks
                        If psSUNI Is Nothing Then
                            psSUNI = New SUNIrfc
                        End If
                        System.Diagnostics.Trace.WriteLine("SUNI Const: " & (Date.Now.Ticks - lTicks) / 10 ^ 6)
                        psSUNI.SAPConnection = psConnection
                    Case BExCommunicationMethod.SOAP
                        Throw New ExceptionMethodNotSupported("Soap", "SUNI")
                    Case BExCommunicationMethod.Standalone
                    Case Else
                        Throw New ExceptionMethodNotSupported("<other>", "SUNI")
                End Select
            End If
            Return psSUNI
        End Get
    End Property

#End Region


#Region "Communication Method Independent Section (Old)"

    ''' <summary>
    ''' Entschlüsselt das Kennwort aus dem Logon-Control
    ''' </summary>
    ''' <param name="iString">Verschlüsseltes Kennwort</param>
    ''' <returns>Kennwort im Klartext</returns>
    Private Shared Function PasswordDecode(ByVal iString As String) As String
        Dim lPos As Integer
        Dim lCode As Integer
        Dim lRez As String
        Do While iString.Length - 1 > lPos
            lCode = (Asc(iString.Chars(lPos + 1)) - 48) * 100 + (Asc(iString.Chars(lPos + 2)) - 48) * 10 + (Asc(iString.Chars(lPos + 3)) - 48)
            ' Appending to a Nothing string works in VB as if it were empty. An input with fewer
            ' than two characters never enters the loop and returns Nothing.
            lRez &= Chr(lCode - 48 - lPos \ 3)
            lPos += 3
        Loop
        Return lRez
    End Function

    ''' <summary>
    ''' handeled Übersetzungen der RFC-Fehlermeldung
    ''' </summary>
    ''' <param name="iSubrc">Einsprungparameter vom RFC-Baustein</param>
    ''' <param name="iMsgTitle">Titel der Fehlermeldung (MsgBox)</param>
    ''' <param name="eIsError">Eigentlicher Ergebnisparameter der Funktion</param>
    ''' <remarks>Die letzte Fehlermeldung im internen System aus dem Error Buffer anzeigen</remarks>
    Public Shared Sub HandleSubRc(ByVal iSubrc As Integer, ByVal iMsgTitle As String, ByRef eIsError As Boolean)
        Dim lMessage As String

        Select Case iSubrc
            Case CRfcError.RfcErrorCall
                lMessage = "Operation failed! No detailed error information from backend available"
                MsgBox(lMessage, MsgBoxStyle.Critical, iMsgTitle)
                eIsError = True
            Case Else
                DisplayR3Messages(iMsgTitle, eIsError)
        End Select
    End Sub

    ''' <summary>Frage die R/3 Fehlermeldungen ab und werte diese aus</summary>
    ''' <param name="eIsError">
    '''  <para>
    '''   <br>True: </br> Fehler aufgetreten
    '''   </para> 
    '''  <para>
    '''   <br>False: </br> Kein Fehler 
    '''   </para> 
    ''' </param>
    ''' <remarks>
    '''  <para><B>Hinweis</B> Wird als interne Funktion benötigt, um die abgesetzten
    '''  Funktionen auszuwerten</para>
    ''' </remarks>
    Private Shared Sub DisplayR3Messages(ByVal iMsgTitle As String, ByRef eIsError As Boolean)
        ' Reads the backend messages through the RZX0 getter, so it depends on the current
        ' communication method and throws where RZX0 is not supported. Only the last row of the
        ' returned table is shown. A failed read or an empty table falls back to a generic error
        ' of type E.
        Dim lMessage, lMsgType, lMsgNr, lMsgClass As String
        Dim lSubrc As Integer
        Dim lMsgTab As com.sap.bi.et.Communication.RZX0.RRX_MESGTable
        'Abfragen der R/3-Fehlermeldungen

        RZX0.rszxMessagesGet("1", lMsgTab, lSubrc)

        If lSubrc = 0 And Not lMsgTab Is Nothing Then
            If lMsgTab.Count > 0 Then
                With lMsgTab(lMsgTab.Count - 1)
                    lMsgClass = .ARBGB
                    lMsgNr = .TXTNR
                    lMsgType = .MSGTY
                    lMessage &= .TEXT
                End With
            End If
        End If
        ' An empty type covers a non-zero return code, a Nothing table, an empty table and a row
        ' without MSGTY. All of them end as an exclamation box with the generic text and eIsError
        ' True.
        If Len(lMsgType) = 0 Then
            lMsgType = RBcMsgError
            lMessage = "Operation failed! No detailed error information from backend available"
        End If

        'Nachbehandlung der SAP-Message.
        Select Case lMsgType
            Case RBcMsgAbort
                MsgBox(lMessage, MsgBoxStyle.Critical, iMsgTitle)
                eIsError = True
            Case RBcMsgError
                MsgBox(lMessage, MsgBoxStyle.Exclamation, iMsgTitle)
                eIsError = True
            Case RBcMsgWarning, RBcMsgSuccess, RBcMsgInfo
                eIsError = False
                MsgBox(lMessage, MsgBoxStyle.Information, iMsgTitle)
            Case Else
                MsgBox("Invalid error message type!", MsgBoxStyle.Critical)
        End Select

    End Sub

#End Region

    ''' <summary>
    ''' A Shared event can only be raised inside its declaring class, so other classes in the
    ''' assembly go through RaiseRFCStarted and RaiseRFCEnded.
    ''' </summary>
    Public Shared Event RFCStarted(ByVal iName As String, ByVal iTag As Object)
    Public Shared Event RFCEnded(ByVal iName As String, ByVal iTag As Object)

    ''' <summary>
    ''' Carries the group list to the worker thread. PrepareExec builds a short-lived RFC proxy per
    ''' group and calls its InitPrepare, or calls the shared Prepare for RS_BEX_REPORT_RFC and
    ''' RS_MIME_BROWSER_RFC. None of these instances are stored in the shared proxy caches, and
    ''' groups with no case are skipped.
    ''' </summary>
    Private Class PrepareLoader
        Friend fFunctionGroups() As EnumFuncGroup
        Sub PrepareExec()
            BExTrace.WriteLine("$ Load Started")
            For Each lFunctionGroupEnum As CommunicationFactory.EnumFuncGroup In fFunctionGroups
                Select Case lFunctionGroupEnum
                    Case EnumFuncGroup.RRXWS
                        Dim lRRXWS As New RRXWSrfc
                        lRRXWS.InitPrepare()
                    Case EnumFuncGroup.RSAH
                        Dim lRSAH As New RSAHrfc
                        lRSAH.InitPrepare()
                    Case EnumFuncGroup.RZX0
                        Dim lRZX0 As New RZX0rfc
                        lRZX0.InitPrepare()
                    Case EnumFuncGroup.RZX2
                        Dim lRZX2 As New RZX2rfc
                        lRZX2.InitPrepare()
                    Case EnumFuncGroup.RSWAD
                        Dim lRSWAD As New RSWADrfc
                        lRSWAD.InitPrepare()
                    Case EnumFuncGroup.RSOBJS_RFC_INTERFACE
                        Dim lRSOBJS_RFC_INTERFACE As New RSOBJS_RFC_INTERFACErfc()
                    Case EnumFuncGroup.RSR_XLS_RFC
                        Dim lRSR_XLS_RFC As New RSR_XLS_RFCrfc()
                        lRSR_XLS_RFC.InitPrepare()
                    Case EnumFuncGroup.RS_BEX_REPORT_RFC
                        Dim lRS_BEX_REPORT_RFC As New RS_BEX_REPORT_RFCrfc
                        RS_BEX_REPORT_RFCrfc.Prepare()
                    Case EnumFuncGroup.RS_MIME_BROWSER_RFC
                        Dim lRS_MIME_BROWSER_RFC As New RS_MIME_BROWSER_RFCrfc
                        RS_MIME_BROWSER_RFCrfc.Prepare()
                End Select
            Next
            BExTrace.WriteLine("$ Prepare Load Done")
        End Sub
    End Class

    ''' <summary>
    ''' Versionenprüfung der Komponente gegen die Vorgaben aus R/3 mit Meldung an den Benutzer
    ''' </summary>
    ''' <param name="iComponent">Komponente, die geprüft werden soll (Enumeration)</param>
    ''' <param name="iAssembly">optional: Sender Assembly</param>
    ''' <returns>false, wenn ein Pflicht-Update fehlt oder der Benutzer beim empfohlenen Update abbricht</returns>
    Public Shared Function CheckComponentVersion(ByVal iComponent As Application, Optional ByVal iAssembly As Reflection.Assembly = Nothing) As Boolean
        Dim lAssembly As Reflection.Assembly
        If iAssembly Is Nothing Then
            lAssembly = Reflection.Assembly.GetCallingAssembly
        Else
            lAssembly = iAssembly
        End If

        Dim lDocuExists As Boolean, lComponentName As String
        Dim lAssemblyVersion, lAvailableVersion As String
        Dim lIsMandatoryUpdate As Boolean
        Dim lMsgClass, lMsgNumber, lMsgHeader, lMsgDetail As String
        If Not CheckComponentVersion(lAssembly, iComponent.ToString, lMsgClass, lMsgNumber, lMsgHeader, lMsgDetail, lDocuExists, _
                           lComponentName, lAssemblyVersion, lAvailableVersion) Then
            ' The private check returns False only after setting the number to 001 or 002, so one
            ' of these two flags is True in this branch.
            lIsMandatoryUpdate = lMsgNumber = "001"
            Dim lIsRecommendedUpdate As Boolean
            lIsRecommendedUpdate = lMsgNumber = "002"
            If lIsMandatoryUpdate Then
                MsgBox(lMsgHeader & vbNewLine & lMsgDetail, MsgBoxStyle.Exclamation, lComponentName)
            ElseIf lIsRecommendedUpdate Then
                ' The flag is reused to mean "refused": it is True only when the user picks
                ' Cancel, which the Return below turns into False.
                lIsMandatoryUpdate = MsgBox(lMsgHeader & vbNewLine & lMsgDetail, MsgBoxStyle.OkCancel + MsgBoxStyle.Information + MsgBoxStyle.DefaultButton2, lComponentName) = MsgBoxResult.Cancel
            End If
        End If
        Return Not lIsMandatoryUpdate
    End Function
    ''' <summary>
    ''' Versionenprüfung der Komponente gegen die Vorgaben aus R/3
    ''' </summary>
    ''' <param name="iComponent"></param>
    ''' <param name="eMessageClass"></param>
    ''' <param name="eMessageNumber"></param>
    ''' <param name="eMessageText"></param>
    ''' <param name="eDocuExists"></param>
    ''' <param name="eComponentName"></param>
    ''' <param name="eAssemblyVersion"></param>
    ''' <param name="eAvailableVersion"></param>
    ''' <returns>als true, wenn kein Update erforderlich ist. Andernfalls als false</returns>
    Public Shared Function CheckComponentVersion(ByVal iComponent As Application, ByRef eMessageClass As String, ByRef eMessageNumber As String, ByRef eMessageText As String, ByRef eDocuExists As Boolean, ByRef eComponentName As String, ByRef eAssemblyVersion As String, ByRef eAvailableVersion As String, Optional ByVal iAssembly As Reflection.Assembly = Nothing) As Boolean
        Dim lHeader, lDetail As String
        Dim lNoUpdateNeeded As Boolean
        Dim lAssembly As Reflection.Assembly
        If iAssembly Is Nothing Then
            lAssembly = Reflection.Assembly.GetCallingAssembly
        Else
            lAssembly = iAssembly
        End If


        lNoUpdateNeeded = CheckComponentVersion(lAssembly, iComponent.ToString, eMessageClass, eMessageNumber, lHeader, lDetail, eDocuExists, eComponentName, eAssemblyVersion, eAvailableVersion)
        ' The header and detail are joined with a single space.
        eMessageText = lHeader & " " & lDetail
        Return lNoUpdateNeeded
    End Function

    ''' <summary>Prüft, ob die von der R/3 Installation bereitgestellten Release
    ''' - Informationen identisch zu den Assembly-Versionen sind</summary>
    ''' <param name="iComponentName">
    '''  <para>Name der Komponente</para>
    '''  <para><br>Wichtig</br> Achten Sie auf den <i>Prefix</i> VER_ACT_</para>
    ''' </param>
    ''' <param name="eMessageClass">Klasse der Fehlermeldung</param>
    ''' <param name="eMessageNumber">Fehlermeldungs-Nummer</param>
    ''' <param name="eMessageHeader">Kurzbeschreibung</param>
    ''' <param name="eMessageDetail">Langbeschreibung</param>
    ''' <param name="eComponentName">Name der Assembly</param>
    ''' <param name="eAssemblyVersion">Hinterlegte Versionsnummer der Assembly</param>
    ''' <param name="eAvailableVersion">Erforderliche Versionsnummer</param>
    ''' <returns>true, wenn kein Update erforderlich ist</returns>
    Private Shared Function CheckComponentVersion(ByVal iAssembly As Reflection.Assembly, ByVal iComponentName As String, ByRef eMessageClass As String, ByRef eMessageNumber As String, ByRef eMessageHeader As String, ByRef eMessageDetail As String, ByRef eDocuExists As Boolean, ByRef eComponentName As String, ByRef eAssemblyVersion As String, ByRef eAvailableVersion As String) As Boolean

        Dim lActVersion As Integer ' laufende Version aus R/3
        Dim lMinVersion As Integer 'minimale Version aus R/3
        Dim lUpdateNeeded As Boolean
        Dim lIsRecommendedUpdate, lIsMandatoryUpdate As Boolean
        Dim lThisVersion As Integer

        'Vorhandene Version speichern
        lThisVersion = FileVersionInfo.GetVersionInfo(iAssembly.Location).FilePrivatePart

        'Abfrage der Versionen aus R/3

        If SAPConnection Is Nothing Then Return True

        ' Val reads the leading digits and gives 0 for an empty or non-numeric string, so a
        ' missing property never demands an update; for example "0125" becomes 125.
        lMinVersion = Val(SAPConnection.CustomPropertyGet("VER_MIN_" & iComponentName))
        lActVersion = Val(SAPConnection.CustomPropertyGet("VER_ACT_" & iComponentName))
        lIsMandatoryUpdate = lMinVersion > lThisVersion
        lIsRecommendedUpdate = lActVersion > lThisVersion
        lUpdateNeeded = lIsMandatoryUpdate OrElse lIsRecommendedUpdate

        'ist der Aktivierungsstand ungleich dem R/3 Stand, dann anmelden
        If lUpdateNeeded Then
            eMessageClass = "RS_FRONTEND_INIT"
            eComponentName = iAssembly.GetName.Name
            eAssemblyVersion = lThisVersion.ToString
            eAvailableVersion = lActVersion.ToString
            eMessageHeader = BExTextPool.BWMessage(eMessageClass, "000", "Component &1: Current build &2, needed build &3", eDocuExists, eComponentName, eAssemblyVersion, eAvailableVersion)
        End If

        If lIsMandatoryUpdate Then
            eMessageNumber = "001"
            eMessageDetail = BExTextPool.BWMessage(eMessageClass, eMessageNumber, "Working is not possible, you have to update the frontend first", eDocuExists)
        ElseIf lIsRecommendedUpdate Then
            eMessageNumber = "002"
            eMessageDetail = BExTextPool.BWMessage(eMessageClass, eMessageNumber, "You may continue your work, but you should update your frontend as soon as possible!", eDocuExists)
        End If

        Return Not lUpdateNeeded
    End Function

    ''' <summary>
    ''' Replaces the main connection with one built from iDest and the given system information,
    ''' without closing the old connection and without raising MainConnectionChanged. Connected
    ''' reports False afterwards.
    ''' </summary>
    Public Shared Function SimulateSystem(ByVal iDest As Destination, ByVal iSimulatedSystemInfo As BExSAPConnection.MEMBERS) As BExSAPConnection
        psConnection = New BExSAPConnection(iDest, iSimulatedSystemInfo)
        msConnected = False


        Return psConnection
    End Function

    ''' <summary>
    ''' Lets other classes of the assembly raise the Shared events; iTag is passed on to handlers
    ''' unchanged.
    ''' </summary>
    Friend Overloads Shared Sub RaiseRFCStarted(ByVal iName As String, Optional ByVal iTag As Object = Nothing)
        RaiseEvent RFCStarted(iName, iTag)
    End Sub
    Friend Overloads Shared Sub RaiseRFCEnded(ByVal iName As String, Optional ByVal iTag As Object = Nothing)
        RaiseEvent RFCEnded(iName, iTag)
    End Sub

    ''' <summary>
    ''' Startet die Initialisierung der Verbindung in einem eigenen Thread
    ''' </summary>
    Public Shared Sub DoInit()
        Dim lThread As New System.Threading.Thread(AddressOf DoInitThreaded)
        lThread.Name = "InitConnection"
        lThread.Start()
    End Sub

    ''' <summary>
    ''' Initializierungs-Funktion, die beim Connection-Aufbau benötigt wird.
    ''' </summary>
    Private Shared Sub DoInitThreaded()
        Try
            Dim lIsCacheFileAvailable As Boolean = BExTextPool.IsCacheFileAvailable
            ' Logs the failure; nothing on this worker thread would catch a rethrow, and the
            ' proxies' constructors call Init again when they are first used.
            SUNIrfc.Init()
            RSR_XLS_RFCrfc.Init()
        Catch lEx As Exception
            Trace.WriteLine("CommunicationFactory.DoInitThreaded: " & lEx.Message)
        End Try

    End Sub

End Class
#End Region
