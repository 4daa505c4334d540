Imports System.Windows
Imports System.Windows.Forms.Integration
Imports GaldeLio.Common5.Common
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.ScheduleDB
Imports GaldeLio.Common5.User
Imports GaldeLio.Common5.WCF
Imports GaldeLio.MLCore5
Imports Prism.Events
Imports GaldeLio.Common5.PlaybackEvent

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Search Events

#End Region

End Class
