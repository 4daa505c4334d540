Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Public Class frmAbout
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Leaving this empty or whitespace keeps lblPSquid hidden.
    ''' </summary>
    Public Property PSQUID As String = ""
    Public Property LicenseName As String = ""

    ''' <summary>
    ''' Reads ProductVersion from the version resource of the file at the assembly's Location.
    ''' </summary>
    Public Function GetInformationalVersion(myAssembly As Assembly) As String
        Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)

        GetInformationalVersion = myFileVersionInfo.ProductVersion
    End Function

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblApp.Text = String.Format("{0} {1} {2}", "GaldeLio", "Myriad Logging", "v5")
        Dim strVer As String = ""
        Dim execAsm As Assembly = Assembly.GetExecutingAssembly
        Dim appInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(execAsm.Location)
        Dim strBuild As String = appInfo.FileVersion
        Dim strInfVer As String = GetInformationalVersion(Assembly.GetExecutingAssembly)
        ' In VB a Nothing string compares equal to "", so a missing ProductVersion also falls back
        ' to the assembly version.
        If strInfVer > "" Then
        Else
            strInfVer = My.Application.Info.Version.ToString
        End If
        strVer = String.Format("Version {0} (v{1})", strInfVer, strBuild)
        ' A build part above 17000 is read as YYDDD (years after 2000, then day of year), and the
        ' private part as HHMM. For example, build 23045 with private part 1430 decodes to day 45
        ' of year 2023 at 14:30.
        If appInfo.FileBuildPart > 17000 Then
            Dim lngBuildDays As Int32 = appInfo.FileBuildPart
            Dim lngBuildMinutes As Int32 = appInfo.FilePrivatePart
            ' If decoding fails, the exception is swallowed and the version text simply has no
            ' "Built" suffix.
            Try
                Dim buildBase As New Date(2000 + CInt(lngBuildDays \ 1000), 1, 1)
                buildBase = buildBase.AddDays(CDbl(lngBuildDays Mod 1000))
                ' Subtracting one day makes day 1 land on January 1.
                buildBase = buildBase.AddDays(-1)
                buildBase = buildBase.AddHours(CDbl(lngBuildMinutes \ 100))
                Dim buildDate As Date = buildBase.AddMinutes(CDbl(lngBuildMinutes Mod 100))
                strVer &= String.Format(" (Built: {0})", buildDate.ToString)
            Catch ex As Exception

            End Try
        Else

        End If
        lblVersion.Text = strVer

        lblCopyright.Text = My.Application.Info.Copyright

        If Not String.IsNullOrWhiteSpace(Me.PSQUID) Then
            Me.lblPSquid.Text = "The License Holder's P-SQUID is: " & Me.PSQUID & " and the software is registered in the name:"
            Me.lblPSquid.Visible = True
        End If
        If Not String.IsNullOrWhiteSpace(Me.LicenseName) Then
            Me.lblLicenseName.Text = Me.LicenseName
            Me.lblLicenseName.Visible = True
        End If

    End Sub

    Private Sub lnkSupportWebsite_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSupportWebsite.LinkClicked
        Dim link As String = "http://" & lnkSupportWebsite.Text
        OpenLink(link)
    End Sub
    ''' <summary>
    ''' UseShellExecute hands the http or mailto string to its default handler instead of launching
    ''' it as an executable.
    ''' </summary>
    Private Sub OpenLink(ByRef link As String)
        Using p As New Process()
            p.StartInfo.Verb = "open"
            p.StartInfo.FileName = link
            p.StartInfo.UseShellExecute = True
            p.Start()
        End Using
    End Sub

    Private Sub lnkSupportEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSupportEmail.LinkClicked
        Dim link As String = "mailto:" & lnkSupportEmail.Text
        OpenLink(link)
    End Sub

    Private Sub lblPSquid_Click(sender As Object, e As EventArgs) Handles lblPSquid.Click

    End Sub

    Private Sub frmAbout_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Limiting the width to the client area minus equal side margins makes PreferredHeight
        ' reflect the wrapped text. Resetting MaximumSize afterwards removes the cap.
        Me.lblWarning.MaximumSize = New Size(Me.ClientRectangle.Width - (Me.lblWarning.Left * 2), 200)
        Me.lblWarning.Height = Me.lblWarning.PreferredHeight
        Me.lblWarning.MaximumSize = New Size(0, 0)
    End Sub


End Class
