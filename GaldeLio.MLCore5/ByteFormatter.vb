''' <summary>
''' Turns a byte count into text by picking the largest 1024-based unit the count reaches: plain
''' bytes below 1024, then KB with no decimals, MB with one, and GB or TB with two. For example,
''' 1572864 / 1048576 = 1.5 gives "1.5 MB". Negative counts print as plain bytes, and a petabyte or
''' more prints as a digit-grouped byte count.
''' </summary>
Public Class ByteFormatter
    ' Класс для преобразования байтов в человекочитаемый формат

    Public Const BytesPerKilobyte As Long = 1024
    Public Const BytesPerMegabyte As Long = 1048576
    Public Const BytesPerGigabyte As Long = 1073741824
    Public Const BytesPerTerabyte As Long = 1099511627776
    Public Const BytesPerPetabyte As Long = 1125899906842624

    Public Shared Function FormatBytes(ByRef Bytes As Long) As String
        Select Case Bytes
            Case Is < BytesPerKilobyte
                Return Bytes & " bytes"
            Case Is < BytesPerMegabyte
                Return FormatNumber(Bytes / BytesPerKilobyte, 0) & " KB"
            Case Is < BytesPerGigabyte
                Return FormatNumber(Bytes / BytesPerMegabyte, 1) & " MB"
            Case Is < BytesPerTerabyte
                Return FormatNumber(Bytes / BytesPerGigabyte, 2) & " GB"
            Case Is < BytesPerPetabyte
                Return FormatNumber(Bytes / BytesPerTerabyte, 2) & " TB"
            Case Else
                Return FormatNumber(Bytes, 0, , , TriState.True) & " bytes"
        End Select
    End Function
End Class
