Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Shared: encryption of script blobs under a key text and a pass phrase (see EvvaLinSecurity for
''' the format). Instance: a SHA-256 digest read back as lower-case hex.
''' </summary>
Public Class EvvaLinHash

    Private _digest As Byte() = New Byte() {}

    ''' <summary>
    ''' The AES key comes from argKey and argPass together. A non-empty argSalt fixes the IV, so the
    ''' same input gives the same output; an empty one takes a random IV. Decrypt needs only the key
    ''' and pass, because the IV travels in the output.
    ''' </summary>
    Public Shared Function Encrypt(ByVal argText As String, ByVal argSalt As String, ByVal argKey As String, ByVal argPass As String) As String
        Dim iv As Byte() = Nothing
        If Not String.IsNullOrEmpty(argSalt) Then
            Using hasher As MD5 = MD5.Create()
                iv = hasher.ComputeHash(Encoding.UTF8.GetBytes(argSalt))
            End Using
        End If
        Return EvvaLinSecurity.EncryptText(EvvaLinSecurity.DeriveKey(argPass & ControlChars.NullChar & argKey), argText, iv)
    End Function

    ''' <summary>
    ''' Throws on text that is not Base64 or, mostly, on a wrong key or pass (bad padding).
    ''' </summary>
    Public Shared Function Decrypt(ByVal argText As String, ByVal argKey As String, ByVal argPass As String) As String
        Return EvvaLinSecurity.DecryptText(EvvaLinSecurity.DeriveKey(argPass & ControlChars.NullChar & argKey), argText)
    End Function

    Public Function ComputeHash(ByVal argData As Byte()) As Byte()
        Using sha As SHA256 = SHA256.Create()
            _digest = sha.ComputeHash(argData)
        End Using
        Return _digest
    End Function

    Public Function DigestHex() As String
        Return BitConverter.ToString(_digest).Replace("-", "").ToLowerInvariant()
    End Function
End Class
