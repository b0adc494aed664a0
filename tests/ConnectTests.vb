Imports Xunit
Imports WebFunction

' The licence stand-in always refuses, so every connection the library opens itself ends here.
Public Class ConnectTests

    <Fact>
    Public Sub TheLicenceRefusesTheConnection()
        Dim cacheFunction As New CacheFunction
        Assert.False(cacheFunction.ConnectCache("S-CONNECT", "T-CONNECT"))
        Assert.Equal(CacheFunction.ErrorStatus.LicenseOver, cacheFunction.ErrorHandle)
        Assert.Equal("ライセンス数の上限を超えています。しばらくしてから再度ログインしてください。", cacheFunction.ErrorMessageInfo.Message)
        Assert.Null(cacheFunction.Factory)
    End Sub

    <Fact>
    Public Sub AnEmptySessionIsNotConnected()
        Dim cacheFunction As New CacheFunction
        Assert.False(cacheFunction.ConnectCache(String.Empty, "T-CONNECT"))
        Assert.Equal(CacheFunction.ErrorStatus.UnConnect, cacheFunction.ErrorHandle)
        Assert.Equal("データベースに接続できません。", cacheFunction.ErrorMessageInfo.Message)
    End Sub

    <Fact>
    Public Sub ASelfConnectingJobReturnsTheRefusal()
        Dim menu As MenuResultModel = New CommonModel().GetMenuInfo("T-MENU", "S-MENU", "Menu", "1", "P001", "0")
        Assert.Equal(CInt(CacheFunction.ErrorStatus.LicenseOver), menu.LoginCheckResult.ErrorHandle)
        Assert.Equal("ライセンス数の上限を超えています。しばらくしてから再度ログインしてください。", menu.LoginCheckResult.ErrMsgInfo.Message)
        Assert.Equal(0, menu.MenuItemCount)
    End Sub
End Class
