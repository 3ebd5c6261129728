Imports System.IO

''' <summary>
''' Reads and writes a Windows-style settings file of [section] lines and key=value lines. Section
''' and key names match without regard to case; a missing file, section or key gives the default.
''' </summary>
Public Class clsINI

    Private m_strPath As String

    Public Sub New(ByVal pstrPath As String)
        m_strPath = pstrPath
    End Sub

    Public Function GetSections() As List(Of String)
        Dim lstSections As New List(Of String)
        For Each strLine As String In ReadLines()
            If SectionName(strLine) IsNot Nothing Then lstSections.Add(SectionName(strLine))
        Next
        Return lstSections
    End Function

    Public Function GetString(ByVal pstrSection As String, ByVal pstrKey As String, ByVal pstrDefault As String) As String
        Dim lstLines As List(Of String) = ReadLines()
        Dim intIndex As Integer = FindKey(lstLines, pstrSection, pstrKey, Nothing)
        If intIndex < 0 Then Return pstrDefault
        Return lstLines(intIndex).Substring(lstLines(intIndex).IndexOf("=") + 1).Trim(" "c)
    End Function

    Public Function GetBoolean(ByVal pstrSection As String, ByVal pstrKey As String, ByVal pblnDefault As Boolean) As Boolean
        Return clsShared.ReadIniValueBln(pstrSection, pstrKey, pblnDefault, m_strPath)
    End Function

    ''' <summary>
    ''' Replaces the key's value, or adds the key at the end of its section, or adds the section at
    ''' the end of the file. Every other line is kept.
    ''' </summary>
    Public Sub WriteString(ByVal pstrSection As String, ByVal pstrKey As String, ByVal pstrValue As String)
        Dim lstLines As List(Of String) = ReadLines()
        Dim intSectionEnd As Integer
        Dim intIndex As Integer = FindKey(lstLines, pstrSection, pstrKey, intSectionEnd)
        If intIndex >= 0 Then
            lstLines(intIndex) = pstrKey & "=" & pstrValue
        ElseIf intSectionEnd >= 0 Then
            lstLines.Insert(intSectionEnd, pstrKey & "=" & pstrValue)
        Else
            lstLines.Add("[" & pstrSection & "]")
            lstLines.Add(pstrKey & "=" & pstrValue)
        End If
        File.WriteAllLines(m_strPath, lstLines)
    End Sub

    Private Function ReadLines() As List(Of String)
        If Not File.Exists(m_strPath) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(m_strPath))
    End Function

    ''' <summary>
    ''' The name within a [section] line, or Nothing for any other line.
    ''' </summary>
    Private Function SectionName(ByVal pstrLine As String) As String
        pstrLine = pstrLine.Trim
        If pstrLine.StartsWith("[") AndAlso pstrLine.EndsWith("]") Then Return pstrLine.Substring(1, pstrLine.Length - 2).Trim
        Return Nothing
    End Function

    ''' <summary>
    ''' The index of the key's line within the section, or -1. pintSectionEnd is set to the index
    ''' after the section's last non-blank line, or -1 when the section is missing.
    ''' </summary>
    Private Function FindKey(ByVal plstLines As List(Of String), ByVal pstrSection As String, ByVal pstrKey As String, ByRef pintSectionEnd As Integer) As Integer
        Dim blnInSection As Boolean = False
        pintSectionEnd = -1
        For intIndex As Integer = 0 To plstLines.Count - 1
            Dim strLine As String = plstLines(intIndex)
            If SectionName(strLine) IsNot Nothing Then
                blnInSection = String.Equals(SectionName(strLine), pstrSection, StringComparison.OrdinalIgnoreCase)
                If blnInSection Then pintSectionEnd = intIndex + 1
            ElseIf blnInSection AndAlso strLine.Trim <> "" Then
                pintSectionEnd = intIndex + 1
                If strLine.IndexOf("=") > 0 AndAlso String.Equals(strLine.Substring(0, strLine.IndexOf("=")).Trim, pstrKey, StringComparison.OrdinalIgnoreCase) Then Return intIndex
            End If
        Next
        Return -1
    End Function

End Class
