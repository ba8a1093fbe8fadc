Imports System.Collections.Generic

Namespace RZX0
    ''' <summary>
    ''' Proxy of the function group RZX0: each method hands its parameters to the back end by name.
    ''' </summary>
    Public Class BExGeneratedRZX0
        Inherits Global.SAP.Connector.SAPClient

        ''' <summary>
        ''' Unlike Rsz_X_Messages_Get below, no table is defaulted here: every table, including the
        ''' changing C_T_OPERATORS, goes in as passed. A table left Nothing therefore reaches the
        ''' back end as Nothing, and rows can arrive only through lists the caller created.
        ''' </summary>
        Public Sub Rsz_X_Control_Texts_Get(ByVal I_APPLICATION As String, ByVal I_CONTROL As String, ByVal I_T_PARAMS As RSZ_X_CTG_IPARAMSTable, ByRef E_CONTEXT_DATA As String, ByRef E_WIZ_LINES_PROTOTYPE As String, ByRef E_LANGUAGE_ISO As String, _
                                           ByRef E_T_EXP_PARAMS As RSZ_X_CTG_EPARAMSTable, ByRef E_T_CONTROL_TEXTS As RSZ_X_CONTROL_TEXTTable, ByRef C_T_OPERATORS As RSZ_X_OPERATORTable, ByRef E_T_TREE As RSZ_X_TREESTRUCTURETable, ByRef E_ERROR_INFO As Integer)
            Dim lParams As New Dictionary(Of String, Object) From {{"I_APPLICATION", I_APPLICATION}, {"I_CONTROL", I_CONTROL}, {"I_T_PARAMS", I_T_PARAMS}, {"E_CONTEXT_DATA", E_CONTEXT_DATA}, _
                {"E_WIZ_LINES_PROTOTYPE", E_WIZ_LINES_PROTOTYPE}, {"E_LANGUAGE_ISO", E_LANGUAGE_ISO}, {"E_T_EXP_PARAMS", E_T_EXP_PARAMS}, {"E_T_CONTROL_TEXTS", E_T_CONTROL_TEXTS}, _
                {"C_T_OPERATORS", C_T_OPERATORS}, {"E_T_TREE", E_T_TREE}, {"E_ERROR_INFO", E_ERROR_INFO}}
            SAPInvoke("RSZ_X_CONTROL_TEXTS_GET", lParams)
            ' Only the four scalar exports are read back after the call, and each keeps the
            ' caller's value if the back end leaves it unset.
            E_CONTEXT_DATA = lParams("E_CONTEXT_DATA")
            E_WIZ_LINES_PROTOTYPE = lParams("E_WIZ_LINES_PROTOTYPE")
            E_LANGUAGE_ISO = lParams("E_LANGUAGE_ISO")
            E_ERROR_INFO = lParams("E_ERROR_INFO")
        End Sub

        ''' <summary>
        ''' E_T_MESG is created when it is Nothing, so message rows always have a list to land in,
        ''' and the caller's variable then refers to that list.
        ''' </summary>
        Public Sub Rsz_X_Messages_Get(ByVal I_MODE As String, ByRef E_T_MESG As RRX_MESGTable, ByRef E_SUBRC As Integer)
            If E_T_MESG Is Nothing Then E_T_MESG = New RRX_MESGTable
            Dim lParams As New Dictionary(Of String, Object) From {{"I_MODE", I_MODE}, {"E_T_MESG", E_T_MESG}, {"E_SUBRC", E_SUBRC}}
            SAPInvoke("RSZ_X_MESSAGES_GET", lParams)
            E_SUBRC = lParams("E_SUBRC")
        End Sub
    End Class

    Public Class RSZ_X_CONTROL_TEXT
        Public TARGETID As String
        Public CAPTION As String
    End Class
    Public Class RSZ_X_CONTROL_TEXTTable
        Inherits List(Of RSZ_X_CONTROL_TEXT)
    End Class

    ''' <summary>
    ''' One row of exported system parameters. The in-process BackEnd fills it from the system's
    ''' info elements by element name, so an info element SERVER_VERSION sets SERVER_VERSION, and
    ''' elements that match no field are dropped.
    ''' </summary>
    Public Class RSZ_X_CTG_EPARAMS
        Public SERVER_VERSION As String
        Public LOG_SYS_NAME As String
        Public BROADCASTER_AVAILABLE As String
        Public CTO_DLG_ACTIVE As String
        Public HTTPS_PREFIX As String
        Public PORTAL50_AVAILABLE As String
        Public PORTAL_AVAILABLE As String
        Public WAD_START_AUTH As String
    End Class
    Public Class RSZ_X_CTG_EPARAMSTable
        Inherits List(Of RSZ_X_CTG_EPARAMS)
    End Class

    Public Class RSZ_X_TREESTRUCTURE
        Public ID As String
        Public PARENT As String
        Public TEXT As String
    End Class
    Public Class RSZ_X_TREESTRUCTURETable
        Inherits List(Of RSZ_X_TREESTRUCTURE)
    End Class

    ''' <summary>
    ''' It holds the same four message fields as BICS_PROV_S_MESSAGE in RSR_XLS_RFC, in a different
    ''' order; rows are filled by field name, so the order does not matter.
    ''' </summary>
    Public Class RRX_MESG
        Public ARBGB As String
        Public TXTNR As String
        Public MSGTY As String
        Public TEXT As String
    End Class
    Public Class RRX_MESGTable
        Inherits List(Of RRX_MESG)
    End Class

    ''' <summary>Tables whose rows nothing reads or writes.</summary>
    Public Class RSZ_X_CTG_IPARAMSTable
        Inherits List(Of Object)
    End Class
    Public Class RSZ_X_OPERATORTable
        Inherits List(Of Object)
    End Class
End Namespace
