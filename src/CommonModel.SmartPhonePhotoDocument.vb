' Wraps calls to server-side classes, reached through CacheFunction's Factory, that register
' smartphone photos and documents, look up a viewer's launch parameters and check whether an order
' may be made. Each public method follows the same steps: connect with ConnectCache, pack its
' inputs into a CacheActiveX.Syslist in the positional order the server method reads, get a class
' proxy with Factory.Static, call it late-bound, and turn the reply into a model or an integer
' status. In Finally, each method releases the proxy and the list and disconnects. Exceptions are
' caught and logged with the terminal id and method name, not rethrown. SaveDocAndroid is the only
' method that wraps two server calls in one transaction, and GetDocumentNo works on a connection
' its caller already holds.
Partial Public Class CommonModel
    ''' <summary>
    ''' スマートフォンカメラ画像格納フォルダパスを取得する
    ''' </summary>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="moduleName">モジュール名</param>
    ''' <param name="cameraMode">カメラモード</param>
    ''' <param name="patientId">患者ID</param>
    ''' <param name="saveDate">保存日付</param>
    ''' <param name="docNo">文書番号</param>
    ''' <returns>パス情報モデル</returns>
    Public Function GetSmartPhoneFolderPath(sessionId As String, _
                                            terminalId As String, _
                                            moduleName As String, _
                                            cameraMode As String, _
                                            patientId As String, _
                                            saveDate As String, _
                                            docNo As String) As AndroidFilePath
        ' On a failed connection or any error, the caller gets this model with only the fields
        ' that were filled, so blank fields are the only sign of failure.
        Dim retModel As New AndroidFilePath
        Dim cache As New CacheFunction
        ' This return happens before Try, so nothing is released or disconnected on this path.
        If Not cache.ConnectCache(sessionId, terminalId) Then
            Return retModel
        End If
        Dim log As New LogFileFunction
        Dim result As String
        Dim syslistFactor As New CacheActiveX.Syslist
        Dim o As New Object
        Try
            result = String.Empty
            '変数を受け渡し用にセッションに格納
            syslistFactor = New CacheActiveX.Syslist
            ' The server method reads these four entries by position, so the order camera mode,
            ' patient id, save date, document number must not change.
            syslistFactor.Add(cameraMode)
            syslistFactor.Add(patientId)
            syslistFactor.Add(saveDate)
            syslistFactor.Add(docNo)
            'シンセサイザでパス取得
            o = cache.Factory.Static("Mst.ImageCategory")
            ' Because o is typed Object, this call is late-bound, and its name and argument count
            ' are checked only at run time.
            result = o.GetSmartPhoneFolderPath(sessionId, moduleName, syslistFactor)
            ' The reply must hold at least six tab-separated fields. For "a\tb\tc\td\te\tf",
            ' IISName gets a and SaveDate gets f. With fewer fields, an IndexOutOfRangeException
            ' is logged by the Catch, and the fields already set stay in the model.
            retModel.IISName = result.Split(vbTab)(0)
            retModel.FilePath = result.Split(vbTab)(1)
            retModel.FileName = result.Split(vbTab)(2)
            retModel.HttpFilePath = result.Split(vbTab)(3)
            retModel.HttpHeader = result.Split(vbTab)(4)
            retModel.SaveDate = result.Split(vbTab)(5)

        Catch ex As Exception
            ' The full exception text, including the stack, goes to the error log under this
            ' terminal id.
            log.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                         "CommonModel", "GetSmartPhoneFolderPath", ex.ToString())
        Finally
            'オブジェクトの解放
            cache.ReleaseObject(o)
            cache.ReleaseObject(syslistFactor)
            cache.DisConnectCache(terminalId)
            log = Nothing
            cache = Nothing
        End Try
        Return retModel
    End Function

    ''' <summary>
    ''' 患者写真の登録
    ''' </summary>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="moduleName">モジュール名</param>
    ''' <param name="patientId">患者ID</param>
    ''' <param name="setPhotoURL">写真格納URL</param>
    ''' <param name="fileName">ファイル名</param>
    ''' <returns>処理結果</returns>
    Public Function SetPatientPhoto(sessionId As String, _
                                    terminalId As String, _
                                    moduleName As String, _
                                    patientId As String, _
                                    setPhotoURL As String, _
                                    fileName As String) As Integer
        '戻り値
        Dim ret As Integer = 1
        ' The default of 1 is what the caller gets if the connection fails.
        Dim cache As New CacheFunction
        ' The third argument True is passed here, as in SaveDocAndroid and CheckCanMakeOrder, but
        ' not in GetSmartPhoneFolderPath or SetMedicalPhoto.
        If Not cache.ConnectCache(sessionId, terminalId, True) Then
            Return ret
        End If
        Dim log As New LogFileFunction
        Dim o As New Object
        Dim sysListTarget As New CacheActiveX.Syslist
        Dim filePath As String
        Try
            o = cache.Factory.Static("Nt.Library")
            ' The stored path is the URL and file name joined by a slash, e.g. "photos/p1" and
            ' "a.jpg" give "photos/p1/a.jpg". No slash handling is done on either part.
            filePath = setPhotoURL & "/" & fileName
            ' The method name is used exactly as the server class exposes it, and the late-bound
            ' Integer reply is stored straight into ret.
            ret = o.PutPatientPhote(sessionId, patientId, filePath)
            ' The server's status is inverted: a reply of 0 becomes 1, and any other value becomes
            ' 0.
            If ret = 0 Then
                ret = 1
            Else
                ret = 0
            End If
        Catch ex As Exception
            log.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                         "CommonModel", "SetPatientPhoto", ex.ToString())
            ' An exception also yields 1, the same value as a server reply of 0 and a failed
            ' connection.
            ret = 1
        Finally
            'オブジェクトの解放
            cache.ReleaseObject(o)
            cache.ReleaseObject(sysListTarget)
            cache.DisConnectCache(terminalId)
            log = Nothing
            cache = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' 診療記録写真の登録
    ''' </summary>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="moduleName">モジュール名</param>
    ''' <param name="patientId">患者ID</param>
    ''' <param name="targetDate">対象日</param>
    ''' <param name="setPhotoURL">写真格納URL</param>
    ''' <param name="fileName">ファイル名</param>
    ''' <param name="fileSize">ファイルサイズ</param>
    ''' <returns>処理結果</returns>
    Public Function SetMedicalPhoto(sessionId As String, _
                                    terminalId As String, _
                                    moduleName As String, _
                                    patientId As String, _
                                    targetDate As String, _
                                    setPhotoURL As String, _
                                    fileName As String, _
                                    fileSize As String) As Integer

        '戻り値
        Dim ret As Integer = 1
        ' As in SetPatientPhoto, 1 is the default returned on a failed connection or an exception.
        Dim cache As New CacheFunction
        If Not cache.ConnectCache(sessionId, terminalId) Then
            Return ret
        End If
        Dim log As New LogFileFunction
        Dim result As Integer
        Dim syslistFactor As New CacheActiveX.Syslist
        Dim o As New Object
        Try
            syslistFactor = New CacheActiveX.Syslist
            ' The nine entries are positional. Patient id and target date come first, then the
            ' fixed values 1, 0 and "", then file name, file size, URL and a trailing "".
            syslistFactor.Add(patientId)
            syslistFactor.Add(targetDate)
            syslistFactor.Add(1)
            syslistFactor.Add(0)
            syslistFactor.Add("")
            syslistFactor.Add(fileName)
            syslistFactor.Add(fileSize)
            syslistFactor.Add(setPhotoURL)
            syslistFactor.Add("")
            ''シンセサイザでの処理
            o = cache.Factory.Static("Pi.MedicalImageFile")
            ' The late-bound reply is converted to Integer on assignment, so a non-numeric reply
            ' throws and is logged.
            result = o.SaveMedicalImage(sessionId, moduleName, syslistFactor)
            ' This uses the same inversion as SetPatientPhoto: a server reply of 0 returns 1, and
            ' anything else returns 0.
            If result = 0 Then
                ret = 1
            Else
                ret = 0
                ' Returning from inside Try still runs Finally, so the proxy and list are released
                ' on this path too.
                Return 0
            End If

        Catch ex As Exception
            log.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                         "CommonModel", "SetMedicalPhoto", ex.ToString())
        Finally
            If cache IsNot Nothing Then
                'オブジェクトの解放
                cache.ReleaseObject(o)
                cache.ReleaseObject(syslistFactor)
                cache.DisConnectCache(terminalId)
            End If

            log = Nothing
            cache = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' 文書記録の登録
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piUserId">ログインユーザID</param>
    ''' <param name="piDocumentNameId">文書ID</param>
    ''' <param name="piPatientId">患者ID</param>
    ''' <param name="piPatientName">患者名</param>
    ''' <param name="piTitle">タイトル</param>
    ''' <param name="piDisplayDate">表示日時</param>
    ''' <param name="piDisplayTime">表示時刻</param>
    ''' <param name="piMessage">コメント</param>
    ''' <param name="piModuleName">モジュール名</param>
    ''' <param name="piUploadPath">格納先パス</param>
    ''' <param name="piDocumentNo">文書番号</param>
    ''' <param name="piServerFileName">サーバーファイル名</param>
    ''' <param name="piDepertmentCode">部署コード</param>
    ''' <returns>処理結果</returns>
    Public Function SaveDocAndroid(piSessionId As String, _
                                    piTerminalId As String, _
                                    piUserId As String, _
                                    piDocumentNameId As String, _
                                    piPatientId As String, _
                                    piPatientName As String, _
                                    piTitle As String, _
                                    piDisplayDate As Integer, _
                                    piDisplayTime As Integer, _
                                    piMessage As String, _
                                    piModuleName As String, _
                                    piUploadPath As String, _
                                    piDocumentNo As String, _
                                    piServerFileName As String, _
                                    piDepertmentCode As String) As Integer

        Dim log As New LogFileFunction
        Dim o As Object = Nothing
        Dim sysListMst As CacheActiveX.Syslist = Nothing
        Dim sysListDoc As CacheActiveX.Syslist = Nothing
        Dim cache As New CacheFunction
        Dim result As Integer = 0
        ' GetPostName is called on a separate CommonModel instance, which is dropped in Finally.
        Dim commonTarget As New CommonModel
        Dim postName As New PostClassResultModel
        Dim postClass As String = String.Empty
        Try
            ''Cache接続
            If Not cache.ConnectCache(piSessionId, piTerminalId, True) Then
                ' This return is inside Try, so Finally still runs and disconnects, with the proxy
                ' and both lists still Nothing.
                Return result
            End If
            ' When no department code is given, postClass stays empty and goes into the document
            ' list as an empty string.
            If piDepertmentCode <> "" Then
                '標榜名取得
                postName = commonTarget.GetPostName(piSessionId, piModuleName, piTerminalId, piDepertmentCode, "")
                ' The name lookup runs before TransactionStart, so it is not part of the
                ' transaction below.
                postClass = postName.PostName
            End If
            'トランザクション開始
            cache.Factory.TransactionStart()
            '文書本体URL生成
            Dim uploadPath As String = piUploadPath & "/" & piServerFileName
            ' The server reads 27 positional entries. Department code is 6th, post name 7th, title
            ' 8th, display date and time 9th and 10th, patient id and name 12th and 13th, message
            ' 15th, user id 21st, terminal id 22nd, document name id 23rd, and the upload path
            ' last. Inserting or removing an entry shifts all that follow.
            sysListDoc = New CacheActiveX.Syslist
            With sysListDoc
                .Add(1)
                .Add(1)
                .Add(piDocumentNo)
                .Add("")
                .Add(1)
                .Add(piDepertmentCode)
                .Add(postClass)
                .Add(piTitle)
                .Add(piDisplayDate)
                .Add(piDisplayTime)
                .Add("")
                .Add(piPatientId)
                .Add(piPatientName)
                .Add("")
                .Add(piMessage)
                .Add("")
                .Add(0)
                .Add(0)
                .Add("")
                .Add("")
                .Add(piUserId)
                .Add(piTerminalId)
                .Add(piDocumentNameId)
                .Add("")
                .Add("")
                ' This fixed code is the 26th entry, just before the upload path.
                .Add("CMEDHIST")
                ' The upload path is built from the upload folder and the server file name joined
                ' by a slash.
                .Add(uploadPath)
            End With

            ''メンタイトル情報作成
            sysListMst = New CacheActiveX.Syslist
            ' The title list holds four empty strings. It is sent as-is and is not reused for the
            ' history call.
            With sysListMst
                .Add("")
                .Add("")
                .Add("")
                .Add("")
            End With
            Dim addResult As Integer = 0
            Dim newDocNo As String = String.Empty
            ''プロキシ作成
            o = cache.Factory.Static("Nt.DocCommonLatest")
            ' newDocNo is passed as a variable, so the late-bound call can write back the number
            ' of the new document. The history entry below depends on that number.
            addResult = o.SetDocCommonLatest(piSessionId, _
                                            "SaveDocAndroid", _
                                            1, _
                                            sysListDoc, _
                                            sysListMst, _
                                            newDocNo)
            ' Here a server reply of 0 means failure, unlike SetPatientPhoto and SetMedicalPhoto.
            ' The transaction is rolled back and 0 is returned.
            If addResult = 0 Then
                cache.Factory.TransactionRollBack()
                log.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, _
                             "WinClientFunction", "SaveDocAndroid", "文書情報作成に失敗しました。")
                Return result
            End If
            'パラメータクリア
            If sysListDoc IsNot Nothing Then
                cache.ReleaseObject(sysListDoc)
                ' The list is released and replaced so the history call receives only the four
                ' entries added next, not the 27 used above.
                sysListDoc = New CacheActiveX.Syslist
            End If
            With sysListDoc
                .Add(1)
                .Add(1)
                ' The history row is keyed by the number returned from SetDocCommonLatest, not by
                ' piDocumentNo.
                .Add(newDocNo)
                .Add("")
            End With
            addResult = 0
            ''プロキシ作成
            o = cache.Factory.Static("Nt.DocCommonHistory")
            ' This second call runs in the same transaction. If it fails, the rollback also undoes
            ' the document written by SetDocCommonLatest.
            addResult = o.SetDocCommonHistory(piSessionId, _
                                            "SaveDocAndroid", _
                                            1, _
                                            sysListDoc)
            If addResult = 0 Then
                cache.Factory.TransactionRollBack()
                log.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, _
                             "WinClientFunction", "SaveDocAndroid", "文書情報作成に失敗しました。")
                Return result
            End If
            ''トランザクションコミット
            cache.Factory.TransactionCommit()
            ' The result becomes 1 only after the commit, so every other path returns 0.
            result = 1

        Catch ex As Exception
            ' Unlike the other methods, this error log is written under a name that prefixes
            ' "ErrorLog_" to the terminal id.
            cache.Factory.TransactionRollBack()
            log.WriteLog("ErrorLog_" & piTerminalId, LogFileFunction.LogType.ErrorLog, _
                         "CommonModel", "SaveDocAndroid", ex.ToString())
        Finally
            ' Finally runs on every return above, including the early ones, so all three objects
            ' are always passed to ReleaseObject.
            cache.ReleaseObject(o)
            cache.ReleaseObject(sysListMst)
            cache.ReleaseObject(sysListDoc)
            cache.DisConnectCache(piTerminalId)
            If commonTarget IsNot Nothing Then
                commonTarget = Nothing
            End If
            If postName IsNot Nothing Then
                postName = Nothing
            End If
            log = Nothing
            cache = Nothing
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Uses a CacheFunction the caller has already connected. It neither connects nor disconnects,
    ''' and it releases only its own proxy. An exception leaves the empty string as the result.
    ''' </summary>
    Private Function GetDocumentNo(ByVal piSessionId As String, _
                           ByVal piTerminalId As String, _
                           ByRef piCacheFunction As CacheFunction) As String

        Dim log As New LogFileFunction
        Dim result As String = String.Empty
        Dim factory As Object = Nothing
        Try
            log.WriteLog(piTerminalId, LogFileFunction.LogType.TraceLog, _
                       "GroupChatModel", "GetDocumentNo", "新規文書番号取得 開始")
            '文書番号(主キー)取得
            factory = piCacheFunction.Factory.Static("Nt.Library")
            ' The late-bound reply is taken as the new document number. Trace lines are written
            ' before and after the call.
            result = factory.GetDocumentNo(piSessionId, _
                                           "GetDocumentNo", _
                                           1)
            log.WriteLog(piTerminalId, LogFileFunction.LogType.TraceLog, _
                       "GroupChatModel", "GetDocumentNo", "新規文書番号取得 終了")

        Catch ex As Exception
            log.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, _
                         "GroupChatModel", "GetDocumentNo", ex.ToString())
        Finally
            piCacheFunction.ReleaseObject(factory)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns the viewer URL and launch parameter for an order, or an error code and message in
    ''' MessageInfo. piEndFlg defaults to 0 when omitted.
    ''' </summary>
    Public Function GetViewCParameter(piSessionId As String, _
                                          piTerminalId As String, _
                                          piPatientId As String, _
                                          piOrderNo As String, _
                                          piOrderType As String, _
                                          piEnforcedDate As String, _
                                          piModality As String, _
                                          piGoGlobalMode As Integer, _
                                          piNatMode As Integer, _
                                          Optional piEndFlg As Integer = 0) As ViewCParameterModel

        Dim cache = New CacheFunction
        Dim log = New LogFileFunction
        Dim retViewCParameterModel As New ViewCParameterModel
        Dim obj As Object = Nothing
        Dim sysList As CacheActiveX.Syslist = Nothing
        Try

            ' On a failed connection, the cache's own error handle and message are copied into the
            ' model instead of a message lookup.
            If Not (cache.ConnectCache(piSessionId, piTerminalId)) Then
                retViewCParameterModel.MessageInfo.ErrorHandle = cache.ErrorHandle
                retViewCParameterModel.MessageInfo.ErrMsgInfo = cache.ErrorMessageInfo
                Return retViewCParameterModel
            End If

            ' When piNatMode is 1, the method stops before any server call and returns message 20.
            If piNatMode = 1 Then
                Dim messageTarget As New MessageFunction(cache)
                messageTarget.GetMessage(piSessionId, piTerminalId, _
                           "WebFunction", CStr(20), "")
                retViewCParameterModel.MessageInfo.ErrorHandle = 20
                retViewCParameterModel.MessageInfo.ErrMsgInfo = messageTarget.MessageInfo
                messageTarget = Nothing
                Return retViewCParameterModel
            End If

            sysList = New CacheActiveX.Syslist
            sysList.Add(piPatientId)
            sysList.Add(piOrderNo)
            sysList.Add(piOrderType)
            sysList.Add(piEnforcedDate)
            sysList.Add(piModality)
            sysList.Add(piGoGlobalMode)
            ' The server reads seven entries by position, with piGoGlobalMode 6th and piEndFlg
            ' 7th.
            sysList.Add(piEndFlg)

            Dim viewModel As String = String.Empty
            obj = cache.Factory.Static("Od.MethodLibrary")
            ' A Nothing reply would make the Length check below throw, which is then reported as
            ' ERROR99 by the Catch.
            viewModel = obj.GetBootViewCParameter(piSessionId, sysList)

            ' An empty reply means no launch information was found and is reported as message 21.
            If viewModel.Length = 0 Then
                '起動情報がない
                Dim messageTarget As New MessageFunction(cache)
                messageTarget.GetMessage(piSessionId, piTerminalId, _
                        "WebFunction", CStr(21), "")
                retViewCParameterModel.MessageInfo.ErrorHandle = 21
                retViewCParameterModel.MessageInfo.ErrMsgInfo = messageTarget.MessageInfo
                messageTarget = Nothing
                Return retViewCParameterModel
            End If
            ' The reply is split on tab. "u\tp" sets ViewURL to u and ExeParameter to p, and any
            ' fields after the second are ignored.
            Dim strArray() As String = viewModel.Split(CChar(vbTab))
            If strArray.Length > 1 Then
                retViewCParameterModel.ViewURL = strArray(0)
                retViewCParameterModel.ExeParameter = strArray(1)
            Else
                ' A reply with no tab is taken whole as the URL, and ExeParameter is left as the
                ' model's default.
                retViewCParameterModel.ViewURL = viewModel
            End If

        Catch ex As Exception
            log.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, _
                                   "CommonModel", "GetViewCParameter", ex.Message & ex.ToString())
            Dim messageTarget = New MessageFunction(cache)
            messageTarget.GetMessage(piSessionId, piTerminalId, _
                   "WebFunction", CStr(ERROR99), ex.ToString())
            ' Any exception, including one from a server call, is reported with the ERROR99 code
            ' and a message built from the exception text.
            retViewCParameterModel.MessageInfo.ErrorHandle = ERROR99
            retViewCParameterModel.MessageInfo.ErrMsgInfo = messageTarget.MessageInfo
            messageTarget = Nothing
        Finally
            ' The connection is closed before the proxy and list are released, the reverse of the
            ' order in the methods above.
            cache.DisConnectCache(piTerminalId)
            If Not obj Is Nothing Then
                cache.ReleaseObject(obj)
            End If
            If Not sysList Is Nothing Then
                cache.ReleaseObject(sysList)
            End If
            log = Nothing
            cache = Nothing
        End Try

        Return retViewCParameterModel
    End Function
    ''' <summary>
    ''' Unlike the other methods, this one takes the terminal id before the session id.
    ''' </summary>
    Public Function CheckCanMakeOrder(terminalId As String, _
                                      sessionId As String, _
                                      moduleName As String, _
                                      patientId As String) As Integer

        Dim ret As Integer = 1
        Dim cache As New CacheFunction
        Dim sysList As CacheActiveX.Syslist = Nothing
        Dim factory As Object = New Object
        Dim log As New LogFileFunction
        Try
            'モジュール呼び出しの場合は初期処理をスキップ
            If Not cache.ConnectCache(sessionId, terminalId, True) Then
                ' A failed connection returns -1, so it can be told apart from the server's own
                ' reply values.
                ret = -1
                Return ret
            End If
            sysList = New CacheActiveX.Syslist
            sysList.Add(patientId)
            factory = cache.Factory.Static("Pp.IrregularId")
            ' The server's reply is returned unchanged, so its meaning is defined by
            ' Pp.IrregularId.
            ret = factory.CheckCanMakeOrder(sessionId, moduleName, sysList)
        Catch ex As Exception
            log.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                         "CommonModel", "CheckCanMakeOrder", ex.ToString())
            ' An exception returns -2, replacing whatever the server call had set.
            ret = -2
        Finally
            ' As in GetViewCParameter, the connection is closed before the list and proxy are
            ' released.
            cache.DisConnectCache(terminalId)
            If Not sysList Is Nothing Then
                cache.ReleaseObject(sysList)
            End If
            If Not factory Is Nothing Then
                cache.ReleaseObject(factory)
            End If
            cache = Nothing
            log = Nothing
        End Try
        Return ret
    End Function
End Class
