Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class for the playback program's own resources (PlaybackResources.resx).
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Class PlaybackResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("GaldeLio.PlaybackResources", GetType(PlaybackResources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  The cursor (.cur file) shown while a selection is drawn on the timeline.
        '''</summary>
        Friend Shared ReadOnly Property EditSelectionCursor() As Byte()
            Get
                Return CType(ResourceManager.GetObject("EditSelectionCursor"), Byte())
            End Get
        End Property
    End Class
End Namespace
