' Reads and writes one INI file: on Windows through the kernel32 profile functions, elsewhere
' through managed code that loads the whole file into ordered section lists, changes them and
' writes the whole file back on every call. Every public method checks IsWindows first and takes
' one path or the other, so both paths must give the same results for the same file. Native writes
' are traced and then followed by Flush. Section reads return key=value entries separated by
' Chr(0) and ended by a second Chr(0), and ReadSectionAsStringArray splits that form into entries.
Imports System.Runtime.InteropServices
Imports System.Text
''' <summary>
''' Wraps the Windows profile API for one INI file. Each write is logged and flushed, and it returns
''' True when the API returns nonzero. Where the API doesn't exist (any platform but Windows) the
''' file is read and written in managed code with the same results.
''' </summary>
Public Class cINIFile
	''' <summary>
	''' Declare Auto marshals strings as Unicode on Windows NT, so the wide versions of these
	''' functions are used.
	''' </summary>
	Private Class NativeMethods
		' GetPrivateProfileString
		Public Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

		' WritePrivateProfileString
		Public Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

		' GetPrivateProfileInt
		Public Declare Auto Function GetPrivateProfileInt Lib "kernel32.dll" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

		' GetPrivateProfileSection
		Public Declare Auto Function GetPrivateProfileSection Lib "kernel32.dll" (ByVal lpAppName As String, ByVal lpReturnedString As IntPtr, ByVal nSize As Integer, ByVal lpFilename As String) As Integer

		' WritePrivateProfileSection
		Public Declare Auto Function WritePrivateProfileSection Lib "kernel32.dll" (ByVal lpAppName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

		' Get last error as specified in MSDN docs
		Public Declare Function GetLastError Lib "kernel32" () As Integer
	End Class

	''' <summary>
	''' The path handed to every native call and to the managed load and save; it is set only by the
	''' constructor.
	''' </summary>
	Private mstrFilename As String

	''' <summary>
	''' Data holds key=value entries separated by Chr(0) and replaces everything in the section; NUL
	''' characters in the name are shown as dots in the trace only.
	''' </summary>
	Public Function WriteSection(ByRef SectionName As String, ByRef Data As String) As Boolean
		Dim retVal As Integer = 0
		___BRDebug.EnterMethod(SectionName.Replace(Chr(0), "....."))

		' The trace is closed before the managed write, because the Return skips the trace calls
		' below.
		If Not IsWindows Then ___BRDebug.ExitMethod() : Return ManagedWriteSection(SectionName, Data)
		retVal = NativeMethods.WritePrivateProfileSection(SectionName, Data, mstrFilename)

		___BRDebug.Append("Return value : " & retVal.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
		Flush()
		___BRDebug.ExitMethod()
		Return retVal <> 0
	End Function

	Public Function WriteString(ByRef Section As String, ByRef Key As String, ByRef Value As String) As Boolean
		Dim retVal As Integer = 0
		___BRDebug.EnterMethod(Section & "," & Key & "," & Value)

		If Not IsWindows Then ___BRDebug.ExitMethod() : Return ManagedWriteString(Section, Key, Value)
		retVal = NativeMethods.WritePrivateProfileString(Section, Key, Value, mstrFilename)
		___BRDebug.Append("Return value : " & retVal.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
		Flush()
		___BRDebug.ExitMethod()
		Return retVal <> 0
	End Function

	''' <summary>
	''' The native read uses a 256-character buffer, so longer values come back cut short by the
	''' API.
	''' </summary>
	Public Function ReadString(ByRef Section As String, ByRef Key As String, ByRef [Default] As String) As String
		Dim strRet As String = ""
		___BRDebug.EnterMethod(Section & "," & Key & "," & [Default])

		Dim retVal As Integer = 0
		Dim sb As New StringBuilder(256)

		If Not IsWindows Then
			strRet = ManagedReadString(Section, Key, [Default])
			___BRDebug.ExitMethod(strRet)
			Return strRet
		End If
		retVal = NativeMethods.GetPrivateProfileString(Section, Key, [Default], sb, sb.Capacity, mstrFilename)
		___BRDebug.Append("Read " & retVal.ToString & " chars, error code : " & NativeMethods.GetLastError.ToString)

		' A missing key makes the API copy the default, so retVal is the default's length; zero
		' means an empty value or an empty default, and both give "".
		If retVal > 0 Then
			strRet = Left(sb.ToString(), retVal)
		End If
		___BRDebug.ExitMethod(strRet)
		Return strRet
	End Function

	Public Function WriteInteger(ByRef Section As String, ByRef Key As String, ByRef Value As Integer) As Boolean
		Dim retVal As Integer = 0
		___BRDebug.EnterMethod(Section & "," & Key & "," & CStr(Value))

		If Not IsWindows Then ___BRDebug.ExitMethod() : Return ManagedWriteString(Section, Key, Value.ToString)
		retVal = NativeMethods.WritePrivateProfileString(Section, Key, Value.ToString, mstrFilename)
		___BRDebug.Append("Return value : " & retVal.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
		Flush()
		___BRDebug.ExitMethod()
		Return retVal <> 0
	End Function

	''' <summary>
	''' No trace here, unlike the other reads; both paths read only the leading digits.
	''' </summary>
	Public Function ReadInteger(ByRef Section As String, ByRef Key As String, ByRef [Default] As Integer) As Integer
		If Not IsWindows Then Return ManagedReadInteger(Section, Key, [Default])
		Return NativeMethods.GetPrivateProfileInt(Section, Key, [Default], mstrFilename)
	End Function

	Public Function WriteBoolean(ByRef Section As String, ByRef Key As String, ByRef Value As Boolean) As Boolean
		Dim retVal As Integer = 0
		___BRDebug.EnterMethod(Section & "," & Key & "," & CStr(Value))

		If Not IsWindows Then ___BRDebug.ExitMethod() : Return ManagedWriteString(Section, Key, CStr(CInt(Value)))
		retVal = NativeMethods.WritePrivateProfileString(Section, Key, CStr(CInt(Value)), mstrFilename)
		___BRDebug.Append("Return value : " & retVal.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
		Flush()
		___BRDebug.ExitMethod()
		Return retVal <> 0
	End Function

	Public Function ReadBoolean(ByRef Section As String, ByRef Key As String, ByRef [Default] As Boolean) As Boolean
		___BRDebug.EnterMethod(Section & "," & Key & "," & CStr([Default]))

		Dim retVal As Boolean
		If Not IsWindows Then
			retVal = ManagedReadInteger(Section, Key, CInt([Default])) = 1
		Else
			retVal = NativeMethods.GetPrivateProfileInt(Section, Key, CInt([Default]), mstrFilename) = 1
		End If
		___BRDebug.ExitMethod()
		Return retVal
	End Function

	''' <summary>
	''' Removing the closing double NUL before splitting stops the split from adding empty entries:
	''' "a=1" &amp; Chr(0) &amp; "b=2" &amp; Chr(0) &amp; Chr(0) gives {"a=1", "b=2"}.
	''' </summary>
	Public Function ReadSectionAsStringArray(ByRef Section As String) As String()
		Return Split(ReadSectionAsString(Section).Replace(Chr(0) & Chr(0), ""), Chr(0))
	End Function

	Public Function ReadSectionAsString(ByRef Section As String) As String
		If Not IsWindows Then Return ManagedReadSection(Section)
		Dim Char_size As Integer = Marshal.SystemDefaultCharSize
		Const len_buffer As Integer = 10000
		' The API's size argument counts characters, while AllocHGlobal wants bytes, hence the
		' multiplication by the system character size.
		Dim buffer_size As Integer = len_buffer * Char_size
		Dim retVal As Integer
		Dim strRet As String = ""

		Dim pBuff As IntPtr = Marshal.AllocHGlobal(buffer_size)

		' The return value is the number of characters copied, not counting the final terminator.
		retVal = NativeMethods.GetPrivateProfileSection(Section, pBuff, len_buffer, mstrFilename)

		' pBuffからデータを読み込む
		For i As Integer = 0 To retVal * 2 - 1
			strRet += Convert.ToChar(Marshal.ReadByte(pBuff, i))
		Next i

		Dim byteBuffer() As Byte = New Byte(len_buffer * 2 * Char_size) {}

		byteBuffer = System.Text.Encoding.Convert(System.Text.Encoding.Unicode,
										System.Text.Encoding.ASCII,
										System.Text.Encoding.Default.GetBytes(strRet))
		strRet = System.Text.Encoding.Default.GetString(byteBuffer)

		' Memory from AllocHGlobal isn't collected and is only released by this call.
		Marshal.FreeHGlobal(pBuff)
		Return strRet
	End Function


#Region " Managed profile access (every platform but Windows) "
	''' <summary>
	''' Read once per process; a Win32NT platform chooses the native calls, any other platform the
	''' managed code below.
	''' </summary>
	Private Shared ReadOnly IsWindows As Boolean = (Environment.OSVersion.Platform = PlatformID.Win32NT)

	''' <summary>
	''' The file as an ordered list of sections, each an ordered list of key/value lines. Names
	''' compare without case, as the profile API does; keys and values are trimmed.
	''' </summary>
	Private Function LoadSections() As List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))
		Dim sections As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))
		' A missing file reads as having no sections, so reads give their defaults and the first
		' write creates the file.
		If Not IO.File.Exists(mstrFilename) Then Return sections
		Dim current As List(Of KeyValuePair(Of String, String)) = Nothing
		For Each rawLine As String In IO.File.ReadAllLines(mstrFilename, Encoding.Default)
			Dim line As String = rawLine.Trim
			' The name is the text between "[" and the first "]"; lines before the first header
			' have no section and are dropped, as are blank lines and lines starting with ";".
			If line.StartsWith("[") AndAlso line.Contains("]") Then
				current = New List(Of KeyValuePair(Of String, String))
				sections.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))(line.Substring(1, line.IndexOf("]") - 1).Trim, current))
			ElseIf current IsNot Nothing AndAlso line > "" AndAlso Not line.StartsWith(";") Then
				Dim eq As Integer = line.IndexOf("=")
				If eq < 0 Then
					' A line with no "=" is kept with a Nothing value, so it is written back
					' unchanged but never found as a key.
					current.Add(New KeyValuePair(Of String, String)(line, Nothing))
				Else
					current.Add(New KeyValuePair(Of String, String)(line.Substring(0, eq).Trim, line.Substring(eq + 1).Trim))
				End If
			End If
		Next
		Return sections
	End Function

	''' <summary>
	''' The file is rebuilt from the lists with CRLF line ends, so comments and blank lines that
	''' LoadSections dropped are gone after any managed write.
	''' </summary>
	Private Sub SaveSections(sections As List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))))
		Dim sb As New StringBuilder
		For Each section In sections
			sb.Append("[").Append(section.Key).Append("]").Append(vbCrLf)
			For Each entry In section.Value
				sb.Append(entry.Key)
				If entry.Value IsNot Nothing Then sb.Append("=").Append(entry.Value)
				sb.Append(vbCrLf)
			Next
		Next
		IO.File.WriteAllText(mstrFilename, sb.ToString, Encoding.Default)
	End Sub

	''' <summary>
	''' Returns the first section whose name matches without case, or Nothing; a later section with
	''' the same name is never reached.
	''' </summary>
	Private Shared Function FindSection(sections As List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))), name As String) As List(Of KeyValuePair(Of String, String))
		For Each section In sections
			If String.Equals(section.Key, name, StringComparison.OrdinalIgnoreCase) Then Return section.Value
		Next
		Return Nothing
	End Function

	''' <summary>
	''' The value of the key, or Nothing when it isn't there.
	''' </summary>
	Private Function ManagedFindValue(section As String, key As String) As String
		Dim entries = FindSection(LoadSections(), section)
		If entries Is Nothing Then Return Nothing
		For Each entry In entries
			If entry.Value IsNot Nothing AndAlso String.Equals(entry.Key, key, StringComparison.OrdinalIgnoreCase) Then
				Dim value As String = entry.Value
				' Like the API, one pair of enclosing quotes is dropped.
				If value.Length >= 2 AndAlso ((value.StartsWith("""") AndAlso value.EndsWith("""")) OrElse (value.StartsWith("'") AndAlso value.EndsWith("'"))) Then value = value.Substring(1, value.Length - 2)
				Return value
			End If
		Next
		Return Nothing
	End Function

	Private Function ManagedReadString(section As String, key As String, [default] As String) As String
		' A key that is there but empty gives "", not the default; only a missing key gives the
		' default, and a Nothing default gives "".
		Return If(ManagedFindValue(section, key), If([default], ""))
	End Function

	Private Function ManagedReadInteger(section As String, key As String, [default] As Integer) As Integer
		Dim text As String = ManagedFindValue(section, key)
		If text Is Nothing Then Return [default]
		' Like the API, the leading digits are read and anything else gives 0.
		Dim result As Integer
		' For example "42abc" gives 42 and "-7" gives -7, while "abc" or a number too large for
		' Integer makes TryParse fail and gives 0.
		Return If(Integer.TryParse(System.Text.RegularExpressions.Regex.Match(text, "^-?\d+").Value, result), result, 0)
	End Function

	Private Function ManagedReadSection(section As String) As String
		Dim entries = FindSection(LoadSections(), section)
		' A missing or empty section gives "" with no terminator; otherwise every entry ends with
		' Chr(0) and one more Chr(0) closes the list.
		If entries Is Nothing OrElse entries.Count = 0 Then Return ""
		Dim sb As New StringBuilder
		For Each entry In entries
			sb.Append(entry.Key)
			If entry.Value IsNot Nothing Then sb.Append("=").Append(entry.Value)
			sb.Append(Chr(0))
		Next
		Return sb.Append(Chr(0)).ToString
	End Function

	''' <summary>
	''' A Nothing key removes every section with that name, and a Nothing value removes the key;
	''' removing a key from a section that isn't there returns True without touching the file.
	''' </summary>
	Private Function ManagedWriteString(section As String, key As String, value As String) As Boolean
		Try
			Dim sections = LoadSections()
			Dim entries = FindSection(sections, section)
			If key Is Nothing Then
				' A key of Nothing deletes the whole section.
				sections.RemoveAll(Function(s) String.Equals(s.Key, section, StringComparison.OrdinalIgnoreCase))
			Else
				If entries Is Nothing Then
					If value Is Nothing Then Return True
					entries = New List(Of KeyValuePair(Of String, String))
					sections.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))(section, entries))
				End If
				Dim index As Integer = entries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase))
				If value Is Nothing Then
					' A value of Nothing deletes the key.
					If index >= 0 Then entries.RemoveAt(index)
				ElseIf index >= 0 Then
					' The stored key keeps its original casing, and only the first matching key is
					' changed.
					entries(index) = New KeyValuePair(Of String, String)(entries(index).Key, value)
				Else
					entries.Add(New KeyValuePair(Of String, String)(key, value))
				End If
			End If
			SaveSections(sections)
			Return True
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' The named section is emptied and filled from Data; a section that isn't there is added at
	''' the end of the file.
	''' </summary>
	Private Function ManagedWriteSection(section As String, data As String) As Boolean
		Try
			Dim sections = LoadSections()
			Dim entries = FindSection(sections, section)
			If entries Is Nothing Then
				entries = New List(Of KeyValuePair(Of String, String))
				sections.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))(section, entries))
			End If
			entries.Clear()
			For Each line As String In If(data, "").Split(Chr(0))
				' Blank parts, such as those around the closing double NUL, are skipped.
				If line.Trim = "" Then Continue For
				Dim eq As Integer = line.IndexOf("=")
				If eq < 0 Then
					entries.Add(New KeyValuePair(Of String, String)(line.Trim, Nothing))
				Else
					entries.Add(New KeyValuePair(Of String, String)(line.Substring(0, eq).Trim, line.Substring(eq + 1).Trim))
				End If
			Next
			SaveSections(sections)
			Return True
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
			Return False
		End Try
	End Function
#End Region

	''' <summary>
	''' Called after every native write; off Windows it returns at once, because managed writes have
	''' already saved the whole file.
	''' </summary>
	Private Sub Flush()
		If Not IsWindows Then Return
		NativeMethods.WritePrivateProfileString(0, 0, 0, "")
	End Sub

	''' <summary>
	''' The file isn't opened or checked here; each call reads or writes it afresh.
	''' </summary>
	Sub New(ByVal Filename As String)
		mstrFilename = Filename
	End Sub

	ReadOnly Property FileName() As String
		Get
			Return mstrFilename
		End Get
	End Property
End Class
