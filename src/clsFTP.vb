Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' FTP client: one control connection an instance, passive data connections, binary transfers.
''' GetInstance keeps each instance until CloseConnection, so CloseAll can close them all.
''' </summary>
Public Class clsFTP

    Private Shared m_dictInstances As New Dictionary(Of String, clsFTP)

    Private m_strKey As String
    Private m_strHost As String
    Private m_strRemotePath As String
    Private m_strUser As String
    Private m_strPassword As String
    Private m_intPort As Integer
    Private m_blnLoggedIn As Boolean = False
    Private m_tcpControl As TcpClient
    Private m_srControl As StreamReader
    Private m_strReply As String = ""

    Public Shared Function GetInstance(ByVal pstrHost As String, ByVal pstrRemotePath As String, ByVal pstrUser As String, ByVal pstrPassword As String, ByVal pintPort As Integer) As clsFTP
        Dim strKey As String = pstrHost & "|" & pintPort & "|" & pstrUser & "|" & pstrPassword & "|" & pstrRemotePath
        If Not m_dictInstances.ContainsKey(strKey) Then
            Dim iFTP As New clsFTP
            iFTP.m_strKey = strKey
            iFTP.m_strHost = pstrHost
            iFTP.m_strRemotePath = pstrRemotePath
            iFTP.m_strUser = pstrUser
            iFTP.m_strPassword = pstrPassword
            iFTP.m_intPort = pintPort
            m_dictInstances.Add(strKey, iFTP)
        End If
        Return m_dictInstances(strKey)
    End Function

    ''' <summary>
    ''' Close all FTP client instances
    ''' </summary>
    Public Shared Sub CloseAll()
        For Each iFTP As clsFTP In New List(Of clsFTP)(m_dictInstances.Values)
            iFTP.CloseConnection()
        Next
    End Sub

    ''' <summary>
    ''' Connects and logs in, then works in the remote path when one is given. Returns False when
    ''' the server can't be reached or refuses the login; True at once when already logged in.
    ''' Only False is passed for pblnReconnect.
    ''' </summary>
    Public Function Login(ByVal pblnReconnect As Boolean) As Boolean
        If m_blnLoggedIn AndAlso m_tcpControl.Connected Then Return True
        Try
            m_tcpControl = New TcpClient(m_strHost, m_intPort)
            m_tcpControl.ReceiveTimeout = 30000
            m_tcpControl.SendTimeout = 30000
            m_srControl = New StreamReader(m_tcpControl.GetStream)
            If ReadReply() <> 220 Then Throw New IOException(m_strReply)
            Dim intReply As Integer = SendCommand("USER " & m_strUser)
            If intReply = 331 Then intReply = SendCommand("PASS " & m_strPassword)
            If intReply <> 230 Then Throw New IOException(m_strReply)
            m_blnLoggedIn = True
            SetBinaryMode(True)
            If m_strRemotePath <> "" Then ChangeDirectory(m_strRemotePath)
            Return True
        Catch
            CloseConnection()
            Return False
        End Try
    End Function

    Public Sub SetBinaryMode(ByVal pblnBinary As Boolean)
        Expect(SendCommand(CStr(IIf(pblnBinary, "TYPE I", "TYPE A"))), 2)
    End Sub

    Public Sub ChangeDirectory(ByVal pstrDirectory As String)
        Expect(SendCommand("CWD " & pstrDirectory), 2)
    End Sub

    Public Sub DeleteFile(ByVal pstrRemoteFile As String)
        Expect(SendCommand("DELE " & pstrRemoteFile), 2)
    End Sub

    ''' <summary>
    ''' Stores the local file under its own name in the current remote folder. Only False is passed
    ''' for pblnResume.
    ''' </summary>
    Public Sub UploadFile(ByVal pstrLocalFile As String, ByVal pblnResume As Boolean, Optional ByVal pProgressBar As ProgressBar = Nothing)
        Using fsLocal As New FileStream(pstrLocalFile, FileMode.Open, FileAccess.Read), tcpData As TcpClient = OpenDataConnection("STOR " & Path.GetFileName(pstrLocalFile))
            CopyData(fsLocal, tcpData.GetStream, fsLocal.Length, pProgressBar)
        End Using
        Expect(ReadReply(), 2)
    End Sub

    ''' <summary>
    ''' Fetches the remote file into the local path given, replacing it. Only False is passed for
    ''' pblnResume.
    ''' </summary>
    Public Sub DownloadFile(ByVal pstrRemoteFile As String, ByVal pstrLocalFile As String, ByVal pblnResume As Boolean, ByVal pProgressBar As ProgressBar)
        Dim lngSize As Long = 0
        If SendCommand("SIZE " & pstrRemoteFile) = 213 Then lngSize = CLng(m_strReply.Substring(4).Trim)
        Using tcpData As TcpClient = OpenDataConnection("RETR " & pstrRemoteFile), fsLocal As New FileStream(pstrLocalFile, FileMode.Create)
            CopyData(tcpData.GetStream, fsLocal, lngSize, pProgressBar)
        End Using
        Expect(ReadReply(), 2)
    End Sub

    ''' <summary>
    ''' Ends the session; the instance is no longer kept.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            If m_blnLoggedIn Then SendCommand("QUIT")
        Catch
            'The connection is closed below all the same
        End Try
        If m_tcpControl IsNot Nothing Then m_tcpControl.Close()
        m_blnLoggedIn = False
        m_dictInstances.Remove(m_strKey)
    End Sub

    ''' <summary>
    ''' Asks for a passive data connection, connects to it and sends the transfer command.
    ''' </summary>
    Private Function OpenDataConnection(ByVal pstrCommand As String) As TcpClient
        Expect(SendCommand("PASV"), 2)
        Dim mAddress As Match = Regex.Match(m_strReply, "(\d+),(\d+),(\d+),(\d+),(\d+),(\d+)")
        Dim tcpData As New TcpClient(mAddress.Groups(1).Value & "." & mAddress.Groups(2).Value & "." & mAddress.Groups(3).Value & "." & mAddress.Groups(4).Value, CInt(mAddress.Groups(5).Value) * 256 + CInt(mAddress.Groups(6).Value))
        If SendCommand(pstrCommand) \ 100 <> 1 Then
            tcpData.Close()
            Throw New IOException(m_strReply)
        End If
        Return tcpData
    End Function

    Private Sub CopyData(ByVal pSource As Stream, ByVal pTarget As Stream, ByVal plngLength As Long, ByVal pProgressBar As ProgressBar)
        Dim bytBuffer(8191) As Byte
        Dim lngDone As Long = 0
        If pProgressBar IsNot Nothing Then pProgressBar.Value = 0
        Dim intRead As Integer = pSource.Read(bytBuffer, 0, bytBuffer.Length)
        While intRead > 0
            pTarget.Write(bytBuffer, 0, intRead)
            lngDone += intRead
            If pProgressBar IsNot Nothing AndAlso plngLength > 0 Then pProgressBar.Value = CInt(Math.Min(lngDone, plngLength) * pProgressBar.Maximum \ plngLength)
            intRead = pSource.Read(bytBuffer, 0, bytBuffer.Length)
        End While
        If pProgressBar IsNot Nothing Then pProgressBar.Value = pProgressBar.Maximum
    End Sub

    Private Function SendCommand(ByVal pstrCommand As String) As Integer
        Dim bytCommand() As Byte = System.Text.Encoding.UTF8.GetBytes(pstrCommand & vbCrLf)
        m_tcpControl.GetStream.Write(bytCommand, 0, bytCommand.Length)
        Return ReadReply()
    End Function

    ''' <summary>
    ''' Reads one reply and returns its code. A reply of several lines starts with "nnn-" and ends
    ''' with the line that starts with "nnn ".
    ''' </summary>
    Private Function ReadReply() As Integer
        m_strReply = m_srControl.ReadLine
        If m_strReply Is Nothing Then Throw New IOException("The FTP server closed the connection")
        If m_strReply.Length > 3 AndAlso m_strReply.Chars(3) = "-"c Then
            Dim strLastLine As String = m_strReply.Substring(0, 3) & " "
            Do
                m_strReply = m_srControl.ReadLine
                If m_strReply Is Nothing Then Throw New IOException("The FTP server closed the connection")
            Loop Until m_strReply.StartsWith(strLastLine)
        End If
        Return CInt(m_strReply.Substring(0, 3))
    End Function

    Private Sub Expect(ByVal pintReply As Integer, ByVal pintFirstDigit As Integer)
        If pintReply \ 100 <> pintFirstDigit Then Throw New IOException(m_strReply)
    End Sub

End Class
