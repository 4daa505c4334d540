''' <summary>
''' A static class containing methods to support byte storage in various units of measure.
''' </summary>
''' <remarks></remarks>
Public Class ByteValues

    ''' <summary>
    ''' Takes a Double numberOfKilobytes and returns the equivalent numberOfBytes
    ''' </summary>
    ''' <param name="numberOfKilobytes">The number of kilobytes</param>
    ''' <returns>The count of bytes represented by the parameters (Long)</returns>
    ''' <remarks>Note: One Kilobyte = 1024 bytes</remarks>
    Public Shared Function Kilobytes(ByVal numberOfKilobytes As Double) As Long
        ' Converting Double to Long rounds to the nearest integer, with ties going to even. For
        ' example, 1.5 gives 1536 and 0.0005 (0.512 bytes) gives 1.
        Return CType(numberOfKilobytes * 1024, Long)
    End Function

    ''' <summary>
    ''' Takes a Double numberOfMegabytes and returns the equivalent numberOfBytes
    ''' </summary>
    ''' <param name="numberOfMegabytes">The number of megabytes</param>
    ''' <returns>The count of bytes represented by the parameters (Long)</returns>
    ''' <remarks>Note: One Megabyte = 1024 Kilobytes = 1024 * 1024 bytes</remarks>
    Public Shared Function Megabytes(ByVal numberOfMegabytes As Double) As Long
        ' Negative inputs give negative byte counts; nothing here checks the range.
        Return CType(numberOfMegabytes * 1024 * 1024, Long)
    End Function


    ''' <summary>
    ''' Takes a Double numberOfGigabytes and returns the equivalent numberOfBytes
    ''' </summary>
    ''' <param name="numberOfGigabytes">The number of gigabytes</param>
    ''' <returns>The count of bytes represented by the parameters (Long)</returns>
    ''' <remarks>Note: One Gigabyte = 1024 Megabytes = 1024 *1024 Kilobytes = 1024 * 1024 * 1024 bytes</remarks>
    Public Shared Function Gigabytes(ByVal numberOfGigabytes As Double) As Long
        ' Results beyond Long.MaxValue throw OverflowException. That happens above about 8.59
        ' billion gigabytes, since 2^63 / 2^30 = 2^33.
        Return CType(numberOfGigabytes * 1024 * 1024 * 1024, Long)
    End Function

End Class
