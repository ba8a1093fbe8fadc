' Stand-in for the RFC connector (namespace SAP.Connector): connections, destinations, exceptions
' and the base class of the generated proxies. Every call goes to the in-process back end of
' BackEnd.vb instead of a remote system.
Imports System.Collections.Generic

Namespace SAP.Connector

    Public Structure Destination
        Public AppServerHost As String
        Public SystemNumber As Short
        Public SAPSystemName As String
        Public Client As Short
        Public Username As String
        Public Password As String
        Public Language As String
        Public MsgServerHost As String
        Public SAPGui As Integer
        Public MySAP_SSO2 As String
    End Structure

    Public Class RfcException
        Inherits Exception
        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub
    End Class

    Public Class RfcAbapException
        Inherits RfcException
        Public ReadOnly ErrorCode As String
        Public Sub New(ByVal iErrorCode As String)
            MyBase.New("ABAP exception " & iErrorCode)
            ErrorCode = iErrorCode
        End Sub
    End Class

    ''' <summary>
    ''' A connection string is a blank-separated list of KEY=VALUE pairs: ASHOST, SYSNR, SYSID,
    ''' CLIENT, USER, PASSWD, LANG, MYSAPSSO2 and GUI.
    ''' </summary>
    Public Class Connection
        Implements IDisposable

        Public ConnectionString As String
        Public RfcHandle As Integer
        Public ShouldValidateRfcStructure As Boolean

        Public Sub Open()
            Dim lValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each lPair As String In Split(Trim(ConnectionString), " ")
                If InStr(lPair, "=") > 0 Then lValues(Split(lPair, "=", 2)(0)) = Split(lPair, "=", 2)(1)
            Next
            Dim lGet = Function(iKey As String) If(lValues.ContainsKey(iKey), lValues(iKey), "")
            RfcHandle = BackEnd.Logon(lGet("ASHOST"), lGet("SYSNR"), lGet("SYSID"), lGet("CLIENT"), lGet("USER"), _
                                      lGet("PASSWD"), lGet("MYSAPSSO2"), lGet("LANG"), lGet("GUI") = "1").Handle
        End Sub

        Public Sub Close()
            If RfcHandle <> 0 Then BackEnd.Logoff(RfcHandle)
            RfcHandle = 0
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Function SystemAttribute(ByVal iAttribute As String) As String
            Dim lSession As BackEnd.Session = BackEnd.Find(RfcHandle)
            If lSession Is Nothing Then Return ""
            Return lSession.SystemEntry.GetAttribute(iAttribute)
        End Function

        Public ReadOnly Property ApplicationServer() As String
            Get
                Return SystemAttribute("host")
            End Get
        End Property
        Public ReadOnly Property SystemNumber() As String
            Get
                Return SystemAttribute("sysnr")
            End Get
        End Property
        Public ReadOnly Property SystemRelease() As String
            Get
                Return SystemAttribute("release")
            End Get
        End Property
        Public ReadOnly Property KernelRelease() As String
            Get
                Return SystemAttribute("kernel")
            End Get
        End Property
        Public ReadOnly Property OwnCodepage() As String
            Get
                Return SystemAttribute("owncodepage")
            End Get
        End Property
        Public ReadOnly Property PartnerCodepage() As String
            Get
                Return SystemAttribute("codepage")
            End Get
        End Property
    End Class

    Public Class SAPConnection
        Inherits Connection

        Public Sub New(ByVal iConnectionString As String)
            ConnectionString = iConnectionString
        End Sub

        Public Sub New(ByVal iDest As Destination)
            ConnectionString = "ASHOST=" & iDest.AppServerHost & " SYSNR=" & Format(iDest.SystemNumber, "00") & _
                " SYSID=" & iDest.SAPSystemName & " CLIENT=" & If(iDest.Client = 0, "", CStr(iDest.Client)) & _
                " USER=" & iDest.Username & " PASSWD=" & iDest.Password & " LANG=" & iDest.Language & _
                " MYSAPSSO2=" & iDest.MySAP_SSO2 & " GUI=" & iDest.SAPGui
        End Sub
    End Class

    ''' <summary>
    ''' Base class of the generated function-group proxies.
    ''' </summary>
    Public Class SAPClient
        Public Connection As Connection

        ''' <summary>
        ''' Hands all parameters of a function module to the back end by name; exports and tables
        ''' come back in the same dictionary.
        ''' </summary>
        Protected Sub SAPInvoke(ByVal iFunction As String, ByVal ioParameters As Dictionary(Of String, Object))
            Dim lSession As BackEnd.Session = Nothing
            If Not Connection Is Nothing Then lSession = BackEnd.Find(Connection.RfcHandle)
            If lSession Is Nothing Then Throw New RfcException("No open connection for " & iFunction)
            lSession.CallFunction(iFunction, ioParameters)
        End Sub
    End Class
End Namespace
