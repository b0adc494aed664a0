Imports Xunit
Imports WebFunction

' Behind the licence check, on a connected CacheFunction.
Public Class DatabaseJobTests

    <Fact>
    Public Sub GetMessageFillsTheMessageWithTheChangeString()
        Dim cacheFunction As CacheFunction = Behind.ConnectedCacheFunction()
        Dim message As New MessageFunction(cacheFunction)
        Assert.True(message.GetMessage("S-MSG", "T-MSG", "Common", "1", "カルテ"))
        With message.MessageInfo
            Assert.Equal("カルテを保存しますか？", .Message)
            Assert.Equal(MessageInfo.FontSizeType.Large, .FontSize)
            Assert.Equal(MessageInfo.FontColorType.Blue, .FontColor)
            Assert.Equal(MessageInfo.IconType.Question, .Icon)
            Assert.Equal(2, .BottonCount)
            Assert.Equal({"はい", "いいえ", ""}, .BottonCaption)
            Assert.Equal(MessageInfo.MsgType.UserCheck, .MessageType)
            Assert.Equal(2, .BottonFocus)
        End With
        Assert.NotNull(cacheFunction.Factory)
    End Sub

    <Fact>
    Public Sub GetMessageReportsAMissingMessageOrId()
        Dim message As New MessageFunction(Behind.ConnectedCacheFunction())
        Assert.False(message.GetMessage("S-MSG", "T-MSG", "Common", "404", ""))
        Assert.Equal(MessageFunction.ErrorStatus.NonMessage, message.ErrorHandle)
        Assert.Equal("メッセージマスタに未登録です。(subId||msgId = Common||404)", message.MessageInfo.Message)

        Assert.False(message.GetMessage("S-MSG", "T-MSG", "Common", "", ""))
        Assert.Equal(MessageFunction.ErrorStatus.ParameterError, message.ErrorHandle)
        Assert.Equal("パラメータエラーが発生しました。システム管理者へお問い合わせ下さい。", message.MessageInfo.Message)
    End Sub

    <Fact>
    Public Sub EnvironmentSetupGivesOneValueOrAll()
        Dim cacheFunction As CacheFunction = Behind.ConnectedCacheFunction()
        Dim model As New CommonModel
        Assert.Equal("B5", model.GetEnvironmentSetupData("T-ENV", "S-ENV", "Od", "Order", "Print", "Paper", 2, cacheFunction))
        Assert.Equal("A4,B5,A3", model.GetEnvironmentSetupAllData("T-ENV", "S-ENV", "Od", "Order", "Print", "Paper", cacheFunction))
    End Sub

    <Fact>
    Public Sub GetLayoutReadsTheSavedLayout()
        Dim cacheFunction As CacheFunction = Behind.ConnectedCacheFunction()
        Dim layout As LayoutResultModel = New CommonModel().GetLayout("T-LAY", "S-LAY", "P001", "0", "FormLayout", "FormLayout", cacheFunction)
        Assert.Equal("コンテナ表示", layout.LayoutName)
        Assert.Equal({10, 20, 600, 800, 0}, {layout.TopLocation, layout.LeftLocation, layout.HeightSize, layout.WidthSize, layout.WindowStatus})
        Assert.Equal("note", layout.OtherInfo)

        Dim missing As LayoutResultModel = New CommonModel().GetLayout("T-LAY", "S-LAY", "P999", "0", "FormLayout", "FormLayout", cacheFunction)
        Assert.Equal(String.Empty, missing.LayoutName)
    End Sub

    <Fact>
    Public Sub GetClassItemListListsTheClass()
        Dim items As ClassItemListResultModel = New CommonModel().GetClassItemList("S-CLS", "T-CLS", "001", Behind.ConnectedCacheFunction())
        Assert.Equal(0, items.ErrorMessageInfo.ErrorHandle)
        Assert.Equal({"01", "02"}, items.ClassItemList.Select(Function(i) i.ItemCode))
        Assert.Equal({"内科", "外科"}, items.ClassItemList.Select(Function(i) i.ItemName))
    End Sub

    <Fact>
    Public Sub GetStaffTagValueGivesTheValueOfTheDate()
        Dim cacheFunction As CacheFunction = Behind.ConnectedCacheFunction()
        Dim model As New CommonModel
        Assert.Equal({"山田太郎"}, model.GetStaffTagValue("S-TAG", "T-TAG", "u001", "FullName", "20240401", cacheFunction))
        Assert.Empty(model.GetStaffTagValue("S-TAG", "T-TAG", "u009", "FullName", "20240401", cacheFunction))
    End Sub

    <Fact>
    Public Sub GetProcessIDGivesTheServerProcess()
        Assert.Equal(Process.GetCurrentProcess().Id.ToString(), CommonModule.GetProcessID(Behind.ConnectedCacheFunction()))
    End Sub

    <Fact>
    Public Sub GetFuncRightGivesOneOrMessage16()
        Dim cacheFunction As CacheFunction = Behind.ConnectedCacheFunction()
        Dim model As New CommonModel
        Dim held As ResultModel = model.GetFuncRight("S-RIGHT", "Menu", "T-RIGHT", "u001", "P001", "D01", "20240401", cacheFunction)
        Assert.Equal("1", held.Result)
        Assert.Equal(0, held.MessageInfo.ErrorHandle)

        Dim notHeld As ResultModel = model.GetFuncRight("S-RIGHT", "Menu", "T-RIGHT", "u001", "P001", "D02", "20240401", cacheFunction)
        Assert.Equal("0", notHeld.Result)
        Assert.Equal(16, notHeld.MessageInfo.ErrorHandle)
        Assert.Equal("この機能を利用する権限がありません。", notHeld.MessageInfo.ErrMsgInfo.Message)
    End Sub
End Class
