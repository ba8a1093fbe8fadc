''' <summary>
''' Forwards the two RZX0 calls to one generated proxy shared by all instances: the constructor runs
''' Init, which creates that proxy only once, under a lock on the type. Setting SAPConnection on any
''' instance points the shared proxy at that connection's Connection, or at Nothing, so the
''' connection set last applies to every instance. Each call invokes
''' CommunicationFactory.RaiseRFCStarted, runs the proxy while holding the LockObject of
''' CommunicationFactory.SAPConnection rather than of this instance's connection, and then invokes
''' RaiseRFCEnded; an exception from the proxy skips RaiseRFCEnded. The reserved arguments are not
''' forwarded, and InitPrepare does nothing.
''' </summary>
Friend Class RZX0rfc
    Implements IRZX0

#Region "INITIALIZE"
    Friend Sub New()
        Init()
    End Sub

    Friend Shared Sub Init()
        ' The generated proxy is shared by all instances and created only once, under a type
        ' lock.
        SyncLock GetType(RZX0rfc)
            If psFUGR Is Nothing Then
                psFUGR = New RZX0.BExGeneratedRZX0
            End If
        End SyncLock
    End Sub

    Private Shared psFUGR As RZX0.BExGeneratedRZX0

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
#End Region

    Public Sub rszxControlTextsGet(ByVal iApplication As String, ByVal iControl As String, ByVal itParams As RZX0.RSZ_X_CTG_IPARAMSTable, ByVal iReserved1 As Object, ByVal iReserved2 As Object, ByVal iReserved3 As Object, _
                                   ByVal iReserved4 As Object, ByVal iReserved5 As Object, ByVal iReserved6 As Object, ByRef eContextData As String, ByRef eWizLinesPrototype As String, ByRef eLanguageIso As String, _
                                   ByVal iReserved7 As Object, ByRef etExpParams As RZX0.RSZ_X_CTG_EPARAMSTable, ByRef etControlTexts As RZX0.RSZ_X_CONTROL_TEXTTable, ByRef ctOperators As RZX0.RSZ_X_OPERATORTable, ByRef etTree As RZX0.RSZ_X_TREESTRUCTURETable, ByRef eErrorInfo As Integer) Implements IRZX0.rszxControlTextsGet
        CommunicationFactory.RaiseRFCStarted("Rsz_X_Control_Texts_Get")
        SyncLock CommunicationFactory.SAPConnection.LockObject
            psFUGR.Rsz_X_Control_Texts_Get(iApplication, iControl, itParams, eContextData, eWizLinesPrototype, eLanguageIso, etExpParams, etControlTexts, ctOperators, etTree, eErrorInfo)
        End SyncLock
        CommunicationFactory.RaiseRFCEnded("Rsz_X_Control_Texts_Get")
    End Sub

    Public Sub rszxMessagesGet(ByVal iMode As String, ByRef etMessages As RZX0.RRX_MESGTable, ByRef eSubrc As Integer) Implements IRZX0.rszxMessagesGet
        CommunicationFactory.RaiseRFCStarted("Rsz_X_Messages_Get")
        SyncLock CommunicationFactory.SAPConnection.LockObject
            psFUGR.Rsz_X_Messages_Get(iMode, etMessages, eSubrc)
        End SyncLock
        CommunicationFactory.RaiseRFCEnded("Rsz_X_Messages_Get")
    End Sub

    Public Sub InitPrepare()
    End Sub
End Class
