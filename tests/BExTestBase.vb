Imports System.IO.IsolatedStorage
Imports com.sap.bi.et.Communication
Imports SAP.Connector

' CommunicationFactory is all shared state, so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts each test logged off under RFC and records the RFC events by name.
''' </summary>
Public MustInherit Class BExTestBase
    Implements IDisposable

    Protected ReadOnly Events As New List(Of String)
    Private ReadOnly mStarted As CommunicationFactory.RFCStartedEventHandler = Sub(iName, iTag) Events.Add("started " & iName)
    Private ReadOnly mEnded As CommunicationFactory.RFCEndedEventHandler = Sub(iName, iTag) Events.Add("ended " & iName)

    Protected Sub New()
        CommunicationFactory.LogOff()
        CommunicationFactory.CommunicationMethod = CommunicationFactory.BExCommunicationMethod.RFC
        AddHandler CommunicationFactory.RFCStarted, mStarted
        AddHandler CommunicationFactory.RFCEnded, mEnded
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler CommunicationFactory.RFCStarted, mStarted
        RemoveHandler CommunicationFactory.RFCEnded, mEnded
        CommunicationFactory.LogOff()
    End Sub

    ''' <summary>A destination at the back-end stand-in; systems.xml has 00 BWP, 01 BW3, 02 ERP.</summary>
    Protected Shared Function Dest(ByVal iSysNr As Short, Optional ByVal iUser As String = "ANNA", Optional ByVal iPassword As String = "Tulip-7") As Destination
        Dim lDest As Destination
        lDest.AppServerHost = "localhost"
        lDest.SystemNumber = iSysNr
        lDest.Username = iUser
        lDest.Password = iPassword
        Return lDest
    End Function

    ''' <summary>The text of a file in the isolated stores of this user, or Nothing; Delete removes it from all of them.</summary>
    Protected Shared Function IsolatedFile(ByVal iName As String, Optional ByVal iDelete As Boolean = False) As String
        Dim lStores As Collections.IEnumerator = IsolatedStorageFile.GetEnumerator(IsolatedStorageScope.User)
        While lStores.MoveNext
            Dim lStore As IsolatedStorageFile = lStores.Current
            If lStore.FileExists(iName) AndAlso iDelete Then
                lStore.DeleteFile(iName)
            ElseIf lStore.FileExists(iName) Then
                Using lReader As New IO.StreamReader(New IsolatedStorageFileStream(iName, IO.FileMode.Open, lStore))
                    Return lReader.ReadToEnd
                End Using
            End If
        End While
        Return Nothing
    End Function
End Class
