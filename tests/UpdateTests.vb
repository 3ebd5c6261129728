''' <summary>
''' The update check (CheckForUpdates=true) against the stand-in update server: the host that
''' clsUpdates names, pointed at 127.0.0.1 in /etc/hosts, on port 21 with clsUpdates' user and
''' password.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly m_strProgram As String = NewProgramFolder()
    Private ReadOnly m_strServer As String = NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        StopServers()
    End Sub

    <Fact>
    Public Sub FetchesUpdaterOnlyWhenVersionsDiffer()
        ' The program's update run is expected to leave one file in logs only when it goes past
        ' comparing versions. The assertions count files there.
        Directory.CreateDirectory(Path.Combine(m_strServer, "logs"))
        File.WriteAllText(Path.Combine(m_strServer, "calvelix_updates.exe"), "updater")
        ' The update check connects on port 21 with clsUpdates' own user and password, so the
        ' server must listen there rather than on a free port.
        StartServer(m_strServer, FTPTransferFile.clsUpdates.RemoteUser, FTPTransferFile.clsUpdates.RemotePassword, 21)
        ' The built program's ProductVersion, written as the remote version, makes the first run
        ' see equal versions.
        Dim strProductVersion As String = FileVersionInfo.GetVersionInfo(Path.Combine(m_strProgram, "FTPTransferFile.exe")).ProductVersion

        WriteSettings(m_strProgram, "CheckForUpdates=true")
        File.WriteAllLines(Path.Combine(m_strServer, "calvelix_updates.ini"), {"[FTPTransferFile]", "version=" & strProductVersion, "autoupdate=true"})
        ' With equal versions, nothing is logged and no versionattempt key is written.
        RunProgram(m_strProgram)
        Assert.Empty(Directory.GetFiles(Path.Combine(m_strServer, "logs")))
        Assert.DoesNotContain("versionattempt", File.ReadAllText(Path.Combine(m_strProgram, "FTPTransferFile.ini")))

        ' With a differing version, one log file appears and versionattempt records the remote
        ' version. Neither update file is left in the program folder.
        File.WriteAllLines(Path.Combine(m_strServer, "calvelix_updates.ini"), {"[FTPTransferFile]", "version=0.0.1-new", "autoupdate=true"})
        RunProgram(m_strProgram)
        Assert.Single(Directory.GetFiles(Path.Combine(m_strServer, "logs")))
        Assert.Contains("versionattempt=0.0.1-new", File.ReadAllText(Path.Combine(m_strProgram, "FTPTransferFile.ini")))
        Assert.False(File.Exists(Path.Combine(m_strProgram, "calvelix_updates.ini")))
        Assert.False(File.Exists(Path.Combine(m_strProgram, "calvelix_updates.exe")))

        ' With the updater gone from the server, the run still goes on to the ordinary job. That
        ' job fails because the settings name no server.
        File.Delete(Path.Combine(m_strServer, "calvelix_updates.exe"))
        File.WriteAllLines(Path.Combine(m_strServer, "calvelix_updates.ini"), {"[FTPTransferFile]", "version=0.0.2-new", "autoupdate=true"})
        Assert.Contains("Unabled to upload files to", RunProgram(m_strProgram))
    End Sub

    <Fact>
    Public Sub GoesOnWithoutPromptWhenUpdateServerIsUnreachable()
        ' No server is started, so the update check cannot connect. The run must still reach the
        ' job's own failure message.
        WriteSettings(m_strProgram, "CheckForUpdates=true")
        Assert.Contains("Unabled to upload files to", RunProgram(m_strProgram))
    End Sub

End Class
