' Holds application-wide settings: folder paths worked out once in the constructor, a machine
' identity taken from the computer name, and alpha or beta mode read lazily from the Settings/Mode
' ini value. The running flag is shared by every instance, while the paths, machine and modes are
' kept per instance. BetaMode checks AlphaMode first, so alpha mode also turns on beta, and
' ProductionMode is false in either case.
Option Explicit On

Imports Microsoft.VisualBasic.ApplicationServices
Public Class clsGlobals

  Public Enum eMachine
    None = 0
    Calvelix = 1
    DorteroLaptop = 2
    CyvelixLaptop = 3
    Office = 4
    Kids = 5
    DorteroPC = 6
  End Enum

  Private mMachine As eMachine
  ''' <summary>
  ''' Shared, so any constructor call sets it, and Running and Running_Instance both read and write
  ''' this same value.
  ''' </summary>
  Private Shared mblnRunning As Boolean = False

  Private m_blnAlphaMode As Boolean = False
  Private m_blnBetaMode As Boolean = False

  Public Structure strctPath
    Public ApplicationPath As String
    Public Desktop As String
    Public System32 As String
    Public System64 As String
  End Structure
  Private _Path As New strctPath


  Public Sub New()

    'Assign the running flag
    mblnRunning = True

    'Set up global paths
    _Path.ApplicationPath = Application.StartupPath & "\"
    _Path.Desktop = My.Computer.FileSystem.SpecialDirectories.Desktop & "\"

    Dim System32Path As String = System.Environment.GetFolderPath(Environment.SpecialFolder.System) & "\"
    ' Upper-casing lets the replace match whatever case Windows returns, so both paths come out
    ' upper-cased. For example, C:\Windows\System32\ gives C:\WINDOWS\SYSTEM32\ here and
    ' C:\WINDOWS\SYSWOW64\ on the next line.
    _Path.System32 = System32Path.ToUpper.Replace("\SYSWOW64\", "\SYSTEM32\")
    _Path.System64 = System32Path.ToUpper.Replace("\SYSTEM32\", "\SYSWOW64\")
    ' A folder that does not exist, such as SysWOW64 on 32-bit Windows, is blanked to "" so
    ' callers can test for it.
    If Not System.IO.Directory.Exists(_Path.System32) Then _Path.System32 = ""
    If Not System.IO.Directory.Exists(_Path.System64) Then _Path.System64 = ""

  End Sub

  ''' <summary>
  ''' The upper-cased name must match exactly; any other name gives None.
  ''' </summary>
  Private Function GetMachine() As eMachine
    Dim strMachine As String = My.Computer.Name.ToUpper

    If strMachine = "DORTERO-LAPTOP" Then Return eMachine.DorteroLaptop
    If strMachine = "DORTERO-PC" Then Return eMachine.DorteroPC
    If strMachine = "CYVELIX-LAPTOP" Then Return eMachine.CyvelixLaptop
    If strMachine = "KIDS" Then Return eMachine.Kids
    If strMachine = "OFFICE" Then Return eMachine.Office
    If strMachine = "CALVELIX" Then Return eMachine.Calvelix

    'The strMachine was not recognized
    Return eMachine.None

  End Function

  Public ReadOnly Property Machine() As eMachine
    Get
      ' The Static initializer runs GetMachine only on the first read for each instance, and later
      ' reads reuse that result.
      Static Value As eMachine = GetMachine()
      Return Value
    End Get
  End Property

  Public Shared ReadOnly Property DebugMode() As Boolean
    Get
      Return System.Diagnostics.Debugger.IsAttached
    End Get
  End Property

  Public Shared Property Running() As Boolean
    Get
      Return mblnRunning
    End Get
    Set(ByVal value As Boolean)
      mblnRunning = value
    End Set
  End Property

  Public Property Running_Instance() As Boolean
    Get
      Return mblnRunning
    End Get
    Set(ByVal value As Boolean)
      mblnRunning = value
    End Set
  End Property

  Public ReadOnly Property ProgramName() As String
    Get
      Return My.Application.Info.AssemblyName
    End Get
  End Property

  Public ReadOnly Property ProgramVersion() As String
    Get
      Return FileVersionInfo.GetVersionInfo(Windows.Forms.Application.ExecutablePath).ProductVersion
    End Get
  End Property

  Public ReadOnly Property AlphaMode() As Boolean
    Get
      Static Completed As Boolean = False
      If Not Completed Then
        Dim strValue As String = clsShared.ReadIniValue("Settings", "Mode", "", "")
        ' Only a or alpha, in any case, turns alpha on; any other value leaves it off, and
        ' Completed stops the ini file from being read again.
        Select Case strValue.ToLower
          Case "a", "alpha"
            m_blnAlphaMode = True
          Case Else
        End Select
        Completed = True
      End If
      Return m_blnAlphaMode
    End Get
  End Property

  Public ReadOnly Property BetaMode() As Boolean
    Get
      Static Completed As Boolean = False
      If Not Completed Then
        'Check if AlphaMode() is true
        If AlphaMode Then
          ' Completed stays false on this branch, so each call repeats the check and gets
          ' AlphaMode's cached result.
          m_blnBetaMode = True
        Else
          Dim strValue As String = clsShared.ReadIniValue("Settings", "Mode", "", "")
          Select Case strValue.ToLower
            Case "b", "beta"
              m_blnBetaMode = True
            Case Else
          End Select
          Completed = True
        End If
      End If
      Return m_blnBetaMode
    End Get
  End Property

  Private ReadOnly Property ProductionMode() As Boolean
    Get
      Return Not BetaMode
    End Get
  End Property

  Public ReadOnly Property Msg() As String
    Get
      Return Application.ProductName & " Message"
    End Get
  End Property

  Public ReadOnly Property Path() As strctPath
    Get
      ' Returning a structure hands back a copy, so callers cannot change the stored paths.
      Return _Path
    End Get
  End Property

End Class
