Imports com.sap.bi.et.Communication.RSR_XLS_RFC
Imports SAP.Connector.RfcException
Imports SAP.Connector
Imports com.sap.bi.et.common
Imports System.Xml.Serialization
''' <summary>
''' Holds one RFC connection and the system information read after logon. Most properties only read
''' the cached MEMBERS, so they are empty or False until ObtainSystemInformationandCheckVersion has
''' run, unless the simulating constructor supplied them.
''' </summary>
Public Class BExSAPConnection

    Public Const C_FRONTEND_TOOL As String = "FRONTEND_TOOL"
    Public Const C_FRONTEND_TOOL_VERSION As String = "FRONTEND_TOOL_VERSION"

    ''' <summary>
    ''' Field names match the element names in the GET_SYSTEM_INFORMATION response. Dim fields of a
    ''' Structure are Public, so XmlSerializer fills all of them.
    ''' </summary>
    Public Structure MEMBERS
        Dim LANGU As String
        Dim BWUSER As String
        Dim SERVER_VERSION As String
        Dim HTTP_PREFIX As String
        Dim HTTPS_PREFIX As String
        Dim SHOW_FOLDERS As String
        Dim SHOW_HISTORY As String
        Dim PORTAL_AVAILABLE As String
        Dim PORTAL50_AVAILABLE As String
        Dim CLIENT As String
        Dim HOST As String
        Dim SYSID As String
        Dim SYSAPRL As String
        Dim WAD_START_AUTH As String
        <XmlElementAttribute(IsNullable:=False)> Public GUI_ATTACHED As String
        Dim CTO_DLG_ACTIVE As String
        Dim LOG_SYS_NAME As String
        Dim BROADCASTER_AVAILABLE As String
        <XmlArray("PROPERTY_BAG"), XmlArrayItem("RSFRONTENDINIT")> Public PROPERTY_BAG() As PropertyEntry

        Dim DB_CODEPAGE As String
        Dim APPL_CODEPAGE As String
        Dim NLS_BIDI_PAGE As String
        Dim DEFAULT_WORKBOOK As String
        <XmlElementAttribute(IsNullable:=False)> Public DEFAULT_WORKBOOK_TITLE As String
        Dim BC_USE_3X_WEBRUNTIME As String
        Dim BC_NO_PRECALC_SERVER As String
        Dim BC_NO_PORTAL_CONNECTED As String
        Dim PORTAL_RFCDEST As String
        Dim PORTAL_SYSTEM_NAME As String
        Dim PORTAL_IS_DEFAULT_PORTAL As String
        Dim PORTAL_URL_PREFIX As String
        Dim PORTAL_KM_RM_PREFIX As String
        Dim PORTAL_KM_SERVICE_URL As String
        Dim PORTAL_KM_BI_PAGE_CACHE As String
        Dim BI_RUNTIME_URL_PREFIX As String
        <XmlElementAttribute(IsNullable:=False)> Public WEBDYNPRO_URL_PREFIX As String

        <XmlElementAttribute(IsNullable:=False)> Public SYSTEM_CATEGORY As String
        <XmlElementAttribute(IsNullable:=False)> Public IS_CONTENT_SYSTEM As String
        Dim CAN_CHANGE_PFCG_ROLES As String

    End Structure
    ''' <summary>
    ''' One PROPERTY_BAG item, read from an RSFRONTENDINIT element and copied into mProperties.
    ''' </summary>
    Public Class PropertyEntry
        Public ID As String
        Public DATA As String
    End Class
    Private mConnection As SAPConnection
    Private mSystemInfo As MEMBERS
    ''' <summary>
    ''' Filled only on the XML path and read through CustomPropertyGet.
    ''' </summary>
    Private mProperties As New Collections.Specialized.StringDictionary
    Friend pControlTexts As RZX0.RSZ_X_CONTROL_TEXTTable
    Private mComConnection As Object
    Private mSetViaHandle As Boolean = False

    ''' <summary>
    ''' Every constructor sets LockObject to the instance itself.
    ''' </summary>
    Friend Sub New(ByVal iDest As Global.SAP.Connector.Destination)
        mConnection = New SAPConnection(iDest)
        LockObject = Me
    End Sub
    Friend Sub New(ByVal iConnString As String)
        mConnection = New SAPConnection(iConnString)
        LockObject = Me
    End Sub
    ''' <summary>
    ''' Supplies system information without a backend read; a later GetSystemInformation replaces
    ''' it.
    ''' </summary>
    Friend Sub New(ByVal iDest As Global.SAP.Connector.Destination, ByVal iSystemInfoSimulated As MEMBERS)
        mConnection = New SAPConnection(iDest)
        mSystemInfo = iSystemInfoSimulated
        LockObject = Me
    End Sub

    '*******************************************************************************
    ' Purpose:      returns the COM object used for Connectiohn handling VS or Handle
    '*******************************************************************************
    Public ReadOnly Property ComConnection() As Object
        Get
            Return mComConnection
        End Get
    End Property

    '*******************************************************************************
    ' Purpose:      Open the Connection
    '*******************************************************************************
    Friend Sub Open()
        mConnection.Open()
        'Since we have temporarily connections w/ the same conn-handle, don't check for visual studio every time
        'we call this method
        'we shall revert to default and do the check just once, when setting the default stuff in BExCommunicationFactory
        mConnection.ShouldValidateRfcStructure = True
    End Sub
    '*******************************************************************************
    ' Purpose:      integrate old COM Connection with new Handle from COM and do a
    '               Logon
    '*******************************************************************************
    Friend Sub SetCOMConnection(ByVal iComConnection As SAPLogonCtrl._CSAPLogonConnection)
        ' The handle is assigned first. mSetViaHandle then makes Close end the session through
        ' iComConnection instead of closing the RFC connection itself.
        mConnection.RfcHandle = iComConnection.ConnectionHandle
        mConnection.ShouldValidateRfcStructure = True
        mComConnection = iComConnection
        mSetViaHandle = True  '(VS based conn or handle based) communication
    End Sub

    '*******************************************************************************
    ' Purpose:      After system-conditionsa are retrieved from connection, now check
    '               that only a connection to tghe system (that calls current tool)
    '               exists
    '*******************************************************************************
    Public Sub ObtainSystemInformationandCheckVersion(Optional ByRef iToolVersionMapping As Hashtable = Nothing, Optional ByVal iKeepStatisticInfo As Boolean = False)
        ' System information must be read first, because the text pool check needs its version and
        ' language. A failure there is traced and rethrown, so the check is skipped.
        Dim lTicks As Long

        Try
            ' Ticks are 100 ns units, so dividing by 1,000,000 logs tenths of a second. For
            ' example, 2,500,000 ticks (0.25 s) is written as 2.5.
            lTicks = DateTime.Now.Ticks
            GetSystemInformation(iToolVersionMapping, iKeepStatisticInfo)
            Trace.WriteLine("CommunicationFactory.ObtainSystemInformationandCheckVersion (GetSysInfo)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)
        Catch ex As Exception
            BExTrace.WriteException("GetSystemInformation failed: ", ex)
            Trace.WriteLine("BExSAPConnection.ObtainSystemInformationandCheckVersion-01: " & ex.Message & Chr(13) & ex.StackTrace)
            Throw ex
        End Try

        lTicks = Date.Now.Ticks
        ' pControlTexts is filled only by the 3.x path; otherwise it keeps its earlier value,
        ' which is Nothing on a new instance.
        BExTextPool.CheckAfterLogin(ServerVersion, BWLanguage, pControlTexts)
        Trace.WriteLine("CommunicationFactory.ObtainSystemInformationandCheckVersion (CheckAfterLogin)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)

    End Sub
    '*******************************************************************************
    ' Purpose	        	Close the current connection
    ' Method			    close
    ' Parameters			none
    '*******************************************************************************
    Friend Sub Close()
        If Not mConnection Is Nothing Then
            ' A handle-based connection came through SetCOMConnection. Its handle is detached, and
            ' the session is ended through the COM object's Logoff instead of mConnection.Close.
            ' Only COMException is caught there; any other error propagates before Dispose.
            If mSetViaHandle Then
                mConnection.RfcHandle = 0
                If Not mComConnection Is Nothing Then
                    Try
                        'Release the handle
                        'this is due to the fact that OMovers cannnot directly close the connection
                        'on the frontend (anymore)
                        'A close is forced due to the active Logoff (NOT CloseConnection)
                        mComConnection.Logoff()
                    Catch ex As Runtime.InteropServices.COMException
                        Trace.WriteLine("BExSAPConnection.Close: " & ex.Message)
                    End Try
                    mComConnection = Nothing
                End If
            Else
                mConnection.Close()
            End If
            mConnection.Dispose()
            ' After this, a second Close does nothing and BWCodepageDB no longer falls back to the
            ' partner codepage. TraceInfoStringLong dereferences mConnection, so it must not be
            ' read after Close.
            mConnection = Nothing
        End If
    End Sub

    '*******************************************************************************
    ' Purpose   	    returns the current connection.
    '*******************************************************************************
    Public ReadOnly Property Connection() As SAPConnection
        Get
            Connection = mConnection
        End Get
    End Property


    '*******************************************************************************
    ' Purposer   		Does the frontend connection
    '*******************************************************************************
    Public ReadOnly Property IsGUIAttached() As Boolean
        Get
            ' Only the exact value "X" counts; anything else, including unset, gives False.
            IsGUIAttached = mSystemInfo.GUI_ATTACHED = "X"
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	    	Returns the current BW host
    '*******************************************************************************
    Public ReadOnly Property BWSystem() As String
        Get
            BWSystem = mSystemInfo.SYSID
        End Get
    End Property

    Public ReadOnly Property BWLogSystemName() As String
        Get
            BWLogSystemName = mSystemInfo.LOG_SYS_NAME
        End Get
    End Property


    '*******************************************************************************
    ' Purpose	        	Returns the current username
    ' Method			    BWUser
    ' Attributes			bwuser
    ' Parameters			none
    '*******************************************************************************
    Public ReadOnly Property BWUser() As String
        Get
            BWUser = mSystemInfo.BWUSER
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	        	Returns the current client
    ' Method			    BWClient
    ' Attributes			bwclient
    ' Parameters			none
    '*******************************************************************************
    Public ReadOnly Property BWClient() As String
        Get
            BWClient = mSystemInfo.CLIENT
        End Get
    End Property

    Public ReadOnly Property BWClientInteger() As Integer
        Get
            ' This is an implicit String to Integer conversion, so a client that is not a number
            ' throws.
            BWClientInteger = BWClient
        End Get
    End Property


    '*******************************************************************************
    ' Purpose	        	Returns the current language
    ' Method			    BWLanguage
    ' Attributes			bwlanguage
    ' Parameters			none
    '*******************************************************************************
    Public ReadOnly Property BWLanguage() As String
        Get
            BWLanguage = mSystemInfo.LANGU
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	        	Returns the current host
    ' Method			    BWHost
    ' Attributes			bwhost
    ' Parameters			none
    '*******************************************************************************
    Public ReadOnly Property BWHost() As String
        Get
            BWHost = mSystemInfo.HOST
        End Get
    End Property

    '*******************************************************************************
    ' Purpose           returns if the dialog to select the SAP GUI in the BW
    '*******************************************************************************
    Public ReadOnly Property ShowFolders() As Boolean
        Get
            ' Any non-empty value means True. Nothing compares equal to "", so an unset flag gives
            ' False; the same holds for the other flags tested with <> "".
            ShowFolders = mSystemInfo.SHOW_FOLDERS <> ""
        End Get
    End Property

    '*******************************************************************************
    ' Purpose           returns if the dialog to Enter version-description in the BW
    '*******************************************************************************
    Public ReadOnly Property ShowHistory() As Boolean
        Get
            ShowHistory = mSystemInfo.SHOW_HISTORY <> ""
        End Get
    End Property
    '*******************************************************************************
    ' Purpose:          returns if the code-transformation-dialog is active
    '*******************************************************************************
    Public ReadOnly Property CTODlgActive() As Boolean
        Get
            CTODlgActive = mSystemInfo.CTO_DLG_ACTIVE <> ""
        End Get
    End Property
    '*******************************************************************************
    ' Purpose	    	return if the Language given in <language> is an RTL-Language
    ' Method			bwisrtllanguage
    ' Attributes		bwisrtllanguage
    ' Parameters		language: String
    '*******************************************************************************
    Public ReadOnly Property BWisRTLLanguage() As Boolean
        Get
            ' Only "R" marks a right-to-left language.
            BWisRTLLanguage = mSystemInfo.NLS_BIDI_PAGE = "R"
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	    	Return if the BW-Server has sent the message, that he is a
    '                   content system

    Public ReadOnly Property BWIsContentSystem() As Boolean
        Get
            BWIsContentSystem = mSystemInfo.IS_CONTENT_SYSTEM = "X"
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	    	Return if the BW-Server has sent the message, that he is a
    '                   SAP System
    Public ReadOnly Property BWIsSAPSystem() As Boolean
        Get
            ' Nothing and "" compare equal in Visual Basic, so an unset category counts as SAP.
            ' When the category is neither "", "SAP" nor "CUS", both this and BWIsCustomerSystem
            ' are False.
            BWIsSAPSystem = mSystemInfo.SYSTEM_CATEGORY = "SAP" OrElse mSystemInfo.SYSTEM_CATEGORY = ""
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	    	Return if the BW-Server has sent the message, that he is a
    '                   Customer System
    Public ReadOnly Property BWIsCustomerSystem() As Boolean
        Get
            BWIsCustomerSystem = mSystemInfo.SYSTEM_CATEGORY = "CUS"
        End Get
    End Property


    '*******************************************************************************
    ' Purpose           return if the BW-Server demands special handling during
    '                   role-transport (e.g. do not change role or dataslicecmpwa)
    '*******************************************************************************
    Public ReadOnly Property CanChangePFCGRoles() As Boolean
        Get
            CanChangePFCGRoles = mSystemInfo.CAN_CHANGE_PFCG_ROLES = "X"
        End Get
    End Property


    '*******************************************************************************
    ' Purpose	    	Returns the code page of the current DB e.g. 4102
    ' Method			GetSystemInformation, BWCodepage
    ' Attributes			connection
    ' Parameters			none
    '*******************************************************************************
    Public ReadOnly Property BWCodepageDB() As String
        Get
            ' Only Nothing triggers the fallback; an empty string from the server is returned as
            ' is.
            If mSystemInfo.DB_CODEPAGE Is Nothing AndAlso Not mConnection Is Nothing Then
                Return mConnection.PartnerCodepage
            Else
                Return mSystemInfo.DB_CODEPAGE
            End If
        End Get
    End Property

    ''*******************************************************************************
    ' Purpose	    	Returns the URL Prefix for Webdynpro
    ' Method		
    ' Attributes	
    ' Parameters	
    '*******************************************************************************
    Public ReadOnly Property WebDynproUrlPrefix() As String
        Get
            Return mSystemInfo.WEBDYNPRO_URL_PREFIX
        End Get
    End Property


    '*******************************************************************************
    ' Purpose	    	Returns the code page of the current application e.g. 4102
    '                   Method			GetSystemInformation, BWCodepage
    ' Attributes			connection
    ' Parameters			none
    '*******************************************************************************
    Public ReadOnly Property BWCodepageAppl() As String
        Get
            Return mSystemInfo.APPL_CODEPAGE
        End Get
    End Property


    '*******************************************************************************
    ' Purpose	        BW Backend is Unicode? 
    '*******************************************************************************
    Public ReadOnly Property isUnicodeABAPStack() As Boolean
        Get
            Dim cp As String = BWCodepageDB
            If cp Is Nothing Then
                BExTrace.WriteLine("Unicode cannot be determined, assume none")
                Return False 'even logged-off connectsion provide the CP
            End If

            ' Only codepages starting with '4' can be in the list below, so a value such as "1100"
            ' returns False here. cp must be non-empty for this index.
            If cp(0) <> "4"c Then
                Return False
            End If

            ' Exactly these four values count as Unicode. Any other codepage, including other
            ' values starting with '4', gives False.
            Select Case cp
                Case "4120", "4110", "4103", "4102"  ' from BR-NLS COlumn "unicode CP@BE"
                    Return True
            End Select
            Return False
        End Get
    End Property


    Public ReadOnly Property ServerVersion() As String
        Get
            Return mSystemInfo.SERVER_VERSION  ' like "41B00"
        End Get
    End Property

    Public ReadOnly Property IsNW70ServerOrHigher() As Boolean
        Get
            ' True when ServerVersion sorts at or after "40A00" under CheckServerVersion's string
            ' comparison.
            Return CheckServerVersion("40A00")
        End Get
    End Property

    Public Function CheckServerVersion(ByVal iMinimumVersion As String) As Boolean
        ' Compares as strings, character by character, not as numbers. For example, "41B00" >=
        ' "40A00" is True because '1' sorts after '0' in the second position, and "70007" >=
        ' "40A00" is True on the first character. An unset ServerVersion counts as "" and is below
        ' any non-empty minimum.
        CheckServerVersion = (ServerVersion >= iMinimumVersion)
    End Function

    '*******************************************************************************
    ' Purpose           returns if the WAD start page is used
    '*******************************************************************************
    Public ReadOnly Property WADStartAuth() As Boolean
        Get
            WADStartAuth = mSystemInfo.WAD_START_AUTH <> ""
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	    	Returns the active prefix for OpenDoc-URLs
    ' Method			GetSystemInformation
    ' Attributes			connection
    ' Parameters			none
    '*******************************************************************************
    Public ReadOnly Property HttpsPrefix() As String

        Get
            ' Surrounding blanks are trimmed and Nothing becomes "", so WithHTTPS is True only for
            ' a prefix with visible characters.
            If mSystemInfo.HTTPS_PREFIX Is Nothing Then
                HttpsPrefix = ""
            Else
                HttpsPrefix = mSystemInfo.HTTPS_PREFIX.Trim
            End If
        End Get

    End Property

    '*******************************************************************************
    ' Purpose	    	Returns the active prefix for OpenDoc-URLs
    ' Method			GetSystemInformation
    ' Attributes		connection
    ' Parameters		none
    '*******************************************************************************
    Public ReadOnly Property HttpPrefix() As String

        Get
            If mSystemInfo.HTTP_PREFIX Is Nothing Then
                HttpPrefix = ""
            Else
                HttpPrefix = mSystemInfo.HTTP_PREFIX.Trim
            End If
        End Get
    End Property

    Friend ReadOnly Property BI_RUNTIME_URL_PREFIX() As String


        Get
            Return mSystemInfo.BI_RUNTIME_URL_PREFIX
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	    	Returns if the environment has sent a valid for URLs for starting
    '                   Runtime
    '*******************************************************************************
    Public ReadOnly Property WithHTTP() As Boolean


        Get
            ' Uses the trimmed prefix, so an HTTP_PREFIX of only blanks gives False.
            WithHTTP = Len(HttpPrefix) > 0
        End Get
    End Property

    '*******************************************************************************
    ' Purpose	        	Returns if the environment has sent a valid for URLs for starting
    '                       Runtime
    '*******************************************************************************
    Public ReadOnly Property WithHTTPS() As Boolean

        Get
            WithHTTPS = Len(HttpsPrefix) > 0
        End Get
    End Property


    Friend ReadOnly Property PORTAL_RFCDEST() As String
        Get
            Return mSystemInfo.PORTAL_RFCDEST
        End Get
    End Property

    Friend ReadOnly Property PORTAL_IS_DEFAULT_PORTAL() As String
        Get
            Return mSystemInfo.PORTAL_IS_DEFAULT_PORTAL
        End Get
    End Property

    Friend ReadOnly Property PORTAL_SYSTEM_NAME() As String
        Get
            Return mSystemInfo.PORTAL_SYSTEM_NAME
        End Get
    End Property


    '*******************************************************************************
    ' Purpose           This handles save in receiver or opening in BW saved
    '                   workbooks. Method Getter and setter.
    '*******************************************************************************
    Public Property DefaultWorkbook() As String
        Get
            DefaultWorkbook = mSystemInfo.DEFAULT_WORKBOOK
        End Get
        Set(ByVal value As String)
            ' Writes into the cached system information only; a later GetSystemInformation
            ' overwrites it.
            mSystemInfo.DEFAULT_WORKBOOK = value
        End Set
    End Property

    Public ReadOnly Property DefaultWorkbookTitle() As String
        Get
            Return mSystemInfo.DEFAULT_WORKBOOK_TITLE
        End Get
    End Property


    '*******************************************************************************
    ' Purpose	        	Returns the trace info of the connection:
    '                       BWLS/CLIENT/SYSID/HOST/SERVERVERSION/LANGU
    ' Method			    traceInfoString
    ' Attributes			none
    ' Parameters			none
    '*******************************************************************************
    Public ReadOnly Property TraceInfoStringShort() As String
        Get
            TraceInfoStringShort = BWLogSystemName & "/" & BWClient & "/" & BWSystem & "/" & BWHost & "/" & ServerVersion & "/" & BWLanguage & "/" & "GUI=" & IsGUIAttached.ToString
        End Get
    End Property


    '*******************************************************************************
    ' Purpose	    	Returns the trace info of the connection :
    '                   Client, system, language, codepage
    ' Method			TraceInfoStringLong
    ' Attributes		none
    ' Parameters		none
    '*******************************************************************************
    Public ReadOnly Property TraceInfoStringLong() As String
        Get
            TraceInfoStringLong = "System            = " & BWSystem & _
            vbCrLf & "LogSystem         = " & BWLogSystemName & _
            vbCrLf & "Client            = " & BWClient & _
            vbCrLf & "BWHost            = " & BWHost & _
            vbCrLf & "BW Server Version = " & ServerVersion & _
            vbCrLf & "LANG              = " & BWLanguage & _
            vbCrLf & "IsUnicodeABAPStack= " & isUnicodeABAPStack.ToString & _
            vbCrLf & "UC/App/DB-Codepage= " & isUnicodeABAPStack.ToString & "/" & BWCodepageAppl & "/" & BWCodepageDB & _
            vbCrLf & "RFC:OwnCP/PartnerCP=" & mConnection.OwnCodepage & "/" & mConnection.PartnerCodepage & _
            vbCrLf & "HTTP(s)Prefix     = " & HttpsPrefix & _
            vbCrLf & "User              = " & BWUser & _
            vbCrLf & "AppServer         = " & mConnection.ApplicationServer & _
            vbCrLf & "SystemNumber      = " & mConnection.SystemNumber & _
            vbCrLf & "SystemRelease     = " & mConnection.SystemRelease & _
            vbCrLf & "KernelRel         = " & mConnection.KernelRelease & _
            vbCrLf & "Language/RTL      = " & BWLanguage & "/" & BWisRTLLanguage & _
            vbCrLf & "IsGUIAttached     = " & IsGUIAttached.ToString & _
            vbCrLf & "CTODlgActive      = " & CTODlgActive & _
            vbCrLf & "Portal RFCDEST    = " & PORTAL_RFCDEST & _
            vbCrLf & "Portal System Name= " & PORTAL_SYSTEM_NAME & _
            vbCrLf & "Portal is default = " & (mSystemInfo.PORTAL_IS_DEFAULT_PORTAL = "X").ToString & _
            vbCrLf & "BIRT URL Prefix   = " & BI_RUNTIME_URL_PREFIX & _
            vbCrLf
        End Get
    End Property

    '*******************************************************************************
    ' Purpose:          Get Partial information about the SAP-System we are connected
    '                   to (like version etc., but NOT BIW)
    '*******************************************************************************
    Private Sub GetSystemInformation(Optional ByVal iToolVersionMapping As Hashtable = Nothing, Optional ByVal iKeepStatisticInfo As Boolean = False)
        ' Fills mSystemInfo, and mProperties on the XML path, from the backend. It needs an open
        ' connection, and every failure ends in an exception.
        Dim lXmlMessage As String
        Dim Prm As BExParameter
        Dim ErrorBapiDataTable As RSR_XLS_RFC.BICS_PROV_T_MESSAGE
        Dim xmldoc As New System.Xml.XmlDocument
        Dim xmlNodeList As System.Xml.XmlNodeList
        Dim xmlreader As System.Xml.XmlTextReader
        Dim xmlserializer As XmlSerializer
        Dim Entry As PropertyEntry
        Dim lTicks As Long

        lTicks = DateTime.Now.Ticks
        Prm = New BExParameter
        Trace.WriteLine("GetSystemInformation")
        ' Both factory proxies must point at this connection before FUNCTION_EXISTS and the
        ' interface call below, since those calls go through them.
        CommunicationFactory.SUNI.SAPConnection = Me
        Trace.WriteLine("CommunicationFactory.GetSystemInformation (Setting Conn 1)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)
        'For RFC reading the system-information
        CommunicationFactory.RSR_XLS_RFC.SAPConnection = Me
        Trace.WriteLine("CommunicationFactory.GetSystemInformation (Setting Conn 2)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)
        Trace.WriteLine("CommunicationFactory.GetSystemInformation (Setting init Propties)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)

        ' There are three outcomes. If RS_SYSTEM_INFORMATION exists, the XML path is taken;
        ' otherwise, if RSZ_X_CONTROL_TEXTS_GET exists, the 3.x path is taken. With neither, the
        ' connection is closed and ForeignSystem is thrown.
        If CommunicationFactory.SUNI.FUNCTION_EXISTS("RS_SYSTEM_INFORMATION") Then  'this is a trick to find out if this is already a 3.5 Release
            Trace.WriteLine("CommunicationFactory.GetSystemInformation (SUNI.FUNCTION_EXISTS)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)
            Prm.Add("APPLICATION", "SERVICES")
            Prm.Add("CMD", "GET_SYSTEM_INFORMATION")
            ' KEEP_STATISTIC is always sent, as "X" or empty.
            If iKeepStatisticInfo Then
                Prm.Add("KEEP_STATISTIC", "X")
            Else
                Prm.Add("KEEP_STATISTIC", "")
            End If
            ' Without a mapping, the current tool's prefix and file version are sent. With a
            ' mapping, both parameters are sent only when both keys are present with String
            ' values; otherwise neither is sent.
            If iToolVersionMapping Is Nothing Then
                Prm.Add(C_FRONTEND_TOOL, BExTrace.APPPrefix)
                Prm.Add(C_FRONTEND_TOOL_VERSION, BExTrace.GetEntryAssemblyFileVersion)
            Else
                If iToolVersionMapping.ContainsKey(C_FRONTEND_TOOL) Then
                    Dim lToolName As Object = iToolVersionMapping(C_FRONTEND_TOOL)
                    If TypeOf lToolName Is String Then
                        If iToolVersionMapping.ContainsKey(C_FRONTEND_TOOL_VERSION) Then
                            Dim lToolVersion As Object = iToolVersionMapping(C_FRONTEND_TOOL_VERSION)
                            If TypeOf lToolVersion Is String Then
                                Prm.Add(C_FRONTEND_TOOL, lToolName)
                                Prm.Add(C_FRONTEND_TOOL_VERSION, lToolVersion)
                            End If
                        End If
                    End If
                End If
            End If
            Try
                CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(Prm.ToString, lXmlMessage, Nothing, ErrorBapiDataTable)
                Trace.WriteLine("CommunicationFactory.GetSystemInformation (RSR_XLS_NET_INTERFACE)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)

            Catch ex As Exception
                BExTrace.WriteException(" Not an error below NW70 Systems", ex)
                ' With the message emptied, LoadXml below throws, so a failed call still ends this
                ' method with an exception that the caller traces and rethrows.
                lXmlMessage = ""
            End Try
            ' A leading byte-order mark is removed before the text is parsed.
            lXmlMessage = BExFileServices.StripBOM(lXmlMessage)
            ' With no resolver, external DTDs and entities named in the response are not fetched.
            xmldoc.XmlResolver = Nothing
            xmldoc.LoadXml(lXmlMessage)
            xmlNodeList = xmldoc.GetElementsByTagName("MEMBERS")
            ' The response must hold at least one MEMBERS element. Only the first one is
            ' deserialized, and with none Item(0) is Nothing and this line throws.
            xmlreader = New Xml.XmlTextReader(xmlNodeList.Item(0).OuterXml, Xml.XmlNodeType.Element, Nothing)
            ' Deserializing replaces the whole structure, including values given to the simulating
            ' constructor. Elements absent from the response leave their fields Nothing.
            xmlserializer = New XmlSerializer(mSystemInfo.GetType)
            mSystemInfo = CType(xmlserializer.Deserialize(xmlreader), MEMBERS)
            Trace.WriteLine("CommunicationFactory.GetSystemInformation (XML Stuff)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)
            ' StringDictionary compares keys case-insensitively, and Add throws ArgumentException
            ' on a key already present, so a repeated ID stops here. The properties of an earlier
            ' call are cleared first. A response without PROPERTY_BAG leaves the array Nothing,
            ' and the loop throws.
            mProperties.Clear()
            For Each Entry In mSystemInfo.PROPERTY_BAG
                mProperties.Add(Entry.ID, Entry.DATA)
            Next Entry
            Trace.WriteLine("CommunicationFactory.GetSystemInformation (Prop Stuff)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)
            ' This reads the version held by CommunicationFactory.SAPConnection, not this
            ' instance's mSystemInfo, and compares it as a string, so for example "41B00" sorts
            ' below "70007".
            If CommunicationFactory.SAPConnection.ServerVersion < "70007" Then
                'Always allow changing of pfcg role for version prior to NW04S
                mSystemInfo.CAN_CHANGE_PFCG_ROLES = "X"
            End If
            Trace.WriteLine("CommunicationFactory.GetSystemInformation (Version)): " & ((DateTime.Now.Ticks - lTicks) / 1000000).ToString)
        Else
            If CommunicationFactory.SUNI.FUNCTION_EXISTS("RSZ_X_CONTROL_TEXTS_GET") Then
                'a Products 3.0 or 3.1 System here
                'need to connect and read texts because it is not 100% clear if the conenction is established with USer/Pwd at this time point
                mSystemInfo = GetSystemInformation3x()
            Else
                'not a BW-System
                Me.mConnection.Close()
                Throw New ForeignSystem
            End If
        End If
    End Sub

    '*******************************************************************************
    ' Purpose	    	similar to GetSystemInformation4x, but for Products 3.0A and
    '                   3.1 Systems;
    ' Param 			        where not described during EP350Rx the release
    '                           information source is the RZX0 Control Texts (Cluster 3)
    '*******************************************************************************
    Private Function GetSystemInformation3x() As BExSAPConnection.MEMBERS
        ' User, language, client, host, system and release come from control-text rows keyed by
        ' TARGETID; the rest comes from the first export parameter row. Rows with other TARGETIDs
        ' are ignored, and a repeated TARGETID keeps its last caption.
        Dim lParams As New RZX0.RSZ_X_CTG_IPARAMSTable
        Dim ControlTextRow As RZX0.RSZ_X_CONTROL_TEXT
        Dim lContextData As String
        Dim lWizLinesPrototype As String
        Dim lLanguageIso As String
        Dim ControlTextEparams As RZX0.RSZ_X_CTG_EPARAMS
        Dim lErrorInfo As Integer
        Dim ReturnValue As BExSAPConnection.MEMBERS

        Dim oExpParams As New RZX0.RSZ_X_CTG_EPARAMSTable
        Dim tree As New RZX0.RSZ_X_TREESTRUCTURETable

        ' Replaced on every 3.x read, and later passed to BExTextPool.CheckAfterLogin.
        pControlTexts = New RZX0.RSZ_X_CONTROL_TEXTTable
        CommunicationFactory.RZX0.rszxControlTextsGet("", "", lParams, Nothing, Nothing, Nothing, _
                                  Nothing, Nothing, Nothing, lContextData, lWizLinesPrototype, lLanguageIso, _
                                  Nothing, oExpParams, pControlTexts, BExCompatibility.OperatorTable, tree, lErrorInfo)

        ' An empty tree is taken to mean a non-BW system, so the factory session is logged off
        ' before ForeignSystem is thrown.
        If tree.Count = 0 Then
            CommunicationFactory.LogOff()            'be nice, log off
            Throw New ForeignSystem
        End If
        For Each ControlTextRow In pControlTexts
            Select Case ControlTextRow.TARGETID
                Case "SYUNAME"
                    ReturnValue.BWUSER = ControlTextRow.CAPTION
                Case "SYLANGUISO"
                    ReturnValue.LANGU = ControlTextRow.CAPTION
                Case "SYMANDT"
                    ReturnValue.CLIENT = ControlTextRow.CAPTION
                Case "SYHOST"
                    ReturnValue.HOST = ControlTextRow.CAPTION
                Case "SYSYSID"
                    ReturnValue.SYSID = ControlTextRow.CAPTION
                Case "SYSAPRL"
                    ReturnValue.SYSAPRL = ControlTextRow.CAPTION
            End Select
        Next

        ' At least one export parameter row is required; only the first is read.
        ControlTextEparams = oExpParams.Item(0)
        ReturnValue.SERVER_VERSION = ControlTextEparams.SERVER_VERSION
        ReturnValue.LOG_SYS_NAME = ControlTextEparams.LOG_SYS_NAME
        ReturnValue.BROADCASTER_AVAILABLE = ControlTextEparams.BROADCASTER_AVAILABLE
        ReturnValue.CTO_DLG_ACTIVE = ControlTextEparams.CTO_DLG_ACTIVE
        ReturnValue.HTTPS_PREFIX = ControlTextEparams.HTTPS_PREFIX
        ReturnValue.PORTAL50_AVAILABLE = ControlTextEparams.PORTAL50_AVAILABLE
        ReturnValue.PORTAL_AVAILABLE = ControlTextEparams.PORTAL_AVAILABLE
        ' The 3.x path always reports a GUI as attached. It leaves SYSTEM_CATEGORY and DB_CODEPAGE
        ' unset, so BWIsSAPSystem is True and BWCodepageDB falls back to the partner codepage.
        ReturnValue.GUI_ATTACHED = "X"
        ReturnValue.WAD_START_AUTH = ControlTextEparams.WAD_START_AUTH
        ' ShowFolders and ShowHistory become True whenever lWizLinesPrototype and lLanguageIso are
        ' non-empty.
        ReturnValue.SHOW_FOLDERS = lWizLinesPrototype
        ReturnValue.SHOW_HISTORY = lLanguageIso
        ' The bag is empty rather than Nothing. mProperties stays empty on this path, so
        ' CustomPropertyGet returns "" for every ID.
        ReturnValue.PROPERTY_BAG = New PropertyEntry() {}

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Keys are looked up case-insensitively. A missing ID gives "", not Nothing.
    ''' </summary>
    Public Function CustomPropertyGet(ByVal iId As String) As String
        If mProperties.ContainsKey(iId) Then
            CustomPropertyGet = mProperties.Item(iId)
        Else
            CustomPropertyGet = ""
        End If
    End Function

    ''' <summary>
    ''' Builds an instance from a fixed destination. Open is not called here, so no system
    ''' information is read and all BW properties stay unset.
    ''' </summary>
    Public Shared Function GenerateFakeConnection() As BExSAPConnection
        Dim oDestinationData As Destination
        oDestinationData.Client = 90
        oDestinationData.AppServerHost = "appserver01.example"
        oDestinationData.SystemNumber = "00"
        oDestinationData.SAPSystemName = "BR9"
        Return New BExSAPConnection(oDestinationData)
    End Function

    ''' <summary>
    ''' These are Shared events, so a handler receives events for every instance and stays
    ''' referenced until it is removed.
    ''' </summary>
    Public Shared Event NewValidConnection(ByVal oConnection As BExCommunicationEventArgs)
    Public Shared Event InvalidateConnection(ByVal oConnection As BExCommunicationEventArgs)

    Public Shared Sub RaiseEvent_NewValidConnection(ByVal iBexSAPCOnnection As BExSAPConnection)
        RaiseEvent NewValidConnection(New BExCommunicationEventArgs(iBexSAPCOnnection))
    End Sub
    Public Shared Sub RaiseEvent_InvalidateConnection(ByVal iBexSAPCOnnection As BExSAPConnection)
        RaiseEvent InvalidateConnection(New BExCommunicationEventArgs(iBexSAPCOnnection))
    End Sub
    ''' <summary>
    ''' Thrown when the backend offers neither information function, or returns an empty
    ''' control-text tree. Its message is fixed.
    ''' </summary>
    Public Class ForeignSystem
        Inherits SystemException
        Public Overrides ReadOnly Property Message() As String
            Get
                Return "The current system is not a BW System"
            End Get
        End Property
    End Class

    Public Class InvalidRequest
        Inherits Exception
        Public Overrides ReadOnly Property Message() As String
            Get
                Return "This property is only available in pre Apollo releases"
            End Get
        End Property
    End Class
    '*******************************************************************************
    ' Purpose:       Used to lock this connection
    '*******************************************************************************
    Public LockObject As Object

End Class
