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
        Assert.False(cacheFunction.ImConnectCache("S-CONNECT", "T-CONNECT"))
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

        ' GetEnvironmentSetupData gives the error handle in place of the setting.
        Dim query As String() = New CommonModel().GetEncryptQueryString(New SortedDictionary(Of String, String) From {
            {"TerminalId", "T-COLOR"}, {"LoginSId", "S-COLOR"}}).Split("&"c)
        Assert.Equal("../../WebCommon/Content/status_color_2.css",
                     CommonModule.GetStatusColor(query(0).Substring(2), query(1).Substring(2), "Menu"))
    End Sub

    <Fact>
    Public Sub GetCalendarInfoReturnsTheRefusal()
        Dim calendar As List(Of ClassCalendarInfo) = New CommonModel().GetCalendarInfo("WS:07", "SESS-9", "Calendar", "u001", "202612", "0")
        Dim refusal As ClassCalendarInfo = Assert.Single(calendar)
        Assert.Equal(CInt(CacheFunction.ErrorStatus.LicenseOver), refusal.LoginCheckResult.ErrorHandle)
        Assert.Equal("ライセンス数の上限を超えています。しばらくしてから再度ログインしてください。", refusal.LoginCheckResult.ErrMsgInfo.Message)
    End Sub

    <Fact>
    Public Sub GetDepartmentRightReturnsTheRefusal()
        Dim right As ResultModel = New CommonModel().GetDepartmentRight("S-RIGHT", "Right", "T-RIGHT", "u001", "01", "20261216")
        Assert.Equal(CInt(CacheFunction.ErrorStatus.LicenseOver), right.MessageInfo.ErrorHandle)
        Assert.Equal("ライセンス数の上限を超えています。しばらくしてから再度ログインしてください。", right.MessageInfo.ErrMsgInfo.Message)
    End Sub
End Class
