' Checks whether an SAP function module exists through one generated RFC proxy that all instances
' share. The constructor calls Init, which creates the proxy once under a lock. Setting
' SAPConnection points that shared proxy at the given connection, so the last value set applies to
' every instance.
Option Explicit On 
Option Strict On

Imports com.sap.bi.et.Communication.SUNI
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms


Public Enum Application As Integer
    ANA = 0
    QD = 1
    RD = 2
    WAD = 3
    OS = 4
    SEL = 5
End Enum


Public Class SUNIrfc
    Implements ISUNI

    ''' <summary>
    ''' Shared by all instances and assigned only in Init.
    ''' </summary>
    Private Shared psFUGR As BExGeneratedSUNI

    Private pConnection As BExSAPConnection
    Public Property SAPConnection() As BExSAPConnection Implements IRFC.SAPConnection
        Get
            Return pConnection
        End Get
        Set(ByVal Value As BExSAPConnection)
            pConnection = Value
            If Value Is Nothing Then
                psFUGR.Connection = Nothing
            Else
                psFUGR.Connection = pConnection.Connection
            End If
        End Set
    End Property

    '
    'Checks whether a function module exists on the server
    '
    Public Function FUNCTION_EXISTS(ByVal iFuncName As String) As Boolean Implements ISUNI.FUNCTION_EXISTS
        Try
            Dim returnxt, returnmsg, remote, parameter As String
            psFUGR.FUNCTION_EXISTS(iFuncName, returnxt, returnmsg, remote, parameter)

            ' Any normal return from the call means the module exists; its out values are ignored.
            Return True

        Catch ra As Global.SAP.Connector.RfcAbapException
            ' A missing module is the expected case; other ABAP errors are traced and also give
            ' False.
            If ra.ErrorCode = "FUNCTION_NOT_EXIST" Then
                Return False
            Else
                Trace.WriteLine("SUNIrfc.FUNCTION_EXISTS: " & ra.Message & vbCr & _
                   ra.ErrorCode & vbCr & _
                   ra.StackTrace)
                Trace.Flush()
                Return False
            End If

        Catch ex As Exception
            ' The function then falls through and returns the default False.
            MessageBox.Show("SUNIrfc.FUNCTION_EXISTS: " & ex.Message)

        End Try

    End Function


    '
    'Ctor is internal so that Init is called before the instance is used
    '
    Friend Sub New()
        Init()
    End Sub


    Friend Shared Sub Init()
        ' Locking on the type keeps concurrent calls from creating two proxies.
        SyncLock GetType(SUNIrfc)
            If psFUGR Is Nothing Then
                psFUGR = New BExGeneratedSUNI
            End If
        End SyncLock
    End Sub
End Class
