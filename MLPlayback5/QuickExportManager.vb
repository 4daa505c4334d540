''' <summary>
''' One process-wide list shared by all callers; duplicate names are kept.
''' </summary>
Public Class QuickExportManager
    ''' <summary>
    ''' List of Files to be quick exported
    ''' </summary>
    Public Shared Filenames As New List(Of String)
End Class
