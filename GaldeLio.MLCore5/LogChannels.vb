''' <summary>
''' Channel selection where Both equals Left Or Right, since 1 Or 2 = 3.
''' </summary>
Public Enum LogChannels
    Left = 1
    Right = 2
    Both = 3
End Enum
