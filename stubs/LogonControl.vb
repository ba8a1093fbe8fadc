' Stand-in for the logon control (namespace SAPLogonCtrl). The real one is a sign-in dialog; this
' one is not rebuilt: Logon opens a session at the back-end stand-in, and where the call is not
' silent, what a user would type into the dialog comes from the logon entry of systems.xml.
Imports System.Runtime.InteropServices

Namespace SAPLogonCtrl

    Public Interface _CSAPLogonConnection
        Property System() As String
        Property ApplicationServer() As String
        Property SystemNumber() As Integer
        Property Client() As String
        Property User() As String
        Property Language() As String
        Property SNC() As Boolean
        Property SNCName() As String
        Property SNCQuality() As String
        Property RfcWithDialog() As Integer
        ReadOnly Property Password() As String
        ReadOnly Property Ticket() As String
        ReadOnly Property ConnectionHandle() As Integer
        Function IsConnected() As String
        Sub Logon(ByVal hWnd As Object, ByVal bSilent As Boolean)
        Sub Logoff()
        Sub SystemMessages()
    End Interface

    Public Interface Connection
        Inherits _CSAPLogonConnection
    End Interface

    Public Class SAPLogonConnectionClass
        Implements Connection

        Public Property System As String Implements _CSAPLogonConnection.System
        Public Property ApplicationServer As String Implements _CSAPLogonConnection.ApplicationServer
        Public Property SystemNumber As Integer Implements _CSAPLogonConnection.SystemNumber
        Public Property Client As String Implements _CSAPLogonConnection.Client
        Public Property User As String Implements _CSAPLogonConnection.User
        Public Property Language As String Implements _CSAPLogonConnection.Language
        Public Property SNC As Boolean Implements _CSAPLogonConnection.SNC
        Public Property SNCName As String Implements _CSAPLogonConnection.SNCName
        Public Property SNCQuality As String Implements _CSAPLogonConnection.SNCQuality
        Public Property RfcWithDialog As Integer Implements _CSAPLogonConnection.RfcWithDialog
        Private mPassword As String
        Private mSession As BackEnd.Session

        ''' <summary>
        ''' The password as the control hands it out: a leading '0', then for the character at
        ''' index k its code plus 48 plus k in three digits.
        ''' </summary>
        Public ReadOnly Property Password As String Implements _CSAPLogonConnection.Password
            Get
                Password = "0"
                For k As Integer = 0 To Len(mPassword) - 1
                    Password &= Format(AscW(mPassword(k)) + 48 + k, "000")
                Next
            End Get
        End Property

        Public ReadOnly Property Ticket As String Implements _CSAPLogonConnection.Ticket
            Get
                If IsConnected() = "1" Then Return mSession.Ticket
                Return ""
            End Get
        End Property

        Public ReadOnly Property ConnectionHandle As Integer Implements _CSAPLogonConnection.ConnectionHandle
            Get
                If mSession Is Nothing Then Return 0
                Return mSession.Handle
            End Get
        End Property

        Public Function IsConnected() As String Implements _CSAPLogonConnection.IsConnected
            If Not mSession Is Nothing AndAlso Not BackEnd.Find(mSession.Handle) Is Nothing Then Return "1"
            Return "0"
        End Function

        ''' <summary>
        ''' An SNC logon never connects here, as there is no SNC library. A refused logon leaves the
        ''' connection unconnected.
        ''' </summary>
        Public Sub Logon(ByVal hWnd As Object, ByVal bSilent As Boolean) Implements _CSAPLogonConnection.Logon
            If Not bSilent Then
                Dim lEntry As Xml.XmlElement = BackEnd.LogonEntry
                If String.IsNullOrEmpty(System) AndAlso String.IsNullOrEmpty(ApplicationServer) Then System = lEntry.GetAttribute("system")
                If String.IsNullOrEmpty(Client) Then Client = lEntry.GetAttribute("client")
                If String.IsNullOrEmpty(User) Then User = lEntry.GetAttribute("user")
                If String.IsNullOrEmpty(mPassword) Then mPassword = lEntry.GetAttribute("password")
                If String.IsNullOrEmpty(Language) Then Language = lEntry.GetAttribute("language")
            End If
            If SNC Then Return
            Try
                mSession = BackEnd.Logon(ApplicationServer, CStr(SystemNumber), System, Client, User, mPassword, "", Language, RfcWithDialog = 1)
            Catch lEx As Global.SAP.Connector.RfcException
                Return
            End Try
            System = mSession.SystemEntry.GetAttribute("sysid")
            ApplicationServer = mSession.SystemEntry.GetAttribute("host")
            SystemNumber = CInt(mSession.SystemEntry.GetAttribute("sysnr"))
        End Sub

        Public Sub Logoff() Implements _CSAPLogonConnection.Logoff
            If Not mSession Is Nothing Then BackEnd.Logoff(mSession.Handle)
        End Sub

        Public Sub SystemMessages() Implements _CSAPLogonConnection.SystemMessages
        End Sub
    End Class

    ''' <summary>
    ''' The control: with Default set, the values set on it are taken by each new connection.
    ''' </summary>
    <ProgId("SAP.LogonControl.1")> Public Class SAPLogonControlClass
        Public ApplicationName, Language, Client, System, MessageServer, ApplicationServer As String
        Public SystemNumber As Integer
        Public Enabled, [Default] As Boolean

        Public Sub Enable3D()
        End Sub

        Public Function NewConnection() As Connection
            Dim lConnection As New SAPLogonConnectionClass
            If [Default] Then
                lConnection.Language = Language
                lConnection.Client = Client
                lConnection.System = System
                lConnection.ApplicationServer = ApplicationServer
                lConnection.SystemNumber = SystemNumber
            End If
            Return lConnection
        End Function
    End Class
End Namespace
