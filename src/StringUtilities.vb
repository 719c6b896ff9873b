Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Shared text helpers: SQL literal escaping, gzip packing for blob and XML columns, the pipe-safe
''' field encoding, and random passwords.
''' </summary>
Public NotInheritable Class StringUtilities

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Escapes text for a single-quoted MySQL literal: backslash, quote and NUL. Nothing gives "".
    ''' </summary>
    Public Shared Function EscapeStringForSql(ByVal argText As String) As String
        If argText Is Nothing Then Return ""
        Return argText.Replace("\", "\\").Replace("'", "\'").Replace(ControlChars.NullChar, "\0")
    End Function

    ''' <summary>
    ''' Gzips the UTF-8 bytes of the text and returns them as Base64, so the result is plain ASCII.
    ''' </summary>
    Public Shared Function GzipString(ByVal argText As String) As String
        Dim data As Byte() = Encoding.UTF8.GetBytes(If(argText, ""))
        Using ms As New MemoryStream()
            Using gz As New GZipStream(ms, CompressionMode.Compress)
                gz.Write(data, 0, data.Length)
            End Using
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Reverses GzipString. Text that is not Base64 gzip data throws.
    ''' </summary>
    Public Shared Function GunzipString(ByVal argText As String) As String
        Using ms As New MemoryStream(Convert.FromBase64String(argText))
            Using gz As New GZipStream(ms, CompressionMode.Decompress)
                Using reader As New StreamReader(gz, Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Base64 of the UTF-8 text, so the result never holds "|" and can sit in pipe-separated
    ''' records. Nothing gives "".
    ''' </summary>
    Public Shared Function EvvaLinStringEncode(ByVal argText As String) As String
        If String.IsNullOrEmpty(argText) Then Return ""
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(argText))
    End Function

    ''' <summary>
    ''' Reverses EvvaLinStringEncode. Nothing or "" gives "".
    ''' </summary>
    Public Shared Function EvvaLinStringDecode(ByVal argText As String) As String
        If String.IsNullOrEmpty(argText) Then Return ""
        Return Encoding.UTF8.GetString(Convert.FromBase64String(argText))
    End Function

    ''' <summary>
    ''' A password of random length between the two lengths, holding at least the given counts of
    ''' special, numeric and upper-case characters; the rest are lower-case letters. Throws when
    ''' the lengths are out of order or too short for the required counts.
    ''' </summary>
    Public Shared Function GenerateRandomPassword(ByVal argMinLength As Integer, ByVal argMaxLength As Integer, ByVal argMinSpecial As Integer, ByVal argMinNumeric As Integer, ByVal argMinUpper As Integer) As String
        Const lowerChars As String = "abcdefghijkmnopqrstuvwxyz"
        Const upperChars As String = "ABCDEFGHJKLMNPQRSTUVWXYZ"
        Const numericChars As String = "23456789"
        Const specialChars As String = "!@#$%^&*()-_=+?"

        Dim special As Integer = Math.Max(argMinSpecial, 0)
        Dim numeric As Integer = Math.Max(argMinNumeric, 0)
        Dim required As Integer = special + numeric + Math.Max(argMinUpper, 0)
        If argMinLength < 1 OrElse argMaxLength < argMinLength Then
            Throw New ArgumentException("Minimum length must be at least 1 and not above the maximum length")
        End If
        If required > argMaxLength Then
            Throw New ArgumentException("Maximum length is too short for the required characters")
        End If

        Using rng As New RNGCryptoServiceProvider()
            Dim length As Integer = Math.Max(required, argMinLength + RandomNumber(rng, argMaxLength - argMinLength + 1))
            Dim chars As New List(Of Char)
            For i As Integer = 1 To length
                Dim pool As String = lowerChars
                If i <= special Then
                    pool = specialChars
                ElseIf i <= special + numeric Then
                    pool = numericChars
                ElseIf i <= required Then
                    pool = upperChars
                End If
                chars.Add(pool(RandomNumber(rng, pool.Length)))
            Next

            ' Shuffles, so the required characters are not always first.
            For i As Integer = chars.Count - 1 To 1 Step -1
                Dim j As Integer = RandomNumber(rng, i + 1)
                Dim c As Char = chars(i)
                chars(i) = chars(j)
                chars(j) = c
            Next
            Return New String(chars.ToArray())
        End Using
    End Function

    Private Shared Function RandomNumber(ByVal argRng As RandomNumberGenerator, ByVal argUpperBound As Integer) As Integer
        Dim data(3) As Byte
        argRng.GetBytes(data)
        Return CInt(BitConverter.ToUInt32(data, 0) Mod CUInt(argUpperBound))
    End Function
End Class
