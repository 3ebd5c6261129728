' Runs a one-shot FTP transfer driven by settings in the FTPTransferFile section of the INI file,
' then ends the process. On the first timer tick the form may check for updates, reads the server,
' credentials, paths and file lists, and chooses between a download (Get) and an upload (Put). An
' upload first deletes any listed remote files, and asks the user to pick local files when no
' names are configured. One clsFTP object carries every transfer and reports progress to the
' form's bar. Both the success path and the failure label show a message and finish with End.
Option Strict On

Public Class frmSplash

    ''' <summary>
    ''' Direction of the transfer. Put is used unless the settings select Get.
    ''' </summary>
    Private Enum eFTPTransaction As Integer
        [Get]
        [Put]
    End Enum

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Disabled first so the tick cannot fire again, since the DoEvents calls below keep
        ' processing messages while the transfer runs.
        Timer1.Enabled = False

        System.Threading.Thread.Sleep(10)

        Me.BringToFront()
        Me.Show()


        If clsShared.ReadIniValueBln("FTPTransferFile", "CheckForUpdates", False, "") Then
            clsUpdates.CheckForUpdates(clsUpdates.eUpdateType.LogIn, "", False, False)
        End If

        Dim strFTPAddress As String = clsShared.ReadIniValue("FTPTransferFile", "FTP_Address", "", "")
        Dim strUsername As String = clsShared.ReadIniValue("FTPTransferFile", "FTP_Username", "", "")
        Dim strPassword As String = clsShared.ReadIniValue("FTPTransferFile", "FTP_Password", "", "")

        ' EncryptPassword defaults to on. A plaintext password is stored encrypted, and the
        ' plaintext entry is blanked only after reading the stored value back confirms it matches.
        ' With no plaintext present, the stored encrypted value is decrypted instead.
        If clsShared.ReadIniValueBln("FTPTransferFile", "EncryptPassword", True, "") Then
            If strPassword <> "" Then

                'Write Encripted Password
                clsShared.WriteIniValue("FTPTransferFile", "FTP_Password_Encrypt", clsShared.PwordEncrypt(strPassword))

                'Delete Descripted Password
                If clsShared.PwordEncrypt(strPassword) = clsShared.ReadIniValue("FTPTransferFile", "FTP_Password_Encrypt", "", "") Then
                    clsShared.WriteIniValue("FTPTransferFile", "FTP_Password", "")
                End If
            Else
                strPassword = clsShared.PwordDecrypt(clsShared.ReadIniValue("FTPTransferFile", "FTP_Password_Encrypt", "", ""))
            End If
        End If

        ' An absent key falls back to 21. A non-numeric value makes CInt throw.
        Dim intFTPPort As Integer = CInt(clsShared.ReadIniValue("FTPTransferFile", "FTP_Port", "21", ""))

        ' Without an address or a username, no connection is tried and the failure message is
        ' shown.
        If strFTPAddress = "" OrElse strUsername = "" Then GoTo L_Not_Found

        ' The remote path is normalised to forward slashes and the local path to backslashes, so
        ' either separator may be written in the INI.
        Dim strFTPPath As String = clsShared.ReadIniValue("FTPTransferFile", "FTP_Path", "", "").Replace("\", "/")

        Dim strFilePath As String = clsShared.ReadIniValue("FTPTransferFile", "File_Path", Globals.MyGlobals.Path.ApplicationPath & "\", "").Replace("/", "\")

        Dim arrFiles As New System.Collections.Generic.List(Of String)
        ' Splitting an empty value yields one empty string, which the next line clears so an unset
        ' list counts as zero files. For example, "a.txt|b.txt" gives two entries.
        arrFiles.AddRange(clsShared.ReadIniValue("FTPTransferFile", "File_Name", "", "").Split("|"c))
        If arrFiles.Count = 1 AndAlso arrFiles.Item(0) = "" Then arrFiles.Clear()

        Dim arrFilesDel As New System.Collections.Generic.List(Of String)
        arrFilesDel.AddRange(clsShared.ReadIniValue("FTPTransferFile", "File_Delete", "", "").Split("|"c))
        If arrFilesDel.Count = 1 AndAlso arrFilesDel.Item(0) = "" Then arrFilesDel.Clear()


        Dim eTransaction As eFTPTransaction = eFTPTransaction.Put

        If clsShared.ReadIniValueBln("FTPTransferFile", "File_Get", False, "") Then eTransaction = eFTPTransaction.Get

        ' File_Put defaults to the current choice. With only File_Get=True, the default is False
        ' and Get stays. With both set True, Put wins.
        If clsShared.ReadIniValueBln("FTPTransferFile", "File_Put", (eTransaction = eFTPTransaction.Put), "") Then eTransaction = eFTPTransaction.Put

        Dim arrTransFiles As New System.Collections.Generic.List(Of String)

        Select Case eTransaction
            Case eFTPTransaction.Get
                For Each f As String In arrFiles
                    ' Downloads are saved under File_Path, the application folder when it is unset.
                    If f <> "" Then arrTransFiles.Add(strFilePath & "\" & f)
                Next
            Case eFTPTransaction.Put
                ' No configured names means the user picks files. Cancel ends the process at once,
                ' without any message.
                If arrFiles.Count = 0 Then
                    Dim fd As New OpenFileDialog()
                    fd.InitialDirectory = Globals.MyGlobals.Path.ApplicationPath
                    fd.Multiselect = True
                    If fd.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then End
                    Dim arrFile() As String = fd.FileNames()
                    For i As Integer = 0 To arrFile.Length - 1

                        arrTransFiles.Add(arrFile(i))
                    Next

                Else
                    For Each f As String In arrFiles
                        If f <> "" Then arrTransFiles.Add(strFilePath & "\" & f)
                    Next
                End If

                ' Only uploads stop here when there is nothing to send or delete. A download with
                ' an empty list still logs in and reports a count of zero.
                If arrTransFiles.Count < 1 And arrFilesDel.Count < 1 Then GoTo L_Not_Found
        End Select

        'Make progress bar visible
        ProgressBar1.Visible = True

        'Send/Retrieve files
        Dim intFileCount As Integer = 0
        ' This single object, built from the settings read above, serves every delete, upload and
        ' download below.
        Dim ftp As clsFTP = clsFTP.GetInstance(strFTPAddress, strFTPPath, strUsername, strPassword, intFTPPort)

        ' A failed login goes to the failure message.
        If ftp.Login(False) = False Then GoTo L_Not_Found

        Select Case eTransaction
            Case eFTPTransaction.Get
                For Each strFileNameFull As String In arrTransFiles
                    Dim strFile As String = System.IO.Path.GetFileName(strFileNameFull)
                    lblDownload.Text = "Downloading " & strFile & "..."
                    ProgressBar1.Value = 0
                    ' Lets the label and the reset bar repaint before the blocking transfer
                    ' starts.
                    Application.DoEvents()
                    'Delete file if it exists
                    If System.IO.File.Exists(strFileNameFull) Then System.IO.File.Delete(strFileNameFull)
                    'Download File
                    ftp.DownloadFile(System.IO.Path.GetFileName(strFileNameFull), strFileNameFull, False, ProgressBar1)
                    intFileCount += 1
                Next
            Case eFTPTransaction.Put
                'Delete Files
                For Each strFileSel As String In arrFilesDel
                    ' Skips blank entries, such as the middle one produced by splitting "a||b".
                    ' Deletions all run before any upload.
                    If strFileSel <> "" Then
                        lblDownload.Text = "Deleting " & strFileSel & "..."
                        ProgressBar1.Value = 0
                        Application.DoEvents()
                        ftp.DeleteFile(strFileSel)
                    End If
                Next
                'Upload Files
                For Each strFileSel As String In arrTransFiles
                    Dim strFile As String = System.IO.Path.GetFileName(strFileSel)
                    lblDownload.Text = "Uploading " & strFile & "..."
                    ProgressBar1.Value = 0
                    Application.DoEvents()
                    'Upload File
                    ftp.UploadFile(strFileSel, False, ProgressBar1)
                    intFileCount += 1
                Next
        End Select


        ftp.CloseConnection()

        Me.Visible = False
        ' The form is hidden first so only the message remains on screen. The count includes every
        ' file whose transfer call returned.
        MessageBox.Show(clsShared.Pluralize(intFileCount, "file was", "files were") & " successfully " & CStr(IIf(eTransaction = eFTPTransaction.Get, "downloaded from ", "uploaded to ")) & strFTPAddress, System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath) & " Message", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End

        '######################################################
        '#####################################################
L_Not_Found:
        ' Reached when settings are missing, an upload has nothing to do, or the login fails. It
        ' also opens the INI file with its associated program so the user can correct the
        ' settings.
        Me.Visible = False
        MessageBox.Show("Unabled to upload files to " & strFTPAddress, System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath) & " Message", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Process.Start(clsShared.m_strINI)

        End
    End Sub

    ''' <summary>
    ''' Closing the splash ends the whole application, even while a transfer is in progress.
    ''' </summary>
    Private Sub frmSplash_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        End
    End Sub
End Class
