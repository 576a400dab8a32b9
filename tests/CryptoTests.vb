''' <summary>
''' A key in plain (non-hex) form is read back through ASCII, so its characters must carry the
''' random bytes instead of turning every byte above 127 into "?".
''' </summary>
Public Class CryptoTests

    <Fact>
    Public Sub PlainKey_KeepsRandomBytes()
        Dim keys As String = ""
        For i = 1 To 16
            keys &= New crypto().GenerateKey(crypto.Service.RC2, False)
        Next
        ' 256 random characters: about half were "?" before, about two now.
        Assert.Equal(256, keys.Length)
        Assert.True(keys.Count(Function(c) c = "?"c) < 32)
    End Sub

End Class
