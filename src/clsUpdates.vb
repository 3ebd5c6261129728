Imports System.IO
Imports System.Threading

Public Class clsUpdates

    ''' <summary>
    ''' Bundles the CheckForUpdates arguments into one value because Thread.Start passes a single
    ''' Object to the thread method.
    ''' </summary>
    Private Structure CheckForUpdates_Parameters
        Public pstrFile As String
        Public pblnAllowForce As Boolean
        Public pblnCloseFTP As Boolean
        Public pUpdateType As eUpdateType
    End Structure

    ''' <summary>
    ''' LogIn and Timer checks are skipped once mblnNotified is set; MenuCheck clears the flag
    ''' first, so a check from the menu always runs.
    ''' </summary>
    Public Enum eUpdateType
        LogIn
        MenuCheck
        Timer
    End Enum

    ''' <summary>
    ''' Connection settings that PrepareFTPClass passes to clsFTP.GetInstance on port 21.
    ''' </summary>
    Public Const RemoteHost As String = "ftp.updates.example"
    Public Const RemoteUser As String = "updates@updates.example"
    Public Const RemotePassword As String = "<FTP_PASSWORD>"

    ''' <summary>
    ''' Shared by every call and thread in the process; it is set just before the "update available"
    ''' prompt and cleared only by a MenuCheck.
    ''' </summary>
    Public Shared mblnNotified As Boolean = False

    Public Shared Sub DownloadUpdateExecutable()
        DownloadExecutable("calvelix_updates.exe")
    End Sub

    ''' <summary>
    ''' Runs from the Finally block of CheckForUpdates, so both files are removed after every check;
    ''' a missing or locked file is ignored.
    ''' </summary>
    Public Shared Sub DeleteUpdateFiles()
        Try
            'Delete the ini and exe updater files
            File.Delete(MyGlobals.Path.ApplicationPath & "calvelix_updates.ini")
            File.Delete(MyGlobals.Path.ApplicationPath & "calvelix_updates.exe")
        Catch ex As Exception
            'Suppress all exceptions
        End Try
    End Sub

    Public Shared Sub DownloadUpdateINIFile(ByVal pblnCloseFTP As Boolean)
        Dim intFailedAttempts As Integer = 0
        ' Makes up to six delete attempts (counter 0 through 5), so a stale copy is not read if
        ' the download fails; after that it proceeds even if the old file remains.
        While File.Exists(MyGlobals.Path.ApplicationPath & "calvelix_updates.ini") AndAlso intFailedAttempts <= 5
            Try
                'Delete the ini file so we get a fresh copy
                If File.Exists(MyGlobals.Path.ApplicationPath & "calvelix_updates.ini") Then
                    ' Clears read-only and similar attributes, which would otherwise make
                    ' File.Delete throw.
                    File.SetAttributes(MyGlobals.Path.ApplicationPath & "calvelix_updates.ini", FileAttributes.Normal)
                End If
                File.Delete(MyGlobals.Path.ApplicationPath & "calvelix_updates.ini")
            Catch exd As Exception
                'suppress
            End Try
            intFailedAttempts += 1
        End While

        ' When no FTP session could be opened, nothing is downloaded, and the caller detects this
        ' through the missing ini file.
        Dim iFTP As clsFTP = PrepareFTPClass()
        If Not iFTP Is Nothing Then
            'Download the file
            iFTP.DownloadFile("calvelix_updates.ini", MyGlobals.Path.ApplicationPath & "calvelix_updates.ini", False, Nothing)
        End If
        If pblnCloseFTP AndAlso Not iFTP Is Nothing Then
            iFTP.CloseConnection()
        End If
    End Sub

    Public Shared Sub UpdateUpdateExecutable()
        UpdateExecutable("calvelix_updates.exe", False)
    End Sub

    Public Shared Sub CheckForUpdates_Threaded(ByVal pUpdateType As eUpdateType, Optional ByVal pstrFile As String = "", Optional ByVal pblnAllowForce As Boolean = False, Optional ByVal pblnCloseFTP As Boolean = False)
        Dim iParams As New CheckForUpdates_Parameters
        iParams.pstrFile = pstrFile
        iParams.pblnAllowForce = pblnAllowForce
        iParams.pblnCloseFTP = pblnCloseFTP
        iParams.pUpdateType = pUpdateType
        ' The check runs on a background thread so it cannot keep the process alive, but this
        ' method still blocks the caller while waiting for it.
        Dim iThread As New Thread(AddressOf CheckForUpdates_Parameterized)
        iThread.IsBackground = True
        iThread.Start(iParams)
        Dim cTimer As Integer = 0
        ' Polls every 100 ms for at most 100 rounds, about ten seconds in total; a check still
        ' running after that is aborted.
        While iThread.IsAlive AndAlso cTimer < 100
            Thread.Sleep(100)
            cTimer += 1
        End While
        If iThread.IsAlive Then iThread.Abort()
    End Sub

    Private Shared Sub CheckForUpdates_Parameterized(ByVal params As Object)
        Dim UpdateParams As CheckForUpdates_Parameters = CType(params, CheckForUpdates_Parameters)
        CheckForUpdates(UpdateParams.pUpdateType, UpdateParams.pstrFile, UpdateParams.pblnAllowForce, UpdateParams.pblnCloseFTP)
    End Sub

    Public Shared Sub CheckForUpdates(ByVal pUpdateType As eUpdateType, Optional ByVal pstrFile As String = "", Optional ByVal pblnAllowForce As Boolean = False, Optional ByVal pblnCloseFTP As Boolean = False)
        Try
            Select Case pUpdateType
                ' Only a menu check resets the flag, so a user asking explicitly is prompted again
                ' even after an earlier notice.
                Case eUpdateType.MenuCheck
                    'reset notification flags
                    mblnNotified = False
            End Select

            'If already notified, no need to do it again...
            If mblnNotified Then Exit Sub

            'Download the newest INI file
            DownloadUpdateINIFile(pblnCloseFTP)
            ' Stops here when PrepareFTPClass gave up or the download failed, since there is
            ' nothing to compare against.
            If Not File.Exists(MyGlobals.Path.ApplicationPath & "calvelix_updates.ini") Then Exit Sub

            Dim strProgramVersion As String
            Dim iVersionInfo As System.Diagnostics.FileVersionInfo
            ' With no file given, the running program is checked under its product name; a given
            ' file that does not exist gets an empty local version, which differs from any
            ' non-empty remote version.
            If pstrFile = "" Then
                pstrFile = Application.ProductName & ".exe"
                iVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
                strProgramVersion = iVersionInfo.ProductVersion
                iVersionInfo = Nothing
            Else
                If File.Exists(pstrFile) Then
                    iVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(pstrFile)
                    strProgramVersion = iVersionInfo.ProductVersion
                    iVersionInfo = Nothing
                Else
                    strProgramVersion = ""
                End If
            End If
            Dim iINI As New clsINI(MyGlobals.Path.ApplicationPath & "calvelix_updates.ini")

            '* Pull the proper program version info
            If iINI.GetBoolean(pstrFile.Replace(".exe", "").Replace(".EXE", ""), "checkforupdates", True) = True Then
                Dim strNewestVersion As String = iINI.GetString(pstrFile.Replace(".exe", "").Replace(".EXE", ""), "version", "")

                ' Compares the versions as plain strings, so any textual difference counts as an
                ' update, whether the remote version is higher or lower, and "1.2" differs from
                ' "1.2.0".
                Dim blnDifferent As Boolean = strProgramVersion <> strNewestVersion
                If Not blnDifferent Then
                    'If we want to force an update
                    If pblnAllowForce Then
                        Dim iResult As DialogResult = MessageBox.Show("Your version matches the current version of this program.||Would you like to force an update now?".Replace("|", vbCrLf), Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If iResult = Windows.Forms.DialogResult.Yes Then
                            'Download the new version
                            UpdateUpdateExecutable()

                            'Close all FTP client instances
                            clsFTP.CloseAll()

                            'Write the current attempt to the ini
                            clsShared.WriteIniValue(pstrFile.Replace(".exe", "").Replace(".EXE", ""), "versionattempt", strNewestVersion)

                            'Execute the updater program
                            ExecuteUpdate(pstrFile)
                        End If
                    End If
                Else
                    ' versionattempt holds the last version an install was started for. Example:
                    ' local 2.0, remote 2.1, attempt empty, autoupdate on gives a silent install
                    ' and records 2.1; if 2.0 is still installed next time, the attempt equals
                    ' 2.1, so the user is prompted instead of looping.
                    Dim strVersionAttempt As String = clsShared.ReadIniValue(pstrFile.Replace(".exe", "").Replace(".EXE", ""), "versionattempt", "", "")
                    If strVersionAttempt <> strNewestVersion AndAlso iINI.GetBoolean(pstrFile.Replace(".exe", "").Replace(".EXE", ""), "autoupdate", False) Then
                        UpdateUpdateExecutable()

                        'Close all FTP client instances
                        clsFTP.CloseAll()

                        'Write the current attempt to the ini
                        clsShared.WriteIniValue(pstrFile.Replace(".exe", "").Replace(".EXE", ""), "versionattempt", strNewestVersion)

                        'Execute the updater program
                        ExecuteUpdate(pstrFile)
                    Else
                        ' Set before the dialog so LogIn and Timer checks do not show it again,
                        ' whatever the answer.
                        mblnNotified = True
                        Dim iResult As DialogResult = MessageBox.Show("An update is available for this program.||Would you like to download it now?".Replace("|", vbCrLf), Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If iResult = Windows.Forms.DialogResult.Yes Then
                            'Download the new version
                            UpdateUpdateExecutable()

                            'Close all FTP client instances
                            clsFTP.CloseAll()

                            'Write the current attempt to the ini
                            clsShared.WriteIniValue(pstrFile.Replace(".exe", "").Replace(".EXE", ""), "versionattempt", strNewestVersion)

                            'Execute the updater program
                            ExecuteUpdate(pstrFile)
                        End If
                    End If
                End If
            End If
        Catch
        Finally
            ' Also runs on the early Exit Sub paths and after any exception, all of which the
            ' empty Catch swallows.
            DeleteUpdateFiles()
        End Try
    End Sub

    Public Shared Sub ExecuteUpdate(ByVal pstrFile As String)
        ' Only the upper-case extension is normalized, so "Foo.EXE" becomes "Foo.exe" before being
        ' passed on.
        pstrFile = pstrFile.Replace(".EXE", ".exe")

        Dim strUpdateFile As String = MyGlobals.Path.ApplicationPath & "calvelix_updates.exe"
        ' The updater receives two quoted arguments, the target file name and the running
        ' executable's file name, for example "Foo.exe" "Foo.exe" when the program updates itself.
        Process.Start(strUpdateFile, """" & pstrFile & """" & " " & """" & Path.GetFileName(Application.ExecutablePath) & """")
        ' Application.Exit only asks the message loops to close forms; the loop below pumps
        ' messages for about one second so they can, and Environment.Exit then ends the process
        ' whatever remains.
        Application.Exit()
        Dim iPanicWatch As New Stopwatch
        iPanicWatch.Start()
        'Pause for updater to start
        While iPanicWatch.ElapsedMilliseconds <= 1000
            Application.DoEvents()
        End While

        Environment.Exit(0)
    End Sub

    Public Shared Sub UpdateExecutable(ByVal pstrFile As String, Optional ByVal pblnForce As Boolean = False)
        ' A name without a root, such as "calvelix_updates.exe", is resolved against the
        ' application folder.
        If Path.GetPathRoot(pstrFile) = "" Then pstrFile = MyGlobals.Path.ApplicationPath & pstrFile

        If Not File.Exists(pstrFile) Then
            'If we want to download the program and it doesn't exist at all, simply download it and skip all other checks
            DownloadExecutable(Path.GetFileName(pstrFile))
        Else
            Dim iFileVersion As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(pstrFile)
            ' Reads the ini that DownloadUpdateINIFile puts in the application folder, so that
            ' download must happen first, as it does in CheckForUpdates.
            Dim iINI As New clsINI(MyGlobals.Path.ApplicationPath & "calvelix_updates.ini")

            '* Pull the proper program version info
            If iINI.GetBoolean(Path.GetFileNameWithoutExtension(pstrFile), "checkforupdates", True) = True Then
                Dim strVersion As String = iINI.GetString(Path.GetFileNameWithoutExtension(pstrFile), "version", "")

                Dim blnDifferent As Boolean = iFileVersion.ProductVersion <> strVersion
                If blnDifferent Then
                    iFileVersion = Nothing
                    'Download the executable
                    DownloadExecutable(Path.GetFileName(pstrFile))
                End If
            End If
        End If
    End Sub

    Private Shared Function PrepareFTPClass() As clsFTP
        Dim iFTPClass As clsFTP = Nothing
        ' Doubles as the loop flag and the back-off delay: a success sets it to 0. Failures sleep
        ' 1, 3 and 7 seconds as it grows 1→3→7→15, so after three failed logins it exceeds 10 and
        ' Nothing is returned.
        Dim intSeconds As Integer = 1
        While intSeconds <> 0
            Try
                'Set up the FTP class
                iFTPClass = clsFTP.GetInstance(RemoteHost, "", RemoteUser, RemotePassword, 21)
                With iFTPClass
                    If .Login(False) Then
                        iFTPClass.SetBinaryMode(True)
                        intSeconds = 0
                    Else
                        ' Turns a refused login into an exception so it takes the same
                        ' close-and-retry path as a connection error.
                        Throw New Exception
                    End If
                End With
            Catch
                Try
                    ' Drops every cached clsFTP instance so the next GetInstance call starts a
                    ' fresh connection.
                    clsFTP.CloseAll()
                Catch
                End Try
                Thread.Sleep(intSeconds * 1000)
                intSeconds += intSeconds + 1

                If intSeconds > 10 Then
                    iFTPClass = Nothing
                    Exit While
                End If
            End Try
        End While
        Return iFTPClass
    End Function

    Public Shared Sub DownloadExecutable(ByVal pstrFiles As String, Optional ByVal pstrDownFiles As String = "", Optional ByVal pblnExecute As Boolean = False, Optional ByVal Progbar As System.Windows.Forms.ProgressBar = Nothing)

        Dim iFTP As clsFTP
        Dim listfiles() As String
        Dim intFiles As Integer = 0
        Dim listdownfiles() As String
        Dim strLogFile As String = ""


        iFTP = PrepareFTPClass()

        If Not iFTP Is Nothing Then
            With iFTP


                Dim i As Integer
                ''''--** HANDLE THE LOGGING OF THE FILE DOWNLOADS***These need to be seperate files, add file name to logfile to avoid overwrites
                strLogFile = MyGlobals.Path.ApplicationPath & pstrFiles & "_" & My.Computer.Name & ".txt"
                System.IO.File.AppendAllText(strLogFile, Now.ToString)
                ' The log goes to the server's logs folder; the following ChangeDirectory("..")
                ' returns to the folder the executables are downloaded from.
                .ChangeDirectory("logs")
                .UploadFile(strLogFile, Nothing)
                'attempt to delete if it still is there
                System.IO.File.Delete(strLogFile)
                .ChangeDirectory("..")


                'Split off the list of files to download if any are present
                listfiles = pstrFiles.Split("|")
                listdownfiles = pstrDownFiles.Split("|")
                'If the creation of local files is not set up, uses the same as remote.
                If listdownfiles.Length = 0 OrElse listdownfiles(0) = "" OrElse listfiles.Length <> listdownfiles.Length Then
                    ' This shares one array, so the ".exe" added below also changes the local
                    ' names. "Foo|Bar.dll" with no local names downloads Foo.exe and Bar.dll under
                    ' the same names, while local names "a|b" keep "a" and "b" unchanged.
                    listdownfiles = listfiles
                End If

                intFiles = listfiles.Length

                For intIndex As Integer = 0 To listfiles.Length - 1
                    'If we want to download the files
                    If Path.GetExtension(listfiles(intIndex)) = "" Then listfiles(intIndex) &= ".exe"
                Next

                i = 0
                For Each strFileName As String In listfiles
                    Dim blnSuccess As Boolean = False
                    Dim intFailedAttempts As Integer = 0
                    ' Each file gets up to six download attempts; a file that fails every time is
                    ' skipped silently and the loop moves on.
                    While Not blnSuccess AndAlso intFailedAttempts <= 5

                        Try
                            ' i runs from 0 to intFiles - 1, so the first test is true for each
                            ' file and the download always happens.
                            If i < intFiles OrElse Dir(strFileName) = "" Then

                                'Ensure the old file is deleted
                                If File.Exists(MyGlobals.Path.ApplicationPath & strFileName) Then
                                    ' Clears attributes and removes the local file with the remote
                                    ' name first, so a read-only old copy does not block the
                                    ' write.
                                    File.SetAttributes(MyGlobals.Path.ApplicationPath & strFileName, FileAttributes.Normal)
                                    File.Delete(MyGlobals.Path.ApplicationPath & strFileName)
                                End If

                                .DownloadFile(strFileName, MyGlobals.Path.ApplicationPath & listdownfiles(i), False, Progbar)
                            End If
                            blnSuccess = True
                        Catch ex As Exception
                            'bypass file error
                            intFailedAttempts += 1
                        End Try
                    End While
                    i += 1
                Next
                .CloseConnection()
                If pblnExecute Then
                    If listfiles.Length > 0 Then
                        ' When execution is requested, only the first downloaded file is started.
                        Process.Start(MyGlobals.Path.ApplicationPath & listdownfiles(0))
                    End If
                End If

            End With

        End If
        ' This one-second pause happens on every call, including when no FTP session could be
        ' opened.
        Thread.Sleep(1000)


    End Sub

End Class
