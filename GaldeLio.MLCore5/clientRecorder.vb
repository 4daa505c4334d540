' Wraps a native stream-recording library for managed callers. Shared methods load and unload the
' library, enumerate audio render and capture devices, read their names, IDs and formats, test
' stream URLs and turn HRESULTs into text. Instance methods set up, start, stop, restart and tear
' down one recorder. Every wrapper hands the native return code back and brackets the call with
' ___BRDebug enter and exit tracing. Text comes back through StringBuilder buffers pre-filled with
' spaces so the native side has room to write. The only state held per instance is the root
' directory, so any call order the native library needs is left to the caller.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5

Public Class ClientRecorder


    ''' <summary>
    ''' Set by the constructor and overwritten by each Initialise call; read back through
    ''' RootDirectory.
    ''' </summary>
    Private mRootDirectory As String

    ''' <summary>
    ''' Only stores the path; ByRef has no effect because the argument is never reassigned.
    ''' </summary>
    Public Sub New(ByRef RootDirectory As String)
        mRootDirectory = RootDirectory
    End Sub

    ''' <summary>
    ''' P/Invoke declarations for the native recorder's exports. Input strings are marshalled as
    ''' wide LPWStr, while output buffers are StringBuilders marshalled as ANSI LPStr. Each entry
    ''' sets SetLastError, so Marshal.GetLastWin32Error can read the native error afterwards.
    ''' </summary>
    Public Class NativeMethods
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="InitialiseLibrary", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_InitialiseLibrary() As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="GetStreamMetadata", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_GetMetadata() As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="TerminateLibrary", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_TerminateLibrary() As Int32
        End Function

        <DllImport("MLStreamRecorder5.dll", EntryPoint:="InitialiseRecorder", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_InitialiseRecorder(LogID As Int32, StreamType As Int32, <MarshalAs(UnmanagedType.LPWStr)> DeviceIDOrURL As String, AudioChannels As Int32, Frequency As Int32, <MarshalAs(UnmanagedType.LPWStr)> RootDirectory As String, GetIcyMetadata As Int32, RecordCacheSizeMs As Int32) As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="SetRecRootDirectory", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_SetRootDirectory(<MarshalAs(UnmanagedType.LPWStr)> rootDir As String) As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="TerminateRecorder", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_TerminateRecorder() As Int32
        End Function
        ''' <summary>
        ''' Metadata text, its length and the stream bit rate come back through the in/out
        ''' parameters, and the Int32 return is the status.
        ''' </summary>
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="TestURL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_TestURL(<MarshalAs(UnmanagedType.LPWStr)> URL As String, GetMetadata As Int32, <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef strMetadata As StringBuilder, <[In], Out> ByRef MetadataLenOut As Int32, <[In], Out> ByRef BitRateOut As Int32) As Int32
        End Function

        <DllImport("MLStreamRecorder5.dll", EntryPoint:="StartRecording", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_StartRecording() As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="StopRecording", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_StopRecording() As Int32
        End Function
        ''' <summary>
        ''' Writes a description of hr into Buffer, limited to cbBufferLength characters.
        ''' </summary>
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="GetDescriptionFromHRESULT", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_GetDescriptionFromHRESULT(hr As Int32, <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef Buffer As StringBuilder, cbBufferLength As Int32) As Int32
        End Function

        <DllImport("MLStreamRecorder5.dll", EntryPoint:="EnumCaptureDevices", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_EnumCaptureDevices() As Int32
        End Function

        <DllImport("MLStreamRecorder5.dll", EntryPoint:="EnumRenderDevices", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_EnumRenderDevices() As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="GetDeviceID", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_GetDeviceID(Index As Int32, <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef DeviceID As StringBuilder, BufLen As Int32) As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="GetDeviceName", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_GetDeviceName(Index As Int32, <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef DeviceName As StringBuilder, BufLen As Int32) As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="GetRenderDeviceID", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_GetRenderDeviceID(Index As Int32, <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef DeviceID As StringBuilder, BufLen As Int32) As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="GetRenderDeviceName", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_GetRenderDeviceName(Index As Int32, <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef DeviceName As StringBuilder, BufLen As Int32) As Int32
        End Function
        ''' <summary>
        ''' Frequency, SampleSize and Channels are passed by reference so the native side can fill
        ''' them.
        ''' </summary>
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="GetDeviceFormat", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_GetDeviceFormat(<[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef DeviceGUID As StringBuilder, ByRef Frequency As Int32, ByRef SampleSize As Int32, ByRef Channels As Int32) As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="GetPeaks", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_GetPeaks(<[In], Out> ByRef fLeft As Single, <[In], Out> ByRef fRight As Single) As Int32
        End Function
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="SetDebugMode", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_SetDebugMode(<[In]> debugMode As Int16, <MarshalAs(UnmanagedType.LPWStr)> CustomFilePart As String) As Int32
        End Function
        ''' <summary>
        ''' Bound to the ReInitialise export; Restart wraps it.
        ''' </summary>
        <DllImport("MLStreamRecorder5.dll", EntryPoint:="ReInitialise", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function MF_Restart() As Int32
        End Function
    End Class

    ''' <summary>
    ''' Returns the native result unchanged, and the trace logs that result as the number of render
    ''' devices found.
    ''' </summary>
    Public Shared Function EnumerateRenderDevices() As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim Result As Integer = NativeMethods.MF_EnumRenderDevices()
        ___BRDebug.Append($"Found {Result} audio render devices.", DebugMode.Normal, DebugIndent.None)
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return Result
    End Function

    ''' <summary>
    ''' Capture-side counterpart of EnumerateRenderDevices, with the same unchanged return.
    ''' </summary>
    Public Shared Function EnumerateCaptureDevices() As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim Result As Integer = NativeMethods.MF_EnumCaptureDevices()
        ___BRDebug.Append($"Found {Result} audio capture devices.", DebugMode.Normal, DebugIndent.None)
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return Result
    End Function

    ''' <summary>
    ''' Copies DeviceGUID into a buffer for the native call. Because the three format values are
    ''' ByRef here as well, the caller's variables end up holding what the library wrote. For
    ''' example, 48000, 16 and 2 would be traced as "48000,16,2".
    ''' </summary>
    Public Shared Function GetDeviceFormat(ByRef DeviceGUID As String, ByRef Frequency As Int32, ByRef SampleSize As Int32, ByRef Channels As Int32) As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim sb As New StringBuilder(DeviceGUID)
        Dim Result As Integer = NativeMethods.MF_GetDeviceFormat(sb, Frequency, SampleSize, Channels)
        ___BRDebug.Append($"Device format for device with GUID {DeviceGUID} is {Frequency},{SampleSize},{Channels}", DebugMode.Normal, DebugIndent.None)
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return Result
    End Function

    Public Shared Function GetRenderDeviceID(ByRef Index As Int32) As String
        ___BRDebug.EnterMethod(DebugMode.Normal)
        ' The 255 spaces give the builder both capacity and length for the native write, and the
        ' matching 255 is passed as the buffer size. Trim then strips leftover padding, so a
        ' buffer the library left untouched yields an empty string.
        Dim RetVal As New StringBuilder(StrDup(255, " "))
        NativeMethods.MF_GetRenderDeviceID(Index, RetVal, 255)
        Dim Result As String = RetVal.ToString.Trim
        ___BRDebug.Append($"Render Device ID for device {Index} is {Result}", DebugMode.Normal, DebugIndent.None)
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return Result
    End Function

    ''' <summary>
    ''' Same padded-buffer pattern as GetRenderDeviceID, used here for the display name.
    ''' </summary>
    Public Shared Function GetRenderDeviceName(ByRef Index As Int32) As String
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As New StringBuilder(StrDup(255, " "))
        NativeMethods.MF_GetRenderDeviceName(Index, RetVal, 255)
        Dim Result As String = RetVal.ToString.Trim
        ___BRDebug.Append($"Render Device name for device {Index} is {Result}", DebugMode.Normal, DebugIndent.None)
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return Result
    End Function

    ''' <summary>
    ''' Capture-side counterpart of GetRenderDeviceID, with the same 255-space buffer and Trim.
    ''' </summary>
    Public Shared Function GetCaptureDeviceID(ByRef Index As Int32) As String
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As New StringBuilder(StrDup(255, " "))
        NativeMethods.MF_GetDeviceID(Index, RetVal, 255)
        Dim Result As String = RetVal.ToString.Trim
        ___BRDebug.Append($"Capture Device ID for device {Index} is {Result}", DebugMode.Normal, DebugIndent.None)
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return Result
    End Function

    ''' <summary>
    ''' Capture device name, read through the same padded buffer; unlike the other getters it writes
    ''' no trace line.
    ''' </summary>
    Public Shared Function GetDeviceName(ByRef Index As Int32) As String
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As New StringBuilder(StrDup(255, " "))
        NativeMethods.MF_GetDeviceName(Index, RetVal, 255)
        Dim Result As String = RetVal.ToString.Trim
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return Result
    End Function

    ''' <summary>
    ''' A 500-space buffer is passed with its own length as the limit. A zero native result returns
    ''' the buffer text as is, without trimming, so trailing padding may remain. Any other result
    ''' gives String.Empty.
    ''' </summary>
    Public Shared Function GetErrorDescription(hresult As Int32) As String
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim sb As New StringBuilder(StrDup(500, " "))
        Dim Result As Integer = NativeMethods.MF_GetDescriptionFromHRESULT(hresult, sb, sb.Length)
        If Result = 0 Then
            ___BRDebug.ExitMethod(DebugMode.Normal)
            Return sb.ToString
        Else
            ___BRDebug.ExitMethod(DebugMode.Normal)
            Return String.Empty
        End If
    End Function

    Public ReadOnly Property RootDirectory As String
        Get
            Return mRootDirectory
        End Get
    End Property

    ''' <summary>
    ''' Wrapped in Try so that a failure to load or call the native library is logged and reported
    ''' as -1 instead of thrown. Such a failure surfaces as a managed exception, for example
    ''' DllNotFoundException or EntryPointNotFoundException.
    ''' </summary>
    Public Shared Function InitialiseRecorderLibrary() As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As Int32
        Try
            RetVal = NativeMethods.MF_InitialiseLibrary()
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            RetVal = -1
        End Try

        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns -1 on an exception, as InitialiseRecorderLibrary does, but does not log the
    ''' exception message.
    ''' </summary>
    Public Shared Function TerminateRecorderLibrary() As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As Int32
        Try
            RetVal = NativeMethods.MF_TerminateLibrary()
        Catch ex As Exception
            RetVal = -1
        End Try

        ___BRDebug.ExitMethod(DebugMode.Normal)

        Return RetVal
    End Function

    ''' <summary>
    ''' Sets up the native recorder in stages: store the root directory, test the URL for URL
    ''' streams, decide on Icy metadata, initialise the native recorder and, only on a 0 result,
    ''' apply a debug level read from the registry. It returns the URL test's non-zero code, the
    ''' native initialise result, or -1 if anything throws. RecordCacheSizeMs is ByRef but is only
    ''' passed on.
    ''' </summary>
    Public Function Initialise(LogID As Int32, StreamType As LoggingAudioFormat.StreamType, DeviceIDOrURL As String, AudioFileType As LoggingAudioFormat.FileFormat, AudioChannels As LoggingAudioFormat.AudioChannels, Frequency As Int32, DebugCustomFilePart As String, RootDirectory As String, ByRef RecordCacheSizeMs As Integer) As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As Int32
        ' Stored before anything can fail, so RootDirectory reflects the new path even when
        ' initialisation returns an error.
        mRootDirectory = RootDirectory
        ___BRDebug.Append("Root directory is " & mRootDirectory, DebugMode.Normal, DebugIndent.None)
        Try
            ' Only URL streams are probed first. A non-zero test result is returned straight away,
            ' and the recorder is not initialised.
            If StreamType = LoggingAudioFormat.StreamType.URL Then
                Dim bitRateOut As Integer
                Dim strMetadata As New StringBuilder
                Dim MetadataLenOut As Integer
                Dim TestRes As Integer = NativeMethods.MF_TestURL(DeviceIDOrURL, False, strMetadata, bitRateOut, MetadataLenOut)
                If TestRes <> 0 Then
                    ' Turns the HRESULT into an exception object only to get a readable message
                    ' for the trace.
                    Dim ex As Exception = Marshal.GetExceptionForHR(TestRes)
                    ___BRDebug.Append($"Failed to test url '{DeviceIDOrURL}' : {ex.Message}", DebugMode.Normal, DebugIndent.None)
                    Return TestRes
                End If
            End If

            ' Icy metadata is requested only for sources ending in .mp3, compared
            ' case-insensitively after trimming. So "Stream.Mp3 " gives 1 and "stream.aac" gives
            ' 0.
            Dim IcyMetadata As Integer = 0

            If DeviceIDOrURL.ToUpper.Trim.EndsWith(".MP3") Then
                IcyMetadata = 1
            End If

            RetVal = NativeMethods.MF_InitialiseRecorder(LogID, CInt(StreamType), DeviceIDOrURL, CInt(AudioChannels), Frequency, mRootDirectory, IcyMetadata,
                                                         RecordCacheSizeMs)
            ' The debug mode is configured only after a successful native initialise.
            If RetVal = 0 Then
                Dim InitialDebugMode As Integer = 0
                Try

                    ' Reads the 32-bit registry view of HKLM, so on a 64-bit system the value is
                    ' looked up under the WOW6432Node redirection.
                    Using hklm As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
                        If Not hklm Is Nothing Then
                            Using galdeLioKey As Microsoft.Win32.RegistryKey = hklm.OpenSubKey("SOFTWARE\GaldeLio", False)
                                ' If the key is missing, galdeLioKey is Nothing and this line
                                ' throws. The catch below then leaves the mode at 0.
                                InitialDebugMode = CInt(Val(galdeLioKey.GetValue("DebugMode")))
                                ' Val takes the leading number of the stored value, and the level
                                ' is snapped down to 0, 5 or 10. A value of 12 becomes 10, 7
                                ' becomes 5, and 3 or a non-numeric value becomes 0.
                                If InitialDebugMode >= 10 Then
                                    InitialDebugMode = 10
                                ElseIf InitialDebugMode >= 5 Then
                                    InitialDebugMode = 5
                                Else
                                    InitialDebugMode = 0
                                End If
                            End Using
                        End If
                    End Using
                Catch ex As Exception
                    ' Any registry failure, including an access error, falls back to level 0.
                    InitialDebugMode = 0
                End Try
                ' The custom file part goes through SanitizeFilename before reaching the native
                ' side.
                NativeMethods.MF_SetDebugMode(CShort(InitialDebugMode), SanitizeFilename(DebugCustomFilePart))
            End If
        Catch ex As Exception
            ' Any exception in the stages above is logged and turned into -1, replacing any result
            ' already obtained.
            ___BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            RetVal = -1
        End Try
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns True when the native re-initialise returns nonzero, and False on zero or on an
    ''' exception. Its success test is therefore the opposite of the 0-means-success checks in
    ''' Initialise.
    ''' </summary>
    Public Function Restart() As Boolean
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As Boolean
        Try
            RetVal = (NativeMethods.MF_Restart <> 0)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            RetVal = False
        End Try
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

    ''' <summary>
    ''' There is no Try here, so an exception from the native call reaches the caller; Stop and
    ''' Terminate behave the same way.
    ''' </summary>
    Public Function Start() As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As Int32 = NativeMethods.MF_StartRecording
        ___BRDebug.ExitMethod(DebugMode.Normal)

        Return RetVal
    End Function

    Public Function [Stop]() As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As Int32 = NativeMethods.MF_StopRecording
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

    Public Function Terminate() As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As Int32 = NativeMethods.MF_TerminateRecorder
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

    ''' <summary>
    ''' Runs without tracing and returns 0 if the native call throws.
    ''' </summary>
    Public Function GetPeaks(ByRef fLeft As Single, ByRef fRight As Single) As Int32
        Dim RetVal As Int32
        Try
            RetVal = NativeMethods.MF_GetPeaks(fLeft, fRight)
        Catch ex As Exception
            RetVal = 0
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' bGetMetadata is sent as 1 or 0 through Convert.ToInt32. The metadata text and its length
    ''' come back through the caller's StringBuilder and MetadataLength. The bit rate is kept only
    ''' in a local and discarded. Returns the native status, or -1 with a logged message if the call
    ''' throws.
    ''' </summary>
    Public Shared Function Test(URL As String, ByRef bGetMetadata As Boolean, ByRef strMetadata As StringBuilder, ByRef MetadataLength As Int32) As Int32
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim RetVal As Int32
        Dim Bitrate As Int32 = 0
        Dim s As String
        Try
            RetVal = NativeMethods.MF_TestURL(URL, Convert.ToInt32(bGetMetadata), strMetadata, MetadataLength, Bitrate)
            s = "Test returned: " & RetVal
            ___BRDebug.Append(s, DebugMode.Normal, DebugIndent.None)
        Catch ex As Exception
            s = "(Test failed: " & ex.Message
            ___BRDebug.Append(s, DebugMode.Normal, DebugIndent.None)
            RetVal = -1
        End Try
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return RetVal
    End Function

End Class
