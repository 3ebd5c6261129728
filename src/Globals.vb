Module Globals
  ''' <summary>
  ''' The one clsGlobals instance of the program: its paths, name and modes.
  ''' </summary>
  Public MyGlobals As New clsGlobals
End Module
