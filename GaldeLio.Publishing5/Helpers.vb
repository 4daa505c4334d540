' Exposes a shared command that opens any non-blank URL string through the shell and silently
' ignores launch failures.
Imports Prism.Commands

Public Class Helpers

	Public Shared Property OpenUrlCommand As New DelegateCommand(Of String)(AddressOf ExecuteOpenUrl)
	Public Shared Sub ExecuteOpenUrl(ByVal url As String)
		If String.IsNullOrWhiteSpace(url) = False Then
			Try
				System.Diagnostics.Process.Start(url)
			Catch ex As Exception

			End Try
		End If
	End Sub

End Class
