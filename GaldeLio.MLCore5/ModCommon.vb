Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Helpers shared by the logging programs.
''' </summary>
Public Module ModCommon

    ''' <summary>
    ''' The unquoted value of key in text such as Format="MP3" Channels="2", or "" when the key
    ''' isn't there. Keys match whole words, without case.
    ''' </summary>
    Public Function GetStringSection3(text As String, key As String) As String
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(key) Then Return ""
        Dim m As Match = Regex.Match(text, "(?<![\w])" & Regex.Escape(key) & "\s*=\s*(?:""(?<v>[^""]*)""|(?<v>\S*))", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups("v").Value, "")
    End Function

    ''' <summary>
    ''' The path relative to rootDir (which ends in a separator), as stored in [Segment]; a path
    ''' outside rootDir is returned unchanged.
    ''' </summary>
    Public Function RelativePathFromSegmentPath(rootDir As String, path As String) As String
        If String.IsNullOrEmpty(path) OrElse String.IsNullOrEmpty(rootDir) Then Return If(path, "")
        If path.StartsWith(rootDir, StringComparison.OrdinalIgnoreCase) Then Return path.Substring(rootDir.Length)
        Return path
    End Function

    ''' <summary>
    ''' The reference of a log's connection to its hardware servers: the same log name always
    ''' gives the same reference.
    ''' </summary>
    Public Function GetHardwareConnectionReference(logName As String) As String
        Return "MLCore5.Log." & SanitizeFilename(If(logName, "").Trim)
    End Function

    ''' <summary>
    ''' Escapes text for SQL: with escapeType, single quotes are doubled; with wildcards, the LIKE
    ''' wildcards [, % and _ are bracketed.
    ''' </summary>
    Public Function EscapeSqlText(value As String, escapeType As Boolean, wildcards As Boolean) As String
        If value Is Nothing Then Return ""
        If wildcards Then value = Regex.Replace(value, "[\[%_]", "[$0]")
        If escapeType Then value = value.Replace("'", "''")
        Return value
    End Function

    ''' <summary>
    ''' The text with every character that a file name can't hold removed.
    ''' </summary>
    Public Function SanitizeFilename(text As String) As String
        If text Is Nothing Then Return ""
        Dim invalid = Path.GetInvalidFileNameChars.Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}).ToArray
        Return New String(text.Where(Function(c) Not invalid.Contains(c) AndAlso Not Char.IsControl(c)).ToArray)
    End Function

    ''' <summary>
    ''' Appends one line to the month's processing log (LogProcessor-yyyyMM.log) in the log's root
    ''' directory.
    ''' </summary>
    Public Sub AppendLogMessageToFileLog(time As Date, rootDir As String, message As String)
        Try
            File.AppendAllText(Path.Combine(rootDir, "LogProcessor-" & time.ToString("yyyyMM") & ".log"), message & Environment.NewLine)
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True on the platforms the suite runs on: Windows 7 or later, and Unix under Mono.
    ''' </summary>
    Public Function IsValidOs() As Boolean
        Dim os = Environment.OSVersion
        Select Case os.Platform
            Case PlatformID.Win32NT
                Return os.Version >= New Version(6, 1)
            Case PlatformID.Unix, PlatformID.MacOSX
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Pointers to the exception and context records handed to an unhandled exception filter.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure EXCEPTION_POINTERS
        Public ExceptionRecord As IntPtr
        Public ContextRecord As IntPtr
    End Structure

    ''' <summary>
    ''' The console control events.
    ''' </summary>
    Public Enum CtrlTypes
        CTRL_C_EVENT = 0
        CTRL_BREAK_EVENT = 1
        CTRL_CLOSE_EVENT = 2
        CTRL_LOGOFF_EVENT = 5
        CTRL_SHUTDOWN_EVENT = 6
    End Enum

    Public Delegate Function UnhandledExceptionFilterDelegate(ByRef exceptionPointers As EXCEPTION_POINTERS) As Integer
    Public Delegate Function ConsoleCtrlHandlerDelegate(ctrlType As CtrlTypes) As Boolean

    ''' <summary>
    ''' kernel32 calls, made on Windows only: elsewhere they do nothing (the exception filter) or
    ''' map Ctrl-C onto the console's CancelKeyPress.
    ''' </summary>
    Public Class NativeMethods
        Private Shared _Filter As UnhandledExceptionFilterDelegate
        Private Shared _Handler As ConsoleCtrlHandlerDelegate

        <DllImport("kernel32.dll", EntryPoint:="SetUnhandledExceptionFilter")>
        Private Shared Function Win32SetUnhandledExceptionFilter(filter As UnhandledExceptionFilterDelegate) As IntPtr
        End Function

        <DllImport("kernel32.dll", EntryPoint:="SetConsoleCtrlHandler")>
        Private Shared Function Win32SetConsoleCtrlHandler(handler As ConsoleCtrlHandlerDelegate, add As Boolean) As Boolean
        End Function

        Public Shared Function SetUnhandledExceptionFilter(filter As UnhandledExceptionFilterDelegate) As IntPtr
            ' Kept referenced so the collector can't free the delegate the OS calls.
            _Filter = filter
            If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return IntPtr.Zero
            Return Win32SetUnhandledExceptionFilter(filter)
        End Function

        Public Shared Function SetConsoleCtrlHandler(handler As ConsoleCtrlHandlerDelegate, add As Boolean) As Boolean
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                _Handler = handler
                Return Win32SetConsoleCtrlHandler(handler, add)
            End If
            If add Then
                _Handler = handler
                AddHandler Console.CancelKeyPress, AddressOf CancelKeyPress
            Else
                RemoveHandler Console.CancelKeyPress, AddressOf CancelKeyPress
            End If
            Return True
        End Function

        Private Shared Sub CancelKeyPress(sender As Object, e As ConsoleCancelEventArgs)
            Dim handler = _Handler
            If handler Is Nothing Then Return
            Dim type = If(e.SpecialKey = ConsoleSpecialKey.ControlBreak, CtrlTypes.CTRL_BREAK_EVENT, CtrlTypes.CTRL_C_EVENT)
            handler(type)
        End Sub
    End Class

End Module

''' <summary>
''' kernel32 calls shared by the programs; on other platforms they do nothing.
''' </summary>
Public Class NativeMethods
    <DllImport("kernel32.dll", EntryPoint:="SetErrorMode")>
    Private Shared Function Win32SetErrorMode(mode As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' Sets the process error mode and returns the previous one (0 off Windows).
    ''' </summary>
    Public Shared Function SetErrorMode(mode As UInteger) As UInteger
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return 0
        Return Win32SetErrorMode(mode)
    End Function
End Class
