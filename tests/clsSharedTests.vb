Imports FTPTransferFile

Public Class clsSharedTests

    <Fact>
    Public Sub GetFilesIgnoreAccessErrorKeepsToTopFolderUnlessAskedForAll()
        ' top.txt sits in the folder and inner.txt in a subfolder. The default search finds only
        ' the top file; AllDirectories finds both.
        Dim strFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(strFolder, "top.txt"), "")
        Directory.CreateDirectory(Path.Combine(strFolder, "sub"))
        File.WriteAllText(Path.Combine(strFolder, "sub", "inner.txt"), "")
        Assert.Single(clsShared.GetFiles_IgnoreAccessError(strFolder))
        Assert.Equal(2, clsShared.GetFiles_IgnoreAccessError(strFolder, "*", SearchOption.AllDirectories).Count)
    End Sub

    <Fact>
    Public Sub CTNullKeepsTheFractionOfASingle()
        ' Converting "1.5" as Single must give 1.5, not a rounded whole number.
        Assert.Equal(1.5F, clsShared.CTNull(Of Single)("1.5"))
    End Sub

    <Fact>
    Public Sub ProcessRestartTellsThatTheFileWasStarted()
        ' No process by that name runs. True follows when the given file is started; an empty path
        ' gives False.
        Assert.True(clsShared.ProcessRestart("ftptransferfile-no-such-process", "/bin/true"))
        Assert.False(clsShared.ProcessRestart("ftptransferfile-no-such-process", ""))
    End Sub

End Class
