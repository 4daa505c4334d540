' Starts the shared debug log under the given file part and writes a first entry; it does nothing
' when the mode is None.
Imports GaldeLio.Common5
Namespace Publishing5
Public Class PublisherCoreShared

    Public Shared Sub SetDebugMode(customFilePart As String, debugMode As DebugMode)
        If debugMode <> DebugMode.None Then
            ___BRDebug.InitDebug(customFilePart, Nothing, debugMode)
            ___BRDebug.Append("Publisher Shared Debug Initialised", DebugMode.Normal, DebugIndent.None)
        End If
    End Sub

End Class
End Namespace
