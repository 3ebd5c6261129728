Imports System.IO
Imports System.ComponentModel
Imports System.Drawing.Drawing2D  'for resizing

Module clsShared
	''' <summary>
	''' Value used to keep track of the Hour Glass Cursor's Intentions (ie: if a single call to form_load starts a new thread the hour glass is turned on and off 
	''' several times within that call but if another call to form_load was made in a new thread then calling form_load again should result in setting the cursor 
	''' to the hour glass)
	''' </summary>
	''' <remarks></remarks>
	Private m_intHourGlassThreads As Integer = 0 'Detemine the number of threads of code that are trying to circumvent the cursor being an hour glass
	Public Enum eHourGlassType
		ClearAllThreads = 0
		EndThread = 1
		StartThread = 2
	End Enum
	Public m_strINI As String = Globals.MyGlobals.Path.ApplicationPath & IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath) & ".ini"

	Public Function GetFiles(pstrRoot As String) As List(Of String)
		Return GetFiles(pstrRoot, "*")
	End Function
	Public Function GetFiles(pstrRoot As String, pstrLike As String) As List(Of String)
		Dim strOut As New List(Of String)
		If IO.Directory.Exists(pstrRoot) Then  'LOOP THROUGH EACH FOLDER AND GET ALL FILES THERE
			Try
				strOut.AddRange(IO.Directory.GetFiles(pstrRoot, pstrLike))
			Catch ex As Exception

			End Try

			For Each strPath As String In IO.Directory.GetDirectories(pstrRoot)
				Try
					strOut.AddRange(GetFiles(strPath, pstrLike))
				Catch ex As Exception
				End Try
			Next
		End If

		Return strOut
	End Function
	Public Function GetFiles_IgnoreAccessError(path As String) As List(Of String)
		Return GetFiles_IgnoreAccessError(path, "*")
	End Function
	Public Function GetFiles_IgnoreAccessError(path As String, searchPattern As String) As List(Of String)
		Return GetFiles_IgnoreAccessError(path, searchPattern, SearchOption.TopDirectoryOnly)
	End Function
	Public Function GetFiles_IgnoreAccessError(path As String, searchPattern As String, searchOption As SearchOption) As List(Of String)
		Dim files As New List(Of String)()

		Try
			files.AddRange(System.IO.Directory.GetFiles(path, searchPattern, searchOption))
		Catch ex As Exception
			'UnauthorizedAccessException is thrown even with TopDirectoryOnly so information would NEVER load
			Try
				files.AddRange(System.IO.Directory.GetFiles(path, searchPattern, IO.SearchOption.TopDirectoryOnly))
			Catch

			End Try

			Try
				For Each Dir As String In System.IO.Directory.GetDirectories(path)
					files.AddRange(GetFiles_IgnoreAccessError(Dir, searchPattern, searchOption))
				Next
			Catch

			End Try
		End Try

		Return files
	End Function
	''' <summary>
	''' Adjusts a string to show the used count wraps a string placed within [i] with the "i" part of the pintCount
	''' </summary>
	''' <param name="pintCount">the value to use as the i in the pstrSingular string</param>
	''' <param name="pstrSingular">a string that [i] is replaced with the pintCount value such as "[i] files"</param>
	''' <param name="pstrPlural">an optional string as well that [i] is replaced with the pintCount value and is used instead of pstrSingular in plural cases</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Pluralize(pintCount As Integer, pstrSingular As String, Optional pstrPlural As String = "") As String
		'check that str has "[i]"
		If Not pstrSingular.Contains("[i]") Then pstrSingular = "[i] " & pstrSingular
		pstrSingular = pstrSingular.Replace("[i]", pintCount.ToString)
		'if only one use singular
		If pintCount = 1 Then Return pstrSingular
		'If there is more than one the make sure that plural string is set to something
		If pstrPlural <> "" AndAlso Not pstrPlural.Contains("[i]") Then pstrPlural = "[i] " & pstrPlural
		pstrPlural = pstrPlural.Replace("[i]", pintCount.ToString)
		'if made a plural string then use that
		If pstrPlural <> "" Then Return pstrPlural
		'build from singular
		Return pstrSingular & IIf(pstrSingular = pstrSingular.ToUpper, "S", "s").ToString
	End Function
	Public Function Pluralize(plngCount As Long, pstrSingular As String, Optional pstrPlural As String = "") As String
		Return Pluralize(CInt(plngCount), pstrSingular, pstrPlural)
	End Function
	''' <summary>
	''' This Sub, when placed at the beginning of a function will set the cursor to an hour glass as long as the last call to EndHourGlass is properly 
	''' placed at the end of the function (returns, exit function, exit sub). The entire function may be placed in a try catch block with a finally clause, 
	''' To prevent the hour glass from being left on.  Placing an end Hour Glass at the end of code pre-empted by a return may result in the hour glass not 
	''' removing itself (this can be, but better not to be seen as a bug).  The recommended manner to control is to try/catch/finally the code so the cursor 
	''' can be deemed: finally : HourGlass(False) : end finally
	''' </summary>
	''' <remarks></remarks>
	Public Sub HourGlass(Optional p_blnVal As Boolean = True)
		If p_blnVal Then
			HourGlass(eHourGlassType.StartThread)
		Else
			HourGlass(eHourGlassType.EndThread)
		End If
	End Sub
	Public Sub HourGlass(peHourGlassType As eHourGlassType)
		Select Case peHourGlassType 'Track the current and previous intended threads that want hour glass cursor set.
			Case eHourGlassType.StartThread
				m_intHourGlassThreads += 1
			Case eHourGlassType.EndThread
				If m_intHourGlassThreads > 0 Then m_intHourGlassThreads -= 1
			Case eHourGlassType.ClearAllThreads
				m_intHourGlassThreads = 0
		End Select

		Select Case m_intHourGlassThreads 'display the current function as the hour glass if the current thread intends to show it
			Case Is <= 0
				System.Windows.Forms.Cursor.Current = Cursors.Default
			Case Is >= 1
				System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
		End Select
	End Sub
	''' <summary>
	''' In order to save on variable replacements, we assume that an apostrophy typed in by the user is: 
	''' 1.) one apostrophy: used by the user to identify an apostrophy
	''' 2.) two apostrophies: used by the user to identify a single tick used in normal life
	''' </summary>
	''' <param name="strString"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Clean(ByRef strString As String) As String
		Return Clean(strString, True)
	End Function
	Public Function Clean(ByRef strString As String, pblnProtectMultiple As Boolean) As String
		If strString Is Nothing Then Return "" 'escape invalid info
		If pblnProtectMultiple Then strString = strString.Replace("''", "'") 'Replace double ticks with a single tick
		strString = strString.Replace("'", "''") 'Replace single ticks with double ticks
		Return strString
	End Function
	Public Function CBoolNull(ByVal o As Object, Optional ByVal pDefault As Boolean = False) As Boolean
		Try
			If IsDBNull(o) OrElse CStr(o) = "" Then Return pDefault
			If o Is Nothing Then Return pDefault
			Return CBool(o)
		Catch
			Return pDefault
		End Try
	End Function
	Public Function CDateNull(ByVal o As Object, Optional ByVal pDefault As Date = #1/1/1900#) As Date
		Try
			If IsDBNull(o) OrElse CStr(o) = "" Then Return pDefault
			If Not IsDate(o) Then Return pDefault
			Return CDate(o)
		Catch
			Return pDefault
		End Try
	End Function
	Public Function CDblNull(ByVal o As Object, Optional ByVal pDefault As Double = 0.0) As Double
		Try
			If IsDBNull(o) OrElse CStr(o) = "" Then Return pDefault
			If Not IsNumeric(o) Then Return pDefault
			Return CDbl(o)
		Catch
			Return pDefault
		End Try
	End Function
	Public Function CIntNull(ByVal o As Object, Optional ByVal pDefault As Integer = 0) As Integer
		Try
			If IsDBNull(o) OrElse CStr(o) = "" Then Return pDefault
			If Not IsNumeric(o) Then Return pDefault
			Return CInt(o)
		Catch
			Return pDefault
		End Try
	End Function
	Public Function CLngNull(ByVal o As Object, Optional ByVal pDefault As Long = 0L) As Long
		Try
			If IsDBNull(o) OrElse CStr(o) = "" Then Return pDefault
			If Not IsNumeric(o) Then Return pDefault
			Return CLng(o)
		Catch
			Return pDefault
		End Try
	End Function
	Public Function CObjNull(ByVal o As Object, Optional ByVal pDefault As Object = Nothing) As Object
		Try
			If IsDBNull(o) OrElse IsNothing(o) Then Return pDefault
			Return o
		Catch
			Return pDefault
		End Try
	End Function
	Public Function CStrNull(ByVal o As Object, Optional ByVal pDefault As String = "") As String
		Try
			If IsDBNull(o) Then Return pDefault
			If o Is Nothing Then Return pDefault
			Return CStr(o)
		Catch
			Return pDefault
		End Try
	End Function
	Public Function CCharNull(ByVal o As Object, Optional ByVal pDefault As Char = ControlChars.NullChar) As String
		Try
			If IsDBNull(o) Then Return pDefault
			If o Is Nothing Then Return pDefault
			Return CStr(o)
		Catch
			Return pDefault
		End Try
	End Function
	''' <summary>
	''' Converts o to type T, or returns pDefault when o is empty or can't be converted
	''' </summary>
	''' <typeparam name="T"></typeparam>
	''' <param name="o">Object to convert into T type</param>
	''' <param name="pDefault">Optional variable to replace the o parameter with if o cannot be converted to a T type</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function CTNull(Of T)(ByVal o As Object, Optional ByVal pDefault As Object = Nothing) As T
		Try
			If (o Is DBNull.Value) Or (o Is Nothing) Then Return CType(pDefault, T)
			Dim oTyped As T = CType(o, T)
			Dim value As Object

			If TypeOf oTyped Is Short OrElse TypeOf oTyped Is Integer Then
				If pDefault Is Nothing Then pDefault = 0
				value = CIntNull(o, CInt(pDefault))

			ElseIf TypeOf oTyped Is Long Then
				If pDefault Is Nothing Then pDefault = 0
				value = CLngNull(o, CLng(pDefault))

			ElseIf TypeOf oTyped Is Boolean Then
				If pDefault Is Nothing Then pDefault = False
				value = CBoolNull(o, CBool(pDefault))

			ElseIf TypeOf oTyped Is Date Then
				If pDefault Is Nothing Then pDefault = #12:00:00 AM#
				value = CDateNull(o, CDate(pDefault))

			ElseIf TypeOf oTyped Is Double OrElse TypeOf oTyped Is Single Then
				If pDefault Is Nothing Then pDefault = 0.0
				value = CDblNull(o, CDbl(pDefault))

			ElseIf TypeOf oTyped Is String Then
				If pDefault Is Nothing Then pDefault = ""
				value = CStrNull(o, CStr(pDefault))

			Else
				value = CObjNull(o, pDefault)

			End If

			Return CType(value, T)
		Catch
			Return CType(pDefault, T)
		End Try
	End Function
	''' <summary>
	''' properly exit application  
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Function ApplicationAttemptExit() As Boolean
		Return ApplicationAttemptExit(False)
	End Function
	Function ApplicationAttemptExit(pblnCheckForForms As Boolean) As Boolean
		If pblnCheckForForms AndAlso Application.OpenForms.Count > 1 Then
			Dim result As DialogResult = MessageBox.Show("You currently have forms open.  If you continue, everything you are working on may be lost.||Do you wish to continue?".Replace("|", vbCrLf), Globals.MyGlobals.Msg, MessageBoxButtons.YesNo, MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button2)
			If result = DialogResult.No Then Return False
		End If
		Dim e As New CancelEventArgs
		Application.Exit(e)
		Return Not e.Cancel
	End Function
	''' <summary>
	''' Attempts to exit the application, then starts it again
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Function ApplicationRestart() As Boolean
		If Not ApplicationAttemptExit() Then Return False
		System.Diagnostics.Process.Start(Application.ExecutablePath)
		Return True
	End Function
	Function ProcessRestart(pstrProcessName As String, pstrFileToRestart As String) As Boolean
		Dim blnOut As Boolean
		Dim result As Boolean = False

		' Try to close main window if process has one.
		For Each p As Process In Process.GetProcessesByName(pstrProcessName)
			result = p.CloseMainWindow()
			If result Then result = p.WaitForExit(10000)
			If Not result Then p.Kill()
		Next
		If pstrFileToRestart <> "" AndAlso File.Exists(pstrFileToRestart) Then Process.Start(pstrFileToRestart) : blnOut = True

		Return blnOut
	End Function
	Public Function checkConnectivity() As Boolean
		Dim url As New Uri("http://www.google.com/")
		Dim myWebRequest As System.Net.WebRequest = System.Net.WebRequest.Create(url)
		myWebRequest.Timeout = 1000

		' Send the 'WebRequest' and wait for response.
		Dim myWebResponse As System.Net.WebResponse = Nothing

		Try
			myWebResponse = myWebRequest.GetResponse()
			' If the above statement fails then the Internet connection is not working.
			myWebResponse.Close()
			myWebRequest = Nothing
			Return True
		Catch ex As Exception
			If myWebResponse IsNot Nothing Then myWebResponse.Close()
			myWebRequest = Nothing
			Return False
		End Try
	End Function
	Public Function PwordEncrypt(sPass As String) As String
		Dim t As Integer, p As Integer, o As String, sRet As String = ""
		Try
			p = Len(sPass)
			For t = 1 To p
				o = Chr(Asc(Mid(sPass, t, 1)) - t - p)
				If o = """" Then o = Chr(254)
				If o = " " Then o = Chr(252)
				If o = ";" Then o = Chr(253)
				sRet = sRet & o
			Next t
			Return sRet
		Catch ex As Exception
			Return ex.ToString
		End Try
	End Function
	Public Function PwordDecrypt(sPass As String) As String
		Dim t As Integer, p As Integer, o As String, sRet As String = ""
		p = Len(sPass)
		For t = 1 To p
			If Chr(Asc(Mid(sPass, t, 1))) = Chr(254) Then
				o = Chr(34 + t + p)
			ElseIf Chr(Asc(Mid(sPass, t, 1))) = Chr(253) Then
				o = Chr(59 + t + p)
			ElseIf Chr(Asc(Mid(sPass, t, 1))) = Chr(252) Then
				o = Chr(32 + t + p)
			Else : o = Chr(Asc(Mid(sPass, t, 1)) + t + p)
			End If
			sRet = sRet & o
		Next t
		Return sRet
	End Function
	''' <summary>
	''' Returns the sections of the INI File located by m_strINI
	''' </summary>
	Public Function ReadIniSections(Optional pstrPath As String = "") As List(Of String)
		If pstrPath = "" Then pstrPath = m_strINI
		Dim oINI As New clsINI(pstrPath)
		Return oINI.GetSections
	End Function
	Public Function ReadIniValue(ByVal p_strSection As String, ByVal p_strKey As String, Optional ByVal p_strDefault As String = "", Optional pstrPath As String = "") As String
		If pstrPath = "" Then pstrPath = m_strINI
		Dim oINI As New clsINI(pstrPath)
		Return "" & oINI.GetString(p_strSection, p_strKey, p_strDefault)
	End Function
	Public Sub WriteIniValue(ByVal p_strSection As String, ByVal p_strKey As String, ByVal p_strValue As String)
		WriteIniValue(p_strSection, p_strKey, p_strValue, m_strINI)
	End Sub
	Public Sub WriteIniValue(ByVal p_strSection As String, ByVal p_strKey As String, ByVal p_strValue As String, ByVal pstrPath As String)
		Dim oINI As New clsINI(pstrPath)
		oINI.WriteString(p_strSection, p_strKey, p_strValue)
	End Sub
	Public Function ReadIniValueBln(ByVal p_strSection As String, ByVal p_strKey As String, Optional ByVal p_blnDefault As Boolean = False, Optional pstrPath As String = "") As Boolean
		Dim DefaultAsString As String = IIf(p_blnDefault, "TRUE", "FALSE").ToString
		Dim strReturn As String = ReadIniValue(p_strSection, p_strKey, DefaultAsString, pstrPath)
		Select Case strReturn.ToUpper
			Case "TRUE", "YES", "Y", "1"
				Return True
			Case Else
				Return False
		End Select
	End Function
	Public Sub WriteIniValueBln(ByVal p_strSection As String, ByVal p_strKey As String, ByVal p_blnValue As Boolean)
		WriteIniValueBln(p_strSection, p_strKey, p_blnValue, m_strINI)
	End Sub
	Public Sub WriteIniValueBln(ByVal p_strSection As String, ByVal p_strKey As String, ByVal p_blnValue As Boolean, ByVal pstrPath As String)
		Dim value As String = IIf(p_blnValue, "TRUE", "FALSE").ToString
		WriteIniValue(p_strSection, p_strKey, value, pstrPath)
	End Sub
	''' <summary>
	''' Allow copy of certain controls so they can be reproduced in a different launch location
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Function ConvertToBmp(c As Control) As Bitmap
		Return ConvertToBmp(c, c.Size)
	End Function
	Function ConvertToBmp(c As Control, size_new As Size) As Bitmap
		Dim blnChangeSize As Boolean = c.Size <> size_new
		Dim size_old As Size = c.Size
		If blnChangeSize Then c.Size = size_new
		Dim bmp As New Bitmap(size_new.Width, size_new.Height)
		c.DrawToBitmap(bmp, New Rectangle(New Point(0, 0), c.Size))
		If blnChangeSize Then c.Size = size_old
		Return bmp
	End Function
	''' <summary>
	''' Resize w/o stretching the bitmap.  If bitmap is smaller than the requested area then add filler, if it's larger then trim it.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Function ResizeBmp(bmp As Bitmap, size_new As Size, Optional pblnKeepAspectRatio As Boolean = False) As Bitmap
		If bmp.Size = size_new Then Return bmp
		If pblnKeepAspectRatio Then
			If size_new.Height / bmp.Height < size_new.Width / bmp.Width Then
				size_new.Width = CInt((bmp.Width * size_new.Height) / bmp.Height)
			Else
				size_new.Height = CInt((bmp.Height * size_new.Width) / bmp.Width)
			End If
		End If
		Dim bmpOut As New Bitmap(size_new.Width, size_new.Height)
		Dim ogr_new As Graphics = Graphics.FromImage(bmpOut)
		ogr_new.CompositingMode = CompositingMode.SourceCopy
		ogr_new.InterpolationMode = InterpolationMode.HighQualityBilinear
		ogr_new.SmoothingMode = SmoothingMode.HighQuality
		ogr_new.DrawImage(bmp, 0, 0, size_new.Width, size_new.Height)
		ogr_new.Dispose()
		Return bmpOut
	End Function
	''' <summary>
	''' If center is true then bitmap is centered along the new size and each side is filled with the backfill brush type.  if center is false then it is not centered
	''' and there is a an area to the right and below the image that are filled with the backfill brush type.
	''' </summary>
	''' <param name="bmp"></param>
	''' <param name="size_new"></param>
	''' <param name="blnCenter"></param>
	''' <param name="BackFill"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Function CropBmp(bmp As Bitmap, ByVal size_new As Size, Optional blnCenter As Boolean = False, Optional ByVal BackFill As System.Drawing.Brush = Nothing) As Bitmap
		If bmp.Size = size_new Then Return bmp
		Dim bmpOut As New Bitmap(size_new.Width, size_new.Height)
		Using ogr_new As Graphics = Graphics.FromImage(bmpOut)
			If BackFill Is Nothing Then BackFill = Brushes.Transparent
			ogr_new.FillRectangle(BackFill, 0, 0, bmpOut.Width, bmpOut.Height)
			Dim ptCenter As New Point(0, 0)
			If blnCenter Then ptCenter = New Point(CInt((bmpOut.Width - bmp.Width) / 2), CInt((bmpOut.Height - bmp.Height) / 2))
			ogr_new.DrawImage(bmp, New Rectangle(ptCenter, bmp.Size), New Rectangle(New Point(0, 0), bmp.Size), GraphicsUnit.Pixel)
		End Using
		Return bmpOut
	End Function
	''' <param name="HeightDivWidth">Ratio that the output will be height/width</param>
	Function CropToRatio(bmp As Bitmap, ByVal HeightDivWidth As Double, Optional ByVal BackFill As System.Drawing.Brush = Nothing) As Bitmap
		Try
			If HeightDivWidth <= 0 Then Return bmp
			If Math.Abs(bmp.Height / bmp.Width - HeightDivWidth) < 0.03 Then Return bmp

			Return CropBmp(bmp, CropToRatioSize(bmp, HeightDivWidth), True, BackFill)
		Catch ex As Exception
			Return bmp
		End Try
	End Function
	Function CropToRatioSize(bmp As Bitmap, ByVal HeightDivWidth As Double) As Size
		Try
			'set which side touches the current size
			If HeightDivWidth <= bmp.Height / bmp.Width Then  'width is expanded
				Return New Size(CInt(bmp.Height / HeightDivWidth), bmp.Height)
			Else 'height is expanded
				Return New Size(bmp.Width, CInt(bmp.Width * HeightDivWidth))
			End If
		Catch ex As Exception
			Return bmp.Size
		End Try
	End Function
	''' <summary>
	''' Resize using the bitmap original ratio as the keeper.  MaxWidth and MaxHeight values represent the maximum size allowed on either access.
	''' So if New bitmap is 3X larger in width than the height then the height gets shrunk to match the width resize
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Function ShrinkToRectangle(bmp As Bitmap, MaxWidth As Integer, MaxHeight As Integer, Optional ByVal Grow As Boolean = True) As Bitmap
		Try
			Return ResizeBmp(bmp, ShrinkToRectangleSize(bmp, MaxWidth, MaxHeight, Grow))
		Catch ex As Exception
			Return bmp
		End Try
	End Function
	''' <summary>
	''' Resize using the bitmap original ratio as the keeper.  MaxWidth and MaxHeight values represent the maximum size allowed on either access.
	''' So if New bitmap is 3X larger in width than the height then the height gets shrunk to match the width resize
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Function ShrinkToRectangleSize(bmp As Bitmap, MaxWidth As Integer, MaxHeight As Integer, Optional ByVal Grow As Boolean = True) As Size
		Try
			If Not Grow AndAlso bmp.Width <= MaxWidth AndAlso bmp.Height <= MaxHeight Then Return bmp.Size
			Dim ratio As Double = bmp.Height / bmp.Width
			If ratio > MaxHeight / MaxWidth Then  'set height to be 
				Return New Size(CInt(MaxHeight / ratio), MaxHeight)
			Else 'width is 
				Return New Size(MaxWidth, CInt(MaxWidth * ratio))
			End If
		Catch ex As Exception
			Return bmp.Size
		End Try
	End Function

	Public Sub SetImageAsDesktopBackground(pstrPath As String, Optional pstrNewPath As String = "", Optional pblnCropToFit As Boolean = True)
		Desktop.Main(CreateImageAsDesktopBackground(pstrPath, pstrNewPath, pblnCropToFit))
	End Sub
	''' <summary>
	''' Set the picture as the wallpaper - if pstrNewPath is a file name, then places in MyPictures folder, else uses passed path
	''' </summary>
	''' <param name="pstrPath"></param>
	''' <param name="pstrNewPath"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function CreateImageAsDesktopBackground(pstrPath As String, pstrNewPath As String, Optional pblnCropToFit As Boolean = True) As String
		Dim strNewPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
		If System.IO.Path.IsPathRooted(pstrNewPath) Then
			strNewPath = pstrNewPath
		ElseIf System.IO.Path.GetFileName(pstrNewPath) <> "" Then
			strNewPath = strNewPath & "\" & pstrNewPath
		Else
			strNewPath = strNewPath & "\" & System.IO.Path.GetFileName(pstrPath)
		End If
		If Not pblnCropToFit Then
			File.Copy(pstrPath, strNewPath)
		Else
			Dim rectWindow As Rectangle = System.Windows.Forms.Screen.GetWorkingArea(New Point(1, 1))
			Dim bmpSource As New Bitmap(pstrPath)
			Dim bmp As Bitmap = ShrinkToRectangle(bmpSource, rectWindow.Width, rectWindow.Height, False)
			Dim bmpStep As Bitmap = bmp
			bmp = CropBmp(bmp, rectWindow.Size, True, System.Drawing.Brushes.Black)
			If bmp IsNot bmpStep Then bmpStep.Dispose() : bmpStep = bmp
			rectWindow = System.Windows.Forms.Screen.GetBounds(New Point(1, 1))
			bmp = CropBmp(bmp, rectWindow.Size, False, System.Drawing.Brushes.Black)
			If bmp IsNot bmpStep Then bmpStep.Dispose()
			'The source file stays open until its bitmap is disposed, so an unchanged image is copied first
			If bmp Is bmpSource Then bmp = New Bitmap(bmpSource)
			bmpSource.Dispose()
			bmp.Save(strNewPath, System.Drawing.Imaging.ImageFormat.Bmp)
			bmp.Dispose()
		End If

		Return strNewPath
	End Function
	''' <summary>
	''' Class Desktop to Set the Background
	''' </summary>
	''' <remarks></remarks>
	Public Class Desktop
		Public Shared SPI_SETDESKTOPWALLPAPER As Integer = 20
		Public Shared SPIF_UPDATEINIFILE As Integer = 1
		Public Shared SPIF_SENDWININICHANGE As Integer = 2
		Private Declare Sub SystemParametersInfo Lib "User32.dll" Alias "SystemParametersInfoA" (ByVal action As Integer, ByVal iparam As Integer, ByVal vparam As String, ByVal opt As Integer)
		Public Shared Sub Main(ByVal ParamArray args() As String)
			If args.Length = 1 Then
				SystemParametersInfo(SPI_SETDESKTOPWALLPAPER, 0, args(0), SPIF_UPDATEINIFILE)
			End If
		End Sub
	End Class
End Module
