''' <summary>
''' Ensures a directory exists, creating it and any missing parent folders when needed, and returns
''' a Boolean saying whether it is there afterwards. Every return path is bracketed by ___BRDebug
''' entry and exit calls. Failures are passed to its error reporting together with the silentMode
''' flag.
''' </summary>
Public Class SharedMethods
	''' <summary>
	''' Returns True when the folder already existed or was created, and False for an empty path or
	''' any exception.
	''' </summary>
	Public Shared Function CreateDirectory(ByVal directory As String, Optional ByVal silentMode As Boolean = False) As Boolean
		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		Dim DebugReturnValues As String = String.Format("Directory='{0}',SilentMode={1}", directory, silentMode.ToString)
		___BRDebug.EnterMethod(DebugReturnValues)
		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

		If directory.EndsWith("\") Then
			' Remove the trailing slash
			directory = directory.Substring(0, directory.Length - 1)
		End If

		' Only one trailing backslash is stripped before this check, so C:\Data\ is checked as
		' C:\Data, while a lone backslash becomes empty and ends here with False.
		If directory = "" Then
			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			DebugReturnValues = "No Directory specified (post removal of any trailing \)"
			___BRDebug.ExitMethod(DebugReturnValues)
			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			Return False
		Else
			Try
				' An existing folder returns True at once, so repeated calls do no further work.
				If System.IO.Directory.Exists(directory) = True Then
					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					DebugReturnValues = "Directory already exists"
					___BRDebug.ExitMethod(DebugReturnValues)
					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					Return True
				End If
			Catch ex As Exception
				' An exception while checking whether the folder exists is reported and gives
				' False, and no creation is attempted.
				___BRDebug.ReportError(String.Format("checking to see if the folder '{0}' exists", directory), ex, silentMode)
				''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
				___BRDebug.ExitMethod()
				''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
				Return False
			End Try

			Try
				DebugReturnValues = "Need to create folder"
				___BRDebug.Append(DebugReturnValues, DebugMode.Normal, DebugIndent.None)

				' Directory.CreateDirectory also creates every missing parent folder along the
				' path.
				Dim diresult As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(directory)

				If diresult Is Nothing Then
					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					DebugReturnValues = "Really not sure what happened then, somehow a nothing was returned from CreateDirectory"
					___BRDebug.ExitMethod(DebugReturnValues)
					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					Return False
				Else
					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					DebugReturnValues = "Success"
					___BRDebug.ExitMethod(DebugReturnValues)
					''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
					Return True
				End If
			Catch ex As Exception
				' A failure during creation, such as refused access, is reported with silentMode
				' passed on unchanged and gives False.
				___BRDebug.ReportError(String.Format("checking to see if the folder '{0}' exists", directory), ex, silentMode)
				''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
				___BRDebug.ExitMethod()
				''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
				Return False
			End Try

		End If

	End Function

End Class
