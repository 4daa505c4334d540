Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
''' <summary>
''' Encrypt and Decrypt reverse each other only when both are called with the same password, salt
''' and IV strings, because each one derives its key and IV the same way.
''' </summary>
Public Class CryptoAES
    Public Shared Function Encrypt(plainText As String, password As String, salt As String, IV As String) As String
        Dim methodBP As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(methodBP, "", "Encrypt", "D:\Developer\Repos\MyriadLogging5\MLCore5\CryptoAES.vb", 15)

        ' Null or empty plaintext returns an empty string without running the cipher; this branch
        ' is outside the Try, so only its own exit call is logged.
        If String.IsNullOrEmpty(plainText) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "plaintext is empty", "Encrypt", "D:\Developer\Repos\MyriadLogging5\MLCore5\CryptoAES.vb", 18)
            Return ""
        Else
            Try
                ' The IV string's ASCII bytes are used directly, so the IV must encode to 16 bytes
                ' (Rijndael's default 128-bit block) or CreateEncryptor throws.
                Dim IVBytes As Byte() = Encoding.ASCII.GetBytes(IV)
                Dim saltBytes As Byte() = Encoding.ASCII.GetBytes(salt)

                Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)

                ' PBKDF2 turns the password and salt bytes into key material; Decrypt must use the
                ' same iteration count, 2, to get the same key.
                Using key = New Rfc2898DeriveBytes(password, saltBytes, 2)

                    ' Taking 32 bytes gives a 256-bit key.
                    Dim secretKey As Byte() = key.GetBytes(32)

                    Using aesAlg = New RijndaelManaged()
                        aesAlg.Mode = CipherMode.CBC

                        Using encryptor = aesAlg.CreateEncryptor(secretKey, IVBytes)
                            Using msEncrypt = New MemoryStream()
                                Using csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                                    csEncrypt.Write(plainTextBytes, 0, plainTextBytes.Length)
                                    ' FlushFinalBlock pads and writes the last block (default
                                    ' PKCS7 padding) before ToArray is read; without it the final
                                    ' block would be missing. For example, 5 plaintext bytes
                                    ' become 16 cipher bytes, which are 24 Base64 characters.
                                    csEncrypt.FlushFinalBlock()

                                    ' Returning from inside the Using blocks disposes them and
                                    ' still runs the Finally.
                                    Return Convert.ToBase64String(msEncrypt.ToArray())

                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' The failure is logged and the same exception is rethrown; the Finally then runs
                ' as well.
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Encrypt failed: " & ex.Message, "Encrypt", "D:\Developer\Repos\MyriadLogging5\MLCore5\CryptoAES.vb", 59)
                Throw
            Finally
                ___BRDebug.ExitMethod2(DebugMode.Normal, "", "Encrypt", "D:\Developer\Repos\MyriadLogging5\MLCore5\CryptoAES.vb", 64)
            End Try
        End If
    End Function
    Public Shared Function Decrypt(cipherText As String, password As String, salt As String, IV As String) As String
        Dim methodBP As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(methodBP, "", "Decrypt", "D:\Developer\Repos\MyriadLogging5\MLCore5\CryptoAES.vb", 72)

        If String.IsNullOrEmpty(cipherText) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "ciphertext is empty", "Decrypt", "D:\Developer\Repos\MyriadLogging5\MLCore5\CryptoAES.vb", 75)
            Return ""
        Else
            Try
                Dim IVBytes As Byte() = Encoding.ASCII.GetBytes(IV)
                Dim saltBytes As Byte() = Encoding.ASCII.GetBytes(salt)

                ' Text that is not valid Base64 throws a FormatException here, which the Catch
                ' logs and rethrows.
                Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)

                Using key = New Rfc2898DeriveBytes(password, saltBytes, 2)

                    Dim secretKey As Byte() = key.GetBytes(32)

                    Using aesAlg = New RijndaelManaged()
                        aesAlg.Mode = CipherMode.CBC

                        ' A buffer the size of the ciphertext is large enough, since padded
                        ' plaintext is never longer than its ciphertext.
                        Dim bytesRead() As Byte = New Byte(cipherBytes.Length - 1) {}
                        Dim numBytesRead As Integer = 0

                        Using decryptor = aesAlg.CreateDecryptor(secretKey, IVBytes)
                            Using msDecrypt As MemoryStream = New MemoryStream(cipherBytes)

                                Using csDecrypt As CryptoStream = New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)

                                    Dim chunkRead As Integer
                                    Do
                                        ' Read can return fewer bytes than asked for, so the loop
                                        ' keeps filling from numBytesRead until Read returns 0. A
                                        ' wrong password, salt or IV usually fails the padding
                                        ' check here with a CryptographicException.
                                        chunkRead = csDecrypt.Read(bytesRead, numBytesRead, bytesRead.Length - numBytesRead)
                                        numBytesRead += chunkRead
                                    Loop While chunkRead > 0
                                    ' Only the first numBytesRead bytes are decoded; for a 16-byte
                                    ' block that holds "hello", 5 bytes are used and the other 11
                                    ' are ignored.
                                    Return Encoding.UTF8.GetString(bytesRead, 0, numBytesRead)
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Decrypt failed: " & ex.Message, "Decrypt", "D:\Developer\Repos\MyriadLogging5\MLCore5\CryptoAES.vb", 115)
                Throw
            Finally
                ___BRDebug.ExitMethod2(DebugMode.Normal, "", "Decrypt", "D:\Developer\Repos\MyriadLogging5\MLCore5\CryptoAES.vb", 119)
            End Try
        End If
    End Function
End Class
