' Stand-in for the back-end system: a plain in-process back end that plays the systems of
' systems.xml (copied beside this assembly) and runs the function modules that the generated
' proxies call. It is reached only through the connector stand-in. It knows none of src/'s types:
' tables are lists of rows whose public fields it reads and writes by name.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Xml

Public Class BackEnd
    Private Shared ReadOnly psSettings As New XmlDocument
    Private Shared ReadOnly psSessions As New Dictionary(Of Integer, Session)
    Private Shared ReadOnly psTickets As New Dictionary(Of String, Session)
    ''' <summary>
    ''' Saved workbooks live only in this process's memory, keyed by system ID and workbook name and
    ''' shared by every session of that system, so they are gone when the process ends, whereas a
    ''' real back end keeps them in its database.
    ''' </summary>
    Private Shared ReadOnly psWorkbooks As New Dictionary(Of String, List(Of Byte()))
    Private Shared psLastHandle As Integer

    Shared Sub New()
        psSettings.Load(IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(BackEnd).Assembly.CodeBase).LocalPath), "systems.xml"))
    End Sub

    ''' <summary>What a user types into the logon dialog.</summary>
    Public Shared ReadOnly Property LogonEntry() As XmlElement
        Get
            Return CType(psSettings.SelectSingleNode("/backend/logon"), XmlElement)
        End Get
    End Property

    Private Shared Function FindElement(ByVal iNodes As XmlNodeList, ByVal iAttribute As String, ByVal iValue As String) As XmlElement
        For Each lElement As XmlElement In iNodes
            If String.Equals(lElement.GetAttribute(iAttribute), iValue, StringComparison.OrdinalIgnoreCase) Then Return lElement
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a session: the system by host and system number, or by its ID where no host is given;
    ''' the client is compared as a number; an empty client or language takes the system's client or the user's language.
    ''' </summary>
    Public Shared Function Logon(ByVal iHost As String, ByVal iSysNr As String, ByVal iSysId As String, ByVal iClient As String, ByVal iUser As String, _
                                 ByVal iPassword As String, ByVal iTicket As String, ByVal iLanguage As String, ByVal iGui As Boolean) As Session
        Dim lSystem As XmlElement = Nothing
        For Each lCandidate As XmlElement In psSettings.SelectNodes("/backend/system")
            If iHost = "" AndAlso lCandidate.GetAttribute("sysid") = iSysId OrElse _
               iHost <> "" AndAlso LCase(iHost) = lCandidate.GetAttribute("host") AndAlso Val(iSysNr) = Val(lCandidate.GetAttribute("sysnr")) Then lSystem = lCandidate
        Next
        If lSystem Is Nothing Then Throw New SAP.Connector.RfcException("Partner '" & iHost & "' " & iSysNr & " " & iSysId & " not reached")
        If Val(iClient) <> 0 AndAlso Val(iClient) <> Val(lSystem.GetAttribute("client")) Then Throw New SAP.Connector.RfcException("Client " & iClient & " is not available in this system")
        iClient = lSystem.GetAttribute("client")
        SyncLock psSessions
            If iTicket <> "" Then
                If Not psTickets.ContainsKey(iTicket) OrElse psTickets(iTicket).SystemEntry IsNot lSystem Then Throw New SAP.Connector.RfcException("Logon ticket refused")
                iUser = psTickets(iTicket).User
            End If
            Dim lUser As XmlElement = FindElement(lSystem.SelectNodes("user"), "name", iUser)
            If lUser Is Nothing OrElse iTicket = "" AndAlso lUser.GetAttribute("password") <> iPassword Then
                Throw New SAP.Connector.RfcException("Name or password is incorrect")
            End If
            If iLanguage = "" Then iLanguage = lUser.GetAttribute("language")
            psLastHandle += 1
            Dim lSession As New Session(psLastHandle, lSystem, lUser.GetAttribute("name"), iClient, UCase(iLanguage), iGui)
            If lSystem.GetAttribute("tickets") = "X" Then
                ' A ticket here is a random GUID that only this process's table accepts, for the
                ' same system and for as long as the process runs, whereas a real system issues
                ' signed tickets with their own validity period.
                lSession.Ticket = Guid.NewGuid.ToString("N")
                psTickets(lSession.Ticket) = lSession
            End If
            psSessions(lSession.Handle) = lSession
            Return lSession
        End SyncLock
    End Function

    Public Shared Sub Logoff(ByVal iHandle As Integer)
        SyncLock psSessions
            psSessions.Remove(iHandle)
        End SyncLock
    End Sub

    ''' <summary>The open session with this handle, or Nothing.</summary>
    Public Shared Function Find(ByVal iHandle As Integer) As Session
        SyncLock psSessions
            If psSessions.ContainsKey(iHandle) Then Return psSessions(iHandle)
        End SyncLock
        Return Nothing
    End Function

    Public Class Session
        Public ReadOnly Handle As Integer
        Public ReadOnly SystemEntry As XmlElement
        Public ReadOnly User, Client, Language As String
        Public ReadOnly GuiAttached As Boolean
        Public Ticket As String = ""
        Public ReadOnly Statistics As New ArrayList
        Private ReadOnly mMessages As New List(Of Dictionary(Of String, Object))

        Friend Sub New(ByVal iHandle As Integer, ByVal iSystem As XmlElement, ByVal iUser As String, ByVal iClient As String, ByVal iLanguage As String, ByVal iGui As Boolean)
            Handle = iHandle : SystemEntry = iSystem : User = iUser : Client = iClient : Language = iLanguage : GuiAttached = iGui
        End Sub

        Private Function Info(ByVal iName As String) As String
            Dim lNode As XmlNode = SystemEntry.SelectSingleNode("info/" & iName)
            If lNode Is Nothing Then Return ""
            Return lNode.InnerText
        End Function

        Private Function HasFunction(ByVal iFunction As String) As Boolean
            Return Array.IndexOf(Split(SystemEntry.GetAttribute("functions")), iFunction) >= 0
        End Function

        ''' <summary>
        ''' Only modules named in the system entry's functions attribute exist here. A listed module
        ''' other than the five handled below returns without touching its parameters, where a real
        ''' back end would run it.
        ''' </summary>
        Public Sub CallFunction(ByVal iFunction As String, ByVal p As Dictionary(Of String, Object))
            If Not HasFunction(iFunction) Then
                Throw New SAP.Connector.RfcException("Function module " & iFunction & " not found")
            End If
            Select Case iFunction
                Case "FUNCTION_EXISTS"
                    If Not HasFunction(p("FUNCNAME")) Then
                        Throw New SAP.Connector.RfcAbapException("FUNCTION_NOT_EXIST")
                    End If
                Case "RSR_NET_INTERFACE"
                    NetInterface(p)
                Case "RSR_NET_RESULTSET_GET"
                    ResultSet(p)
                Case "RSZ_X_CONTROL_TEXTS_GET"
                    ControlTexts(p)
                Case "RSZ_X_MESSAGES_GET"
                    For Each lMessage In mMessages
                        AddRow(p("E_T_MESG"), lMessage)
                    Next
                    p("E_SUBRC") = 0
            End Select
        End Sub

        ''' <summary>
        ''' Sets a return code and puts the message into the message table and the message buffer.
        ''' </summary>
        Private Sub Fail(ByVal p As Dictionary(Of String, Object), ByVal iText As String)
            Dim lMessage As New Dictionary(Of String, Object) From {{"MSGTY", "E"}, {"ARBGB", "RSR"}, {"TXTNR", "000"}, {"TEXT", iText}}
            mMessages.Add(lMessage)
            AddRow(p("E_T_MESSAGE"), lMessage)
            p("E_RETURN_CODE") = 8
        End Sub

        ''' <summary>
        ''' I_INPUT holds NAME=VALUE pairs joined by '&amp;', each part escaped as in a URI.
        ''' </summary>
        Private Sub NetInterface(ByVal p As Dictionary(Of String, Object))
            p("E_RETURN_CODE") = 0
            If p("I_STATISTIC") = "X" Then
                If Not p("I_T_STATISTIC") Is Nothing Then Statistics.AddRange(p("I_T_STATISTIC"))
                Return
            End If
            Dim lParams As New Dictionary(Of String, String)
            For Each lPair As String In Split(p("I_INPUT"), "&")
                Dim lParts() As String = Split(lPair, "=", 2)
                If lParts.Length = 2 Then lParams(Uri.UnescapeDataString(lParts(0))) = Uri.UnescapeDataString(lParts(1))
            Next
            Dim lCommand As String = If(lParams.ContainsKey("CMD"), lParams("CMD"), "")
            Dim lName As String = SystemEntry.GetAttribute("sysid") & "/" & If(lParams.ContainsKey("WORKBOOK"), lParams("WORKBOOK"), "")
            Dim lTable As IList = p("C_T_WORKBOOK")
            p("E_OUTPUT") = ""
            SyncLock psWorkbooks
                If lCommand = "GET_SYSTEM_INFORMATION" Then
                    p("E_OUTPUT") = SystemInformation()
                ElseIf lCommand = "SAVE_WORKBOOK" AndAlso Not lTable Is Nothing Then
                    psWorkbooks(lName) = New List(Of Byte())
                    For Each lRow As Object In lTable
                        psWorkbooks(lName).Add(CType(GetField(lRow, "CLUSTD"), Byte()).Clone)
                    Next
                ElseIf lCommand = "OPEN_WORKBOOK" AndAlso Not lTable Is Nothing AndAlso psWorkbooks.ContainsKey(lName) Then
                    For Each lData As Byte() In psWorkbooks(lName)
                        AddRow(lTable, New Dictionary(Of String, Object) From {{"CLUSTD", lData.Clone}})
                    Next
                Else
                    Fail(p, "Command '" & lCommand & "' failed for workbook '" & lName & "'")
                End If
            End SyncLock
        End Sub

        Private Function SystemInformation() As String
            Dim lDoc As New XmlDocument
            Dim lMembers As XmlNode = lDoc.AppendChild(lDoc.CreateElement("RESPONSE")).AppendChild(lDoc.CreateElement("MEMBERS"))
            Dim lAdd = Sub(iParent As XmlNode, iName As String, iValue As String) iParent.AppendChild(lDoc.CreateElement(iName)).InnerText = iValue
            lAdd(lMembers, "LANGU", Language)
            lAdd(lMembers, "BWUSER", User)
            lAdd(lMembers, "CLIENT", Client)
            lAdd(lMembers, "HOST", SystemEntry.GetAttribute("host"))
            lAdd(lMembers, "SYSID", SystemEntry.GetAttribute("sysid"))
            lAdd(lMembers, "SYSAPRL", SystemEntry.GetAttribute("release"))
            lAdd(lMembers, "GUI_ATTACHED", If(GuiAttached, "X", ""))
            For Each lInfo As XmlElement In SystemEntry.SelectNodes("info/*")
                lAdd(lMembers, lInfo.Name, lInfo.InnerText)
            Next
            Dim lBag As XmlNode = lMembers.AppendChild(lDoc.CreateElement("PROPERTY_BAG"))
            For Each lProperty As XmlElement In SystemEntry.SelectNodes("property")
                Dim lEntry As XmlNode = lBag.AppendChild(lDoc.CreateElement("RSFRONTENDINIT"))
                lAdd(lEntry, "ID", lProperty.GetAttribute("ID"))
                lAdd(lEntry, "DATA", lProperty.GetAttribute("DATA"))
            Next
            Return lDoc.OuterXml
        End Function

        Private Sub ResultSet(ByVal p As Dictionary(Of String, Object))
            Dim lProvider As XmlElement = FindElement(SystemEntry.SelectNodes("dataprovider"), "name", p("I_DATA_PROVIDER"))
            p("E_RETURN_CODE") = 0
            If lProvider Is Nothing Then
                Fail(p, "Data provider '" & p("I_DATA_PROVIDER") & "' does not exist")
                Return
            End If
            Dim lMaxX, lMaxY As Integer
            For Each lCell As XmlElement In lProvider.SelectNodes("cell")
                AddRow(p("E_T_GRID"), Attributes(lCell))
                lMaxX = Math.Max(lMaxX, CInt(lCell.GetAttribute("COL")))
                lMaxY = Math.Max(lMaxY, CInt(lCell.GetAttribute("ROW")))
            Next
            p("E_MAX_X") = lMaxX
            p("E_MAX_Y") = lMaxY
            p("E_EDITABLE") = 0
        End Sub

        Private Sub ControlTexts(ByVal p As Dictionary(Of String, Object))
            Dim lTexts As New Dictionary(Of String, String) From {{"SYUNAME", User}, {"SYLANGUISO", Language}, {"SYMANDT", Client}, _
                {"SYHOST", SystemEntry.GetAttribute("host")}, {"SYSYSID", SystemEntry.GetAttribute("sysid")}, {"SYSAPRL", SystemEntry.GetAttribute("release")}}
            For Each lText In lTexts
                AddRow(p("E_T_CONTROL_TEXTS"), New Dictionary(Of String, Object) From {{"TARGETID", lText.Key}, {"CAPTION", lText.Value}})
            Next
            Dim lExport As New Dictionary(Of String, Object)
            For Each lInfo As XmlElement In SystemEntry.SelectNodes("info/*")
                lExport(lInfo.Name) = lInfo.InnerText
            Next
            AddRow(p("E_T_EXP_PARAMS"), lExport)
            For Each lNode As XmlElement In SystemEntry.SelectNodes("node")
                AddRow(p("E_T_TREE"), Attributes(lNode))
            Next
            p("E_CONTEXT_DATA") = Info("CONTEXT_DATA")
            p("E_WIZ_LINES_PROTOTYPE") = Info("WIZ_LINES_PROTOTYPE")
            p("E_LANGUAGE_ISO") = Language
            p("E_ERROR_INFO") = 0
        End Sub
    End Class

    Private Shared Function Attributes(ByVal iElement As XmlElement) As Dictionary(Of String, Object)
        Dim lValues As New Dictionary(Of String, Object)
        For Each lAttribute As XmlAttribute In iElement.Attributes
            lValues(lAttribute.Name) = lAttribute.Value
        Next
        Return lValues
    End Function

    Private Shared Function GetField(ByVal iRow As Object, ByVal iName As String) As Object
        Return iRow.GetType.GetField(iName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).GetValue(iRow)
    End Function

    ''' <summary>
    ''' Adds a new row of the table's row type, with the fields that the row has set by name.
    ''' </summary>
    Private Shared Sub AddRow(ByVal iTable As IList, ByVal iValues As Dictionary(Of String, Object))
        Dim lRow As Object = Activator.CreateInstance(iTable.GetType.GetProperty("Item").PropertyType)
        For Each lValue In iValues
            Dim lField As FieldInfo = lRow.GetType.GetField(lValue.Key, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If Not lField Is Nothing Then lField.SetValue(lRow, Convert.ChangeType(lValue.Value, lField.FieldType))
        Next
        iTable.Add(lRow)
    End Sub
End Class
