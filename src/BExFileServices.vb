Namespace Global.com.sap.bi.et.common
    Public Class BExFileServices
        ''' <summary>
        ''' The text without a leading byte-order mark.
        ''' </summary>
        Public Shared Function StripBOM(ByVal iText As String) As String
            If Left(iText, 1) = ChrW(&HFEFF) Then Return Mid(iText, 2)
            Return iText
        End Function
    End Class
End Namespace
