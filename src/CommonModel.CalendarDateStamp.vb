' These CommonModel members each serve one request from a server-side cache. Each one creates its
' own CacheFunction, connects, gets a named object from the factory, makes one late-bound call on
' it, and turns the reply into a string, list or result model. No state is shared between the
' methods. Every method needs the connect call to succeed before the factory is used, and each
' cleans up in Finally or on its early return: it releases its COM objects and disconnects, in an
' order that varies by method. Failures are written to the log file, and most methods also put an
' error handle or a default value into the result.
Imports System.Security.Cryptography

Partial Public Class CommonModel

    '******************************************************************************
    '* Name............ImUnLock
    '* Content......... メモリ内データのロック解除
    '* Implement....... コントロールジェネレータより
    '******************************************************************************
    Public Function ImUnLock(piSessionId As String,
                             piTerminalId As String,
                             piGlobalName As String,
                             piIdKey As String,
                             piLockMode As String) As MessageInfoModel

        ' msgInfo is returned on every path. Its ErrorHandle comes from one of three places: the
        ' connection error, the mapped unlock return code, or ERROR99 from the exception handler.
        Dim msgInfo As New MessageInfoModel

        '-----------------------------------------------------
        'クラス生成
        '-----------------------------------------------------
        Dim LogFnc As New LogFileFunction
        ' This method uses the Im-prefixed connection route (ImConnectCache, ImFactory,
        ' ImDisConnectCache), while the other methods here use ConnectCache and Factory.
        Dim cacheFnc As New CacheFunction

        ' Starting at Nothing lets the Finally block release the object only if it was actually
        ' obtained.
        Dim objImActiveX As Object = Nothing

        Try
            '-----------------------------------------------------
            'キャッシュ接続
            '-----------------------------------------------------
            If Not cacheFnc.ImConnectCache(piSessionId, piTerminalId) Then
                ' When the connection fails, the error details are copied from cacheFnc. Exit Try
                ' then jumps straight to Finally, so ImDisConnectCache still runs.
                msgInfo.ErrorHandle = cacheFnc.ErrorHandle
                msgInfo.ErrMsgInfo = cacheFnc.ErrorMessageInfo
                Exit Try
            End If

            '-----------------------------------------------------
            'コントロールジェネレータオブジェクト取得
            '-----------------------------------------------------
            objImActiveX = cacheFnc.ImFactory.Static("Im.CommonLibrary")
            ' Assigning Nothing to an Integer gives 0.
            Dim iRtn As Integer = Nothing

            ' The object is typed as Object, so this call is resolved at run time. Any exception
            ' it raises is handled by the Catch below.
            iRtn = objImActiveX.UnLockAllFacility(piGlobalName, piIdKey, piSessionId, piLockMode)

            ' The return code maps to the handle in reverse. A return of 0 sets ErrorHandle to 1,
            ' and any nonzero return (for example 1 or 5) sets it to 0.
            If iRtn = 0 Then
                'エラーバージョンなし
                msgInfo.ErrorHandle = 1

            Else
                'バージョンあり
                msgInfo.ErrorHandle = 0

            End If

        Catch ex As Exception
            ' Both ex.Message and ex.ToString are logged, so the message text appears twice in the
            ' entry.
            LogFnc.WriteLog(piTerminalId, _
                            LogFileFunction.LogType.ErrorLog, _
                            "CommonModel", _
                            "ImUnLock", _
                            ex.Message & ex.ToString)

            '-----------------------------------------------------
            'エラーハンドル設定
            '-----------------------------------------------------
            msgInfo.ErrorHandle = ERROR99
            ' The error description is filled in field by field here instead of through
            ' MessageFunction. It describes a normal black-text error box.
            msgInfo.ErrMsgInfo.SubId = "WebFunction"
            msgInfo.ErrMsgInfo.MsgId = CStr(ERROR99)
            msgInfo.ErrMsgInfo.Message = ex.Message & ex.ToString
            msgInfo.ErrMsgInfo.MessageType = MessageInfo.MsgType.Normal
            msgInfo.ErrMsgInfo.FontSize = MessageInfo.FontSizeType.Normal
            msgInfo.ErrMsgInfo.FontColor = MessageInfo.FontColorType.Black
            msgInfo.ErrMsgInfo.Icon = MessageInfo.IconType.Err
            msgInfo.ErrMsgInfo.BottonCount = 1
            ' Index 0 is the only caption, matching the button count of 1 set just above.
            msgInfo.ErrMsgInfo.BottonCaption(0) = "OK"

        Finally
            ' This runs even after a failed connect or an exception. The connection is closed
            ' before the factory object is released.
            cacheFnc.ImDisConnectCache(piTerminalId)
            If objImActiveX IsNot Nothing Then cacheFnc.ReleaseObject(objImActiveX)
            LogFnc = Nothing
            cacheFnc = Nothing

        End Try

        Return msgInfo

    End Function

    '******************************************************************************
    '* Name............GetCalendarInfo
    '* Content......... カレンダー情報を取得する
    '******************************************************************************
    Public Function GetCalendarInfo(terminalId As String,
                                    sessionId As String,
                                    moduleName As String,
                                    userId As String,
                                    BaseMonth As String,
                                    piThreeMonthFlg As String,
                                    Optional OriginalInfo() As String = Nothing) As List(Of ClassCalendarInfo)
        ' Errors after a successful connect are only logged here. They are not reported back
        ' through the returned list.
        Dim LogFnc As New LogFileFunction
        Dim listA As Object
        ' This holds the extra condition strings passed to the server call. It stays empty when
        ' OriginalInfo is Nothing.
        Dim sysListParamA As CacheActiveX.Syslist
        Dim sysListRst As CacheActiveX.Syslist
        Dim listRst() As String
        Dim cFunc As CacheFunction
        Dim iCnt As Integer = 0
        Dim listResult As New List(Of ClassCalendarInfo)

        ' This is created before the connect attempt, so the connect-failure branch must release
        ' it itself.
        sysListParamA = New CacheActiveX.Syslist

        cFunc = New CacheFunction()


        '-----------------------------------------------------
        'キャッシュ接続
        '-----------------------------------------------------
        If Not cFunc.ConnectCache(sessionId, terminalId, True) Then
            ' On connect failure, the caller gets a list with exactly one ClassCalendarInfo built
            ' from three empty strings. The connection error is carried in its LoginCheckResult.
            Dim res As New ClassCalendarInfo(String.Empty, _
                                      String.Empty, _
                                      String.Empty)
            'エラーハンドル設定
            res.LoginCheckResult.ErrorHandle = cFunc.ErrorHandle
            res.LoginCheckResult.ErrMsgInfo = cFunc.ErrorMessageInfo

            ' iCnt is still 0 at this point, so the placeholder becomes the only element.
            listResult.Insert(iCnt, res)
            ' Only the parameter list exists at this point, so it is the only thing to release
            ' before returning early.
            cFunc.ReleaseObject(sysListParamA)
            Return listResult

        End If

        ' The server result at the GetCalendarInfo call replaces this reference. Finally releases
        ' whatever sysListRst holds at that point.
        sysListRst = New CacheActiveX.Syslist

        ' listA starts as a plain Object, so Finally always has a non-null value to release, even
        ' if the factory call never runs.
        listA = New Object()


        Try
            '-----------------------------------------------------
            '追加条件
            '-----------------------------------------------------
            If OriginalInfo IsNot Nothing Then
                ' Entries are appended in array order. An empty array adds nothing.
                For iPara As Integer = 0 To OriginalInfo.Length - 1
                    sysListParamA.Add(OriginalInfo(iPara))
                Next
            End If

            '-----------------------------------------------------
            'コントロールジェネレータオブジェクト取得
            '-----------------------------------------------------
            listA = cFunc.Factory.Static("Mst.HospitalHoliday")


            ' The server receives the base month and the three-month flag as strings. It returns a
            ' Syslist with one tab-delimited row per calendar entry.
            sysListRst = listA.GetCalendarInfo(sessionId, _
                                               moduleName, _
                                               terminalId, _
                                               userId, _
                                               BaseMonth, _
                                               piThreeMonthFlg, _
                                               sysListParamA)

            ' Syslist items are numbered from 1 to Count, so the loop is 1-based. An empty result
            ' leaves the list empty.
            For idx As Integer = 1 To sysListRst.Count

                ' Each row is split on tab, and only the first three fields are used. For example,
                ' "a<TAB>b<TAB>c" becomes ClassCalendarInfo("a","b","c"). A row with fewer than
                ' three fields throws an exception, which is caught below, and the rows already
                ' added are kept.
                listRst = sysListRst.Item(idx).ToString().Split(CChar(vbTab))

                ' iCnt always equals the current list count, so inserting at iCnt appends and
                ' keeps the server's row order.
                listResult.Insert( _
                                   iCnt, _
                                   New ClassCalendarInfo(listRst(0), listRst(1), listRst(2)))
                iCnt = iCnt + 1

            Next

        Catch ex As Exception
            ' Only the exception is logged. The caller receives whatever rows were built before
            ' the failure, with no error flag set.
            LogFnc.WriteLog(terminalId, _
                            LogFileFunction.LogType.ErrorLog, _
                            "CommonModel", _
                            "GetCalendarInfo", _
                            ex.ToString)

        Finally

            ' All three cache objects are released before the connection is closed.
            cFunc.ReleaseObject(sysListRst)
            cFunc.ReleaseObject(sysListParamA)
            cFunc.ReleaseObject(listA)
            cFunc.DisConnectCache(terminalId)

            LogFnc = Nothing

        End Try

        '-----------------------------------------------------
        'カレンダー情報の持った医療科リスト情報を返す
        '-----------------------------------------------------
        Return listResult


    End Function

    '******************************************************************************
    '* Name............GetAssignPostClass
    '* Content......... 選択職種から該当する項目クラスの値を取得する
    '******************************************************************************
    Public Function GetAssignPostClass(piSessionId As String,
                                       piModuleName As String,
                                       piTerminalId As String,
                                       piPostCode As String,
                                       piBaseDate As String) As String

        ' "5" is the value returned when the connection fails, the server call throws, or the
        ' result cannot be converted.
        Dim strPostClass As String = "5"
        Dim sysList As Object

        '-----------------------------------------------------
        'クラス生成
        '-----------------------------------------------------
        Dim LogFnc As New LogFileFunction
        Dim cFunc As New CacheFunction
        Dim postObj As Object = Nothing
        Dim sysParam As CacheActiveX.Syslist = Nothing

        Try
            '-----------------------------------------------------
            'キャッシュ接続
            '-----------------------------------------------------
            If Not cFunc.ConnectCache(piSessionId, piTerminalId) Then
                'エラー処理
                LogFnc.WriteLog(piTerminalId, _
                        LogFileFunction.LogType.ErrorLog, _
                        "CommonModel", _
                        "GetAssignPostClass", _
                        "接続エラー")
                ' Exit Try skips the server call and leaves the default. The Finally block still
                ' calls DisConnectCache.
                Exit Try

            End If

            '-----------------------------------------------------
            'パラメータ設定
            '-----------------------------------------------------
            sysParam = New CacheActiveX.Syslist
            ' The server reads the parameters by position: post code first, then base date.
            sysParam.Add(piPostCode)
            sysParam.Add(piBaseDate)

            '-----------------------------------------------------
            'コントロールジェネレータオブジェクト取得
            '-----------------------------------------------------
            postObj = cFunc.Factory.Static("Mst.PostClass")
            sysList = postObj.GetAssignPostClass(piSessionId, piModuleName, sysParam)

            ' The reply is late-bound and turned into text with ToString. If the call returns
            ' Nothing, the exception is caught and the default "5" stays.
            strPostClass = sysList.ToString()

        Catch ex As Exception
            LogFnc.WriteLog(piTerminalId, _
                            LogFileFunction.LogType.ErrorLog, _
                            "CommonModel", _
                            "GetAssignPostClass", _
                            ex.Message & ex.ToString)

        Finally
            ' The connection is closed first. The two objects are then released only if they were
            ' created.
            cFunc.DisConnectCache(piTerminalId)
            If postObj IsNot Nothing Then cFunc.ReleaseObject(postObj)
            If sysParam IsNot Nothing Then cFunc.ReleaseObject(sysParam)
            LogFnc = Nothing
            cFunc = Nothing

        End Try

        Return strPostClass

    End Function

    '******************************************************************************
    '* Name............GetServerDateTime
    '* Content......... サーバー日時を取得
    '******************************************************************************
    Public Function GetServerDateTime(terminalId As String,
                                      sessionId As String) As String
        ' An empty string means failure, both for a failed connection and for an exception.
        Dim sysDate As String = String.Empty

        Dim cFunc As New CacheFunction()

        '-----------------------------------------------------
        'キャッシュ接続
        '-----------------------------------------------------
        If Not cFunc.ConnectCache(sessionId, terminalId) Then
            ' This returns before logFnc exists, so a connection failure here is not logged.
            Return sysDate
        End If

        ' Starting with a new Object means ReleaseObject in Finally always gets a non-null
        ' argument.
        Dim entity As Object = New Object()

        Dim logFnc As New LogFileFunction()
        'Sendデータ準備
        Try
            Dim internalDate As String
            Dim internalDate1 As String
            Dim internalDate2 As String
            '-----------------------------------------------------
            '取得準備
            '-----------------------------------------------------
            internalDate = String.Empty
            internalDate1 = String.Empty
            internalDate2 = String.Empty


            entity = cFunc.Factory.Static("Cm.Library")
            ' The two extra variables are passed in so the server call can fill them as output
            ' arguments. Their values after the call are combined below.
            internalDate = entity.GetServerDateTime( _
                                    internalDate1, _
                                    internalDate2)
            ' The three values are joined with commas. For example, a return of "X" with outputs
            ' "Y" and "Z" gives "X,Y,Z".
            sysDate = internalDate + _
                      "," + _
                      internalDate1 + "," + _
                       internalDate2
        Catch ex As Exception
            logFnc.WriteLog(terminalId, _
                            LogFileFunction.LogType.ErrorLog, _
                            "CommonModel", _
                            "GetServerDateTime", _
                            ex.ToString)
            ' Any exception makes the method return an empty string, the same as a failed
            ' connection.
            sysDate = String.Empty
        Finally
            cFunc.ReleaseObject(entity)
            cFunc.DisConnectCache(terminalId)
            logFnc = Nothing
            cFunc = Nothing
        End Try

        Return sysDate
    End Function

    '******************************************************************************
    '* Name............ChangeDate
    '* Content......... 日付編集
    '******************************************************************************
    Public Function ChangeDate(ByVal terminalId As String, _
                               ByVal sessionId As String, _
                               ByVal baseDate As String, _
                               ByVal interval As String, _
                               ByVal changeValue As String) As String

        ' An empty string is the failure value for both a failed connection and an exception.
        Dim sysDate As String = String.Empty

        Dim cFunc As New CacheFunction()

        '-----------------------------------------------------
        'キャッシュ接続
        '-----------------------------------------------------
        If Not cFunc.ConnectCache(sessionId, terminalId) Then
            Return sysDate
        End If

        Dim entity As Object = New Object()

        Dim logFnc As New LogFileFunction()
        'Sendデータ準備
        Try
            '-----------------------------------------------------
            '処理実行
            '-----------------------------------------------------
            entity = cFunc.Factory.Static("Cm.Library")
            ' The date arithmetic is done entirely by the server's DateAdd. All three inputs are
            ' passed as strings, and the reply is stored as the result string.
            sysDate = entity.DateAdd(baseDate, interval, changeValue)
        Catch ex As Exception
            logFnc.WriteLog(terminalId, _
                            LogFileFunction.LogType.ErrorLog, _
                            "CommonModel", _
                            "ChangeDate", _
                            ex.ToString)
            ' On failure the empty string is returned, so callers cannot tell a connect error from
            ' a calculation error.
            sysDate = String.Empty
        Finally
            cFunc.ReleaseObject(entity)
            cFunc.DisConnectCache(terminalId)
            logFnc = Nothing
            cFunc = Nothing
        End Try

        Return sysDate
    End Function
    '******************************************************************************
    '* Name............GetDayMoveDate
    '* Content......... 再来に該当する日付を取得
    '******************************************************************************
    Public Function GetDayMoveDate(terminalId As String,
                                   sessionId As String,
                                   patientId As String,
                                   baseDate As String,
                                   dayMoveType As String,
                                   frontFlg As String) As String
        ' Empty string is the failure value, as in the other date helpers.
        Dim sysDate As String = String.Empty

        Dim cFunc As New CacheFunction()

        '-----------------------------------------------------
        '接続
        '-----------------------------------------------------
        If Not cFunc.ConnectCache(sessionId, terminalId) Then
            Return sysDate
        End If

        Dim entity As Object = New Object()

        Dim logFnc As New LogFileFunction()
        'Sendデータ準備
        Try
            '-----------------------------------------------------
            '処理実行
            '-----------------------------------------------------
            entity = cFunc.Factory.Static("Cm.Library")
            ' The patient id is sent along with the base date, move type and front flag. The
            ' server picks the date, and its reply is returned unchanged.
            sysDate = entity.GetDayMoveDate(patientId, baseDate, dayMoveType, frontFlg)
        Catch ex As Exception
            logFnc.WriteLog(terminalId, _
                            LogFileFunction.LogType.ErrorLog, _
                            "CommonModel", _
                            "GetDayMoveDate", _
                            ex.ToString)
            ' Exceptions are logged and collapsed to an empty result.
            sysDate = String.Empty
        Finally
            cFunc.ReleaseObject(entity)
            cFunc.DisConnectCache(terminalId)
            logFnc = Nothing
            cFunc = Nothing
        End Try

        Return sysDate
    End Function

    '******************************************************************************
    '* Name............SaveStamp
    '* Content......... スタンプ単位の保存をする
    '******************************************************************************
    Public Function SaveStamp(terminalId As String,
                              sessionId As String,
                              moduleName As String,
                              pathFlg As Integer,
                              stampList As List(Of String),
                              detailList As List(Of String)) As ResultModel

        ' Result holds the server's reply as text. MessageInfo carries any connection, empty-reply
        ' or exception error.
        Dim saveResult As New ResultModel


        Dim stamp As CacheActiveX.Syslist
        Dim detail As CacheActiveX.Syslist
        Dim logFnc As New LogFileFunction()

        ' Unlike the other methods, this CacheFunction is constructed with the session id.
        Dim cacheFnc As New CacheFunction(sessionId)

        '-----------------------------------------------------
        'キャッシュ接続
        '-----------------------------------------------------
        If Not cacheFnc.ConnectCache(sessionId, terminalId, True) Then

            'エラーハンドル設定
            saveResult.MessageInfo.ErrorHandle = cacheFnc.ErrorHandle
            saveResult.MessageInfo.ErrMsgInfo = cacheFnc.ErrorMessageInfo

            ' Returning early here means the Syslists and factory object have not been created
            ' yet.
            Return saveResult

        End If

        ' entity starts as a plain Object so the release in Finally always has something non-null.
        Dim entity As Object = New Object
        Try
            '------------------------------------------------------
            'パラメータの作成
            '------------------------------------------------------
            'リストをSysListに詰替え(Stamp)
            stamp = New CacheActiveX.Syslist

            Dim i As Integer

            ' The stamp strings are copied in list order. An empty list produces an empty Syslist.
            For i = 0 To stampList.Count - 1
                stamp.Add(stampList.Item(i))
            Next

            'リストをSysListに詰替え(Detail)
            detail = New CacheActiveX.Syslist

            For i = 0 To detailList.Count - 1
                detail.Add(detailList.Item(i))
            Next

            '------------------------------------------------------
            '更新
            '------------------------------------------------------
            entity = cacheFnc.Factory.Static("St.StampData")
            ' pathFlg is passed as an Integer. The server's reply is converted with ToString, and
            ' an empty reply is treated as a failed save.
            saveResult.Result = entity.SaveStamp(sessionId,
                                  moduleName,
                                  pathFlg,
                                  stamp,
                                  detail).ToString()
            ' For example, an empty reply sets ErrorHandle to ERROR99 and loads that message with
            ' the update-failure text attached.
            If saveResult.Result.Length = 0 Then
                saveResult.MessageInfo.ErrorHandle = ERROR99

                Dim msgClass As New MessageFunction(cacheFnc)
                ' The message lookup uses the same cacheFnc, so it must run before Finally
                ' disconnects.
                msgClass.GetMessage(sessionId, terminalId, "WebFunction", saveResult.MessageInfo.ErrorHandle, "<更新失敗>")

                saveResult.MessageInfo.ErrMsgInfo = msgClass.MessageInfo

            End If

        Catch ex As Exception

            ' Log entries from this method are tagged with the class name StampModel.
            logFnc.WriteLog(terminalId, _
                        LogFileFunction.LogType.ErrorLog, _
                        "StampModel", _
                        "SaveStamp", _
                        ex.ToString)
            '-----------------------------------------------------
            'エラーハンドル設定
            '-----------------------------------------------------
            saveResult.MessageInfo.ErrorHandle = ERROR99

            Dim msgClass As New MessageFunction(cacheFnc)
            ' The exception text is wrapped in angle brackets and passed as the message's extra
            ' text.
            msgClass.GetMessage(sessionId, terminalId, "WebFunction", saveResult.MessageInfo.ErrorHandle, "<" + ex.ToString() + ">")

            saveResult.MessageInfo.ErrMsgInfo = msgClass.MessageInfo
        Finally
            'メモリの解放
            cacheFnc.ReleaseObject(entity)
            ' The Syslists are released after the factory object and before the connection is
            ' closed.
            cacheFnc.ReleaseObject(stamp)
            cacheFnc.ReleaseObject(detail)
            cacheFnc.DisConnectCache(terminalId)
            logFnc = Nothing
            cacheFnc = Nothing

        End Try

        Return saveResult


    End Function


    '******************************************************************************
    '* Name............GetPostName
    '* Content......... 選択職種から該当する項目クラスの値を取得する
    '******************************************************************************
    Public Function GetPostName(piSessionId As String,
                                piModuleName As String,
                                piTerminalId As String,
                                piPostCode As String,
                                piBaseDate As String) As PostClassResultModel
        ' When the server returns nothing or an empty list, the model keeps its default field
        ' values and no error is set.
        Dim resultModel As New PostClassResultModel
        Dim sysList As Object

        '-----------------------------------------------------
        'クラス生成
        '-----------------------------------------------------
        Dim LogFnc As New LogFileFunction
        Dim cFunc As New CacheFunction
        Dim postObj As Object = Nothing
        Dim sysParam As CacheActiveX.Syslist = Nothing

        Try
            '-----------------------------------------------------
            'キャッシュ接続
            '-----------------------------------------------------
            If Not cFunc.ConnectCache(piSessionId, piTerminalId) Then
                'エラー処理
                LogFnc.WriteLog(piTerminalId, _
                        LogFileFunction.LogType.ErrorLog, _
                        "CommonModel", _
                        "GetPostName", _
                        "接続エラー")

                'エラーハンドル設定
                resultModel.LoginCheckResult.ErrorHandle = cFunc.ErrorHandle
                ' The connection error is copied into LoginCheckResult, and Exit Try goes straight
                ' to cleanup.
                resultModel.LoginCheckResult.ErrMsgInfo = cFunc.ErrorMessageInfo

                Exit Try

            End If

            '-----------------------------------------------------
            '日付に変換
            '-----------------------------------------------------
            Dim tmpBaseDate As Integer = 0
            ' An empty base date stays 0. A value that CInt cannot convert, such as "abc", also
            ' becomes 0, while "12345" becomes 12345.
            If piBaseDate.Length <> 0 Then
                Try
                    tmpBaseDate = CInt(piBaseDate)
                Catch ex As Exception                ' 例外が発生した時に実行するブロック
                    tmpBaseDate = 0
                End Try

            End If

            '-----------------------------------------------------
            'コントロールジェネレータオブジェクト取得
            '-----------------------------------------------------
            postObj = cFunc.Factory.Static("Mst.Post")
            ' The base date is sent to the server as the Integer from the conversion above, not as
            ' the original string.
            sysList = postObj.GetMstPost(piSessionId, piModuleName, piPostCode, tmpBaseDate)

            ' Assigning the late-bound reply to a Syslist variable throws if it is another type.
            ' That exception is caught and reported as ERROR99.
            sysParam = sysList
            If sysParam Is Nothing Then
                Exit Try
            End If

            ' An empty reply counts as "not found" rather than an error, so the model is returned
            ' without post data.
            If (sysParam.Count = 0) Then
                Exit Try
            End If

            With resultModel
                .PostCode = piPostCode
                ' Items 1 to 5 are read by position: name, short name, second short name, limit
                ' start and limit end. A reply with fewer than five items throws and is reported
                ' as ERROR99.
                .PostName = sysParam.Item(1)
                .PostSName = sysParam.Item(2)
                .PostSName2 = sysParam.Item(3)
                .LimitStartDate = sysParam.Item(4)
                .LimitEndDate = sysParam.Item(5)
            End With

        Catch ex As Exception
            LogFnc.WriteLog(piTerminalId, _
                            LogFileFunction.LogType.ErrorLog, _
                            "CommonModel", _
                            "GetPostName", _
                            ex.Message & ex.ToString)

            'エラーハンドル設定
            Dim msgClass As New MessageFunction(cFunc)

            ' Here ERROR99 is passed to GetMessage as a string, with the exception text as the
            ' extra detail.
            msgClass.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(ERROR99), ex.Message & ex.ToString)

            resultModel.LoginCheckResult.ErrorHandle = ERROR99
            resultModel.LoginCheckResult.ErrMsgInfo = msgClass.MessageInfo

        Finally
            ' The connection is closed before the conditional releases, the same order used in
            ' GetAssignPostClass.
            cFunc.DisConnectCache(piTerminalId)
            If postObj IsNot Nothing Then cFunc.ReleaseObject(postObj)
            If sysParam IsNot Nothing Then cFunc.ReleaseObject(sysParam)
            LogFnc = Nothing
            cFunc = Nothing

        End Try

        ' The model returns either post data, defaults, or an error in LoginCheckResult.
        Return resultModel

    End Function


End Class
