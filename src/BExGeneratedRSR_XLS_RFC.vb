Imports System.Collections.Generic

Namespace RSR_XLS_RFC
    ''' <summary>
    ''' Proxy of the function group RSR_XLS_RFC: each method hands its parameters to the back end by
    ''' name.
    ''' </summary>
    Public Class BExGeneratedRSR_XLS_RFC
        Inherits Global.SAP.Connector.SAPClient

        ''' <summary>
        ''' Every argument goes into the dictionary under its function-module parameter name. After
        ''' SAPInvoke, only E_OUTPUT and E_RETURN_CODE are read back, so table results reach the
        ''' caller only through the list objects that were put in. A scalar that the back end leaves
        ''' unset comes back as the caller passed it.
        ''' </summary>
        Public Sub Rsr_Net_Interface(ByVal I_INPUT As String, ByVal I_STATISTIC As String, ByRef E_OUTPUT As String, ByRef E_RETURN_CODE As Integer, ByRef E_T_MESSAGE As BICS_PROV_T_MESSAGE, ByRef C_T_WORKBOOK As RSRWBSTORETable, ByVal I_T_STATISTIC As RSSTA_S_EVENTINPUTTable)
            ' A Nothing message table is replaced by an empty one, so the back end has a list to
            ' add rows to; C_T_WORKBOOK gets no such default and goes in as Nothing.
            If E_T_MESSAGE Is Nothing Then E_T_MESSAGE = New BICS_PROV_T_MESSAGE
            Dim lParams As New Dictionary(Of String, Object) From {{"I_INPUT", I_INPUT}, {"I_STATISTIC", I_STATISTIC}, {"E_OUTPUT", E_OUTPUT}, {"E_RETURN_CODE", E_RETURN_CODE}, _
                {"E_T_MESSAGE", E_T_MESSAGE}, {"C_T_WORKBOOK", C_T_WORKBOOK}, {"I_T_STATISTIC", I_T_STATISTIC}}
            SAPInvoke("RSR_NET_INTERFACE", lParams)
            E_OUTPUT = lParams("E_OUTPUT")
            E_RETURN_CODE = lParams("E_RETURN_CODE")
        End Sub

        ''' <summary>
        ''' The ByRef order here (E_EDITABLE, E_MAX_X, E_MAX_Y) differs from IRSR_XLS_RFC's (eMaxX,
        ''' eMaxY, eEditable), so callers must match the arguments by name. I_RESERVED is not put
        ''' into the dictionary, and the tables other than E_T_MESSAGE go in as given, Nothing
        ''' included.
        ''' </summary>
        Public Sub Rsr_Net_Resultset_Get(ByVal I_APPLICATION As String, ByVal I_DATA_PROVIDER As String, ByRef E_EDITABLE As Integer, ByRef E_MAX_X As Integer, ByRef E_MAX_Y As Integer, ByRef E_RETURN_CODE As Integer, ByRef E_T_GRID As RRX_XLS_GRIDTable, _
                                         ByRef E_T_MESSAGE As BICS_PROV_T_MESSAGE, ByRef E_T_RANGES As RRX_RANGESTable, ByRef E_T_SYMBOLS As RSR_XLS_SYMBOLSTable, ByRef E_T_TEXT As RRX_TEXTTable, ByRef E_T_TEXT_SYMBOLS As RRX_TXT_SYMBOLSTable, ByVal I_RESERVED As Object)
            If E_T_MESSAGE Is Nothing Then E_T_MESSAGE = New BICS_PROV_T_MESSAGE
            Dim lParams As New Dictionary(Of String, Object) From {{"I_APPLICATION", I_APPLICATION}, {"I_DATA_PROVIDER", I_DATA_PROVIDER}, {"E_EDITABLE", E_EDITABLE}, {"E_MAX_X", E_MAX_X}, _
                {"E_MAX_Y", E_MAX_Y}, {"E_RETURN_CODE", E_RETURN_CODE}, {"E_T_GRID", E_T_GRID}, {"E_T_MESSAGE", E_T_MESSAGE}, {"E_T_RANGES", E_T_RANGES}, _
                {"E_T_SYMBOLS", E_T_SYMBOLS}, {"E_T_TEXT", E_T_TEXT}, {"E_T_TEXT_SYMBOLS", E_T_TEXT_SYMBOLS}}
            SAPInvoke("RSR_NET_RESULTSET_GET", lParams)
            E_EDITABLE = lParams("E_EDITABLE")
            E_MAX_X = lParams("E_MAX_X")
            E_MAX_Y = lParams("E_MAX_Y")
            E_RETURN_CODE = lParams("E_RETURN_CODE")
        End Sub
    End Class

    ''' <summary>One row of a workbook, 2886 bytes.</summary>
    Public Class RSRWBSTORE
        Public Clustd() As Byte
    End Class
    ''' <summary>
    ''' BackEnd.AddRow creates each new row as an instance of the list's Item type (an RSRWBSTORE
    ''' for this table) and sets its fields by name, ignoring case, so field names must keep the
    ''' back end's spelling.
    ''' </summary>
    Public Class RSRWBSTORETable
        Inherits List(Of RSRWBSTORE)
    End Class

    Public Class BICS_PROV_S_MESSAGE
        Public MSGTY As String
        Public ARBGB As String
        Public TXTNR As String
        Public TEXT As String
    End Class
    Public Class BICS_PROV_T_MESSAGE
        Inherits List(Of BICS_PROV_S_MESSAGE)
    End Class

    Public Class RRX_XLS_GRID
        Public ROW As Integer
        Public COL As Integer
        Public VALUE As String
    End Class
    Public Class RRX_XLS_GRIDTable
        Inherits List(Of RRX_XLS_GRID)
    End Class

    ''' <summary>Tables whose rows nothing reads or writes.</summary>
    Public Class RRX_RANGESTable
        Inherits List(Of Object)
    End Class
    Public Class RSR_XLS_SYMBOLSTable
        Inherits List(Of Object)
    End Class
    Public Class RRX_TEXTTable
        Inherits List(Of Object)
    End Class
    Public Class RRX_TXT_SYMBOLSTable
        Inherits List(Of Object)
    End Class
    Public Class RSSTA_S_EVENTINPUTTable
        Inherits List(Of Object)
    End Class
End Namespace
