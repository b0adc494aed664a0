' Reads and writes patient details, print settings, print journal entries, the application server
' choice, context menus and window layouts held behind a cache connection. Each method creates its
' own CacheFunction and connects with ConnectCache using the session and terminal IDs. It then
' gets a cache object by class name through Factory.Static or Factory.ResultSet, calls one routine
' on it and turns the reply into a model, an integer or a Hashtable. Exceptions raised inside each
' Try are written to the error log through LogFileFunction instead of being rethrown, so the
' caller gets a default result and must check the returned status. SetLayout, SetLayoutList and
' GetLayout exchange lists with the Cm.Layout class by position, so all three must agree on the
' order of the values.
Partial Public Class CommonModel

    Public Function GetPatientBaseInfo(piSessionId As String, _
                                       piTerminalId As String, _
                                       piPatientId As String, _
                                       Optional piNatMode As String = "0", _
                                       Optional piBaseDate As String = "") As PatientBaseInfoResultModel
        ' Every field starts empty and RetState starts as "ERR", so the caller gets this shape
        ' even when the connection, the call or the parsing fails.
        Dim baseInfoResult As New PatientBaseInfoResultModel
        Dim logClass As New LogFileFunction

        With baseInfoResult
            .PatientId = piPatientId
            .PatientKanaName = String.Empty
            .PatientKanjiName = String.Empty
            .KaretAge = String.Empty
            .Age = String.Empty
            .KarteBirthDay = String.Empty
            .BirthDay = String.Empty
            .Sex = String.Empty
            .PatientPhoto = String.Empty
            .KarteAboType = String.Empty
            .AboType = String.Empty
            .RhType = String.Empty
            .KarteBloodType = String.Empty
            .BloodType = String.Empty
            .OtherBloodType = String.Empty
            .KarteBloodTypeClass = String.Empty
            .BloodTypeClass = String.Empty
            .OtherBloodTypeClass = String.Empty
            .RetState = "ERR"
        End With


        Dim cacheFunctionClass As New CacheFunction
        ' A failed connection returns the all-empty "ERR" result before the Try, so the Finally
        ' block's releases and disconnect do not run on this path.
        If cacheFunctionClass.ConnectCache(piSessionId, piTerminalId, True) = False Then
            Return baseInfoResult
        End If

        Dim objCacheClass As New Object
        Dim syslist As New CacheActiveX.Syslist

        Dim resultInfo As String
        Try
            syslist = New CacheActiveX.Syslist

            objCacheClass = cacheFunctionClass.Factory.Static("Pp.Library")

            ' An omitted, Nothing or empty mode becomes "0" so that CInt below gets a number; a
            ' non-numeric mode makes CInt throw, the Catch logs it and RetState stays "ERR".
            If piNatMode Is Nothing OrElse piNatMode.Length = 0 Then
                piNatMode = "0"
            End If
            resultInfo = objCacheClass.GetPatientBaseInfo(piPatientId, CInt(piNatMode), piBaseDate)

            ' An empty reply leaves every field empty and RetState "ERR", the same result a
            ' failure gives.
            If resultInfo.Length > 0 Then
                Dim aryTmp As String()
                With baseInfoResult
                    ' The reply is one tab-separated line read by position: index 0 is the kana
                    ' name and index 16 is the other blood type class, so at least 17 fields are
                    ' needed and any extra fields are ignored. With only 10 fields, for example,
                    ' aryTmp(10) throws, fields 0 to 9 stay copied, RetState stays "ERR" and the
                    ' exception is logged.
                    aryTmp = resultInfo.ToString().Split(vbTab)
                    .PatientKanaName = aryTmp(0)
                    .PatientKanjiName = aryTmp(1)
                    .KaretAge = aryTmp(2)
                    .Age = aryTmp(3)
                    .KarteBirthDay = aryTmp(4)
                    .BirthDay = aryTmp(5)
                    .Sex = aryTmp(6)
                    .PatientPhoto = aryTmp(7)
                    .KarteAboType = aryTmp(8)
                    .AboType = aryTmp(9)
                    .RhType = aryTmp(10)
                    .KarteBloodType = aryTmp(11)
                    .BloodType = aryTmp(12)
                    .OtherBloodType = aryTmp(13)
                    .KarteBloodTypeClass = aryTmp(14)
                    .BloodTypeClass = aryTmp(15)
                    .OtherBloodTypeClass = aryTmp(16)
                    ' RetState becomes "OK" only after all 17 positions have been read without an
                    ' exception.
                    .RetState = "OK"
                End With
            End If

        Catch ex As Exception
            logClass.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPatientInfo", ex.ToString)
        Finally
            'キャッシュオブジェクトの解放
            cacheFunctionClass.ReleaseObject(objCacheClass)
            cacheFunctionClass.ReleaseObject(syslist)
            ' Disconnecting in Finally closes the connection opened above on both success and a
            ' logged exception.
            cacheFunctionClass.DisConnectCache(piTerminalId)

            logClass = Nothing

        End Try

        Return baseInfoResult

    End Function

    Public Function GetPrintWay(ByVal LoginSid As String, _
                          ByVal TerminalId As String, _
                          ByVal DeviceType As String, _
                          ByVal UserId As String, _
                          ByVal ApsrvNow As String, _
                          ByVal PrintId As String) As Integer

        Dim logClass As New LogFileFunction
        ' 0 is returned when the connection fails or the cache call throws, so a caller cannot
        ' tell those cases from a cache reply that is itself 0.
        Dim printFlag As Integer = 0

        Dim cf As New CacheFunction
        If cf.ConnectCache(LoginSid, TerminalId, True) = False Then
            Return printFlag
        End If
        'Cache操作クラス
        Dim objCacheClass As New Object

        Try
            objCacheClass = cf.Factory.Static("Mst.PrinterSettings")
            ' DeviceType must be numeric text for CInt; otherwise the exception is logged and
            ' printFlag stays 0.
            printFlag = objCacheClass.GetPrintWay(CInt(DeviceType), PrintId)

        Catch ex As Exception
            logClass.WriteLog(TerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPrintWay", ex.ToString)
            '本処理失敗

        Finally
            'キャッシュオブジェクトの解放
            cf.ReleaseObject(objCacheClass)
            cf.DisConnectCache(TerminalId)

            logClass = Nothing
        End Try

        Return printFlag
    End Function


    Public Function SaveTpPrintCommonJnl(ByVal LoginSid As String, _
                            ByVal TerminalId As String, _
                            ByVal DeviceType As String, _
                            ByVal UserId As String, _
                            ByVal ApsrvNow As String, _
                            ByVal PrintId As String, _
                            ByVal PrintKey As String, _
                            ByVal PrintPara As String) As Integer

        Dim logClass As New LogFileFunction
        ' As in GetPrintWay, 0 covers a failed connection, a logged exception and a cache reply of
        ' 0 alike.
        Dim saveFlag As Integer = 0

        Dim cf As New CacheFunction
        If cf.ConnectCache(LoginSid, TerminalId, True) = False Then
            Return saveFlag
        End If
        'Cache操作クラス
        Dim objCacheClass As New Object

        Try
            objCacheClass = cf.Factory.Static("Tp.CommonPrintJnl")
            ' The arguments reach SaveJnlData by position (session, print ID, print key, terminal,
            ' user, print parameters), and the integer it returns becomes this method's result.
            saveFlag = objCacheClass.SaveJnlData(LoginSid, PrintId, PrintKey, TerminalId, UserId, PrintPara)

        Catch ex As Exception
            logClass.WriteLog(TerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "SaveTpPrintCommonJnl", ex.ToString)
            '本処理失敗
        Finally
            'キャッシュオブジェクトの解放
            cf.ReleaseObject(objCacheClass)
            cf.DisConnectCache(TerminalId)
            logClass = Nothing

        End Try

        Return saveFlag
    End Function

    ''' <summary>
    ''' Apサーバ変更
    ''' </summary>
    ''' <param name="LoginSid">ログインSID</param>
    ''' <param name="TerminalId">端末ID</param>
    ''' <param name="APServerAddress">接続先APサーバIPアドレス</param>
    ''' <returns>処理結果</returns>
    Public Function ChangeAPServer(ByVal LoginSid As String, _
                                    ByVal TerminalId As String, _
                                    ByVal APServerAddress As String) As ProcessingResultModel

        Dim retModel As New ProcessingResultModel
        Dim cacheFunctionClass As New CacheFunction

        Try

            ' The defaults describe a one-button error dialog captioned "OK". ErrorHandle 0 with
            ' an empty message means success. An exception is logged and returns ErrorHandle 99.
            With retModel
                .ErrorHandle = 0
                .ErrMsgInfo = New MessageInfo()
                With .ErrMsgInfo
                    .MsgId = String.Empty
                    .Message = String.Empty
                    .FontSize = MessageInfo.FontSizeType.Normal
                    .FontColor = MessageInfo.FontColorType.Black
                    .Icon = MessageInfo.IconType.Err
                    .BottonCount = 1
                    ReDim .BottonCaption(0)
                    .BottonCaption(0) = "OK"
                    .MessageType = MessageInfo.MsgType.Normal
                    .BottonFocus = 1
                End With
            End With

            ' Here the connection is opened inside the Try, so the Finally below disconnects even
            ' when connecting fails. On that failure, the cache's own error code and message
            ' replace the defaults set above.
            If cacheFunctionClass.ConnectCache(LoginSid, TerminalId, True) = False Then
                With retModel
                    .ErrorHandle = cacheFunctionClass.ErrorHandle
                    .ErrMsgInfo = cacheFunctionClass.ErrorMessageInfo
                End With
                Return retModel
            End If

            Dim loginfunc As New LoginFunction(cacheFunctionClass)
            '世代管理情報更新
            If loginfunc.ChangeAPServer(LoginSid, TerminalId, APServerAddress) = False Then
                ' When the change fails, the LoginFunction error code also serves as the message
                ' ID: it is converted to text and looked up, and the message found replaces the
                ' default "OK" dialog. On success the defaults stay as they are.
                retModel.ErrorHandle = loginfunc.ErrorHandle

                Dim msgClass As New MessageFunction(cacheFunctionClass)
                '引数：①：セッションID、②：端末連番、③：呼び元クラス、④：メッセージID、⑤：デフォルトメッセージ
                msgClass.GetMessage(LoginSid, TerminalId, "WebFunction", CStr(retModel.ErrorHandle), String.Empty)
                retModel.ErrMsgInfo = msgClass.MessageInfo
                msgClass = Nothing

            End If

        Catch ex As Exception
            '本処理失敗
            Dim logClass As New LogFileFunction
            logClass.WriteLog(TerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "ChangeAPServer", ex.ToString)
            ' Only the code changes here; whatever message info was set before the exception is
            ' returned with it.
            retModel.ErrorHandle = MessageFunction.FunctionError.Exception

        Finally
            cacheFunctionClass.DisConnectCache(TerminalId)
        End Try

        Return retModel

    End Function

    Public Function GetMenuContentById(ByVal LoginSid As String, _
                                          ByVal TerminalId As String, _
                                          ByVal MenuId As String) As Hashtable
        Dim logClass As New LogFileFunction
        Dim resultInfo As String
        ' The table holds at most one entry, MenuId mapped to its content text. It is returned
        ' empty when the connection fails or an exception occurs.
        Dim menuContentInfo As New Hashtable

        Dim cf As New CacheFunction
        If cf.ConnectCache(LoginSid, TerminalId, True) = False Then
            Return menuContentInfo
        End If
        'Cache操作クラス
        Dim objCacheClass As New Object
        Try
            objCacheClass = cf.Factory.Static("Mst.ContextMenu")
            resultInfo = objCacheClass.GetMenuContentById(MenuId)
            ' The entry is added only after the cache call returns, so a throwing call adds
            ' nothing. A Nothing MenuId makes Hashtable.Add throw ArgumentNullException, which is
            ' logged.
            menuContentInfo.Add(MenuId, resultInfo)
        Catch ex As Exception
            logClass.WriteLog(TerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetMenuContentById", ex.ToString)
            '本処理失敗
        Finally
            'キャッシュオブジェクトの解放
            cf.ReleaseObject(objCacheClass)
            cf.DisConnectCache(TerminalId)
            logClass = Nothing
        End Try
        Return menuContentInfo
    End Function

    Public Function GetMenuContentByCategory(ByVal LoginSid As String, _
                                          ByVal TerminalId As String, _
                                          ByVal MenuCategory As String) As Hashtable
        Dim logClass As New LogFileFunction
        Dim menuContentInfo As New Hashtable

        Dim cf As New CacheFunction
        If cf.ConnectCache(LoginSid, TerminalId, True) = False Then
            Return menuContentInfo
        End If
        Dim menuList As New CacheActiveX.ResultSet
        Try
            ' The named query runs on the cache with MenuCategory as its argument. Each row
            ' supplies its MenuId column as the key and its MenuContent column as the value.
            menuList = cf.Factory.ResultSet("Mst.ContextMenu", "GetMenuContentByCategory")
            menuList.Execute(MenuCategory)
            Do While menuList.Next()
                ' A repeated MenuId makes Hashtable.Add throw, which ends the loop. The rows read
                ' before it stay in the table, and that partial table is returned after the error
                ' is logged.
                menuContentInfo.Add(menuList.GetDataByName("MenuId").ToString(), menuList.GetDataByName("MenuContent").ToString())
            Loop
        Catch ex As Exception
            logClass.WriteLog(TerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetMenuContentByCategory", ex.ToString)
            '本処理失敗
        Finally
            'キャッシュオブジェクトの解放
            cf.ReleaseObject(menuList)
            ' The result set and the connection are released whether the loop finished or stopped
            ' early.
            cf.DisConnectCache(TerminalId)
            logClass = Nothing
        End Try
        Return menuContentInfo
    End Function

    Public Function SetLayout(ByVal terminalId As String, _
                              ByVal sessionId As String, _
                              ByVal programId As String, _
                              ByVal admitClass As String, _
                              ByVal layoutCode As String, _
                              ByVal layoutName As String, _
                              ByVal ctrl As String, _
                              ByVal topLocation As Integer, _
                              ByVal leftLocation As Integer, _
                              ByVal height As Integer, _
                              ByVal width As Integer, _
                              ByVal windowStatus As Integer, _
                              ByVal otherInfo As String) As Integer
        ' 1 means the data was sent, and 0 means the connection failed or an exception was thrown.
        Dim ret As Integer = 1
        Dim cacheFunctionClass As New CacheFunction
        If cacheFunctionClass.ConnectCache(sessionId, terminalId, True) = False Then
            ret = 0
            Return ret
        End If

        Dim layoutList As New CacheActiveX.Syslist
        'Cache操作クラス
        Dim objCacheClass As New Object

        Dim logClass As New LogFileFunction
        Try
            layoutList = New CacheActiveX.Syslist
            ' Cm.Layout reads this list by position, so these eleven values must keep this order.
            ' GetLayout later looks a layout up by programId, admitClass, layoutCode and ctrl.
            layoutList.Add(programId)
            layoutList.Add(admitClass)
            layoutList.Add(layoutCode)
            layoutList.Add(layoutName)
            layoutList.Add(ctrl)
            ' The integers are sent as text, so a top location of 120 goes in as "120".
            layoutList.Add(topLocation.ToString)
            layoutList.Add(leftLocation.ToString)
            layoutList.Add(height.ToString)
            layoutList.Add(width.ToString)
            layoutList.Add(windowStatus.ToString)
            layoutList.Add(otherInfo)

            objCacheClass = cacheFunctionClass.Factory.Static("Cm.Layout")
            ' ret depends only on whether an exception occurs; the value SetData returns does not
            ' change it.
            objCacheClass.SetData(sessionId, layoutList)

        Catch ex As Exception
            logClass.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "SetLayout", ex.ToString)
            '本処理失敗
            ret = 0
        Finally
            'キャッシュオブジェクトの解放
            cacheFunctionClass.ReleaseObject(layoutList)
            cacheFunctionClass.ReleaseObject(objCacheClass)
            cacheFunctionClass.DisConnectCache(terminalId)

            logClass = Nothing
        End Try

        Return ret
    End Function


    Public Function SetLayoutList(ByVal terminalId As String, _
                                  ByVal sessionId As String, _
                                  ByVal programId As String, _
                                  ByVal lstLayoutModel As List(Of LayOutModel)) As Integer
        ' Returns 1 when no exception occurs, including for an empty list, where no cache call is
        ' made. Returns 0 on a connection failure or any exception.
        Dim ret As Integer = 1
        Dim cacheFunctionClass As New CacheFunction
        If cacheFunctionClass.ConnectCache(sessionId, terminalId, True) = False Then
            ret = 0
            Return ret
        End If

        Dim layoutList As New CacheActiveX.Syslist
        'Cache操作クラス
        Dim objCacheClass As New Object

        Dim logClass As New LogFileFunction

        Try

            ' Each item gets its own SetData call over the same connection. An exception on the
            ' third item, for example, leaves the first two already sent, skips the rest and
            ' returns 0. A Nothing list throws here and also returns 0.
            For Each layoutModel As LayOutModel In lstLayoutModel
                ' The previous list, or the initial one on the first pass, is released before a
                ' fresh one is built, so only one list is held at a time; the Finally releases the
                ' last one.
                cacheFunctionClass.ReleaseObject(layoutList)
                layoutList = New CacheActiveX.Syslist
                layoutList.Add(layoutModel.programId)
                layoutList.Add(layoutModel.admitClass)
                layoutList.Add(layoutModel.layoutCode)
                layoutList.Add(layoutModel.layoutName)
                layoutList.Add(layoutModel.ctrl)
                ' The values are added as the model holds them, whereas SetLayout converts its
                ' integer arguments with ToString first. The order matches SetLayout's list.
                layoutList.Add(layoutModel.topLocation)
                layoutList.Add(layoutModel.leftLocation)
                layoutList.Add(layoutModel.height)
                layoutList.Add(layoutModel.width)
                layoutList.Add(layoutModel.windowStatus)
                layoutList.Add(layoutModel.otherInfo)
                objCacheClass = cacheFunctionClass.Factory.Static("Cm.Layout")
                objCacheClass.SetData(sessionId, layoutList)
            Next
        Catch ex As Exception
            logClass.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "SetLayoutList", ex.ToString)
            '本処理失敗
            ret = 0
        Finally
            'キャッシュオブジェクトの解放
            cacheFunctionClass.ReleaseObject(layoutList)
            cacheFunctionClass.ReleaseObject(objCacheClass)
            cacheFunctionClass.DisConnectCache(terminalId)

            logClass = Nothing
        End Try

        Return ret
    End Function


    Public Function GetLayout(ByVal terminalId As String, _
                              ByVal sessionId As String, _
                              ByVal programId As String, _
                              ByVal admitClass As String, _
                              ByVal layoutCode As String, _
                              ByVal ctrl As String) As LayoutResultModel

        ' The layout fields keep their defaults unless the lookup finds a layout. A connection
        ' failure is reported through LoginCheckResult instead.
        Dim resultModel As New LayoutResultModel
        Dim cacheFunctionClass As New CacheFunction

        If cacheFunctionClass.ConnectCache(sessionId, terminalId, True) = False Then
            With resultModel.LoginCheckResult
                .ErrorHandle = cacheFunctionClass.ErrorHandle
                .ErrMsgInfo = cacheFunctionClass.ErrorMessageInfo
            End With
            Return resultModel
        End If

        Dim logClass As New LogFileFunction
        Dim layoutList As New CacheActiveX.Syslist
        Dim layoutOutputList As New CacheActiveX.Syslist

        'Cache操作クラス
        Dim objCacheClass As New Object

        Try
            Dim resultInfo As Integer = 0
            layoutList = New CacheActiveX.Syslist
            ' Four keys, in this order, identify the layout: program, admit class, layout code and
            ' control.
            layoutList.Add(programId)
            layoutList.Add(admitClass)
            layoutList.Add(layoutCode)
            layoutList.Add(ctrl)

            layoutOutputList = New CacheActiveX.Syslist
            objCacheClass = cacheFunctionClass.Factory.Static("Cm.Layout")

            ' GetData fills layoutOutputList. A return of 1 means a layout was found, and any
            ' other value leaves the layout fields of resultModel untouched.
            resultInfo = objCacheClass.GetData(sessionId, layoutList, layoutOutputList)

            If resultInfo = 1 Then
                With resultModel
                    ' Positions 1 to 7 of the output are read, from name through other info, in
                    ' the same order SetLayout stores them; other positions are not read. If a
                    ' value cannot be converted, CType throws, the fields set before it remain,
                    ' and the error is logged.
                    .LayoutName = CType(layoutOutputList(1), String)
                    .TopLocation = CType(layoutOutputList(2), Integer)
                    .LeftLocation = CType(layoutOutputList(3), Integer)
                    .HeightSize = CType(layoutOutputList(4), Integer)
                    .WidthSize = CType(layoutOutputList(5), Integer)
                    .WindowStatus = CType(layoutOutputList(6), Integer)
                    .OtherInfo = CType(layoutOutputList(7), String)
                End With
            End If
        Catch ex As Exception
            logClass.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetLayout", ex.ToString)
            '本処理失敗
        Finally
            'キャッシュオブジェクトの解放
            cacheFunctionClass.ReleaseObject(layoutList)
            cacheFunctionClass.ReleaseObject(layoutOutputList)
            cacheFunctionClass.ReleaseObject(objCacheClass)
            ' All three cache objects are released and the connection is closed, whether or not a
            ' layout was found.
            cacheFunctionClass.DisConnectCache(terminalId)

            logClass = Nothing
        End Try

        Return resultModel
    End Function

End Class
