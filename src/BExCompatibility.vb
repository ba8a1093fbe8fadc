Namespace Global.com.sap.bi.et.common
    Public Class BExCompatibility
        ''' <summary>
        ''' The operator table that the 3.x control-text read hands to the back end.
        ''' </summary>
        Public Shared OperatorTable As New com.sap.bi.et.Communication.RZX0.RSZ_X_OPERATORTable
    End Class
End Namespace
