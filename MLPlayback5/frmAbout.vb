Imports System.Drawing
Imports System.Reflection

Public Class frmAbout

    Property PSQUID As String = ""
    Property LicenseName As String = ""

    Public Function GetInformationalVersion(myAssembly As System.Reflection.Assembly) As String
        Dim myFVI = FileVersionInfo.GetVersionInfo(myAssembly.Location)
        Return myFVI.ProductVersion
    End Function

    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim VersionText As String
        Dim BuildText As String
        Dim yr As Integer
        Dim dy As Integer
        Dim tme As DateTime

        lblApp.Text = String.Format("{0} {1} {2}", "Northwind Audio", "Myriad Logging", "v5")
        VersionText = ""
        ' Get version information
        Dim myFileInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim myFileVersion As String = myFileInfo.FileVersion
        Dim myProductVersion As String = GetInformationalVersion(System.Reflection.Assembly.GetExecutingAssembly)
        ' An empty or Nothing product version compares as <= "" and falls back to the assembly
        ' version.
        If myProductVersion <= "" Then myProductVersion = My.Application.Info.Version.ToString
        VersionText = String.Format("Version {0} (v{1})", myProductVersion, myFileVersion)
        ' Get build date from the build and revision parts of the version number
        If myFileInfo.FileBuildPart > 17000 Then
            yr = myFileInfo.FileBuildPart
            dy = myFileInfo.FilePrivatePart
            Try
                Dim bgn As New DateTime(2000 + yr \ 1000, 1, 1)
                bgn = bgn.AddDays(yr Mod 1000)
                ' Adding the day number to January 1 lands one day late, so one day is taken back.
                bgn = bgn.AddDays(-1)
                bgn = bgn.AddHours(dy \ 100)
                tme = bgn.AddMinutes(dy Mod 100)
                VersionText = VersionText + String.Format(" (Built: {0})", tme.ToString)
            Catch ex As Exception
                '   ignore the error and don't display the build time
            End Try
        End If
        Me.lblVersion.Text = VersionText

        Me.lblCopyright.Text = My.Application.Info.Copyright
        If Not String.IsNullOrWhiteSpace(PSQUID) Then
            lblPSquid.Text = "The License Holder's P-SQUID is: " & PSQUID & " and the software is registered in the name:"
            lblPSquid.Visible = True
        End If
        If Not String.IsNullOrWhiteSpace(LicenseName) Then
            lblLicenseName.Text = LicenseName
            lblLicenseName.Visible = True
        End If
    End Sub

    Private Sub lnkSupportWebsite_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSupportWebsite.LinkClicked
        Dim url As String = "http://" & lnkSupportWebsite.Text
        OpenLink(url)
    End Sub

    Private Sub OpenLink(ByRef link As String)
        ' UseShellExecute lets the OS pick the browser or mail program; disposing the Process
        ' object does not close that program.
        Using OpenURL As New Process
            OpenURL.StartInfo.Verb = "open"
            OpenURL.StartInfo.FileName = link
            OpenURL.StartInfo.UseShellExecute = True
            OpenURL.Start()
        End Using
    End Sub

    Private Sub lnkSupportEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSupportEmail.LinkClicked
        Dim url As String = "mailto:" & lnkSupportEmail.Text
        OpenLink(url)

    End Sub

    Private Sub lblPSquid_Click(sender As Object, e As EventArgs) Handles lblPSquid.Click

    End Sub

    Private Sub frmAbout_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Capping the width makes PreferredHeight measure the wrapped text, and the zero size then
        ' lifts the cap again.
        lblWarning.MaximumSize = New System.Drawing.Size(Me.ClientRectangle.Width - lblWarning.Left * 2, 200)
        lblWarning.Height = lblWarning.PreferredHeight      ' Adjust size for multiline control 
        lblWarning.MaximumSize = New System.Drawing.Size(0, 0)      ' Revert to original size 
    End Sub
End Class
