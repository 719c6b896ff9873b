''' <summary>
''' xUnit tests for StringUtilities (SQL escaping, gzip packing, pipe-free encoding, password
''' generation) and for the EvvaLinHash and EvvaLinSecurity ciphers. Each test is independent and
''' mostly round-trips a value through a method and its inverse.
''' </summary>
Public Class StringUtilitiesTests

    <Fact>
    Public Sub EscapeStringForSqlEscapesBackslashQuoteAndNul()
        ' VB literals have no escapes, so the backslash, quote and NUL each gain a preceding
        ' backslash.
        Assert.Equal("a\\b\'c\0", StringUtilities.EscapeStringForSql("a\b'c" & ControlChars.NullChar))
        ' Nothing yields an empty string rather than an exception.
        Assert.Equal("", StringUtilities.EscapeStringForSql(Nothing))
    End Sub

    <Fact>
    Public Sub GzipRoundTripsAndRejectsOtherText()
        Dim packed = StringUtilities.GzipString("<Script>é</Script>")
        ' The packed form must use only Base64 characters.
        Assert.Matches("^[A-Za-z0-9+/=]+$", packed)
        Assert.Equal("<Script>é</Script>", StringUtilities.GunzipString(packed))
        ' Input that is not packed must throw, of any exception type.
        Assert.ThrowsAny(Of Exception)(Function() StringUtilities.GunzipString(StringUtilities.EvvaLinStringEncode("plain")))
    End Sub

    <Fact>
    Public Sub EvvaLinStringEncodeIsPipeFreeAndReversible()
        Dim encoded = StringUtilities.EvvaLinStringEncode("a|b|é")
        Assert.DoesNotContain("|", encoded)
        Assert.Equal("a|b|é", StringUtilities.EvvaLinStringDecode(encoded))
        Assert.Equal("", StringUtilities.EvvaLinStringEncode(Nothing))
    End Sub

    <Fact>
    Public Sub GenerateRandomPasswordMeetsTheCounts()
        ' As the asserts read it: length 8 to 12, at least 2 symbols, 3 digits and 1 uppercase
        ' letter.
        Dim pwd = StringUtilities.GenerateRandomPassword(8, 12, 2, 3, 1)
        Assert.InRange(pwd.Length, 8, 12)
        Assert.True(pwd.Count(Function(c) Not Char.IsLetterOrDigit(c)) >= 2)
        Assert.True(pwd.Count(Function(c) Char.IsDigit(c)) >= 3)
        Assert.True(pwd.Count(Function(c) Char.IsUpper(c)) >= 1)
        ' A minimum above the maximum must raise ArgumentException.
        Assert.ThrowsAny(Of ArgumentException)(Function() StringUtilities.GenerateRandomPassword(12, 8, 1, 1, 1))
    End Sub

    <Fact>
    Public Sub EvvaLinHashRoundTripsWithKeyAndPass()
        Dim cipher = EvvaLinHash.Encrypt("<License/>", "", "KEY-123", "pass")
        Assert.Equal("<License/>", EvvaLinHash.Decrypt(cipher, "KEY-123", "pass"))
        Assert.NotEmpty(Convert.FromBase64String(cipher))
        Dim wrong As String = Nothing
        ' A wrong key may throw or return garbage; either passes unless the output looks like the
        ' XML.
        Try
            wrong = EvvaLinHash.Decrypt(cipher, "KEY-999", "pass")
        Catch ex As Exception
        End Try
        Assert.False(wrong IsNot Nothing AndAlso wrong.StartsWith("<"))

        Dim hash As New EvvaLinHash()
        hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes("abc"))
        ' 64 lowercase hex characters are 32 digest bytes.
        Assert.Matches("^[0-9a-f]{64}$", hash.DigestHex())
    End Sub

    <Fact>
    Public Sub EvvaLinSecurityRoundTripsWithOneKey()
        Dim cipher = New EvvaLinSecurity("key text").Encrypt("<Definition a='1'/>")
        ' A separate instance with the same key text must decrypt.
        Assert.Equal("<Definition a='1'/>", New EvvaLinSecurity("key text").Decrypt(cipher))
        Assert.NotEqual("<Definition a='1'/>", cipher)
    End Sub
End Class
