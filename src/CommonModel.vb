' Wraps calls into a Cache database, reached through the CacheActiveX library, for a client
' identified by session and terminal IDs: recording a confirmed user message, loading message
' text, building the menu list, reading environment setup values and checking that a session can
' connect. Most methods follow one sequence: ConnectCache, get a server class through
' Factory.Static or Factory.ResultSet, call it late-bound through an Object variable, then release
' the object and call DisConnectCache in Finally. Exceptions raised inside the Try blocks are not
' rethrown. They are written with LogFileFunction and turned into a return code, an ErrorHandle or
' a default result. The overloads that take a CacheFunction reuse a connection the caller already
' opened and leave connecting and disconnecting to that caller.
Imports System.Collections.Generic
Imports CacheActiveX


Partial Public Class CommonModel

    ''' <summary>
    ''' ユーザ通知(自動確認)を行ったメッセージをDBに登録する
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="subId">サブID</param>
    ''' <param name="msgId">メッセージID</param>
    ''' <returns>処理の成否</returns>
    Public Function SaveUserMsgChecked(ByVal terminalId As String, ByVal sessionId As String, ByVal subId As String, ByVal msgId As String) As Integer
        ' Return code: 0 for success, and 1 when the connection fails or the save throws.
        Dim ret As Integer = 0

        Dim cFunc As New CacheFunction

        ' Cache接続
        If cFunc.ConnectCache(sessionId, terminalId) = False Then
            ' 接続に失敗した場合
            ret = 1

            ' This return comes before the Try, so no DisConnectCache is attempted after a failed
            ' connect.
            Return ret
        End If

        ' Declared as Object so that SaveData below is resolved by late binding at run time. It is
        ' created before the Try so Finally has an instance to pass to ReleaseObject even when
        ' Factory.Static fails.
        Dim cUserNonMessage As New Object

        ' ログファイル出力
        Dim oLog As New LogFileFunction

        Try
            ' ユーザ通知確認済履歴クラス
            cUserNonMessage = cFunc.Factory.Static("Sm.UserNonMessage")
            ' Passes the session, sub ID and message ID to the server class. Any failure here
            ' lands in the Catch and makes the result 1.
            cUserNonMessage.SaveData(sessionId, subId, msgId)

        Catch cEx As System.Exception
            ' エラー情報をログファイルに書き込み
            oLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "SaveUserMsgChecked", cEx.ToString)
            ret = 1
        Finally
            ' オブジェクト開放
            cFunc.ReleaseObject(cUserNonMessage)

            ' DisConnectCache
            cFunc.DisConnectCache(terminalId)

            If oLog IsNot Nothing Then
                oLog = Nothing
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' メッセージテキスト取得処理
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="subId">サブID</param>
    ''' <param name="msgId">メッセージID</param>
    ''' <param name="changeString">変換文字</param>
    ''' <returns>メッセージ情報</returns>
    Public Function GetMessageInfo(ByVal terminalId As String, ByVal sessionId As String, ByVal subId As String, ByVal msgId As String, ByVal changeString As String) As MessageInfo

        ' The defaults are filled at the start of the Try, before the connection is tried, so a
        ' failure later in the method still returns this object with an error icon and a single OK
        ' button.
        Dim retMsgInfo As New MessageInfo

        ' キャッシュファンクション
        Dim pimCacheFunction As New CacheFunction

        Try

            ' 初期値設定
            With retMsgInfo
                .SubId = String.Empty
                .MsgId = String.Empty
                .Message = String.Empty
                .FontSize = MessageInfo.FontSizeType.Normal                             ' 標準
                .FontColor = MessageInfo.FontColorType.Black                            ' 標準
                .Icon = MessageInfo.IconType.Err                                        ' エラーアイコン
                .BottonCount = 1
                ' BottonCaption holds exactly BottonCount entries here, only index 0.
                ReDim .BottonCaption(0)
                .BottonCaption(0) = "OK"                                                ' OK
                .MessageType = MessageInfo.MsgType.Normal
                .BottonFocus = 1
            End With

            ' キャッシュ接続
            If pimCacheFunction.ConnectCache(sessionId, terminalId, True) = False Then
                ' UpdateMessageInfo は、CacheFunction の OnError 関数内で呼ばれるので 
                ' ここでは MessageInfo は設定しない。
                retMsgInfo = pimCacheFunction.ErrorMessageInfo

                ' Returning inside the Try still runs Finally, so DisConnectCache is called after
                ' a failed connect as well.
                Return retMsgInfo
            End If

            ' システム共通モジュールを生成
            Dim oFncPi As New MessageFunction(pimCacheFunction)
            ' MessageFunction is built on this open connection. The message is looked up by subId
            ' and msgId, and changeString is passed through as the conversion string.
            oFncPi.GetMessage(sessionId, terminalId, subId, msgId, changeString)

            ' Replaces the defaults entirely with what MessageFunction produced.
            retMsgInfo = oFncPi.MessageInfo

        Catch lEx As System.Exception
            Dim oLog As New LogFileFunction
            oLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetMessageInfo", lEx.ToString)
        Finally
            ' DisConnectCache
            pimCacheFunction.DisConnectCache(terminalId)
        End Try

        ' Exceptions are logged. The caller then gets either the defaults set above (error
        ' icon, one OK button) or the message already copied from oFncPi.
        Return retMsgInfo

    End Function

    ''' <summary>
    ''' メニュー情報を取得する
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="moduleName">モジュール名</param>
    ''' <param name="deviceType">デバイス種別</param>
    ''' <returns>メニュー情報</returns>
    Public Function GetMenuInfo(ByVal terminalId As String, ByVal sessionId As String, ByVal moduleName As String, _
        ByVal deviceType As String, programId As String, ByVal allFlag As String) As MenuResultModel
        ' Defaults: no user name, zero items and ErrorHandle 0, which stays unless something
        ' fails. MenuInfo starts with 101 slots, bounds 0 to 100.
        Dim menuData As New MenuResultModel
        With menuData
            .UserName = String.Empty
            .MenuItemCount = 0
            ReDim .MenuInfo(100)
            .LoginCheckResult = New LoginCheckResultModel
            With .LoginCheckResult
                .ErrorHandle = 0
                .ErrMsgInfo = New MessageInfo
                With .ErrMsgInfo
                    .MsgId = String.Empty
                    .Message = String.Empty
                    .FontSize = MessageInfo.FontSizeType.Normal                             ' 標準
                    .FontColor = MessageInfo.FontColorType.Black                            ' 標準
                    .Icon = MessageInfo.IconType.Err                                        ' エラーアイコン
                    .BottonCount = 1
                    ReDim .BottonCaption(0)
                    .BottonCaption(0) = "OK"                                                ' OK
                    .MessageType = MessageInfo.MsgType.Normal
                    .BottonFocus = 1
                End With
            End With
        End With

        Dim piCacheFunction As New CacheFunction

        ' キャッシュ内で発生したエラーの場合エラーハンドルとメッセージをセットする
        If piCacheFunction.ConnectCache(sessionId, terminalId, True) = False Then
            With menuData.LoginCheckResult
                .ErrorHandle = piCacheFunction.ErrorHandle
                .ErrMsgInfo = piCacheFunction.ErrorMessageInfo
            End With
            ' Here the connect check sits outside the Try, so this return leaves DisConnectCache
            ' uncalled.
            Return menuData
        End If

        ' ログファイル出力
        Dim no_log As New LogFileFunction

        ' These variables are created before the Try so the release calls in Finally receive an
        ' instance on every path through it.
        Dim objStaff As New Object

        Dim opSYSLIST As New CacheActiveX.Syslist
        Dim lResultSet As New CacheActiveX.ResultSet

        Dim strBuffer As String
        Dim strResult() As String

        Try

            ' ユーザー名を取得
            objStaff = piCacheFunction.Factory.Static("Sm.Staff")
            ' Asks the staff server class for the FullName attribute of the staff member tied to
            ' this session.
            menuData.UserName = objStaff.GetStaffInfoFromSessionId(sessionId, "FullName")

            ' リソース開放
            piCacheFunction.ReleaseObject(objStaff)

            ' A fresh Syslist replaces the one from the declaration. Its elements are positional:
            ' device type, then session ID or empty, then program ID.
            opSYSLIST = New CacheActiveX.Syslist

            opSYSLIST.Add(deviceType)

            ' 全てのメニュー取得する場合
            If allFlag = "1" Then
                ' When allFlag is "1", the session ID goes in the second position. Any other
                ' value, including Nothing, puts an empty string there.
                opSYSLIST.Add(sessionId)
            Else
                opSYSLIST.Add(String.Empty)
            End If

            opSYSLIST.Add(programId)       ' プログラムID

            ' Opens the GetDispMenuData query of Mst.Menu. Execute receives the session, the
            ' module name, the literal 1 and the Syslist built above.
            lResultSet = DirectCast(piCacheFunction.Factory.ResultSet("Mst.Menu", "GetDispMenuData"), CacheActiveX.ResultSet)
            lResultSet.Execute(sessionId, moduleName, 1, opSYSLIST)

            ' Each row carries one tab-separated record in column 1. After Split, element 0 is not
            ' read and elements 1 to 9 map onto MenuInfoModel fields. A record with fewer than ten
            ' elements throws IndexOutOfRangeException, which leaves the loop through the Catch.
            Do While lResultSet.Next
                strBuffer = lResultSet.GetData(1).ToString
                strResult = strBuffer.Split(vbTab)

                ' Rows whose second element is NextDataExist are skipped and add no menu item.
                If strResult(1) = "NextDataExist" Then

                Else
                    With menuData
                        .MenuItemCount = .MenuItemCount + 1

                        ' Growth check. With 101 slots, the 101st item makes MenuItemCount 101,
                        ' which is greater than UBound 100, so the array is resized to upper bound
                        ' 201 and keeps the items it holds. After that it grows by 101 slots each
                        ' time the count passes the bound.
                        If UBound(.MenuInfo) < .MenuItemCount Then
                            ReDim Preserve .MenuInfo(.MenuItemCount + 100)
                        End If

                        ' Items are stored at index MenuItemCount - 1, so the array fills without
                        ' gaps from index 0.
                        .MenuInfo(.MenuItemCount - 1) = New MenuInfoModel

                        With .MenuInfo(.MenuItemCount - 1)
                            .MenuItem = strResult(1)
                            .MenuName = strResult(2)
                            ' CInt on fields 3, 5 and 9 throws on non-numeric text. The Catch then
                            ' logs it and sets ErrorHandle 99, and the menu holds only the items
                            ' read so far.
                            .FontSize = CInt(strResult(3))
                            .IconType = strResult(4)
                            .CallType = CInt(strResult(5))
                            .CallFunction = strResult(6)
                            .Parameter = strResult(7)
                            .ProgramTitle = strResult(8)
                            .MultiFlg = CInt(strResult(9))      ' 多重起動可否フラグ 0:不可 1:可能
                        End With
                    End With
                End If

            Loop
            lResultSet.Close()
            ' Trims the array to exactly MenuItemCount elements. With no items this is ReDim to
            ' -1, which leaves an empty array. If an exception skips this line, the array keeps
            ' its spare slots, and MenuItemCount gives the number of filled entries.
            ReDim Preserve menuData.MenuInfo(menuData.MenuItemCount - 1)

        Catch ex As System.Exception
            ' エラー情報をログファイルに書き込み
            no_log.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetMenuInfo", ex.ToString)
            ' The UserName read before the failure stays in menuData along with the error code.
            menuData.LoginCheckResult.ErrorHandle = MessageFunction.FunctionError.Exception

        Finally
            ' The three objects are released whichever line the Try stopped at, and only then is
            ' the connection closed.
            piCacheFunction.ReleaseObject(objStaff)
            piCacheFunction.ReleaseObject(opSYSLIST)
            piCacheFunction.ReleaseObject(lResultSet)
            piCacheFunction.DisConnectCache(terminalId)

            If no_log IsNot Nothing Then
                no_log = Nothing
            End If
        End Try

        Return menuData
    End Function

    ''' <summary>
    ''' 環境設定テーブルのデータを取得する(オーバーロード)
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="subId">サブID</param>
    ''' <param name="processId">プロセスID</param>
    ''' <param name="sectionId">セクションID</param>
    ''' <param name="ItemId">アイテムID</param>
    ''' <param name="valueNumber">取得対象№</param>
    ''' <returns>環境設定テーブル値</returns>
    Public Function GetEnvironmentSetupData(ByVal terminalId As String, ByVal sessionId As String, _
        ByVal subId As String, ByVal processId As String, ByVal sectionId As String, _
        ByVal ItemId As String, ByVal valueNumber As Integer) As String
        ' Returns the looked-up value, the ErrorHandle as text when connecting fails, or an empty
        ' string when the lookup throws.
        Dim envSetupValue As String = String.Empty
        Dim cFunc As New CacheFunction
        Dim cEnvFunc As New Object

        ' ログファイル出力
        Dim oLog As New LogFileFunction

        ' Cache接続
        If cFunc.ConnectCache(sessionId, terminalId) = False Then
            ' 接続に失敗した場合
            envSetupValue = cFunc.ErrorHandle
            Return envSetupValue
        End If

        Try
            ' Factory.Static returns the server class, which is then called late-bound through the
            ' Object variable.
            cEnvFunc = cFunc.Factory.Static("Mst.EnvironmentSetup")
            ' valueNumber picks which of the values stored under the subId, processId, sectionId
            ' and ItemId key is returned.
            envSetupValue = cEnvFunc.GetEnvironmentSetupData(subId, processId, sectionId, ItemId, valueNumber)

        Catch cEx As System.Exception
            oLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetEnvironmentSetupData", cEx.ToString)
        Finally
            cFunc.ReleaseObject(cEnvFunc)
            cFunc.DisConnectCache(terminalId)

            If oLog IsNot Nothing Then
                oLog = Nothing
            End If
        End Try

        Return envSetupValue
    End Function

    ''' <summary>
    ''' 環境設定テーブルのデータを取得する(オーバーロード)
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="subId">サブID</param>
    ''' <param name="processId">プロセスID</param>
    ''' <param name="sectionId">セクションID</param>
    ''' <param name="ItemId">アイテムID</param>
    ''' <param name="valueNumber">取得対象№</param>
    ''' <param name="piCacheFunction">CacheFunctionオブジェクト</param>
    ''' <returns>環境設定テーブル値</returns>
    Public Function GetEnvironmentSetupData(ByVal terminalId As String, ByVal sessionId As String, _
        ByVal subId As String, ByVal processId As String, ByVal sectionId As String, _
        ByVal ItemId As String, ByVal valueNumber As Integer, ByRef piCacheFunction As CacheFunction) As String
        ' Uses the caller's connection: nothing here connects or disconnects. The caller must have
        ' connected piCacheFunction before the call and remains its owner. Only the server class
        ' object created here is released.
        Dim envSetupValue As String = String.Empty
        Dim cEnvFunc As New Object

        ' ログファイル出力
        Dim oLog As New LogFileFunction

        Try
            cEnvFunc = piCacheFunction.Factory.Static("Mst.EnvironmentSetup")
            envSetupValue = cEnvFunc.GetEnvironmentSetupData(subId, processId, sectionId, ItemId, valueNumber)

        Catch cEx As System.Exception
            oLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetEnvironmentSetupData", cEx.ToString)
        Finally
            piCacheFunction.ReleaseObject(cEnvFunc)
            If oLog IsNot Nothing Then
                oLog = Nothing
            End If
        End Try

        Return envSetupValue
    End Function

    ''' <summary>
    ''' 環境設定テーブルの全ての値(最大10件)を取得する
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="subId">サブID</param>
    ''' <param name="processId">プロセスID</param>
    ''' <param name="sectionId">セクションID</param>
    ''' <param name="ItemId">アイテムID</param>
    ''' <returns>環境設定テーブル値(,区切りで格納されている)</returns>
    Public Function GetEnvironmentSetupAllData(ByVal terminalId As String, ByVal sessionId As String, _
        ByVal subId As String, ByVal processId As String, ByVal sectionId As String, _
        ByVal ItemId As String) As String
        ' Connect failures and exceptions are handled as in the single-value overload. The result
        ' is every stored value for the key, joined into one comma-separated string.
        Dim envSetupValue As String = String.Empty
        Dim cFunc As New CacheFunction
        Dim cEnvFunc As New Object

        ' ログファイル出力
        Dim oLog As New LogFileFunction

        ' The key goes into a Syslist in a fixed order: sub, process, section, item.
        Dim opSysList As New CacheActiveX.Syslist

        ' Cache接続
        If cFunc.ConnectCache(sessionId, terminalId) = False Then
            ' 接続に失敗した場合
            envSetupValue = cFunc.ErrorHandle
            Return envSetupValue
        End If

        Try
            cEnvFunc = cFunc.Factory.Static("Mst.EnvironmentSetup")
            opSysList.Add(subId)
            opSysList.Add(processId)
            opSysList.Add(sectionId)
            opSysList.Add(ItemId)

            envSetupValue = cEnvFunc.GetEnvironmentSetupAllValueData(opSysList)

        Catch cEx As System.Exception
            oLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetEnvironmentSetupAllData", cEx.ToString)
        Finally
            cFunc.ReleaseObject(opSysList)
            cFunc.ReleaseObject(cEnvFunc)

            If cEnvFunc IsNot Nothing Then
                cEnvFunc = Nothing
            End If

            If opSysList IsNot Nothing Then
                opSysList = Nothing
            End If

            ' DisConnectCache
            cFunc.DisConnectCache(terminalId)

            If oLog IsNot Nothing Then
                oLog = Nothing
            End If
        End Try

        Return envSetupValue
    End Function

    ''' <summary>
    ''' 環境設定テーブルの全ての値(最大10件)を取得する(オーバーロード)
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="subId">サブID</param>
    ''' <param name="processId">プロセスID</param>
    ''' <param name="sectionId">セクションID</param>
    ''' <param name="ItemId">アイテムID</param>
    ''' <param name="piCacheFunction">CacheFunctionオブジェクト</param>
    ''' <returns>環境設定テーブル値(,区切りで格納されている)</returns>
    Public Function GetEnvironmentSetupAllData(ByVal terminalId As String, ByVal sessionId As String, _
        ByVal subId As String, ByVal processId As String, ByVal sectionId As String, _
        ByVal ItemId As String, ByRef piCacheFunction As CacheFunction) As String
        ' Connection-sharing twin of the method above. The caller keeps ownership of
        ' piCacheFunction and its connection, and this method only releases the Syslist and the
        ' server class object.
        Dim envSetupValue As String = String.Empty
        Dim cEnvFunc As New Object

        ' ログファイル出力
        Dim oLog As New LogFileFunction

        Dim opSysList As New CacheActiveX.Syslist

        Try
            cEnvFunc = piCacheFunction.Factory.Static("Mst.EnvironmentSetup")
            opSysList.Add(subId)
            opSysList.Add(processId)
            opSysList.Add(sectionId)
            opSysList.Add(ItemId)

            envSetupValue = cEnvFunc.GetEnvironmentSetupAllValueData(opSysList)

        Catch cEx As System.Exception
            oLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetEnvironmentSetupAllData", cEx.ToString)
        Finally
            piCacheFunction.ReleaseObject(opSysList)
            piCacheFunction.ReleaseObject(cEnvFunc)

            If cEnvFunc IsNot Nothing Then
                cEnvFunc = Nothing
            End If

            If opSysList IsNot Nothing Then
                opSysList = Nothing
            End If

            If oLog IsNot Nothing Then
                oLog = Nothing
            End If
        End Try

        Return envSetupValue
    End Function

    ''' <summary>
    ''' 環境設定マスタの複数項目値取得
    ''' </summary>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piLstEnviromentSetupItemData">環境設定マスタ項目リスト</param>
    ''' <returns>処理結果</returns>
    Public Function GetEnvironmentSetupDataList(ByVal piTerminalId As String, ByVal piSessionId As String, ByVal piLstEnviromentSetupItemData As List(Of EnviromentSetupItemData)) As EnviromentSetupDataModel
        ' The result list is created up front, so callers get an empty list instead of Nothing
        ' when the connect fails.
        Dim retEnvSetupItemDataList As New EnviromentSetupDataModel
        retEnvSetupItemDataList.EnviromentSetupList = New System.Collections.Generic.List(Of EnviromentSetupItemData)

        Dim wFnc As New CacheFunction
        Dim wEnvFnc As New Object

        ' ログファイル出力
        Dim oLog As New LogFileFunction

        ' キャッシュ接続
        If wFnc.ConnectCache(piSessionId, piTerminalId) = False Then
            ' On connect failure only the message text and ErrorHandle are set, and no lookups
            ' run.
            retEnvSetupItemDataList.MessageInfo.ErrMsgInfo.Message = "Cache接続に失敗しました。"
            retEnvSetupItemDataList.MessageInfo.ErrorHandle = wFnc.ErrorHandle
            Return retEnvSetupItemDataList
        End If

        Try
            ' One server class object serves every lookup in the loop over a single connection.
            wEnvFnc = wFnc.Factory.Static("Mst.EnvironmentSetup")

            ' setValue is filled in for each input item before that item is added to the result
            ' list, in input order.
            For Each wEviromentSetUpData As EnviromentSetupItemData In piLstEnviromentSetupItemData
                With wEviromentSetUpData
                    .setValue = wEnvFnc.GetEnvironmentSetupData(.subId, _
                                                                .processId, _
                                                                .sectionId, _
                                                                .itemId, _
                                                                .valueNumber)
                End With
                retEnvSetupItemDataList.EnviromentSetupList.Add(wEviromentSetUpData)
            Next

        Catch wEx As System.Exception
            oLog.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetEnvironmentSetupDataList", wEx.ToString)
            retEnvSetupItemDataList.MessageInfo.ErrMsgInfo.Message = wEx.ToString
            ' If a lookup throws partway through the loop, the result keeps the items completed so
            ' far, and the full exception text becomes the message.
            retEnvSetupItemDataList.MessageInfo.ErrorHandle = ERROR99
        Finally
            wFnc.ReleaseObject(wEnvFnc)
            wFnc.DisConnectCache(piTerminalId)
            If oLog IsNot Nothing Then
                oLog = Nothing
            End If
        End Try
        Return retEnvSetupItemDataList
    End Function

#Region "ログインチェック"
    ''' <summary>
    ''' ログインチェック処理
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <returns>結果データ</returns>
    ''' <history>
    '''   2019.08.08 新規作成
    ''' </history>
    Public Function CheckLogin(ByVal terminalId As String, _
                                ByVal sessionId As String) As LoginCheckResultModel
        ' Success shows only as ErrorHandle staying 0. The check opens a connection for this
        ' session and terminal and then closes it.
        Dim retData As New LoginCheckResultModel

        ' キャッシュファンクション
        Dim pimCacheFunction As New CacheFunction

        Try
            ' 初期値設定
            With retData
                .ErrorHandle = 0
                .ErrMsgInfo = New MessageInfo
                With .ErrMsgInfo
                    .MsgId = String.Empty
                    .Message = String.Empty
                    .FontSize = MessageInfo.FontSizeType.Normal                             ' 標準
                    .FontColor = MessageInfo.FontColorType.Black                            ' 標準
                    .Icon = MessageInfo.IconType.Err                                        ' エラーアイコン
                    .BottonCount = 1
                    ReDim .BottonCaption(0)
                    .BottonCaption(0) = "OK"                                                ' OK
                    .MessageType = MessageInfo.MsgType.Normal
                    .BottonFocus = 1
                End With
            End With

            ' キャッシュ接続
            If pimCacheFunction.ConnectCache(sessionId, terminalId, True) = False Then
                ' キャッシュ内で発生したエラーの場合エラーハンドルとメッセージをセットする
                With retData
                    .ErrorHandle = pimCacheFunction.ErrorHandle
                    .ErrMsgInfo = pimCacheFunction.ErrorMessageInfo
                End With
                ' Finally still runs after this return, so DisConnectCache follows a failed
                ' connect here as well.
                Return retData
            End If
        Catch ex As Exception
            Dim oLog As New LogFileFunction
            oLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "CheckLogin", ex.ToString)
            retData.ErrorHandle = MessageFunction.FunctionError.Exception
        Finally
            ' DisConnectCache
            pimCacheFunction.DisConnectCache(terminalId)
        End Try

        ' Reached when the connection opened, with the defaults from above unchanged, or after an
        ' exception, with ErrorHandle 99.
        Return retData
    End Function
#End Region
End Class
