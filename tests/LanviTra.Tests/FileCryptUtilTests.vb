Imports LanviTra

Public Class FileCryptUtilTests
    ''' <summary>
    ''' The key holds the bytes 1 to 32 and the IV the bytes 101 to 132, so every run is repeatable.
    ''' </summary>
    Private Shared ReadOnly moKey As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()
    Private Shared ReadOnly moIV As Byte() = Enumerable.Range(101, 32).Select(Function(i) CByte(i)).ToArray()

    <Fact>
    Public Sub AESRoundTripAndAWrongKeyFails()
        Dim sCipher As String = Nothing, sPlain As String = Nothing, sErr As String = String.Empty
        ' Accented letters and markup check that the round trip keeps the text intact.
        Assert.True(FileCryptUtil.AESEncryptString("résumé <xml/>", moKey, moIV, sCipher, sErr), sErr)
        Assert.True(FileCryptUtil.AESDecryptStr(sCipher, moKey, moIV, sPlain, sErr), sErr)
        Assert.Equal("résumé <xml/>", sPlain)
        ' Swapping the key and IV keeps both arguments 32 bytes long, yet decryption must fail and
        ' report an error.
        Assert.False(FileCryptUtil.AESDecryptStr(sCipher, moIV, moKey, sPlain, sErr))
        Assert.NotEqual(String.Empty, sErr)
    End Sub

    <Fact>
    Public Sub RSARoundTripThroughTheKeyContainer()
        Dim sCipher As String = Nothing, oBytes As Byte() = Nothing, sErr As String = String.Empty
        ' No key is passed here; the round trip relies on the key container alone, and the bytes
        ' come back as UTF-8.
        Assert.True(FileCryptUtil.RSAEncryptString("session key", sCipher, sErr), sErr)
        Assert.True(FileCryptUtil.RSADecryptStrToBytes(sCipher, oBytes, sErr), sErr)
        Assert.Equal("session key", Text.Encoding.UTF8.GetString(oBytes))
    End Sub
End Class
