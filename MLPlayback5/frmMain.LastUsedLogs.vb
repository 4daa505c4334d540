' Restores the log source saved in settings and lets the user open a catalogue file by hand.
' LoadLogsFromLastUsedSource reloads settings, limits the saved source type to a known range,
' checks the catalogue path or connection string, and then asks the view model to load logs while
' the loading panel is shown. It returns an outcome enum for the caller to act on. The menu
' handler closes the current view and loads the chosen catalogue. Both paths enable the ribbon's
' date picker and search pane only when the view has logs.
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5

Partial Public Class frmMain
    Inherits Form
    Implements IMessageFilter

#Region "Private Class"

    ''' <summary>
    ''' Plain data holder for one logging event's codes, text, display position, source and colour.
    ''' </summary>
    Private Class LoggingEvent
        Property [Type] As Integer
        Property SubType As Integer
        Property Description As String
        Property DisplayIndex As Integer
        Property Source As Integer
        Property Colour As Color
    End Class

    Partial Private Class CurrentMetadataRow
        ''' <summary>
        ''' Both lists hold rows of this same class, so rows can nest. Neither list is created here,
        ''' so each stays Nothing until assigned.
        ''' </summary>
        Private _HardwareLines As List(Of CurrentMetadataRow)
        Private _IsTwitter As Boolean
        Private _TwitterAccounts As List(Of CurrentMetadataRow)

        Public Property HardwareLines As List(Of CurrentMetadataRow)
            Get
                Return _HardwareLines
            End Get
            Set(value As List(Of CurrentMetadataRow))
                _HardwareLines = value
            End Set
        End Property

        Public Property IsTwitter As Boolean
            Get
                Return _IsTwitter
            End Get
            Set(value As Boolean)
                _IsTwitter = value
            End Set
        End Property

        Public Property TwitterAccounts As List(Of CurrentMetadataRow)
            Get
                Return _TwitterAccounts
            End Get
            Set(value As List(Of CurrentMetadataRow))
                _TwitterAccounts = value
            End Set
        End Property
    End Class

#End Region

#Region "Load Last Used Logs"

    Private Async Function LoadLogsFromLastUsedSource() As Task(Of UIViewModel.LoadLastUsedLogsResultEnum)

        Dim vRes As UIViewModel.LoadLastUsedLogsResultEnum = UIViewModel.LoadLastUsedLogsResultEnum.OK

        EnterMethod2(DebugMode.Normal, "")

        ' Rereads persisted settings so values saved since startup are used instead of the
        ' in-memory copies.
        My.Settings.Reload()

        ' Keeps the stored number inside the Catalogue to SQLServerDirect range, so an
        ' out-of-range setting still maps to a source type.
        mLastSourceType = ToRange(My.Settings.LastSourceType, LastSourceTypeEnum.Catalogue, LastSourceTypeEnum.SQLServerDirect)

        ' Only checks settings here. A source type other than these two passes with OK and loads
        ' nothing below.
        If mLastSourceType = LastSourceTypeEnum.Catalogue Then
            If String.IsNullOrWhiteSpace(My.Settings.CatalogueFile) Then
                vRes = UIViewModel.LoadLastUsedLogsResultEnum.NoCatalogueFile
            ElseIf Not CheckFileExists(My.Settings.CatalogueFile) Then
                vRes = UIViewModel.LoadLastUsedLogsResultEnum.CatalogueFileNotFound
            End If
        ElseIf mLastSourceType = LastSourceTypeEnum.SQLServerDirect Then
            If String.IsNullOrWhiteSpace(My.Settings.SQLConnection) Then
                vRes = UIViewModel.LoadLastUsedLogsResultEnum.NoDatabaseConnection
            End If
        End If

        ' A failed check returns before the loading panel is ever shown.
        If vRes <> UIViewModel.LoadLastUsedLogsResultEnum.OK Then
            ExitMethod2(DebugMode.Normal, vRes.ToString)
            Return vRes
        End If

        If (mLastSourceType = LastSourceTypeEnum.Catalogue) Then

            ShowLoadingLogsPanel(True)
            vRes = Await mView.LoadLogsFromCatalogue(My.Settings.CatalogueFile)
            ShowLoadingLogsPanel(False)

            Select Case vRes
                Case UIViewModel.LoadLastUsedLogsResultEnum.OK
                    ' A successful load with an empty AvailableLogs list is turned into
                    ' NoLogsFound. Any other result from the view model passes through unchanged,
                    ' because Case Else does nothing.
                    If mView.AvailableLogs.Count = 0 Then
                        vRes = UIViewModel.LoadLastUsedLogsResultEnum.NoLogsFound
                    End If
                    mRibbon.DtCurrentDate.IsEnabled = mView.HasLogs
                    mRibbon.CmdShowSearchPane.IsEnabled = mView.HasLogs
                Case Else
            End Select

        ElseIf (mLastSourceType = LastSourceTypeEnum.SQLServerDirect) Then

            ShowLoadingLogsPanel(True)
            ' The database load reports only success or failure, so a False result becomes
            ' LoadDatabaseError.
            If Not Await mView.LoadLogsFromDatabase(My.Settings.SQLConnection) Then
                vRes = UIViewModel.LoadLastUsedLogsResultEnum.LoadDatabaseError
            End If
            ShowLoadingLogsPanel(False)

        End If

        ExitMethod2(DebugMode.Normal, "")

        Return vRes

    End Function

    Private Async Sub mnuOpenCatalogue_Click(sender As Object, e As EventArgs)

        Using vDlg As New OpenFileDialog

            With vDlg
                .AddExtension = True
                .CheckFileExists = True
                .CheckPathExists = True
                .DefaultExt = ".cat"
                .FileName = "*.cat"
                .Filter = "Myriad Logging Catalogue Files (*.cat)|*.cat|All Files (*.*)|*.*"
                .FilterIndex = 0
                .InitialDirectory = ""
                .Multiselect = False
                ' Cancelling the dialog leaves before the cursor changes or the current view is
                ' closed.
                If .ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            End With

            If CheckFileExists(vDlg.FileName) Then

                Cursor = Cursors.WaitCursor
                Refresh()

                ' Closes the current view before the new catalogue is loaded.
                mView.Close()

                ' The result enum is ignored here. An empty AvailableLogs list is reported to the
                ' user instead.
                Await mView.LoadLogsFromCatalogue(vDlg.FileName)

                If mView.AvailableLogs.Count = 0 Then
                    ' need to do this so this message appears on top of the ribbon form
                    Using vOwner As New Form With {.TopMost = True}
                        MessageBox.Show(vOwner, "There are no Logs available in this Catalogue File.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End Using
                End If

                mRibbon.DtCurrentDate.IsEnabled = mView.HasLogs
                mRibbon.CmdShowSearchPane.IsEnabled = mView.HasLogs

            Else

                ReportError("reading the Catalogue.", "File not found.", False)

            End If

            ' Reached after both branches, so the wait cursor is reset whether the file was found
            ' or not.
            Cursor = Cursors.Default

        End Using

    End Sub

#End Region

End Class
