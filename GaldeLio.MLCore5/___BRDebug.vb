' Writes a timestamped, indented trace to daily log files, picks the trace level and folder at
' startup, deletes old logs, and reports errors to the log and optionally to a message box.
' InitDebug must run first: it sets the trace level from the caller, command-line switches or the
' HKLM GaldeLio registry key, and builds the folder and file-name prefix held in the shared path
' fields. Every writing helper (entry/exit markers, exceptions, formatted text, error reports,
' stack dumps) ends in Append. Append filters by level, applies the shared indent level and
' appends the line under a lock. Cleanup scans the base folder for aged .log files and deletes
' them.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports GaldeLio.Common5
Imports Microsoft.Win32
Imports System.Runtime.CompilerServices

''' <summary>
''' Debug trace utility class for writing debug information
''' </summary>
''' <remarks></remarks>
Public Class ___BRDebug
    ''' <summary>
    ''' The entry and exit helpers put these prefixes before the member name, so the trace shows
    ''' pairs such as "=&gt; Worker.Run" and "&lt;= Worker.Run".
    ''' </summary>
    Friend Const ENTER_PREFIX = "=> " : Friend Const EXIT_PREFIX = "<= "

    ''' <summary>
    ''' Append multiplies the indent level by this, so level 3 puts 12 spaces before the message.
    ''' </summary>
    Private Const INDENT_SIZE As Integer = 4 ' Number of spaces to indent per indent level

    ''' <summary>
    ''' The test compares the indent level itself, not a count of spaces, so the 26th unbalanced
    ''' Indent call sets the level back to zero after that line is written.
    ''' </summary>
    Private Const MAX_INDENT_SPACES As Integer = 25 ' Maximum indent level before code assumes an unbalanced indent increment/decrement bug has occurrec and will reset the indent level to zero

    ''' <summary>
    ''' AppendException writes the outer exception plus at most this many inner exceptions, numbered
    ''' 1 to 3.
    ''' </summary>
    Private Const EXCEPTION_DIG_LEVEL As Integer = 3

    ''' <summary>
    ''' Placed between the application name and the date in the log file name; InitDebug and the
    ''' CustomFilePart setter both store "" in place of Nothing.
    ''' </summary>
    Private Shared _CustomFilePart As String

    ''' <summary>
    ''' One level shared by all threads, so nested calls on different threads shift each other's
    ''' indentation; it is a Long because Interlocked.Read only accepts 64-bit values.
    ''' </summary>
    Private Shared _IndentLevel As Long = 0
    ''' <summary>
    ''' Kept in step with _DebugMode only by the DebugMode property setter, so assign the mode
    ''' through the property, never the field.
    ''' </summary>
    Private Shared _DebugEnabled As Boolean = False
    Private Shared _DebugMode As DebugMode = DebugMode.Off
    ''' <summary>
    ''' Serialises appends within this process only; other processes writing the same file are not
    ''' covered.
    ''' </summary>
    Private Shared ReadOnly _DebugLockObject As New Object

    ''' <summary>
    ''' After InitDebug with tracing on this holds base folder, process-name subfolder and
    ''' entry-assembly name, with no extension; Append adds ".&lt;custom&gt;.&lt;yyyyMMdd&gt;.log"
    ''' on each call.
    ''' </summary>
    Private Shared _FilePath As New StringBuilder("")
    ''' <summary>
    ''' Only the base folder with a trailing separator; it is set even when tracing is off, and
    ''' Cleanup scans it recursively.
    ''' </summary>
    Private Shared _BasePath As String = ""

    ''' <summary>
    ''' _Initialising makes a second InitDebug return while one is still under way; both flags are
    ''' only bypassed by forceReInitialise.
    ''' </summary>
    Private Shared _Initialising As Boolean = False
    Private Shared _Initialised As Boolean = False
    ''' <summary>
    ''' Holds the caller's list reference, not a copy of its items.
    ''' </summary>
    Private Shared _CommandLineArgs As New List(Of String)

    ''' <summary>
    ''' True once any InitDebug run has finished, including runs that leave tracing off.
    ''' </summary>
    Public Shared Function IsInitialised() As Boolean
        Return _Initialised
    End Function

    Public Shared Property DebugMode As DebugMode
        Get
            Return _DebugMode
        End Get
        Set(value As DebugMode)
            _DebugMode = value
            _DebugEnabled = (_DebugMode <> DebugMode.Off)
        End Set
    End Property

    Public Shared ReadOnly Property DebugEnabled As Boolean
        Get
            Return _DebugEnabled
        End Get
    End Property

    ''' <summary>
    ''' Built from _FilePath, which after InitDebug with tracing on also contains the process folder
    ''' and file-name prefix, so it is not the same as DebugFilesBasePath.
    ''' </summary>
    <Obsolete("Use DebugFilesBasePath instead")>
    Public Shared ReadOnly Property DebugPath As String
        Get
            ' For backward compatibility
            Return Path.Combine(_FilePath.ToString, Path.DirectorySeparatorChar)
        End Get
    End Property

    Public Shared ReadOnly Property DebugFilesBasePath As String
        Get
            Return _BasePath
        End Get
    End Property

    ''' <summary>
    ''' Calls are compiled only into DEBUG builds. The argument matches case-insensitively, with or
    ''' without a leading "/", and the loop polls every 50 ms until a debugger attaches, with no
    ''' timeout.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Shared Sub WaitForDebugger()
        ' For use in debugging where the debugger can't attach immediately (ie for debugging tasks etc)
        If _CommandLineArgs IsNot Nothing AndAlso _CommandLineArgs.Any(Function(s) If(s.StartsWith("/"), Right(s, s.Length - 1), s).ToUpper.Trim = "WAITFORDEBUGGER") Then
            Do While Not Debugger.IsAttached
                Threading.Thread.Sleep(50)
            Loop
            Debugger.Break()
        End If
    End Sub

    ''' <summary>
    ''' The shorter overloads pass DebugMode.Off, meaning the caller forces no level, and do not
    ''' force reinitialisation.
    ''' </summary>
    Public Shared Sub InitDebug(ByRef commandLineArgs As List(Of String))
        Dim cfp As String = ""
        InitDebug(cfp, commandLineArgs, DebugMode.Off)
    End Sub
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String))
        InitDebug(customFilePart, commandLineArgs, DebugMode.Off)
    End Sub
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String), forceDebugMode As DebugMode)
        InitDebug(customFilePart, commandLineArgs, forceDebugMode, False)
    End Sub
    Public Shared Sub InitDebug(ByRef customFilePart As String, ByRef commandLineArgs As List(Of String), forceDebugMode As DebugMode, forceReInitialise As Boolean)

        ' Without forceReInitialise a repeated call is a no-op; a forced call rebuilds the path
        ' but keeps the current mode unless switches or registry change it.
        If Not forceReInitialise Then
            If _Initialised OrElse _Initialising Then Exit Sub
        End If

        _Initialising = True
        _CommandLineArgs = commandLineArgs
        _CustomFilePart = If(customFilePart, "")

        ' Started afresh so a forced reinitialisation does not append a second folder onto the old
        ' path.
        _FilePath = New StringBuilder("")

        Dim debugDisabled As Boolean = False

        ' Switches are read only when the caller forced no level. Each argument must match exactly
        ' apart from case, and later switches override earlier ones ("/DEBUG /DEBUGMAX" gives
        ' Maximum). DEBUGOFF wins wherever it appears, because it sets a separate flag that is
        ' tested first.
        If forceDebugMode = DebugMode.Off And _CommandLineArgs IsNot Nothing Then
            For Each commandLineArg As String In _CommandLineArgs
                Select Case commandLineArg.ToUpper
                    Case "DEBUG", "/DEBUG" : forceDebugMode = DebugMode.Normal
                    Case "DEBUGMAX", "/DEBUGMAX" : forceDebugMode = DebugMode.Maximum
                    Case "DEBUGOFF", "/DEBUGOFF" : debugDisabled = True
                End Select
            Next
        End If

        ' When no switch or forced level applies, the mode is left as it was, so the registry
        ' below may set it.
        If debugDisabled Then
            DebugMode = DebugMode.Off
        ElseIf forceDebugMode <> DebugMode.Off Then
            DebugMode = forceDebugMode
        End If

        Dim debugFilesPath As String = String.Empty

        ' Get the overriding default filepath from the registry, if any
        Try
            ' Any failure opening or reading the key, for example missing rights, is swallowed and
            ' the defaults apply.
            Using bradioRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio")
                If bradioRegKey IsNot Nothing Then
                    ' The registry level is used only when neither the caller nor a switch chose
                    ' one. Values not above Off are ignored and values above Maximum become
                    ' Maximum. A non-numeric value makes CType throw, and the Catch then also
                    ' skips reading DebugPath.
                    If Not debugDisabled And forceDebugMode = DebugMode.Off Then
                        Dim dbgMode = CType(bradioRegKey.GetValue("DebugMode", DebugMode.Off), DebugMode)
                        If dbgMode > DebugMode.Off Then
                            If dbgMode > DebugMode.Maximum Then dbgMode = DebugMode.Maximum
                            DebugMode = dbgMode
                        End If
                    End If

                    ' Read whatever the level; surrounding spaces are trimmed and an empty value
                    ' falls back to the default folder below.
                    debugFilesPath = bradioRegKey.GetValue("DebugPath", "").ToString.Trim
                End If
            End Using
        Catch ex As Exception
        End Try

        ' If there is no specific DebugFiles path reg key entry, use the default DebugFiles folder on the Windows drive
        If String.IsNullOrWhiteSpace(debugFilesPath) Then
            ' Uses only the drive of WINDIR: "C:\Windows" gives "C:\DebugFiles". Without WINDIR (off
            ' Windows) the folder is DebugFiles in the temp folder.
            Dim windowsFolder As String = Environment.GetEnvironmentVariable("WINDIR")
            debugFilesPath = If(windowsFolder Is Nothing, Path.Combine(Path.GetTempPath, "DebugFiles"), windowsFolder.Substring(0, 2) & Path.DirectorySeparatorChar & "DebugFiles")
        End If

        ' Ensure trailing backslash
        If Not debugFilesPath.ToString.EndsWith(Path.DirectorySeparatorChar) Then debugFilesPath &= Path.DirectorySeparatorChar
        ' Both fields start from the same folder; only _FilePath is extended below.
        _FilePath.Append(debugFilesPath)
        _BasePath = debugFilesPath

        ' With tracing off no folder is created and _FilePath stays the bare base folder.
        If DebugMode > DebugMode.Off Then

            ' Create the Error Log file path
            Dim applicationId As String = ""
            Try
                ' Get the current process (application run)
                Using PERS_currentProcess As Process = Process.GetCurrentProcess
                    ' Replace any illegal characters with something safe
                    applicationId = PERS_currentProcess.ProcessName
                    ' Comparing with "" is true for any non-empty name. Stripping ".vshost" makes
                    ' "Worker.vshost" log into the same "Worker" folder as a normal run.
                    If applicationId > "" Then
                        Dim extensionToRemove As String = ".vshost"
                        If applicationId.EndsWith(extensionToRemove, StringComparison.InvariantCultureIgnoreCase) Then
                            applicationId = applicationId.Remove(applicationId.Length - extensionToRemove.Length)
                        End If

                        ' Removes characters other than whitespace, word characters, '.', '@' and
                        ' '-'.
                        applicationId = SanitiseFilename(applicationId)
                    End If
                End Using
            Catch ex As Exception
            End Try
            ' If the name could not be read or sanitised to nothing, the logs go directly into the
            ' base folder.
            If Not String.IsNullOrWhiteSpace(applicationId) Then
                _FilePath.Append(applicationId & Path.DirectorySeparatorChar)
            End If

            ' Ensure that the target directory exists.
            Dim targetDirectory As String = _FilePath.ToString
            ' A creation failure switches tracing off, so the startup banner below and later
            ' Append calls write nothing.
            If Not Directory.Exists(targetDirectory) Then
                Try
                    Directory.CreateDirectory(targetDirectory)
                Catch ex As Exception
                    DebugMode = DebugMode.Off ' Silently disable debug tracing
                End Try
            End If

            Dim applicationName As String = String.Empty
            If String.IsNullOrWhiteSpace(applicationName) Then
                Try
                    ' GetEntryAssembly can return Nothing, for example under some unmanaged hosts;
                    ' the resulting exception is swallowed and "UnknownApplication" is used.
                    applicationName = Assembly.GetEntryAssembly.GetName.Name
                Catch ex As Exception
                    ' Do nothing

                End Try
            End If
            If String.IsNullOrWhiteSpace(applicationName) Then applicationName = "UnknownApplication"
            ' This is the file-name prefix, e.g. "C:\DebugFiles\Worker\Worker", to which Append
            ' adds ".Import.<yyyyMMdd>.log".
            _FilePath.Append(applicationName)

            ' The banner lists the arguments, machine name and OS version, and is written at
            ' Normal level with no indent change.
            Dim sb As New StringBuilder("Startup: Debug initialised ")

            If _CommandLineArgs IsNot Nothing Then
                For Each arg As String In _CommandLineArgs
                    sb.Append(String.Format("{0} ", arg))
                Next
            End If
            sb.AppendLine()
            sb.AppendLine(String.Format("Computer:{0}", Environment.MachineName))
            sb.AppendLine(String.Format("OS Version:{0}", Environment.OSVersion.ToString))
            ' This is to append a command into the standard (non-custom) debug file.
            Append(sb.ToString, DebugMode.Normal, DebugIndent.None)
        End If

        ' Both flags are set at the end, so a repeat call during the run above is rejected by
        ' _Initialising alone.
        _Initialised = True
        _Initialising = False
    End Sub

    '' <summary>
    '' Deletes existing debug files based on a default 10 day rolling window, or override as specified in the registry.
    '' </summary>
    Public Shared Sub Cleanup()
        ' The default is 10 days. If the key is missing, GetValue on Nothing throws and the Catch
        ' keeps 10. ExpireDebugsAfterDays = 3 deletes logs last written more than 3 days ago.
        Dim expiryDays As Integer = 10
        Try
            Using bradioRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio", False)
                expiryDays = CInt(bradioRegKey.GetValue("ExpireDebugsAfterDays", expiryDays))
            End Using
        Catch ex As Exception
            ' No overridden setting, so keep the default of 10 days
        End Try
        Cleanup(TimeSpan.FromDays(expiryDays))
    End Sub

    '' <summary>
    '' Clean out old debug files based on a cutoff age dictated by the parameter object
    '' </summary>
    '' <remarks></remarks>
    Public Shared Sub Cleanup(maxDebugFileAge As TimeSpan)
        ' Before InitDebug there is no base folder, so nothing is scanned.
        If String.IsNullOrWhiteSpace(DebugFilesBasePath) Then Exit Sub

        ' Delete aged debug files
        Try
            Dim logFilepaths As String()
            ' Searches every subfolder for any *.log file, so logs from all applications under the
            ' base folder, and any other .log files there, are candidates.
            logFilepaths = Directory.GetFiles(DebugFilesBasePath, "*.log", SearchOption.AllDirectories)

            For Each logFilepath As String In logFilepaths
                Try
                    Dim fi As New FileInfo(logFilepath)
                    ' Example: with a 10-day age, a file last written 12 days ago satisfies
                    ' LastWrite + 10 days < now and is deleted. The per-file Try lets locked files
                    ' be skipped without stopping the loop.
                    If fi.LastWriteTimeUtc + maxDebugFileAge < Now.ToUniversalTime Then
                        File.Delete(logFilepath)
                        ' Adds 10 ms per deleted file, so deleting 1000 files takes at least about
                        ' 10 seconds.
                        Threading.Thread.Sleep(10)
                    End If
                Catch ex As Exception
                    ' Do nothing
                End Try
            Next
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    '' <summary>
    '' Clean out old debug files based on the default rolling window, or override as specified in the registry
    '' </summary>
    '' <remarks></remarks>
    Public Shared Async Function CleanupAsync() As Task
        ' Runs the registry-driven Cleanup on a thread-pool thread; Cleanup swallows its own
        ' errors, so the task completes normally.
        Await Task.Run(AddressOf ___BRDebug.Cleanup)
    End Function

    '' <summary>
    '' Clean out old debug files based on a cutoff age dictated by the parameter object
    '' </summary>
    '' <remarks></remarks>
    Public Shared Async Function CleanupAsync(maxDebugFileAge As TimeSpan) As Task
        Await Task.Run(Sub() ___BRDebug.Cleanup(maxDebugFileAge))
    End Function

    ''' <summary>
    ''' The file name is rebuilt on every Append, so a change applies to the next written line.
    ''' </summary>
    Public Shared Property CustomFilePart As String
        Get
            Return _CustomFilePart
        End Get
        Set(value As String)
            If value IsNot Nothing Then _CustomFilePart = value Else _CustomFilePart = ""
        End Set
    End Property

    ''' <summary>
    ''' Passes the current mode as the level, so the exception is logged whenever tracing is on.
    ''' </summary>
    Public Shared Sub AppendException2(ex As Exception)
        AppendException(DebugMode, ex)
    End Sub

    Public Shared Sub AppendException(mode As DebugMode, ByRef ex As Exception)
        ' Both tests agree while the mode is set through the property; either one stops the write.
        If Not _DebugEnabled Or _DebugMode = DebugMode.Off Then Exit Sub
        If mode > _DebugMode Then Exit Sub
        If ex Is Nothing Then Exit Sub

        Dim digLevel As Integer = 1
        ' Layout per exception: message, newline, stack trace, newline; inner ones follow as
        ' "INNER EXCEPTION n: ...".
        Dim sb As New StringBuilder(String.Format("EXCEPTION: {0}{1}{2}{1}", ex.Message, Environment.NewLine, ex.StackTrace))
        Dim innerEx As Exception = ex.InnerException
        Do Until innerEx Is Nothing
            sb.Append(String.Format("INNER EXCEPTION {0}: {1}{2}{3}{2}", digLevel, innerEx.Message, Environment.NewLine, innerEx.StackTrace))
            digLevel += 1
            ' Trace: level 1 is written, n becomes 2; level 2, n 3; level 3, n 4 > 3, so the loop
            ' stops after three inner exceptions.
            If digLevel > EXCEPTION_DIG_LEVEL Then Exit Do
            innerEx = innerEx.InnerException
        Loop

        Append(sb.ToString, mode)
    End Sub

    ''' <summary>
    ''' String.Format runs before the level check, so a malformed format string throws
    ''' FormatException to the caller even with tracing off.
    ''' </summary>
    Public Shared Sub AppendFormat(mode As DebugMode, ByRef message As String, ParamArray args As Object())
        Dim messageOut As String = String.Format(message, args)
        Append(messageOut, mode)
    End Sub

    Public Shared Sub Append2(mode As DebugMode, ByRef message As String)
        ' Overload in case the ByRef form of Append doesn't work using Reflection.  Not yet tested.
        Append(message, mode)
    End Sub

    ''' <summary>
    ''' Order matters. Filter by level, lower the indent for Outdent, compose the line, write it,
    ''' and raise the indent for Indent only afterwards. EnterMethod at level 0 thus writes at 0 and
    ''' leaves 1, and the matching ExitMethod drops back to 0 before writing, so each pair lines up.
    ''' </summary>
    Public Shared Sub Append(ByRef message As String, Optional mode As DebugMode = DebugMode.Normal, Optional indent As DebugIndent = DebugIndent.None)
        If Not _DebugEnabled Or _DebugMode = DebugMode.Off Then Exit Sub
        ' Don't add message to the trace if more verbose than the current trace mode
        If mode > _DebugMode Then Exit Sub

        Select Case indent
            Case DebugIndent.None ' Do nothing
            Case DebugIndent.Indent
                ' Do the indent increment later, after the indented linetext is composed
            Case DebugIndent.Outdent
                ' Decrement the indent first because we want the line to be printed at the current indent level
                If Interlocked.Read(_IndentLevel) > 0 Then Interlocked.Decrement(_IndentLevel)
            Case DebugIndent.ResetIndent
                Interlocked.Exchange(_IndentLevel, 0)
        End Select

        ' The indent might have been messed with outside of the use of Debug.Append (or compiler optimisation shenanigans are at play I suppose)
        ' Add error catching and zero resetting code to allow for robustness under these conditions
        Dim iLev As Integer = 0
        Try
            ' CInt throws OverflowException beyond the Int32 range; iLev then stays 0 and the line
            ' is written unindented.
            iLev = CInt(_IndentLevel)
        Catch ex As Exception

        End Try

        ' Handle runaway indentation
        If iLev < 0 Then iLev = 0

        ' Line layout: local time "HH:mm:ss.fff", then in Maximum mode working set and paged
        ' memory padded to 10 and thread count zero-padded to 3, then the managed thread id
        ' zero-padded to 4, indent and message. Example: "14:03:07.125 0007     => Worker.Run".
        Dim lineText As New StringBuilder(Date.Now.ToString("HH:mm:ss.fff"))
        ' The Process object is fetched and disposed on every call, even when the memory columns
        ' are not written.
        Using PERS_currentProcess As Process = Process.GetCurrentProcess
            With lineText
                If _DebugMode >= DebugMode.Maximum Then
                    .Append(" ")
                    .Append(PERS_currentProcess.WorkingSet64.ToString.PadLeft(10))
                    .Append(" ")
                    .Append(PERS_currentProcess.PagedMemorySize64.ToString.PadLeft(10))
                    .Append(" ")
                    .Append(PERS_currentProcess.Threads.Count.ToString.PadLeft(3, "0"c))
                End If
                .Append(" ")

                .Append(System.Threading.Thread.CurrentThread.ManagedThreadId.ToString.PadLeft(4, "0"c))

                .Append(" ")
                .Append(Space(iLev * INDENT_SIZE))
                .Append(message)
                .Append(Environment.NewLine)
            End With
        End Using

        ' The local date in the name starts a new file each day, and each custom part gets its own
        ' file, e.g. "Worker.Import.<yyyyMMdd>.log" versus "Worker.<yyyyMMdd>.log".
        Dim fileName As New StringBuilder(_FilePath.ToString)
        With fileName
            If _CustomFilePart.Trim.Length > 0 Then
                .Append(".").Append(_CustomFilePart)
            End If
            .Append(".").Append(DateTime.Now.ToString("yyyyMMdd")).Append(".log")
        End With

        Try
            SyncLock _DebugLockObject
                File.AppendAllText(fileName.ToString, lineText.ToString)
            End SyncLock
        Catch ex As DirectoryNotFoundException
            Try
                Dim targetDirectory As String = Path.GetDirectoryName(fileName.ToString)

                If Not Directory.Exists(targetDirectory) Then
                    Try
                        Directory.CreateDirectory(targetDirectory)
                        SyncLock _DebugLockObject
                            File.AppendAllText(fileName.ToString, lineText.ToString)
                        End SyncLock
                    Catch
                        ' Do nothing
                    End Try
                End If
            Catch
            End Try
        Catch
            ' Do nothing
        End Try

        Select Case indent
            Case DebugIndent.Indent ' Add indent AFTER the linetext has been composed
                ' Raised after writing so the entry line itself stays at the caller's level.
                Interlocked.Increment(_IndentLevel)
            Case Else ' Already handled at top for Outdent and ResetIndent
        End Select

        ' Handle runaway indentation (most likely a missing (or more rarely multiple) unindentation)
        If _IndentLevel > MAX_INDENT_SPACES Then Interlocked.Exchange(_IndentLevel, 0)
    End Sub

    ''' <summary>
    ''' Frame 1 of the new stack trace is the method that called EnterMethod. When that method is
    ''' inlined, or is an async or lambda body, the reflected name may differ from the source name.
    ''' Only the enabled flag is checked here; Append filters the Normal level.
    ''' </summary>
    Public Shared Sub EnterMethod()
        If Not _DebugEnabled Then Exit Sub

        Dim st As New StackTrace()
        Dim sf As StackFrame = st.GetFrame(1)
        Dim cm As System.Reflection.MethodBase = sf.GetMethod

        Dim msg As String = ENTER_PREFIX & cm.ReflectedType.Name & "." & cm.Name
        Append(msg, DebugMode.Normal, DebugIndent.Indent)
    End Sub

    ''' <summary>
    ''' The test matches Append's level filter, so the stack walk is skipped when the line would be
    ''' discarded anyway.
    ''' </summary>
    Public Shared Sub EnterMethod(mode As DebugMode)
        If _DebugEnabled AndAlso Not _DebugMode < mode Then
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(1)
            Dim cm As System.Reflection.MethodBase = sf.GetMethod

            Dim msg As String = ENTER_PREFIX & cm.ReflectedType.Name & "." & cm.Name
            Append(msg, mode, DebugIndent.Indent)
        End If
    End Sub

    ''' <summary>
    ''' The extra text follows the member name after a single space.
    ''' </summary>
    Public Shared Sub EnterMethod(ByRef appendMessage As String)
        If Not _DebugEnabled Then Exit Sub

        Dim st As New StackTrace()
        Dim sf As StackFrame = st.GetFrame(1)
        Dim cm As System.Reflection.MethodBase = sf.GetMethod

        Dim msg As String = ENTER_PREFIX & cm.ReflectedType.Name & "." & cm.Name & " " & appendMessage
        Append(msg, DebugMode.Normal, DebugIndent.Indent)
    End Sub

    Public Shared Sub EnterMethod(mode As DebugMode, ByRef appendMessage As String)
        If _DebugEnabled AndAlso Not _DebugMode < mode Then
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(1)
            Dim cm As System.Reflection.MethodBase = sf.GetMethod

            Dim msg As String = ENTER_PREFIX & cm.ReflectedType.Name & "." & cm.Name & " " & appendMessage
            Append(msg, mode, DebugIndent.Indent)
        End If
    End Sub

    ''' <summary>
    ''' Use the same level as the matching EnterMethod. EnterMethod(Maximum) in Normal mode writes
    ''' nothing and adds no indent, but ExitMethod() at Normal still outdents, throwing nested lines
    ''' one level left.
    ''' </summary>
    Public Shared Sub ExitMethod()
        If Not _DebugEnabled Then Exit Sub

        Dim st As New StackTrace()
        Dim sf As StackFrame = st.GetFrame(1)
        Dim cm As System.Reflection.MethodBase = sf.GetMethod

        Dim msg As String = EXIT_PREFIX & cm.ReflectedType.Name & "." & cm.Name
        Append(msg, DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Public Shared Sub ExitMethod(mode As DebugMode)
        If _DebugEnabled AndAlso Not _DebugMode < mode Then
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(1)
            Dim cm As System.Reflection.MethodBase = sf.GetMethod

            Dim msg As String = EXIT_PREFIX & cm.ReflectedType.Name & "." & cm.Name
            Append(msg, mode, DebugIndent.Outdent)
        End If
    End Sub

    Public Shared Sub ExitMethod(ByRef appendMessage As String)
        If Not _DebugEnabled Then Exit Sub

        Dim st As New StackTrace()
        Dim sf As StackFrame = st.GetFrame(1)
        Dim cm As System.Reflection.MethodBase = sf.GetMethod

        Dim msg As String = EXIT_PREFIX & cm.ReflectedType.Name & "." & cm.Name & " " & appendMessage
        Append(msg, DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Public Shared Sub ExitMethod(mode As DebugMode, ByRef appendMessage As String)
        If _DebugEnabled AndAlso Not _DebugMode < mode Then
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrame(1)
            Dim cm As System.Reflection.MethodBase = sf.GetMethod

            Dim msg As String = EXIT_PREFIX & cm.ReflectedType.Name & "." & cm.Name & " " & appendMessage
            Append(msg, mode, DebugIndent.Outdent)
        End If
    End Sub

    ''' <summary>
    ''' Uses compiler-supplied caller details instead of a stack walk, naming the source file rather
    ''' than the type: file "C:\src\Worker.vb" and member "Run" give "=&gt; Worker.Run " plus any
    ''' message.
    ''' </summary>
    Public Shared Sub EnterMethod2(Optional ByRef mode As DebugMode = DebugMode.Normal,
                                   Optional ByVal appendMessage As String = "",
                               <CallerMemberName()>
                               Optional ByVal memberName As String = Nothing,
                               <CallerFilePath()>
                               Optional ByVal sourcefilePath As String = Nothing,
                               <CallerLineNumber()>
                               Optional ByVal sourceLineNumber As Integer = 0)

        If _DebugEnabled AndAlso Not _DebugMode < mode Then

            Dim fName = ""
            If Not String.IsNullOrEmpty(sourcefilePath) Then fName = Path.GetFileNameWithoutExtension(sourcefilePath)

            Dim msg As String = ENTER_PREFIX & fName & "." & memberName & " " & appendMessage
            Append(msg, mode, DebugIndent.Indent)
        End If
    End Sub

    ''' <summary>
    ''' Uses the source file name in place of the type name, so pair it with EnterMethod2 for
    ''' matching entry and exit lines.
    ''' </summary>
    Public Shared Sub ExitMethod2(Optional ByVal mode As DebugMode = DebugMode.Normal,
                                  Optional ByVal appendMessage As String = "",
                                  <CallerMemberName()>
                              Optional ByVal memberName As String = Nothing,
                              <CallerFilePath()>
                              Optional ByVal sourcefilePath As String = Nothing,
                              <CallerLineNumber()>
                              Optional ByVal sourceLineNumber As Integer = 0)

        If _DebugEnabled AndAlso Not _DebugMode < mode Then

            Dim fName = ""
            If Not String.IsNullOrEmpty(sourcefilePath) Then fName = Path.GetFileNameWithoutExtension(sourcefilePath)

            Dim msg As String = EXIT_PREFIX & fName & "." & memberName & " " & appendMessage
            Append(msg, mode, DebugIndent.Outdent)
        End If
    End Sub

    ''' <summary>
    ''' Shorthand with no owner window that always allows reporting to Metrics.
    ''' </summary>
    Public Shared Function ReportError(prompt As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
        Return ReportError(Nothing, prompt, ex, silentMode, True)
    End Function

    ''' <summary>
    ''' With an exception: it is passed to Metrics.TrackException when reportToMetrics is set, its
    ''' message and inner chain are written to the log, and only ex.Message is used as the
    ''' description. Without one the description is empty.
    ''' </summary>
    Public Shared Function ReportError(ownerWindow As Object, prompt As String, ex As Exception, Optional silentMode As Boolean = False, Optional reportToMetrics As Boolean = True) As String
        If ex Is Nothing Then
            Return ReportErrorInternal(ownerWindow, prompt, "", silentMode)
        Else
            ' Report any exception to AI Telemetry
            If reportToMetrics Then Metrics.TrackException(ex, prompt, Nothing, Nothing)

            Dim description As String = ex.Message

            ' Append the exception to the debug file
            AppendException2(ex)

            Return ReportErrorInternal(ownerWindow, prompt, description, silentMode)
        End If
    End Function

    Public Shared Function ReportError(ownerWindow As Object, prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(ownerWindow, prompt, description, silentMode)
    End Function

    Public Shared Function ReportError(prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(Nothing, prompt, description, silentMode)
    End Function

    <Obsolete("ReportError2 is deprecated, use overload of ReportError instead")>
    Public Shared Function ReportError2(prompt As String, description As String, silentMode As Boolean) As String
        Return ReportErrorInternal(Nothing, prompt, description, silentMode)
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it; the work, including any message box, runs on a
    ''' thread-pool thread.
    ''' </summary>
    Public Shared Async Sub ReportErrorAsync(prompt As String, Optional ex As Exception = Nothing, Optional silentMode As Boolean = False)
        Await Task.Run(Sub() ReportError(Nothing, prompt, ex, silentMode, True))
    End Sub

    ''' <summary>
    ''' The prompt is meant to complete "There was a problem ...". Prompt "saving the file" with
    ''' description "Disk full" gives the prompt text, two line feeds, then "Disk full" in quotes.
    ''' The message is logged at Normal and returned whether or not it is shown.
    ''' </summary>
    Private Shared Function ReportErrorInternal(ownerWindow As Object, prompt As String, description As String, silentMode As Boolean) As String
        ' Concatenating "" turns Nothing into an empty string before Trim.
        prompt = (prompt & "").Trim
        description = (description & "").Trim

        Dim msg As String
        If description > "" Then
            msg = String.Format("There was a problem {0} and the error's description was reported as : {1}{1}""{2}""", prompt, vbLf, description)
        Else
            msg = "There was a problem " & prompt
        End If

        ' Add the error to the default debug dump TAB
        Append(msg)

        If Not silentMode Then
            ' The box is owned only when the object implements IWin32Window; anything else,
            ' including Nothing, gives an unowned box.
            Dim owner = TryCast(ownerWindow, IWin32Window)
            If owner IsNot Nothing Then
                MessageBox.Show(owner, msg, GetApplicationTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show(msg, GetApplicationTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        Return msg
    End Function

    ''' <summary>
    ''' With the default empty replacement the disallowed characters are removed, so "My:App*1"
    ''' becomes "MyApp1". An exception from Regex.Replace, such as on Nothing input, yields an empty
    ''' string.
    ''' </summary>
    Private Shared Function SanitiseFilename(filename As String, Optional replacementChar As String = "") As String
        Dim safeFileName As String
        Try
            safeFileName = Regex.Replace(filename, "[^\s\w\.@-]", replacementChar)
        Catch ex As Exception
            safeFileName = String.Empty
        End Try

        Return safeFileName
    End Function

    ''' <summary>
    ''' Writes the whole current call stack, this method's own frame included, as one Normal-level
    ''' entry without an indent change.
    ''' </summary>
    Public Shared Sub StackTrace()
        If Not _DebugEnabled Then Exit Sub

        Dim st As New StackTrace()
        Dim msg As String = st.ToString
        Append(msg)
    End Sub

End Class
