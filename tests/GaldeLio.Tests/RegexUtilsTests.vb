''' <summary>
''' Checks that IsValidEmail accepts an address with an at sign and rejects one without it, and
''' rejects the empty string.
''' </summary>
Public Class RegexUtilsTests

    <Fact>
    Public Sub ValidatesEmailAddresses()
        Dim check As New RegexUtils()
        Assert.True(check.IsValidEmail("studio@example.org"))
        Assert.False(check.IsValidEmail("studio.example.org"))
        Assert.False(check.IsValidEmail(""))
    End Sub

End Class
