Namespace Global.com.sap.bi.et.common
    ''' <summary>
    ''' The parameter string of RSR_NET_INTERFACE: NAME=VALUE pairs joined by '&amp;', each part
    ''' escaped as in a URI.
    ''' </summary>
    Public Class BExParameter
        Private mText As New Text.StringBuilder

        Public Sub Add(ByVal iName As String, ByVal iValue As String)
            If mText.Length > 0 Then mText.Append("&")
            mText.Append(Uri.EscapeDataString(iName)).Append("=").Append(Uri.EscapeDataString(If(iValue, "")))
        End Sub

        Public Overrides Function ToString() As String
            Return mText.ToString
        End Function
    End Class
End Namespace
