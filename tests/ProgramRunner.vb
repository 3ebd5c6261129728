Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in FTP server of stubs/ and runs the built program as its users start it:
''' MONO_IOMAP=all mono FTPTransferFile.exe, on the display that DISPLAY names. Its message window
''' is read by copying it to the clipboard (Ctrl+C) and answered with Return.
''' </summary>
Module ProgramRunner

    Private ReadOnly m_strTestFolder As String = Path.GetDirectoryName(GetType(ProgramRunner).Assembly.Location)
    Private ReadOnly m_strRepository As String = Path.GetFullPath(Path.Combine(m_strTestFolder, "..", "..", "..", ".."))
    Private ReadOnly m_lstServers As New List(Of Process)

    Public Function NewFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "ftptransferfile-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    ''' <summary>
    ''' A copy of the built program and its shipped settings file, which the build puts beside the tests.
    ''' </summary>
    Public Function NewProgramFolder() As String
        Dim strFolder As String = NewFolder()
        For Each strFile As String In Directory.GetFiles(m_strTestFolder)
            File.Copy(strFile, Path.Combine(strFolder, Path.GetFileName(strFile)))
        Next
        Return strFolder
    End Function

    ''' <summary>
    ''' Serves the folder to the user on 127.0.0.1 and returns the port; port 0 takes a free one.
    ''' </summary>
    Public Function StartServer(ByVal pstrFolder As String, ByVal pstrUser As String, ByVal pstrPassword As String, Optional ByVal pintPort As Integer = 0) As Integer
        If pintPort = 0 Then
            Dim tcpFree As New TcpListener(IPAddress.Loopback, 0)
            tcpFree.Start()
            pintPort = CType(tcpFree.LocalEndpoint, IPEndPoint).Port
            tcpFree.Stop()
        End If
        m_lstServers.Add(Process.Start(New ProcessStartInfo(Path.Combine(m_strRepository, "stubs", "ftpserver.sh"), String.Format("""{0}"" ""{1}"" ""{2}"" {3}", pstrFolder, pstrUser, pstrPassword, pintPort)) With {.UseShellExecute = False}))
        For intTry As Integer = 1 To 50
            Try
                Using tcpServer As New TcpClient("127.0.0.1", pintPort)
                    Return pintPort
                End Using
            Catch
                Thread.Sleep(200)
            End Try
        Next
        Throw New TimeoutException("The FTP server did not start on port " & pintPort)
    End Function

    Public Sub StopServers()
        For Each pServer As Process In m_lstServers
            If Not pServer.HasExited Then pServer.Kill()
            pServer.WaitForExit()
        Next
        m_lstServers.Clear()
    End Sub

    ''' <summary>
    ''' Starts the program in the folder, picks pstrPick in its open-file dialog when one is given,
    ''' and returns the text of the message window that ends the run.
    ''' </summary>
    Public Function RunProgram(ByVal pstrFolder As String, Optional ByVal pstrPick As String = Nothing) As String
        Dim psi As New ProcessStartInfo("mono", "FTPTransferFile.exe") With {.UseShellExecute = False, .WorkingDirectory = pstrFolder, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using pProgram As Process = Process.Start(psi)
            pProgram.BeginErrorReadLine()
            Try
                If pstrPick IsNot Nothing Then
                    Dim strDialog As String = WaitForWindow("^Open$")
                    Tool("xdotool", "type --window " & strDialog & " " & pstrPick)
                    Tool("xdotool", "key --window " & strDialog & " Return")
                End If
                Dim strWindow As String = WaitForWindow("FTPTransferFile Message")
                Dim strText As String = ""
                For intTry As Integer = 1 To 10
                    Tool("xdotool", "key --window " & strWindow & " ctrl+c")
                    Thread.Sleep(300)
                    strText = Tool("xclip", "-o -selection clipboard")
                    If strText.Contains("FTPTransferFile Message") Then Exit For
                Next
                Tool("xdotool", "key --window " & strWindow & " Return")
                pProgram.WaitForExit(15000)
                Return strText
            Finally
                If Not pProgram.HasExited Then pProgram.Kill()
            End Try
        End Using
    End Function

    Private Function WaitForWindow(ByVal pstrName As String) As String
        Dim strWindow As String = Tool("timeout", "60 xdotool search --sync --name """ & pstrName & """").Split(ControlChars.Lf)(0).Trim
        If strWindow = "" Then Throw New TimeoutException("No window named " & pstrName)
        Thread.Sleep(1000)
        Return strWindow
    End Function

    Private Function Tool(ByVal pstrFile As String, ByVal pstrArguments As String) As String
        Dim psi As New ProcessStartInfo(pstrFile, pstrArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using pTool As Process = Process.Start(psi)
            pTool.BeginErrorReadLine()
            Dim strOut As String = pTool.StandardOutput.ReadToEnd
            pTool.WaitForExit()
            Return strOut
        End Using
    End Function

    Public Sub WriteSettings(ByVal pstrFolder As String, ByVal ParamArray pstrLines() As String)
        File.WriteAllLines(Path.Combine(pstrFolder, "FTPTransferFile.ini"), New String() {"[FTPTransferFile]"}.Concat(pstrLines))
    End Sub

End Module
