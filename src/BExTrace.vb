Namespace Global.com.sap.bi.et.common
    ''' <summary>
    ''' Writes to System.Diagnostics.Trace; a leveled line only where the switch "BExTrace" lets
    ''' that level through.
    ''' </summary>
    Public Class BExTrace
        ''' <summary>
        ''' The switch's level comes from configuration under the name BExTrace. A line passes when
        ''' that level is at least the line's, so Warning (2) lets Error (1) and Warning through but
        ''' drops Info (3).
        ''' </summary>
        Private Shared ReadOnly psSwitch As New TraceSwitch("BExTrace", "Trace level of the BEx communication")
        Private Shared psAPPPrefix As String

        Public Shared Sub WriteLine(ByVal iLevel As TraceLevel, ByVal iText As String)
            If psSwitch.Level >= iLevel Then Trace.WriteLine(iText)
        End Sub

        ''' <summary>
        ''' Writes regardless of the switch, as WriteException does.
        ''' </summary>
        Public Shared Sub WriteLine(ByVal iText As String)
            Trace.WriteLine(iText)
        End Sub

        Public Shared Sub WriteException(ByVal iText As String, ByVal iException As Exception)
            Trace.WriteLine(iText & " " & iException.ToString)
        End Sub

        ''' <summary>
        ''' The front-end tool's short name; by default the entry assembly's name.
        ''' </summary>
        Public Shared Property APPPrefix() As String
            Get
                ' Until a prefix is set, the getter returns the entry assembly's name, or Nothing
                ' when there is no entry assembly; setting the prefix to Nothing restores this
                ' fallback.
                If psAPPPrefix Is Nothing AndAlso Not Reflection.Assembly.GetEntryAssembly Is Nothing Then
                    Return Reflection.Assembly.GetEntryAssembly.GetName.Name
                End If
                Return psAPPPrefix
            End Get
            Set(ByVal value As String)
                psAPPPrefix = value
            End Set
        End Property

        Public Shared Function GetEntryAssemblyFileVersion() As String
            If Reflection.Assembly.GetEntryAssembly Is Nothing Then Return ""
            Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetEntryAssembly.Location).FileVersion
        End Function
    End Class
End Namespace
