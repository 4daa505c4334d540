' Writes timestamped, indented trace lines to per-day log files when a debug mode is on, removes
' old log files, and reports errors to the log and, unless silent, in a WPF message box. InitDebug
' must run first: it picks the mode from arguments, command-line switches or the registry, and
' builds the shared file path prefix that every Append call extends with an optional custom part,
' the day stamp and ".log". Until then the mode is Off, so Append and the Enter/Exit helpers
' return at once and Cleanup finds no base path. All members are Shared, so the indent level,
' path, mode and write lock are common to every thread in the process. The Enter/Exit helpers feed
' Append with indent and outdent requests, which nest the log lines under each method.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows
Imports System.Runtime.CompilerServices

Friend Class ___BRDebug

    ''' <summary>
    ''' Prefix for method-entry lines; ExitMethod lines use EXIT_PREFIX so enter and exit pairs are
    ''' easy to match in the log.
    ''' </summary>
    Friend Const ENTER_PREFIX As String = "=> "
    Friend Const EXIT_PREFIX As String = "<= "

    Private Shared _IndentLevel As Int64 = 0 ' Declared Int64 so it can be read with Interlocked.Read(_IndentLevel)
    ''' <summary>
    ''' Extra file-name part inserted between the path prefix and the day stamp; only used when it
    ''' is not blank.
    ''' </summary>
    Private Shared _CustomFilePart As String
    ''' <summary>
    ''' Serialises the file appends in Append so lines from different threads are not interleaved
    ''' within one file write.
    ''' </summary>
    Private Shared _DebugLockObject As Object = New Object
    ''' <summary>
    ''' Kept in step with _DebugMode by the DebugMode setter; true whenever the mode is anything but
    ''' Off.
    ''' </summary>
    Private Shared _DebugEnabled As Boolean = False
    Private Shared _DebugMode As DebugMode = DebugMode.Off
    ''' <summary>
    ''' Prefix for every log file: base folder, then the process-name folder, then the assembly
    ''' name, with no extension; Append adds the rest on each call.
    ''' </summary>
    Private Shared _FilePath As New System.Text.StringBuilder("")
    ''' <summary>
    ''' Root folder of all log files, ending with a separator; Cleanup searches below it, and it is
    ''' set even when debugging stays off.
    ''' </summary>
    Private Shared _BasePath As String = ""

    ''' <summary>
    ''' Together with _Initialised, this makes InitDebug run once unless a re-initialise is forced.
    ''' </summary>
    Private Shared _Initialising As Boolean = False
    Private Shared _Initialised As Boolean = False

    ' snapshot of command line args from InitDebug. Used to check for param allow it to debug a release build version.
    Private Shared _CommandLineArgs As List(Of String) = New List(Of String)

    Private Const INDENT_SIZE As Integer = 4
    ''' <summary>
    ''' Compared against the indent level, not a space count, so the widest indent written is 25
    ''' levels of INDENT_SIZE spaces, which is 100 spaces.
    ''' </summary>
    Private Const MAX_INDENT_SPACES As Integer = 25
    ''' <summary>
    ''' Largest number of inner exceptions AppendException writes below the outer one.
    ''' </summary>
    Private Const EXCEPTION_DIG_LEVEL As Integer = 3
    ' =================================================================================

    Public Shared Function IsInitialised() As Boolean
        Return _Initialised
    End Function

    ''' <summary>
    ''' Setting the mode also updates _DebugEnabled, so assigning this property, not the field,
    ''' keeps both checks in Append in agreement.
    ''' </summary>
    Public Shared Property DebugMode() As DebugMode
        Get
            Return _DebugMode
        End Get
        Set(value As DebugMode)
            _DebugMode = value
            _DebugEnabled = (_DebugMode <> DebugMode.Off)
        End Set
    End Property

    Public Shared ReadOnly Property DebugEnabled() As Boolean
        Get
            Return _DebugEnabled
        End Get
    End Property

    <Obsolete("Use DebugFilesBasePath instead")>
    Public Shared ReadOnly Property DebugPath() As String
        Get
            Return Path.Combine(_FilePath.ToString, Path.DirectorySeparatorChar)
        End Get
    End Property
    Public Shared ReadOnly Property DebugFilesBasePath() As String
        Get
            Return _BasePath
        End Get
    End Property

    ''' <summary>
    ''' Calls to this are dropped unless the DEBUG symbol is defined. A "WAITFORDEBUGGER" argument,
    ''' any case, with or without a leading slash, makes the thread poll every 50 ms until a
    ''' debugger attaches and then break into it.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Shared Sub WaitForDebugger()
        If _CommandLineArgs Is Nothing Then Return
        If _CommandLineArgs.Any(Function(s)
                                    If s.StartsWith("/") Then s = Strings.Right(s, s.Length - 1)
                                    Return (s.ToUpper.Trim = "WAITFORDEBUGGER")
                                End Function) Then
            While Not Debugger.IsAttached
                Thread.Sleep(50)
            End While
            Debugger.Break()
        End If
    End Sub

    ''' <summary>
    ''' These shorter overloads pass Off as the forced mode, so the mode comes from command-line
    ''' switches or the registry, and they never force a re-initialise.
    ''' </summary>
    Public Shared Sub InitDebug(ByRef commandLineArgs As List(Of String))
        InitDebug("", commandLineArgs, DebugMode.Off)
    End Sub
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String))
        InitDebug(customFilePart, commandLineArgs, DebugMode.Off)
    End Sub
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String), forceDebugMode As DebugMode)
        InitDebug(customFilePart, commandLineArgs, forceDebugMode, False)
    End Sub
    ''' <summary>
    ''' Mode precedence: a forced mode from the caller wins, then command-line switches, then the
    ''' registry DebugMode value; with none of these the current mode is kept.
    ''' </summary>
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String), forceDebugMode As DebugMode, forceReInitialise As Boolean)

        ' Proceeds when re-initialising is forced, or when neither a finished nor a running
        ' initialisation exists.
        If Not (forceReInitialise Or ((Not _Initialised) And (Not _Initialising))) Then
            Return
        End If

        _Initialising = True

        ' The caller's list is kept by reference, not copied, and later read by WaitForDebugger.
        _CommandLineArgs = commandLineArgs

        _CustomFilePart = customFilePart

        _FilePath = New System.Text.StringBuilder("")


        Dim forceDebugModeOff As Boolean = False


        ' Switches are only read when the caller did not force a mode. When several switches
        ' appear, the last DEBUG or DEBUGMAX wins, e.g. "/debug /debugmax" gives Maximum, while
        ' any DEBUGOFF switch turns debugging off whatever else is present.
        If forceDebugMode = DebugMode.Off And _CommandLineArgs IsNot Nothing Then
            For Each s As String In _CommandLineArgs
                Select Case s.ToUpper
                    Case "DEBUG", "/DEBUG"
                        forceDebugMode = DebugMode.Normal
                    Case "DEBUGMAX", "/DEBUGMAX"
                        forceDebugMode = DebugMode.Maximum
                    Case "DEBUGOFF", "/DEBUGOFF"
                        forceDebugModeOff = True
                    Case Else
                        ' do nothing.
                End Select
            Next
        End If


        If forceDebugModeOff Then
            DebugMode = DebugMode.Off
        ElseIf Not (forceDebugMode = DebugMode.Off) Then
            DebugMode = forceDebugMode
        End If

        Dim debugPath As String = String.Empty
        Try
            Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio")
                If regKey IsNot Nothing Then
                    ' The registry value only applies when no switch or forced mode was given;
                    ' zero or less leaves the mode alone, and anything above 10, e.g. 25, becomes
                    ' Maximum.
                    If (Not forceDebugModeOff) And _
                       (forceDebugMode = DebugMode.Off) Then
                        ' regkey debugMode only overrides forceDebugMode when not startup param, ON, OR OFF and save RegKey DebugMode > 0 and <= 10
                        Dim rDebugMode As DebugMode = CInt(regKey.GetValue("DebugMode", DebugMode.Off))
                        If rDebugMode > DebugMode.Off Then
                            ' regkey.getvalue returns int.
                            If rDebugMode > 10 Then
                                rDebugMode = DebugMode.Maximum
                            End If
                            DebugMode = rDebugMode
                        End If
                    End If
                    ' The registry path is read whatever the mode, so Cleanup still has a base
                    ' folder when debugging stays off.
                    debugPath = regKey.GetValue("DebugPath", "").ToString.Trim
                End If
            End Using
        Catch ex As Exception
            ' registry access error, use old default for debug path 
        End Try

        ' With no registry path, the log folder is DebugFiles on the Windows drive: a WINDIR of
        ' C:\Windows gives C:\DebugFiles\.
        If String.IsNullOrWhiteSpace(debugPath) Then
            debugPath = Environment.GetEnvironmentVariable("WINDIR").Substring(0, 2) & Path.DirectorySeparatorChar & "DebugFiles"
        End If

        If Not debugPath.ToString.EndsWith(Path.DirectorySeparatorChar) Then
            debugPath = debugPath & Path.DirectorySeparatorChar
        End If

        _FilePath.Append(debugPath)
        _BasePath = debugPath

        ' The per-process folder, assembly name and startup banner are only set up when debugging
        ' is on; otherwise _FilePath stays as the base folder alone.
        If DebugMode > DebugMode.Off Then
            ' append subfolder for this process.
            Dim procName As String = ""


            Try
                Using currentProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
                    procName = currentProcess.ProcessName
                    If procName > "" Then
                        ' remove vshost string from end of file name if present .
                        Const VSHOST As String = ".vshost"
                        ' Strips the ".vshost" ending so a hosted run logs into the same folder as
                        ' a normal run, e.g. "MyApp.vshost" becomes "MyApp".
                        If procName.EndsWith(VSHOST, StringComparison.InvariantCultureIgnoreCase) Then
                            procName = procName.Remove(procName.Length - VSHOST.Length)
                        End If
                        procName = SanitiseFilename(procName)
                    End If
                End Using
            Catch ex2 As Exception
            End Try

            If Not String.IsNullOrWhiteSpace(procName) Then
                ' A process name that is empty after sanitising adds no folder, so the log files
                ' then sit directly in the base folder.
                _FilePath.Append(procName & Path.DirectorySeparatorChar)
            End If

            Dim sFilePath As String = _FilePath.ToString
            If Not Directory.Exists(sFilePath) Then
                Try
                    Directory.CreateDirectory(sFilePath)
                Catch ex As Exception
                    ' If the log folder cannot be created, debugging is switched off, so later
                    ' Append calls return early instead of failing on every write.
                    DebugMode = DebugMode.Off
                End Try
            End If

            Dim debugAppName As String = String.Empty

            If String.IsNullOrWhiteSpace(debugAppName) Then
                Try
                    ' This is the name of the assembly containing this class, which becomes the
                    ' start of each log file name.
                    debugAppName = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch ex As Exception
                    ' do nothing.
                End Try
            End If

            If String.IsNullOrWhiteSpace(debugAppName) Then
                debugAppName = "UnknownApplication"
            End If

            _FilePath.Append(debugAppName)

            ' Append serialises its writes on this object.
            _DebugLockObject = New Object

            Dim tmpStrBuilder As New System.Text.StringBuilder("Startup: Debug initialised ")

            If _CommandLineArgs IsNot Nothing Then
                For Each arg As String In _CommandLineArgs
                    tmpStrBuilder.Append(String.Format("{0} ", arg))
                Next
            End If

            tmpStrBuilder.AppendLine()

            tmpStrBuilder.AppendLine(String.Format("Computer:{0}", Environment.MachineName))

            tmpStrBuilder.AppendLine(String.Format("OS Version:{0}", Environment.OSVersion.ToString))

            ' Header line lists every command-line argument, then the machine name and OS version,
            ' so each session in a log can be identified.
            Append(tmpStrBuilder.ToString, DebugMode.Normal)

        End If

        ' Set even when debugging stays off, so later calls without forceReInitialise cannot turn
        ' debugging on.
        _Initialised = True ' <- this blocks any multiple init.
        _Initialising = False

    End Sub

    ''' <summary>
    ''' Gives the executing assembly's name, or an empty string if reading it throws.
    ''' </summary>
    Private Shared Function GetWpfComponentName() As String
        Try
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Catch ex As Exception
            ' Do nothing
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' The age limit comes from the registry value ExpireDebugsAfterDays, defaulting to 10 days; if
    ''' the key is missing or unreadable, the exception is swallowed and 10 days is used.
    ''' </summary>
    Public Shared Sub Cleanup()

        ' Clear any debug files older than x days, default ten
        Dim maxLogAge As Integer = 10
        Try
            Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio", False)
                maxLogAge = CInt(regKey.GetValue("ExpireDebugsAfterDays", maxLogAge))
            End Using
        Catch ex As Exception
        End Try

        Cleanup(TimeSpan.FromDays(maxLogAge))
    End Sub
    ''' <summary>
    ''' Deletes every .log file under the base folder and all its subfolders whose last write is
    ''' older than the given age. With a 10-day age, a file last written 12 days ago is removed and
    ''' one written 3 days ago stays. Errors on one file are swallowed so the rest are still
    ''' processed, and any error listing the folder ends the sweep silently.
    ''' </summary>
    Public Shared Sub Cleanup(maxDebugFileAge As TimeSpan)

        ' Clear any debug files older than x days
        ' This should delete all files in subfolders too
        If String.IsNullOrWhiteSpace(___BRDebug.DebugFilesBasePath) Then Return
        Try
            For Each filename As String In Directory.GetFiles(___BRDebug.DebugFilesBasePath, "*.log", SearchOption.AllDirectories)
                Try
                    Dim fi As New FileInfo(filename)
                    If fi.LastWriteTimeUtc + maxDebugFileAge < Now.ToUniversalTime Then
                        File.Delete(filename)
                        Thread.Sleep(10)
                    End If
                Catch ex As Exception
                    ' do nothing.
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Property CustomFilePart() As String
        Get
            Return _CustomFilePart
        End Get
        Set(ByVal value As String)
            ' Null is stored as an empty string, which Append treats as no custom part.
            If value Is Nothing Then
                _CustomFilePart = ""
            Else
                _CustomFilePart = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Logs at the current mode, so the level check in AppendException always passes while
    ''' debugging is on.
    ''' </summary>
    Public Shared Sub AppendException2(ByVal ex As Exception)
        AppendException(DebugMode, ex)
    End Sub
    ''' <summary>
    ''' Writes the exception's message and stack trace, then follows the inner-exception chain. With
    ''' digLevel starting at 1, inner exceptions 1, 2 and 3 are written; after the third, digLevel
    ''' becomes 4, which exceeds EXCEPTION_DIG_LEVEL, so deeper ones are dropped.
    ''' </summary>
    Public Shared Sub AppendException(ByVal mode As DebugMode, ByRef ex As Exception)

        If Not _DebugEnabled Or _DebugMode = DebugMode.Off Then Return
        If Not (mode <= _DebugMode) Then Return

        If ex Is Nothing Then Return

        ' get exception
        ' Write it down.
        ' try and find inner exception and write it down
        ' etc, until hit limit or run out.

        Dim digLevel As Integer = 1
        Dim inner As Exception


        Dim sb As New System.Text.StringBuilder(String.Format("EXCEPTION: {0}{1}{2}{1}", ex.Message, Environment.NewLine, ex.StackTrace))

        inner = ex.InnerException
        Do While inner IsNot Nothing
            sb.Append(String.Format("INNER EXCEPTION {0}: {1}{2}{3}{2}", digLevel, inner.Message, Environment.NewLine, inner.StackTrace))
            digLevel += 1
            If digLevel > EXCEPTION_DIG_LEVEL Then Exit Do
            inner = inner.InnerException
        Loop

        Append(sb.ToString, mode)

    End Sub

    ''' <summary>
    ''' The message is a composite format string; if it does not match the arguments, String.Format
    ''' throws out of this call, as nothing here catches it.
    ''' </summary>
    Public Shared Sub AppendFormat(ByVal mode As DebugMode, ByRef message As String, ByVal ParamArray args() As Object)
        Append(String.Format(message, args), mode)
    End Sub

    Public Shared Sub Append2(ByVal mode As DebugMode, ByRef message As String)
        Append(message, mode, DebugIndent.None)
    End Sub
    ''' <summary>
    ''' Writes one line: the time, then in Maximum mode the working set, paged memory and thread
    ''' count, then the managed thread id, then indentation of four spaces per level, then the
    ''' message. The line is skipped when debugging is off or the mode asked for is above the
    ''' current mode.
    ''' </summary>
    Public Shared Sub Append(ByRef message As String, Optional ByVal mode As DebugMode = DebugMode.Normal, Optional ByVal indent As DebugIndent = DebugIndent.None)


        ' if a DEBUG build or user has requested debug to be enabled for this Release build
        ' and the mode is equal or less than actual debug mode, then output debug msg:
        If Not _DebugEnabled Or _DebugMode = DebugMode.Off Then Return
        If Not (mode <= _DebugMode) Then Return

        ' Outdent is applied before writing and Indent after it, so a matching enter and exit pair
        ' land at the same depth with the lines between them one level deeper. From level 0, an
        ' enter writes at 0 and raises the level to 1, inner lines get 4 spaces, and the exit
        ' lowers the level to 0 before writing.
        If indent = DebugIndent.Outdent Then
            ' The level is never lowered below zero, so an unmatched exit leaves the level at
            ' zero.
            If Interlocked.Read(_IndentLevel) > 0 Then
                Interlocked.Decrement(_IndentLevel)
            End If
        ElseIf indent = DebugIndent.ResetIndent Then
            Interlocked.Exchange(_IndentLevel, CLng(0))
        End If

        Dim tSpace As Integer = 0
        Try
            tSpace = CInt(_IndentLevel)
        Catch ex As Exception
        End Try

        If tSpace < 0 Then tSpace = 0
        Dim tdFileName As String

        Dim tmpStrBuilder As New System.Text.StringBuilder(Now.ToString("HH:mm:ss.fff"))

        Using process As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
            With tmpStrBuilder
                If _DebugMode >= DebugMode.Maximum Then
                    .Append(" ").Append(process.WorkingSet64.ToString.PadLeft(10)).Append(" ").Append(process.PagedMemorySize64.ToString.PadLeft(10)).Append(" ").Append(process.Threads.Count.ToString.PadLeft(3, "0"c))
                End If
                .Append(" ").Append(System.Threading.Thread.CurrentThread.ManagedThreadId.ToString.PadLeft(4, "0"c))
                .Append(" ").Append(Space(tSpace * INDENT_SIZE)).Append(message).Append(Environment.NewLine)
            End With
        End Using

        ' The file name is rebuilt on every call, so a new file starts each day, e.g. prefix,
        ' ".custom" when set, ".yyyyMMdd" and ".log".
        With New System.Text.StringBuilder(_FilePath.ToString)
            If _CustomFilePart IsNot Nothing AndAlso _CustomFilePart.Trim.Length > 0 Then .Append("."c).Append(_CustomFilePart)
            .Append(".").Append(Date.Now.ToString("yyyyMMdd")).Append(".log")

            tdFileName = .ToString
        End With

        ' Every failure is swallowed so logging never throws into the caller; only a missing
        ' directory gets one retry after the directory is recreated.
        Try
            SyncLock _DebugLockObject
                File.AppendAllText(tdFileName, tmpStrBuilder.ToString)
            End SyncLock

        Catch ex1 As DirectoryNotFoundException
            ' xtra caution.
            Try
                Dim dirCheck As String = Path.GetDirectoryName(tdFileName)
                If Not Directory.Exists(dirCheck) Then
                    Try
                        Directory.CreateDirectory(dirCheck)
                        SyncLock _DebugLockObject
                            File.AppendAllText(tdFileName, tmpStrBuilder.ToString) ' <- one more try
                        End SyncLock

                    Catch ex1b As Exception

                    End Try
                End If

            Catch ex As Exception
                ' do nothing
            End Try

        Catch ex As Exception
            ' DO nothing
        End Try


        If indent = DebugIndent.Indent Then
            ' we want to indent any debug after this line.
            Interlocked.Increment(_IndentLevel)
        End If

        ' (prevent indent from running away on spurious indenters).
        If _IndentLevel > MAX_INDENT_SPACES Then
            Interlocked.Exchange(_IndentLevel, CLng(0))
        End If
    End Sub

    ''' <summary>
    ''' Frame 1 of a new stack trace is the caller, so the line names the caller's type and method,
    ''' not this one. Overloads taking a mode check it here so the stack walk is skipped when the
    ''' line would be filtered out anyway.
    ''' </summary>
    Public Shared Sub EnterMethod()
        If Not _DebugEnabled Then Return
        Dim ms As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim msg As String = ENTER_PREFIX & ms.ReflectedType.Name & "." & ms.Name
        Append(msg, DebugMode.Normal, DebugIndent.Indent)
    End Sub
    Public Shared Sub EnterMethod(ByVal mode As DebugMode)
        If Not _DebugEnabled Then Return
        If _DebugMode < mode Then Return
        Dim ms As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim msg As String = ENTER_PREFIX & ms.ReflectedType.Name & "." & ms.Name
        Append(msg, mode, DebugIndent.Indent)
    End Sub

    Public Shared Sub EnterMethod(ByRef appendMessage As String)
        If Not _DebugEnabled Then Return
        Dim ms As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim msg As String = ENTER_PREFIX & ms.ReflectedType.Name & "." & ms.Name & " " & appendMessage
        Append(msg, DebugMode.Normal, DebugIndent.Indent)
    End Sub
    Public Shared Sub EnterMethod(ByVal mode As DebugMode, ByRef appendMessage As String)
        If Not _DebugEnabled Then Return
        If _DebugMode < mode Then Return
        Dim ms As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim msg As String = ENTER_PREFIX & ms.ReflectedType.Name & "." & ms.Name & " " & appendMessage
        Append(msg, mode, DebugIndent.Indent)
    End Sub

    ''' <summary>
    ''' Uses Outdent so the exit line lines up with its matching EnterMethod line.
    ''' </summary>
    Public Shared Sub ExitMethod()
        If Not _DebugEnabled Then Return
        Dim ms As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim msg As String = EXIT_PREFIX & ms.ReflectedType.Name & "." & ms.Name
        Append(msg, DebugMode.Normal, DebugIndent.Outdent)
    End Sub
    Public Shared Sub ExitMethod(ByVal mode As DebugMode)
        If Not _DebugEnabled Then Return
        If _DebugMode < mode Then Return
        Dim ms As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim msg As String = EXIT_PREFIX & ms.ReflectedType.Name & "." & ms.Name
        Append(msg, mode, DebugIndent.Outdent)
    End Sub

    Public Shared Sub ExitMethod(ByRef appendMessage As String)
        If Not _DebugEnabled Then Return
        Dim ms As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim msg As String = EXIT_PREFIX & ms.ReflectedType.Name & "." & ms.Name & " " & appendMessage
        Append(msg, DebugMode.Normal, DebugIndent.Outdent)
    End Sub
    Public Shared Sub ExitMethod(ByVal mode As DebugMode, ByRef appendMessage As String)
        If Not _DebugEnabled Then Return
        If _DebugMode < mode Then Return
        Dim ms As MethodBase = New StackTrace().GetFrame(1).GetMethod()
        Dim msg As String = EXIT_PREFIX & ms.ReflectedType.Name & "." & ms.Name & " " & appendMessage
        Append(msg, mode, DebugIndent.Outdent)
    End Sub


    ''' <summary>
    ''' Uses compiler-supplied caller information instead of a stack walk; the class part is the
    ''' source file name without its extension, e.g. a caller in Orders.vb logs "Orders.", and it
    ''' stays empty when no path is supplied.
    ''' </summary>
    Public Shared Sub EnterMethod2(Optional ByRef mode As DebugMode = DebugMode.Normal, Optional appendMessage As String = "", <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourcefilePath As String = Nothing, <CallerLineNumber> Optional sourceLineNumber As Integer = 0)

        If Not _DebugEnabled Then Return
        If _DebugMode < mode Then Return
        Dim className As String = ""

        If Not String.IsNullOrEmpty(sourcefilePath) Then
            className = Path.GetFileNameWithoutExtension(sourcefilePath)
        End If

        Dim msg As String = ENTER_PREFIX & className & "." & memberName & " " & appendMessage
        Append(msg, mode, DebugIndent.Indent)
    End Sub

    ''' <summary>
    ''' Same as EnterMethod2 but with Outdent, so the pair lines up in the log.
    ''' </summary>
    Public Shared Sub ExitMethod2(Optional ByVal mode As DebugMode = DebugMode.Normal, Optional appendMessage As String = "", <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourcefilePath As String = Nothing, <CallerLineNumber> Optional sourceLineNumber As Integer = 0)

        If Not _DebugEnabled Then Return
        If _DebugMode < mode Then Return
        Dim className As String = ""

        If Not String.IsNullOrEmpty(sourcefilePath) Then
            className = Path.GetFileNameWithoutExtension(sourcefilePath)
        End If

        Dim msg As String = EXIT_PREFIX & className & "." & memberName & " " & appendMessage
        Append(msg, mode, DebugIndent.Outdent)
    End Sub


    ''' <summary>
    ''' Passes no owner window and reports the exception to metrics.
    ''' </summary>
    Public Shared Function ReportError(prompt As String, Optional ByVal ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
        Return ReportError(Nothing, prompt, ex, silentMode, True)
    End Function
    ''' <summary>
    ''' A new topmost Window is passed as the owner so the message box shows above other windows; if
    ''' the caller is not on the WPF dispatcher thread, the call is marshalled onto it with
    ''' Dispatcher.Invoke.
    ''' </summary>
    Public Shared Function ReportErrorTopMost(prompt As String, ByVal ex As Exception, Optional silentMode As Boolean = False) As String

        Dim result As String
        If System.Windows.Application.Current Is Nothing OrElse System.Windows.Application.Current.Dispatcher.CheckAccess() Then
            result = ReportError(New Window() With {.Topmost = True}, prompt, ex, silentMode, True)
        Else
            result = System.Windows.Application.Current.Dispatcher.Invoke(Function() ReportError(New Window() With {.Topmost = True}, prompt, ex, silentMode, True))
        End If
        Return result
    End Function

    ''' <summary>
    ''' The exception, when present, is sent to the metrics tracker if reportToMetrics is set, and
    ''' its message becomes the description; without an exception, the description is empty.
    ''' </summary>
    Public Shared Function ReportError(ownerWindow As Object, prompt As String, ex As Exception, Optional silentMode As Boolean = False, Optional reportToMetrics As Boolean = True) As String

        If ex IsNot Nothing Then
            If reportToMetrics Then
                GaldeLio.Common5.Metrics.TrackException(ex, prompt, Nothing, Nothing)
            End If

            Dim desc As String = ex.Message
            Return ReportErrorInternal(ownerWindow, prompt, desc, silentMode)
        Else
            Return ReportErrorInternal(ownerWindow, prompt, "", silentMode)
        End If
    End Function

    Public Shared Function ReportError(ownerWindow As Object, prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(ownerWindow, prompt, description, silentMode)
    End Function
    Public Shared Function ReportErrorTopMost(prompt As String, description As String, silentMode As Boolean) As String
        Dim result As String
        If System.Windows.Application.Current Is Nothing OrElse System.Windows.Application.Current.Dispatcher.CheckAccess() Then
            result = ReportErrorInternal(New Window() With {.Topmost = True}, prompt, description, silentMode)
        Else
            result = System.Windows.Application.Current.Dispatcher.Invoke(Function() ReportErrorInternal(New Window() With {.Topmost = True}, prompt, description, silentMode))
        End If
        Return result
    End Function
    Public Shared Function ReportError(prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(Nothing, prompt, description, silentMode)
    End Function

    ''' <summary>
    ''' Deprecated
    ''' </summary>
    <Obsolete("ReportError2 is deprecated, use overload of ReportError instead")>
    Public Shared Function ReportError2(prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(Nothing, prompt, description, silentMode)
    End Function


    ''' <summary>
    ''' Builds the message, always logs it at Normal, shows it unless silentMode is set, and returns
    ''' it. For prompt "saving the file" and description "Access denied", it reads: There was a
    ''' problem saving the file and the error's description was reported as :, then two line feeds
    ''' and "Access denied" in quotes. With an empty description, only the first clause remains.
    ''' </summary>
    Private Shared Function ReportErrorInternal(ownerWindow As Object, prompt As String, description As String, silentMode As Boolean) As String

        ' Null prompt or description becomes empty, so the checks and the format below need no
        ' null handling.
        prompt = If(prompt, "").Trim
        description = If(description, "").Trim

        Dim fullMessage As String
        If description > "" Then
            fullMessage = String.Format("There was a problem {0} and the error's description was reported as : {1}{1}""{2}""", prompt, vbLf, description)
        Else
            fullMessage = "There was a problem " & prompt
        End If

        ___BRDebug.Append(fullMessage, DebugMode.Normal)


        If Not silentMode Then

            Dim msgTitle As String = ""
            Try
                ' The title is the entry assembly's AssemblyTitle, else its full name; if that
                ' throws, for example when there is no entry assembly, the full name or a fixed
                ' fallback title is used.
                Dim obj2 As System.Collections.IList = System.Reflection.Assembly.GetEntryAssembly.GetCustomAttributes(GetType(AssemblyTitleAttribute), True)
                If obj2 IsNot Nothing AndAlso obj2.Count > 0 Then
                    msgTitle = TryCast(obj2(0), AssemblyTitleAttribute).Title
                Else
                    msgTitle = Assembly.GetEntryAssembly.GetName.FullName
                End If
            Catch ex As Exception
                If Assembly.GetEntryAssembly IsNot Nothing Then
                    msgTitle = Assembly.GetEntryAssembly.GetName.FullName
                Else
                    msgTitle = "GaldeLio Application"
                End If
            End Try


            Dim owner As Window = Nothing


            If ownerWindow IsNot Nothing Then
                ' An owner that is not a WPF Window is ignored and the box is shown without an
                ' owner.
                owner = TryCast(ownerWindow, Window)
            End If

            ' The message box must be shown on the dispatcher thread, so calls from other threads
            ' are marshalled with Dispatcher.Invoke, which blocks until the box is closed.
            If System.Windows.Application.Current Is Nothing OrElse System.Windows.Application.Current.Dispatcher.CheckAccess() Then
                If owner IsNot Nothing Then
                    System.Windows.MessageBox.Show(owner, fullMessage, msgTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    System.Windows.MessageBox.Show(fullMessage, msgTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            Else
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         If owner IsNot Nothing Then
                                                                             System.Windows.MessageBox.Show(owner, fullMessage, msgTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                                         Else
                                                                             System.Windows.MessageBox.Show(fullMessage, msgTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                                         End If
                                                                     End Sub)
            End If

        End If

        Return fullMessage

    End Function

    ' returns an empty string if the name could not be sanitised
    Private Shared Function SanitiseFilename(filename As String, Optional replacementChar As String = "") As String
        Try
            Return Regex.Replace(filename, "[^\s\w\.@-]", replacementChar)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Logs the current call stack at Normal mode; the trace starts with this method's own frame.
    ''' </summary>
    Public Shared Sub StackTrace()
        If Not _DebugEnabled Then Return
        Append(New StackTrace().ToString)
    End Sub

    ''' <summary>
    ''' Runs the registry-driven Cleanup on a thread-pool thread, so the file sweep does not block
    ''' the caller.
    ''' </summary>
    Public Shared Async Function CleanupAsync() As Task
        Await Task.Run(AddressOf Cleanup)
    End Function

    Public Shared Async Function CleanupAsync(maxDebugFileAge As TimeSpan) As Task
        Await Task.Run(Sub() Cleanup(maxDebugFileAge))
    End Function

    ''' <summary>
    ''' As an Async Sub this cannot be awaited, so callers get no result or completion signal. The
    ''' report runs on a thread-pool thread, and ReportErrorInternal moves the message box onto the
    ''' dispatcher thread when an application exists.
    ''' </summary>
    Public Shared Async Sub ReportErrorAsync(prompt As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False)
        Await Task.Run(Sub() ReportError(Nothing, prompt, ex, silentMode, True))
    End Sub

End Class
