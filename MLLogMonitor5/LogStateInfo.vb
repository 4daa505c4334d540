' Bundles one log's connection, its recorder process and two status flags.
Imports GaldeLio.MLCore5

Public Class LogStateInfo
    Public Property Log As LogConnectionInfo
    Public Property ProcessIsRunning As Boolean
    Public Property HasLatestFile As Boolean
    Public Property RecorderProcess As Process
End Class
