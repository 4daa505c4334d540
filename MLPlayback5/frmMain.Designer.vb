Partial Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing Then
                mCustomLogo?.Dispose()
                mSyncContext?.Dispose()
                mCurrentFont?.Dispose()
                mEpgTreeFontBold?.Dispose()
                mEpgTreeFontNormal?.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mCustomLogo As Image
    Private mSyncContext As WindowsFormsSynchronizationContext
End Class
