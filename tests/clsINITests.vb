Imports FTPTransferFile

Public Class clsINITests

    ''' <summary>
    ''' The file is not created here, so each test starts from a missing file.
    ''' </summary>
    Private ReadOnly m_strPath As String = Path.Combine(NewFolder(), "test.ini")

    <Fact>
    Public Sub FindsSectionsAndKeysRegardlessOfCase()
        ' The section and key are asked for in other cases. In "Version = 1.2", the key and the
        ' value are trimmed. The version=9 under [Other] is never reached, because leaving
        ' [FTPTransferFile] ends the search.
        File.WriteAllLines(m_strPath, {"[FTPTransferFile]", "Version = 1.2", "[Other]", "version=9"})
        Dim iINI As New clsINI(m_strPath)
        Assert.Equal("1.2", iINI.GetString("ftptransferfile", "VERSION", ""))
        ' Names come back as written, in file order.
        Assert.Equal({"FTPTransferFile", "Other"}, iINI.GetSections())
    End Sub

    <Fact>
    Public Sub GivesDefaultForMissingFileSectionAndKey()
        ' With no file, ReadLines gives an empty list, so the default comes back and there are no
        ' sections.
        Assert.Equal("none", New clsINI(m_strPath).GetString("FTPTransferFile", "version", "none"))
        Assert.Empty(New clsINI(m_strPath).GetSections())
        File.WriteAllLines(m_strPath, {"[FTPTransferFile]", "version=1"})
        Assert.Equal("none", New clsINI(m_strPath).GetString("Other", "version", "none"))
        Assert.Equal("none", New clsINI(m_strPath).GetString("FTPTransferFile", "autoupdate", "none"))
    End Sub

    <Fact>
    Public Sub WritesKeysAndSectionsKeepingOtherLines()
        ' "a"/"ONE" matches one=1 and becomes "ONE=uno", keeping the caller's spelling. four is
        ' inserted after two=2, since the blank line does not extend the section. C is missing, so
        ' it is appended. The comment line stays.
        File.WriteAllLines(m_strPath, {"; settings", "[A]", "one=1", "two=2", "", "[B]", "three=3"})
        Dim iINI As New clsINI(m_strPath)
        iINI.WriteString("a", "ONE", "uno")
        iINI.WriteString("A", "four", "4")
        iINI.WriteString("C", "five", "5")
        Assert.Equal({"; settings", "[A]", "ONE=uno", "two=2", "four=4", "", "[B]", "three=3", "[C]", "five=5"}, File.ReadAllLines(m_strPath))
    End Sub

    <Fact>
    Public Sub ScrambledPasswordReadsBackUnchanged()
        ' Spaces, a semicolon and a quote go into the scrambled text. The value must come back
        ' unchanged after the first "=".
        Dim strScrambled As String = clsShared.PwordEncrypt("p a;ss""word")
        Dim iINI As New clsINI(m_strPath)
        iINI.WriteString("FTPTransferFile", "FTP_Password_Encrypt", strScrambled)
        Assert.Equal(strScrambled, iINI.GetString("FTPTransferFile", "FTP_Password_Encrypt", ""))
    End Sub

    <Fact>
    Public Sub GetBooleanTakesTheWordsForTrue()
        ' GetBoolean passes straight to clsShared.ReadIniValueBln. Yes, y, 1 and true read True.
        ' no and an empty value read False even with a True default. A missing key gives the
        ' default.
        File.WriteAllLines(m_strPath, {"[A]", "a=Yes", "b=y", "c=1", "d=true", "e=no", "f="})
        Dim iINI As New clsINI(m_strPath)
        For Each strKey As String In {"a", "b", "c", "d"}
            Assert.True(iINI.GetBoolean("A", strKey, False))
        Next
        Assert.False(iINI.GetBoolean("A", "e", True))
        Assert.False(iINI.GetBoolean("A", "f", True))
        Assert.True(iINI.GetBoolean("A", "missing", True))
    End Sub

End Class
