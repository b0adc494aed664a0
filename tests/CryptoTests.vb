Imports Xunit

Public Class CryptoTests
    <Fact>
    Public Sub BaseDirProbe()
        Console.WriteLine(AppDomain.CurrentDomain.BaseDirectory & " -> " & IO.Directory.GetParent(IO.Directory.GetParent(AppDomain.CurrentDomain.BaseDirectory).ToString).ToString)
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesTheText()
        Dim crypto As New WebFunction.CryptoFunction
        Dim cipher As String = crypto.Encrypt("pass-ワード 1")
        Assert.NotEqual("pass-ワード 1", cipher)
        Assert.Equal("pass-ワード 1", crypto.Decrypt(cipher))
    End Sub
End Class
