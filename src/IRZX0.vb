''' <summary>
''' The reserved parameters are passed as Nothing by every caller.
''' </summary>
Public Interface IRZX0
    Inherits IRFC
    ''' <summary>
    ''' Only the eleven arguments that are not reserved map onto Rsz_X_Control_Texts_Get, in the
    ''' same order; neither implementation shown reads the seven reserved ones.
    ''' </summary>
    Sub rszxControlTextsGet(ByVal iApplication As String, ByVal iControl As String, ByVal itParams As RZX0.RSZ_X_CTG_IPARAMSTable, ByVal iReserved1 As Object, ByVal iReserved2 As Object, ByVal iReserved3 As Object, _
                            ByVal iReserved4 As Object, ByVal iReserved5 As Object, ByVal iReserved6 As Object, ByRef eContextData As String, ByRef eWizLinesPrototype As String, ByRef eLanguageIso As String, _
                            ByVal iReserved7 As Object, ByRef etExpParams As RZX0.RSZ_X_CTG_EPARAMSTable, ByRef etControlTexts As RZX0.RSZ_X_CONTROL_TEXTTable, ByRef ctOperators As RZX0.RSZ_X_OPERATORTable, ByRef etTree As RZX0.RSZ_X_TREESTRUCTURETable, ByRef eErrorInfo As Integer)
    ''' <summary>
    ''' RZX0standalone answers with an empty etMessages and eSubrc 0, while RZX0rfc fills both from
    ''' the back end.
    ''' </summary>
    Sub rszxMessagesGet(ByVal iMode As String, ByRef etMessages As RZX0.RRX_MESGTable, ByRef eSubrc As Integer)
End Interface
