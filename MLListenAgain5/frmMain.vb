' Partial main Windows Forms window that reports progress through IProgressCallback and keeps a
' listen-again creator and a Mixcloud publisher for its other parts to use.
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports GaldeLio.Publishing5.Interfaces
Imports GaldeLio.Publishing5.Mixcloud
Imports Xceed.Wpf.Toolkit.Primitives

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IProgressCallback

    ''' <summary>
    ''' Ends with a space, so any text joined after it reads as a separate word.
    ''' </summary>
    Private Const MIXCLOUD_ACCOUNTNAME_TEXT = "This item will be published to the Mixcloud account "

    Private mCreator As ListenAgainCreator
    Private _mixCloudPublisher As MixcloudPublisher

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

End Class
