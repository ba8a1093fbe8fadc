Imports System.IO.IsolatedStorage

Namespace Global.com.sap.bi.et.common
    ''' <summary>
    ''' Keeps the logged-on system's text pool in a cache file in isolated storage, as
    ''' BExUserSettings keeps its settings.
    ''' </summary>
    Public Class BExTextPool
        Private Const C_CACHE_FILE As String = "BExTextPool.xml"

        Public Structure TextPoolCache
            Public ServerVersion As String
            Public Language As String
            Public ControlTexts As com.sap.bi.et.Communication.RZX0.RSZ_X_CONTROL_TEXTTable
        End Structure

        ''' <summary>
        ''' Renews the cache file when the server version or the language differs from the cached
        ''' one, or when there is none.
        ''' </summary>
        Public Shared Sub CheckAfterLogin(ByVal iServerVersion As String, ByVal iLanguage As String, ByVal iControlTexts As com.sap.bi.et.Communication.RZX0.RSZ_X_CONTROL_TEXTTable)
            Dim lSer As New Xml.Serialization.XmlSerializer(GetType(TextPoolCache))
            Dim lStore As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForAssembly
            Dim lCache As TextPoolCache
            If lStore.FileExists(C_CACHE_FILE) Then
                Using lStream As New IsolatedStorageFileStream(C_CACHE_FILE, IO.FileMode.Open, lStore)
                    lCache = CType(lSer.Deserialize(lStream), TextPoolCache)
                End Using
                If lCache.ServerVersion = iServerVersion AndAlso lCache.Language = iLanguage Then Return
            End If
            lCache.ServerVersion = iServerVersion
            lCache.Language = iLanguage
            lCache.ControlTexts = iControlTexts
            Using lStream As New IsolatedStorageFileStream(C_CACHE_FILE, IO.FileMode.Create, lStore)
                lSer.Serialize(lStream, lCache)
            End Using
        End Sub

        Public Shared ReadOnly Property IsCacheFileAvailable() As Boolean
            Get
                Return IsolatedStorageFile.GetUserStoreForAssembly.FileExists(C_CACHE_FILE)
            End Get
        End Property

        ''' <summary>
        ''' The default text with &amp;1, &amp;2, &amp;3 replaced by the arguments; no long texts are
        ''' held here, so eDocuExists is False.
        ''' </summary>
        Public Shared Function BWMessage(ByVal iMessageClass As String, ByVal iNumber As String, ByVal iDefaultText As String, ByRef eDocuExists As Boolean, ByVal ParamArray iArgs() As String) As String
            eDocuExists = False
            BWMessage = iDefaultText
            For i As Integer = 0 To Math.Min(iArgs.Length, 3) - 1
                BWMessage = Replace(BWMessage, "&" & (i + 1), iArgs(i))
            Next
        End Function
    End Class
End Namespace
