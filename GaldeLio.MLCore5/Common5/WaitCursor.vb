Namespace Global.GaldeLio.Common5

    ''' <summary>
    ''' Shows the wait cursor for as long as it lives: Using New WaitCursor ... End Using.
    ''' </summary>
    Public Class WaitCursor
        Implements IDisposable

        Private ReadOnly _PreviousUseWaitCursor As Boolean
        Private _DisableCursorOverride As Boolean
        Private _Disposed As Boolean

        Public Sub New()
            _PreviousUseWaitCursor = Application.UseWaitCursor
            Apply(True)
        End Sub

        ''' <summary>
        ''' True puts the normal cursor back for a while (e.g. while a prompt is shown).
        ''' </summary>
        Public Property DisableCursorOverride As Boolean
            Get
                Return _DisableCursorOverride
            End Get
            Set(value As Boolean)
                _DisableCursorOverride = value
                If Not _Disposed Then Apply(Not value)
            End Set
        End Property

        Private Sub Apply(wait As Boolean)
            Application.UseWaitCursor = wait OrElse _PreviousUseWaitCursor
            Cursor.Current = If(Application.UseWaitCursor, Cursors.WaitCursor, Cursors.Default)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Disposed Then Return
            _Disposed = True
            Apply(False)
        End Sub
    End Class

End Namespace
