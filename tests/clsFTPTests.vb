Imports FTPTransferFile

Public Class clsFTPTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopServers()
    End Sub

    <Fact>
    Public Sub DownloadOfMissingRemoteFileThrows()
        ' The served folder is empty, so missing.txt does not exist remotely.
        Dim intPort As Integer = StartServer(NewFolder(), "bob", "secret")
        Dim iFTP As clsFTP = clsFTP.GetInstance("127.0.0.1", "", "bob", "secret", intPort)
        Assert.True(iFTP.Login(False))
        Dim strLocal As String = Path.Combine(NewFolder(), "missing.txt")
        ' RETR gets a reply whose first digit is not 1, so OpenDataConnection throws. This happens
        ' before the local FileStream is opened.
        Assert.ThrowsAny(Of IOException)(Sub() iFTP.DownloadFile("missing.txt", strLocal, False, Nothing))
        Assert.False(File.Exists(strLocal))
        ' CloseConnection also drops the instance that GetInstance kept.
        iFTP.CloseConnection()
    End Sub

End Class
