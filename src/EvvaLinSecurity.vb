Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Symmetric text encryption under one key text: the same key text encrypts and decrypts. The
''' AES key is the SHA-256 of the key text; the output is Base64 of the IV followed by the
''' cipher bytes. The IV is an HMAC of the text under the key, so the same text always gives the
''' same output (SoftwareDefinition.BuildHashIdentifier signs the encrypted basics).
''' </summary>
Public Class EvvaLinSecurity

    Private ReadOnly _key As Byte()

    Public Sub New(ByVal argKey As String)
        _key = DeriveKey(argKey)
    End Sub

    Public Function Encrypt(ByVal argText As String) As String
        Using mac As New HMACSHA256(_key)
            Return EncryptText(_key, argText, mac.ComputeHash(Encoding.UTF8.GetBytes(If(argText, ""))).Take(16).ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Throws on text that is not Base64 or was encrypted under another key (bad padding).
    ''' </summary>
    Public Function Decrypt(ByVal argText As String) As String
        Return DecryptText(_key, argText)
    End Function

    Friend Shared Function DeriveKey(ByVal argKeyText As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(If(argKeyText, "")))
        End Using
    End Function

    ''' <summary>
    ''' argIv Nothing takes a random IV. The IV is written in front of the cipher bytes.
    ''' </summary>
    Friend Shared Function EncryptText(ByVal argKey As Byte(), ByVal argText As String, ByVal argIv As Byte()) As String
        Using algorithm As Aes = Aes.Create()
            algorithm.Key = argKey
            If argIv Is Nothing Then algorithm.GenerateIV() Else algorithm.IV = argIv
            Using ms As New MemoryStream()
                ms.Write(algorithm.IV, 0, algorithm.IV.Length)
                Using cs As New CryptoStream(ms, algorithm.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim data As Byte() = Encoding.UTF8.GetBytes(If(argText, ""))
                    cs.Write(data, 0, data.Length)
                End Using
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    Friend Shared Function DecryptText(ByVal argKey As Byte(), ByVal argText As String) As String
        Dim data As Byte() = Convert.FromBase64String(argText)
        Using algorithm As Aes = Aes.Create()
            Dim iv(algorithm.BlockSize \ 8 - 1) As Byte
            If data.Length < iv.Length Then Throw New CryptographicException("Encrypted text is too short")
            Array.Copy(data, iv, iv.Length)
            algorithm.Key = argKey
            algorithm.IV = iv
            Using ms As New MemoryStream(data, iv.Length, data.Length - iv.Length)
                Using cs As New CryptoStream(ms, algorithm.CreateDecryptor(), CryptoStreamMode.Read)
                    Using reader As New StreamReader(cs, Encoding.UTF8)
                        Return reader.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using
    End Function
End Class
