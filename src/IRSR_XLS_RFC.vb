''' <summary>
''' The RSR_XLS_RFC function group as callers see it, bound to a connection through IRFC: one
''' command string goes in, and answer text, workbook bytes and messages come back; a data
''' provider's result grid comes back with its size and side tables; InitPrepare and
''' StatisticStepClose complete it, and StatisticStepClose's two arguments may be left out.
''' </summary>
Public Interface IRSR_XLS_RFC
    Inherits IRFC
    Sub RSR_NET_INTERFACE(ByVal iInput As String, ByRef eOutput As String, ByRef eRaw() As Byte, ByRef etMessage As RSR_XLS_RFC.BICS_PROV_T_MESSAGE)
    Sub RSR_NET_RESULTSET_GET(ByVal iApplicationName As String, ByVal iDataProviderName As String, ByRef eMaxX As Integer, ByRef eMaxY As Integer, ByRef eEditable As Integer, ByRef etGrid As RSR_XLS_RFC.RRX_XLS_GRIDTable, ByRef etRanges As RSR_XLS_RFC.RRX_RANGESTable, ByRef etSymbols As RSR_XLS_RFC.RSR_XLS_SYMBOLSTable, ByRef etText As RSR_XLS_RFC.RRX_TEXTTable, ByRef etTextSymbols As RSR_XLS_RFC.RRX_TXT_SYMBOLSTable, ByRef etMessage As RSR_XLS_RFC.BICS_PROV_T_MESSAGE)
    Sub InitPrepare()
    Sub StatisticStepClose(Optional ByVal itStatistikInformation As RSR_XLS_RFC.RSSTA_S_EVENTINPUTTable = Nothing, Optional ByRef etMessage As RSR_XLS_RFC.BICS_PROV_T_MESSAGE = Nothing)
End Interface
