Imports System.Runtime.InteropServices
Imports System.Text
''' <summary>
''' Wraps the Windows profile API for one INI file. Each write is logged and flushed, and it returns
''' True when the API returns nonzero.
''' </summary>
Public Class cINIFile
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

	Private mstrFilename As String

	Public Function WriteSection(ByRef SectionName As String, ByRef Data As String) As Boolean
		Dim retVal As Integer = 0
		___BRDebug.EnterMethod(SectionName.Replace(Chr(0), "....."))

		' Data holds key=value entries separated by null characters and ended by a double null. It
		' replaces the whole section.
		retVal = NativeMethods.WritePrivateProfileSection(SectionName, Data, mstrFilename)

		' GetLastError is read straight after the API call and before Flush, so the logged code
		' belongs to this write.
		___BRDebug.Append("Return value : " & retVal.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
		Flush()
		___BRDebug.ExitMethod()
		Return retVal <> 0
	End Function

	Public Function WriteString(ByRef Section As String, ByRef Key As String, ByRef Value As String) As Boolean
		Dim retVal As Integer = 0
		___BRDebug.EnterMethod(Section & "," & Key & "," & Value)

		retVal = NativeMethods.WritePrivateProfileString(Section, Key, Value, mstrFilename)
		___BRDebug.Append("Return value : " & retVal.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
		Flush()
		___BRDebug.ExitMethod()
		Return retVal <> 0
	End Function

	Public Function ReadString(ByRef Section As String, ByRef Key As String, ByRef [Default] As String) As String
		Dim strRet As String = ""
		___BRDebug.EnterMethod(Section & "," & Key & "," & [Default])

		Dim retVal As Integer = 0
		' Values longer than 255 characters come back cut off, because one slot is kept for the
		' ending null.
		Dim sb As New StringBuilder(256)

		' When the key is missing, Default is copied into sb, so retVal is its length and Default
		' is returned.
		retVal = NativeMethods.GetPrivateProfileString(Section, Key, [Default], sb, sb.Capacity, mstrFilename)
		___BRDebug.Append("Read " & retVal.ToString & " chars, error code : " & NativeMethods.GetLastError.ToString)

		If retVal > 0 Then
			strRet = Left(sb.ToString(), retVal)
		End If
		___BRDebug.ExitMethod(strRet)
		Return strRet
	End Function

	Public Function WriteInteger(ByRef Section As String, ByRef Key As String, ByRef Value As Integer) As Boolean
		Dim retVal As Integer = 0
		___BRDebug.EnterMethod(Section & "," & Key & "," & CStr(Value))

		retVal = NativeMethods.WritePrivateProfileString(Section, Key, Value.ToString, mstrFilename)
		___BRDebug.Append("Return value : " & retVal.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
		Flush()
		___BRDebug.ExitMethod()
		Return retVal <> 0
	End Function

	Public Function ReadInteger(ByRef Section As String, ByRef Key As String, ByRef [Default] As Integer) As Integer
		' Returns Default when the key is missing, and no trace is written.
		Return NativeMethods.GetPrivateProfileInt(Section, Key, [Default], mstrFilename)
	End Function

	Public Function WriteBoolean(ByRef Section As String, ByRef Key As String, ByRef Value As Boolean) As Boolean
		Dim retVal As Integer = 0
		___BRDebug.EnterMethod(Section & "," & Key & "," & CStr(Value))

		retVal = NativeMethods.WritePrivateProfileString(Section, Key, CStr(CInt(Value)), mstrFilename)
		___BRDebug.Append("Return value : " & retVal.ToString & ",error code : " & NativeMethods.GetLastError.ToString)
		Flush()
		___BRDebug.ExitMethod()
		Return retVal <> 0
	End Function

	Public Function ReadBoolean(ByRef Section As String, ByRef Key As String, ByRef [Default] As Boolean) As Boolean
		___BRDebug.EnterMethod(Section & "," & Key & "," & CStr([Default]))

		Dim retVal As Boolean = NativeMethods.GetPrivateProfileInt(Section, Key, CInt([Default]), mstrFilename) = 1
		___BRDebug.ExitMethod()
		Return retVal
	End Function

	Public Function ReadSectionAsStringArray(ByRef Section As String) As String()
		' For "a=1\0b=2\0\0", dropping the double null gives "a=1\0b=2", and splitting on single
		' nulls yields {"a=1", "b=2"}. An empty section yields one empty string.
		Return Split(ReadSectionAsString(Section).Replace(Chr(0) & Chr(0), ""), Chr(0))
	End Function

	Public Function ReadSectionAsString(ByRef Section As String) As String
		Dim Char_size As Integer = Marshal.SystemDefaultCharSize
		Const len_buffer As Integer = 10000
		Dim buffer_size As Integer = len_buffer * Char_size
		Dim retVal As Integer
		Dim strRet As String = ""

		Dim pBuff As IntPtr = Marshal.AllocHGlobal(buffer_size)

		' nSize counts characters while AllocHGlobal took bytes, so only the allocation is
		' multiplied by the character size.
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

		' pBuff is unmanaged memory and is released only here, after the last read from it.
		Marshal.FreeHGlobal(pBuff)
		Return strRet
	End Function


	Private Sub Flush()
		NativeMethods.WritePrivateProfileString(0, 0, 0, "")
	End Sub

	''' <summary>
	''' Windows looks for a name without a path in the Windows directory.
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
