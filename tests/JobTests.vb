''' <summary>
''' One test for each thing the program does, each running the built program against the
''' stand-in FTP server.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run in order, so the program copy and the served folder exist before
    ''' StartServer runs. xUnit makes a new instance for each Fact, so every test gets its own
    ''' folders and its own server.
    ''' </summary>
    Private ReadOnly m_strProgram As String = NewProgramFolder()
    Private ReadOnly m_strServer As String = NewFolder()
    ''' <summary>
    ''' Port 0 lets StartServer take a free port. It waits until the server accepts connections.
    ''' User bob with password secret is the login every job below writes.
    ''' </summary>
    Private ReadOnly m_intPort As Integer = StartServer(m_strServer, "bob", "secret")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops every server the module started. Because ProgramRunner turns off parallel tests,
        ' that is only this test's server.
        StopServers()
    End Sub

    Private Sub WriteJob(ByVal ParamArray pstrLines() As String)
        ' Rewrites the whole settings file each time: the connection lines first, then the test's
        ' own lines. EncryptPassword=false is left out only in
        ' ScramblesPlainPasswordAndLogsInWithIt, the test that checks the password gets scrambled.
        WriteSettings(m_strProgram, New String() {"FTP_Address=127.0.0.1", "FTP_Port=" & m_intPort, "FTP_Username=bob", "FTP_Password=secret", "EncryptPassword=false"}.Concat(pstrLines).ToArray)
    End Sub

    Private Function ProgramFile(ByVal pstrName As String) As String
        Return Path.Combine(m_strProgram, pstrName)
    End Function

    Private Function ServerFile(ByVal pstrName As String) As String
        Return Path.Combine(m_strServer, pstrName)
    End Function

    <Fact>
    Public Sub FailureWithShippedSettingsAndWithRefusedLogin()
        ' The first run uses the settings file shipped with the build, unchanged. Only the failure
        ' message is checked.
        Assert.Contains("Unabled to upload files to", RunProgram(m_strProgram))

        File.WriteAllText(ProgramFile("a.txt"), "a")
        ' The wrong password makes the server refuse the login. The failure message names the
        ' host, and no file reaches the server.
        WriteSettings(m_strProgram, "FTP_Address=127.0.0.1", "FTP_Port=" & m_intPort, "FTP_Username=bob", "FTP_Password=wrong", "File_Name=a.txt")
        Assert.Contains("Unabled to upload files to 127.0.0.1", RunProgram(m_strProgram))
        Assert.Empty(Directory.GetFiles(m_strServer))
    End Sub

    <Fact>
    Public Sub UploadsListedFiles()
        File.WriteAllText(ProgramFile("a.txt"), "first")
        File.WriteAllText(ProgramFile("b.txt"), "second")
        ' Several names go in one File_Name value, separated by "|". The message counts them, here
        ' 2 files.
        WriteJob("File_Name=a.txt|b.txt")
        Assert.Contains("2 files were successfully uploaded to 127.0.0.1", RunProgram(m_strProgram))
        Assert.Equal("first", File.ReadAllText(ServerFile("a.txt")))
        Assert.Equal("second", File.ReadAllText(ServerFile("b.txt")))

        Dim strFilePath As String = NewFolder()
        File.WriteAllText(Path.Combine(strFilePath, "d.txt"), "elsewhere")
        ' File_Path names the folder the local file is read from, in place of the program folder.
        ' With one file the message says "1 file was".
        WriteJob("File_Name=d.txt", "File_Path=" & strFilePath)
        Assert.Contains("1 file was successfully uploaded", RunProgram(m_strProgram))
        Assert.Equal("elsewhere", File.ReadAllText(ServerFile("d.txt")))
    End Sub

    <Fact>
    Public Sub UploadsFilePickedInDialog()
        File.WriteAllText(ProgramFile("picked.txt"), "picked")
        ' An empty File_Name makes the program open its file dialog. RunProgram types picked.txt
        ' into it, and the program runs with this folder as its working directory.
        WriteJob("File_Name=")
        Assert.Contains("1 file was successfully uploaded", RunProgram(m_strProgram, "picked.txt"))
        Assert.Equal("picked", File.ReadAllText(ServerFile("picked.txt")))
    End Sub

    <Fact>
    Public Sub DeletesRemoteFilesBeforeUpload()
        File.WriteAllText(ServerFile("old.txt"), "old")
        File.WriteAllText(ProgramFile("a.txt"), "new")
        ' The server file named by File_Delete must be gone after the run, and the new upload must
        ' be in place.
        WriteJob("File_Name=a.txt", "File_Delete=old.txt")
        Assert.Contains("successfully uploaded", RunProgram(m_strProgram))
        Assert.False(File.Exists(ServerFile("old.txt")))
        Assert.Equal("new", File.ReadAllText(ServerFile("a.txt")))
    End Sub

    <Fact>
    Public Sub DownloadsReplacingLocalCopy()
        File.WriteAllText(ServerFile("c.txt"), "remote")
        File.WriteAllText(ProgramFile("c.txt"), "local copy")
        ' File_Get=true turns the job into a download. The existing local c.txt is replaced, not
        ' appended to.
        WriteJob("File_Name=c.txt", "File_Get=true")
        Assert.Contains("1 file was successfully downloaded from 127.0.0.1", RunProgram(m_strProgram))
        Assert.Equal("remote", File.ReadAllText(ProgramFile("c.txt")))

        Dim strFilePath As String = NewFolder()
        ' With File_Path set, the downloaded file lands in that folder instead.
        WriteJob("File_Name=c.txt", "File_Get=true", "File_Path=" & strFilePath)
        Assert.Contains("1 file was successfully downloaded", RunProgram(m_strProgram))
        Assert.Equal("remote", File.ReadAllText(Path.Combine(strFilePath, "c.txt")))
    End Sub

    <Fact>
    Public Sub ScramblesPlainPasswordAndLogsInWithIt()
        File.WriteAllText(ProgramFile("a.txt"), "a")
        ' No EncryptPassword line here. After the run, the settings file must hold an empty
        ' FTP_Password and FTP_Password_Encrypt set to PwordEncrypt's output, with the plain text
        ' gone.
        WriteSettings(m_strProgram, "FTP_Address=127.0.0.1", "FTP_Port=" & m_intPort, "FTP_Username=bob", "FTP_Password=secret", "File_Name=a.txt")
        Assert.Contains("successfully uploaded", RunProgram(m_strProgram))
        Dim strSettings As String = File.ReadAllText(ProgramFile("FTPTransferFile.ini"))
        Assert.Contains("FTP_Password=" & Environment.NewLine, strSettings)
        Assert.DoesNotContain("secret", strSettings)
        Assert.Contains("FTP_Password_Encrypt=" & FTPTransferFile.clsShared.PwordEncrypt("secret"), strSettings)

        ' The uploaded file is removed first, so the check proves a fresh login with the scrambled
        ' password read back.
        File.Delete(ServerFile("a.txt"))
        Assert.Contains("successfully uploaded", RunProgram(m_strProgram))
        Assert.True(File.Exists(ServerFile("a.txt")))
    End Sub

End Class
