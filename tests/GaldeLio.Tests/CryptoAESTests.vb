Imports System.Security.Cryptography

Public Class CryptoAESTests

    Private Const Passphrase As String = "test passphrase"
    Private Const Salt As String = "test salt value"
    Private Const IV As String = "0123456789abcdef"

    <Fact>
    Public Sub EncryptedTextDecryptsBack()
        ' Forty repeats span many blocks, and the é checks that multi-byte characters round-trip.
        Dim plain = String.Join(" ", Enumerable.Repeat("Server=db;Password=sécret", 40))
        Dim cipher = CryptoAES.Encrypt(plain, Passphrase, Salt, IV)
        Assert.NotEqual(plain, cipher)
        Assert.Equal(plain, CryptoAES.Decrypt(cipher, Passphrase, Salt, IV))
        ' Empty text maps to empty text in both directions.
        Assert.Equal("", CryptoAES.Encrypt("", Passphrase, Salt, IV))
        Assert.Equal("", CryptoAES.Decrypt("", Passphrase, Salt, IV))
    End Sub

    <Fact>
    Public Sub WrongPassphraseOrIVLengthFails()
        Dim cipher = CryptoAES.Encrypt("secret", Passphrase, Salt, IV)
        ' ThrowsAny also accepts subclasses of CryptographicException, such as a padding failure.
        Assert.ThrowsAny(Of CryptographicException)(Function() CryptoAES.Decrypt(cipher, "another passphrase", Salt, IV))
        Assert.ThrowsAny(Of CryptographicException)(Function() CryptoAES.Encrypt("secret", Passphrase, Salt, "twenty-one bytes long"))
    End Sub

End Class
