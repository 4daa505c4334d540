Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents fraEndTime As System.Windows.Forms.GroupBox

    Friend WithEvents fraAudioFormat As System.Windows.Forms.GroupBox
    Friend WithEvents fraDestination As System.Windows.Forms.GroupBox
    Friend WithEvents fraTrace As System.Windows.Forms.GroupBox
    Friend WithEvents lblLogName As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileCreateBATFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pnlEndTime As System.Windows.Forms.Panel
    Friend WithEvents optEndToday As System.Windows.Forms.RadioButton
    Friend WithEvents optEndCustom As System.Windows.Forms.RadioButton
    Friend WithEvents mskEnd As System.Windows.Forms.MaskedTextBox
    Friend WithEvents lblEndMinus As System.Windows.Forms.Label
    Friend WithEvents dtpEnd As System.Windows.Forms.DateTimePicker
    Friend WithEvents optEndOffset As System.Windows.Forms.RadioButton
    Friend WithEvents lblEndTime As System.Windows.Forms.Label
    Friend WithEvents lblEndOffsetDays As System.Windows.Forms.Label
    Friend WithEvents nudEnd As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip
    Friend WithEvents cmdOpenCatalogueFile As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents tabDests As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents pnlFTP As System.Windows.Forms.Panel
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents pnlFile As System.Windows.Forms.Panel
    Friend WithEvents txtFileDest As USelectTextBox
    Friend WithEvents pnlMixcloud As System.Windows.Forms.Panel
    Friend WithEvents lblFileDest As System.Windows.Forms.Label
    Friend WithEvents lblMixcloudTitle As System.Windows.Forms.Label
    Friend WithEvents txtMixcloudTitle As USelectTextBox
    Friend WithEvents cmdLoginMixcloud As System.Windows.Forms.Button
    Friend WithEvents lblMixcloudAuthRequired As System.Windows.Forms.Label
    Friend WithEvents cmdMixcloudMore As System.Windows.Forms.Button
    Friend WithEvents lblMixcloudAccount As System.Windows.Forms.Label
    Friend WithEvents fraCueFile As System.Windows.Forms.GroupBox
    Friend WithEvents chkCreateCueFile As System.Windows.Forms.CheckBox
    Friend WithEvents cmdMixcloudAddNameTag As System.Windows.Forms.Button
    Friend WithEvents cmsNameTags As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmdFtpAddNameTag As System.Windows.Forms.Button
    Friend WithEvents cmdFileAddNameTag As System.Windows.Forms.Button
End Class
