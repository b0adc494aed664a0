' Wraps calls to named server-side classes reached through CacheFunction. Each method creates its
' own CacheFunction and LogFileFunction, connects with the session and terminal IDs, gets a class
' object from Factory.Static, makes one late-bound call, and maps the reply into a result object
' or plain value. No state is shared between methods. The connection must succeed before Factory
' is touched, and every Finally disconnects and releases the COM objects it holds. Exceptions are
' caught inside each method and turned into a failure value. Arguments travel in a
' CacheActiveX.Syslist filled by position, so the fill order must match what the server method
' reads.
#Region "Imports"
#End Region

Partial Public Class CommonModel

#Region "AccessLog"
    ''' <summary>
    ''' AccessLog書込み
    ''' </summary>    
    ''' <param name="terminalId">端末ID</param>  
    ''' <param name="sessionId">セッションID</param>  
    ''' <param name="moduleName">モジュール名</param>  
    ''' <param name="paraData">パラメータデータ</param>  
    ''' <returns>ResultModel</returns>
    Public Function WriteAccessLog(ByVal terminalId As String, ByVal sessionId As String, ByVal moduleName As String, ByVal paraData As AccessLogParaInfo) As ResultModel

        'COMオブジェクトの生成
        Dim cache_func As New CacheFunction
        'カスタムクラスのオブジェクトの生成
        Dim para As CacheActiveX.Syslist
        ' Starts as Nothing so Finally can tell whether the Syslist was ever created, for example
        ' when the connection fails first.
        para = Nothing

        Dim ret As Object = New Object

        Dim logfunc As New LogFileFunction
        Dim idx As Integer = 0

        Dim result As New ResultModel

        Try

            ' The result starts as success (0) and is overwritten only on a connection failure, an
            ' exception or by the converted server reply.
            result.Result = 0
            result.MessageInfo.ErrorHandle = 0

            'DB接続
            If (Not cache_func.ConnectCache(sessionId, terminalId, True)) Then
                ' On a failed connection the method returns 1 with the message info supplied by
                ' CacheFunction. The Return still passes through Finally, so DisConnectCache runs
                ' anyway.
                result.Result = 1
                result.MessageInfo.ErrorHandle = 1
                result.MessageInfo.ErrMsgInfo = cache_func.ErrorMessageInfo
                Return result
            End If

            '引数のカスタムクラスの生成 
            para = New CacheActiveX.Syslist

            ' Sixteen values are added in a fixed order that the server's WriteAccessLog reads by
            ' position. Inserting or reordering a field here shifts every later value.
            para.Add(paraData.DeviceType)
            para.Add(paraData.TerminalId)
            para.Add(paraData.TerminalIp)
            para.Add(paraData.UserID)
            para.Add(paraData.UserAssignCode)
            para.Add(paraData.PatientId)
            para.Add(paraData.PatientDepartmentCode)
            para.Add(paraData.FuncCode)
            para.Add(paraData.InformationType)
            para.Add(paraData.OperationType)
            para.Add(paraData.InfoId)
            para.Add(paraData.InfoSeq)
            para.Add(paraData.InfoSubId)
            para.Add(paraData.InfoType)
            para.Add(paraData.InfoDate)
            para.Add(paraData.InfoTime)

            ' ret is late-bound, so the WriteAccessLog call below is resolved at run time and a
            ' wrong member name only fails when executed.
            ret = cache_func.Factory.Static("Cm.AccessLog")
            idx = ret.WriteAccessLog(sessionId, moduleName, para)

            '戻り値をリターンコードへ変換（0＝正常、1＝異常）
            idx = 1 - idx
            result.Result = idx
            result.MessageInfo.ErrorHandle = idx

        Catch ex As Exception
            'エラーログ出力
            logfunc.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "WriteAccessLog", ex.ToString)

            ' Any exception, including one raised while building the Syslist, is reported as error
            ' code 1 after logging the full exception text.
            result.Result = 1
            result.MessageInfo.ErrorHandle = 1
        Finally
            ' Disconnect happens before the objects are released, and it runs on every path,
            ' including the early Return above.
            cache_func.DisConnectCache(terminalId)
            If (para IsNot Nothing) Then
                cache_func.ReleaseObject(para)
            End If
            If (ret IsNot Nothing) Then
                cache_func.ReleaseObject(ret)
            End If
            logfunc = Nothing
            cache_func = Nothing
        End Try

        Return result

    End Function
#End Region

#Region "自動アウトカム診断名付与処理"
    ''' <summary>
    ''' 自動アウトカム診断名付与処理
    ''' </summary>
    ''' <param name="piSessionId">セッションＩＤ</param>
    ''' <param name="piModuleName">モジュール名称</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piPatientId">患者ID</param>
    ''' <returns>結果(1:登録対象となる診断名が存在した場合 0:それ以外の場合)</returns>
    Function AutoOutcomeDisease(ByVal piSessionId As String, ByVal piModuleName As String, ByVal piTerminalId As String, ByVal piPatientId As String) As Integer
        Dim cache_func As New CacheFunction                         'CacheFunctionオブジェクト
        Dim ret As Object = Nothing                                 'CacheFunctionの関数呼び出し戻り値
        ' 99 is neither of the documented results. The caller gets it when the connection fails or
        ' an exception is thrown before AutoOutcome assigns a value.
        Dim intRet As Integer = 99                                  'メソッドの戻り値(0:異常 1:正常)
        Dim objLogFunc As New LogFileFunction                       'LogFunctionオブジェクト
        Try

            If (Not cache_func.ConnectCache(piSessionId, piTerminalId)) Then
                Call objLogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "AutoOutcomeDisease", "接続エラー")
                ' Exit Try skips the server call and goes straight to Finally, leaving intRet at
                ' 99.
                Exit Try
            End If

            ret = cache_func.Factory.Static("Dn.Data")
            ' The server's integer reply is returned unchanged; per the summary, 1 means a
            ' diagnosis name was registered and 0 otherwise.
            intRet = ret.AutoOutcome(piPatientId)

        Catch ex As Exception
            objLogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "AutoOutcomeDisease", ex.Message & ex.ToString)
        Finally
            'リソース解放
            cache_func.DisConnectCache(piTerminalId)
            If (ret IsNot Nothing) Then
                cache_func.ReleaseObject(ret)
            End If
            objLogFunc = Nothing
            cache_func = Nothing
        End Try
        Return intRet
    End Function
#End Region

#Region "画像サーバHTTPアドレス取得処理"
    ''' <summary>
    ''' 画像サーバのHTTPアドレスを取得する
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piModuleName">モジュール名</param>
    ''' <param name="piNatMode">NATモード</param>
    ''' <returns>HTTPアドレス</returns>
    Function GetHttpAddress(ByVal piSessionId As String, ByVal piTerminalId As String, ByVal piModuleName As String, ByVal piNatMode As String) As String
        'COMオブジェクトの生成
        Dim strResult As String = String.Empty
        ' The host and port are fetched in two separate server calls, each with its own object
        ' from Factory.Static.
        Dim strIpRet As String = String.Empty
        Dim strPort As String = String.Empty
        Dim strReturn As String = String.Empty
        Dim strReturnPort As String = String.Empty
        Dim ret As Object = Nothing
        Dim objLogFunc As New LogFileFunction
        Dim cache_func As New CacheFunction
        Try
            If (Not cache_func.ConnectCache(piSessionId, piTerminalId)) Then
                Exit Try
            End If
            '初期化
            strIpRet = String.Empty
            ' Both lookups take the NAT mode argument, so the same server can report different
            ' host and port values per mode.
            ret = cache_func.Factory.Static("SysEnv.ImageServer")
            strReturn = ret.GetServerNameARP(piNatMode)
            ' An empty reply leaves strIpRet empty, which later suppresses building the URL.
            If Not strReturn = "" Then
                strIpRet = strReturn
            End If
            ' The first object is released before a fresh one is requested for the port lookup.
            cache_func.ReleaseObject(ret)

            strReturnPort = String.Empty
            ret = cache_func.Factory.Static("SysEnv.ImageServer")
            strPort = ret.GetServerPortARP(piNatMode)
            If Not strPort = "" Then
                strReturnPort = strPort
            End If
            cache_func.ReleaseObject(ret)

            If Not strIpRet = String.Empty Then
                strResult = "http://" & strIpRet & ":" & strReturnPort
            End If

        Catch ex As Exception
            objLogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, piModuleName, "GetHttpAddress", ex.ToString)

        Finally
            If (ret IsNot Nothing) Then
                cache_func.ReleaseObject(ret)
            End If
            cache_func.DisConnectCache(piTerminalId)
            objLogFunc = Nothing
            cache_func = Nothing
        End Try

        ' An empty string means the connection failed, an exception was logged, or no host was
        ' returned. Callers cannot tell these cases apart.
        Return strResult

    End Function
#End Region

#Region "患者ID変換処理"
    ''' <summary>
    ''' 患者ID変換取込の進捗情報を取得する関数
    ''' </summary>
    ''' <param name="piSessionId">SESSION</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piModuleName">機能ID</param>
    ''' <returns>List<String></returns>
    ''' <remarks>患者ID変換取込の進捗情報を取得する</remarks>
    Public Function GetProgressImfo(ByVal piSessionId As String, _
                                    ByVal piTerminalId As String, _
                                    ByVal piModuleName As String) As List(Of String)

        'COMオブジェクトの生成
        Dim cache_func As New CacheFunction
        'ログ出力
        Dim objLogFunc As New LogFileFunction
        '戻り値
        Dim arrRet As String()
        Dim RetStr As String
        'プロパティ用strCacheVal
        Dim InProg As List(Of String)
        ' The list is created before Try, so the method always returns a list, never Nothing.
        InProg = New List(Of String)
        Dim ret As Object = Nothing
        Dim i As Integer
        Try
            If (Not cache_func.ConnectCache(piSessionId, piTerminalId)) Then
                ' On a connection failure the method logs and returns an empty list.
                Call objLogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "MstMaterialImportModel", "GetProgressImfo", "DB接続エラー")
                Exit Try
            End If

            ret = cache_func.Factory.Static("Mst.Library")
            ' The server reply is a single tab-separated string of progress fields, converted with
            ' ToString before splitting.
            RetStr = ret.GetImportProgressWork(piSessionId, piModuleName).ToString
            '戻り値をタブでスプリットする
            arrRet = RetStr.Split(vbTab)
            For i = 0 To arrRet.Length - 1
                InProg.Add(arrRet(i))
            Next

        Catch ex As Exception
            ' On an exception "0" is appended. If the failure happens after some fields were
            ' added, "0" follows them.
            InProg.Add("0")

        Finally
            cache_func.DisConnectCache(piTerminalId)
            ' This trace entry is written on every call, whether the lookup succeeded, failed to
            ' connect or threw.
            objLogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.TraceLog, "CommonModel", "ImportStop", "取込中止処理 終了")
            If Not (ret Is Nothing) Then
                cache_func.ReleaseObject(ret)
            End If
            ret = Nothing
            objLogFunc = Nothing
            cache_func = Nothing
        End Try

        '終了処理
        Return InProg

    End Function
#End Region

#Region "患者入院診療科取得処理"
    ''' <summary>
    ''' 患者入院診療科取得処理
    ''' </summary>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piModuleName">モジュール名</param>
    ''' <param name="piDate">実施日時</param>
    ''' <param name="piTime">実施時刻</param>
    ''' <param name="piPatientID">患者ID</param>
    ''' <returns>入院診療科リスト</returns>
    Public Function GetInPatientDepartment(ByVal piTerminalId As String, _
                                           ByVal piSessionId As String, _
                                           ByVal piModuleName As String, _
                                           ByVal piDate As String, _
                                           ByVal piTime As String, _
                                           ByVal piPatientID As String) As GeneralReturnDataModel

        Dim cache_func As New CacheFunction
        Dim logfunc As New LogFileFunction
        Dim ret As Object = Nothing
        Dim para As CacheActiveX.Syslist = Nothing
        Dim syslist As CacheActiveX.Syslist
        Dim result As New GeneralReturnDataModel
        Dim GeneralReturnData As GeneralReturnData = Nothing
        Dim msg As MessageFunction

        Try
            logfunc.WriteLog(piTerminalId, LogFileFunction.LogType.TraceLog, "CommonModel", "GetInPatientDepartment", "患者入院診療科取得開始")

            If (Not cache_func.ConnectCache(piSessionId, piTerminalId)) Then
                ' On a connection failure the error handle and message come from CacheFunction,
                ' and GeneralReturnDataList stays empty.
                result.MessageInfo.ErrorHandle = cache_func.ErrorHandle
                result.MessageInfo.ErrMsgInfo = cache_func.ErrorMessageInfo
                Exit Try
            End If

            ' The date, time and patient ID are passed by position in that order.
            para = New CacheActiveX.Syslist
            para.add(piDate)
            para.add(piTime)
            para.add(piPatientID)

            ret = cache_func.Factory.Static("Od.Library")
            syslist = ret.GetInPatientDepartment(piSessionId, piModuleName, para)

            GeneralReturnData = New GeneralReturnData
            ' The returned Syslist is read with 1-based indexes: item 1 is the department code and
            ' item 2 is its name.
            If syslist.Count > 0 Then
                GeneralReturnData.MainCode = syslist(1)
                GeneralReturnData.MainName = syslist(2)
                result.GeneralReturnDataList.Add(GeneralReturnData)
            Else
                ' When the server finds no department, one entry with empty code and name is still
                ' added. After a successful call the list therefore holds exactly one entry.
                GeneralReturnData.MainCode = ""
                GeneralReturnData.MainName = ""
                result.GeneralReturnDataList.Add(GeneralReturnData)
            End If

            logfunc.WriteLog(piTerminalId, LogFileFunction.LogType.TraceLog, "CommonModel", "GetInPatientDepartment", "患者入院診療科取得終了")
        Catch ex As Exception
            logfunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetInPatientDepartment", ex.ToString())
            ' The error text for the caller is built by MessageFunction using ERROR99, and the
            ' full exception is passed along with it.
            msg = New MessageFunction(cache_func)
            msg.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.ToString)
            result.MessageInfo.ErrorHandle = ERROR99
            result.MessageInfo.ErrMsgInfo = msg.MessageInfo
            msg = Nothing
        Finally
            cache_func.DisConnectCache(piTerminalId)

            If (para IsNot Nothing) Then
                cache_func.ReleaseObject(para)
            End If
            If (ret IsNot Nothing) Then
                cache_func.ReleaseObject(ret)
            End If

            logfunc = Nothing
            cache_func = Nothing
        End Try

        Return result
    End Function
#End Region

#Region "患者区分取得処理"

    ''' <summary>
    ''' Returns True only when CheckReservePatientId completes, with its reply placed in resultCode.
    ''' A failed connection or an exception returns False.
    ''' </summary>
    Public Function GetPatientClass(ByVal terminalId As String, ByVal sessionId As String, ByVal moduleName As String, ByVal patientId As String, ByVal convExc As String, ByRef resultCode As String) As Boolean
        Dim result As Boolean = False
        Dim objLogFunc As LogFileFunction = Nothing
        Dim cache_func As CacheFunction = Nothing
        Dim ret As Object

        ret = Nothing

        Try
            'ResultCode初期化
            resultCode = String.Empty
            ' Both helpers are created inside Try, which is why Finally checks them for Nothing
            ' before use.
            objLogFunc = New LogFileFunction
            cache_func = New CacheFunction
            '接続
            If Not cache_func.ConnectCache(sessionId, terminalId) Then
                Exit Try
            End If
            ret = cache_func.Factory.Static("Pp.Library")
            resultCode = ret.CheckReservePatientId(sessionId, moduleName, patientId, convExc)
            result = True
        Catch ex As Exception
            ' The patient ID and conversion argument are logged separately from the exception so
            ' the failing input can be traced.
            objLogFunc.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPatientClass", "パラメータ:" & patientId & " " & convExc)
            objLogFunc.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPatientClass", "" & ex.ToString & " " & ex.Message)
        Finally
            If Not IsNothing(cache_func) Then
                cache_func.ReleaseObject(ret)
                cache_func.DisConnectCache(terminalId)
                cache_func = Nothing
            End If
            If Not IsNothing(objLogFunc) Then
                objLogFunc = Nothing
            End If
        End Try
        Return result
    End Function
#End Region

#Region "メッセージボードアイコン表示処理"
    ''' <summary>
    ''' Returns a MessageBoardCount filled from one server call. Errors go into its ErrorMessageInfo
    ''' instead of being thrown.
    ''' </summary>
    Public Function GetMessageBoardCount(ByVal piSessionId As String, _
                                         ByVal piTerminalId As String, _
                                         ByVal piModuleName As String, _
                                         ByVal piPatientId As String, _
                                         ByVal piUseFlg As String) As MessageBoardCount

        Dim cache_func As New CacheFunction
        Dim logfunc As New LogFileFunction

        Dim para As New CacheActiveX.Syslist
        Dim ret As Object = Nothing
        Dim msgboardresult As New MessageBoardCount
        Dim msg As MessageFunction

        Dim strUnReadCnt As String = String.Empty
        Dim strIconClass As String = String.Empty
        Dim strBackGroundColor As String = String.Empty
        Dim logNo As Integer = 0

        Try
            If (Not cache_func.ConnectCache(piSessionId, piTerminalId)) Then
                With msgboardresult
                    ' On a connection failure the error info is copied and the counts keep their
                    ' default values.
                    .ErrorMessageInfo.ErrMsgInfo = cache_func.ErrorMessageInfo
                    .ErrorMessageInfo.ErrorHandle = cache_func.ErrorHandle
                End With
                Exit Try
            End If

            ret = cache_func.Factory.Static("Cm.MessageReceiveData")
            ' The return value is the total message count. The three string variables are passed
            ' in empty and read back afterwards as the unread count, icon class and background
            ' colour filled by the server.
            logNo = ret.GetMessageBoardCount(piSessionId, piModuleName, piPatientId, _
                                        piUseFlg, strUnReadCnt,
                                        strIconClass, strBackGroundColor)

            ' The total comes from the function result, while the other three fields come from the
            ' variables passed into the call.
            msgboardresult.CountAll = logNo
            msgboardresult.UnReadCount = strUnReadCnt
            msgboardresult.IconClass = strIconClass
            msgboardresult.BackGroundColor = strBackGroundColor

        Catch ex As Exception
            logfunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetMessageBoardCount", ex.Message & ex.ToString)
            msg = New MessageFunction(cache_func)
            msg.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.Message & ex.ToString)
            msgboardresult.ErrorMessageInfo.ErrMsgInfo = msg.MessageInfo
            msgboardresult.ErrorMessageInfo.ErrorHandle = ERROR99
        Finally
            cache_func.DisConnectCache(piTerminalId)
            If (ret IsNot Nothing) Then
                cache_func.ReleaseObject(ret)
            End If
            cache_func.ReleaseObject(para)

            logfunc = Nothing
            cache_func = Nothing

        End Try

        Return msgboardresult

    End Function

#End Region


#Region "LockPatientData"

    ''' <summary>
    ''' 患者ID変換ロック処理を行う
    ''' </summary>
    ''' <param name="piParameterList">パラメータリスト</param>
    ''' <returns>処理結果</returns>
    Public Function LockPatientData(ByVal piParameterList As String()) As String


        'COMオブジェクトの生成
        Dim cache_func As New CacheFunction
        '戻り値の定義
        Dim strRet As String = String.Empty
        'ログ出力
        Dim objLogFunc As New LogFileFunction
        'Syslist　オブジェクト
        Dim para As New CacheActiveX.Syslist

        'プロパティオブジェクト
        Dim ret As Object = Nothing
        ' At least seven entries are required, in the order session, module, terminal, user,
        ' department, room and patient. They are read before Try, so a shorter array throws to the
        ' caller without being logged.
        Dim sessionId As String = piParameterList(0)
        Dim moduleName As String = piParameterList(1)
        Dim terminalId As String = piParameterList(2)
        Dim userId As String = piParameterList(3)
        Dim departmentCode As String = piParameterList(4)
        Dim roomNumber As String = piParameterList(5)
        Dim patientId As String = piParameterList(6)

        Try
            'DB接続
            If (Not cache_func.ConnectCache(sessionId, terminalId)) Then
                ' An empty string is returned when the connection fails. Finally still runs and
                ' releases the Syslist.
                Return strRet
            End If
            'パラメータのセット
            para.add(sessionId)
            para.add(moduleName)
            para.add(terminalId)
            para.add(userId)
            para.add(departmentCode)
            para.add(roomNumber)
            para.add(patientId)
            ret = cache_func.Factory.Static("Cm.PatientIdConversionLibrary")
            ' The server's reply is returned as the result code without interpretation.
            strRet = ret.LockPatientData(para)

        Catch ex As Exception
            'ログ出力
            objLogFunc.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "LockPatientData", ex.Message & ex.ToString)
        Finally
            cache_func.ReleaseObject(ret)
            cache_func.ReleaseObject(para)
            cache_func.DisConnectCache(terminalId)

            objLogFunc = Nothing
            cache_func = Nothing
        End Try

        Return strRet
    End Function

#End Region

#Region "LockMultiPatientData"
    ''' <summary>
    ''' 患者IDロック処理
    ''' </summary>
    ''' <param name="piParameterList">パラメータリスト</param>
    ''' <param name="piIdKeyList">IDキーリスト</param>
    ''' <param name="piPatientIdList">患者IDリスト</param>
    ''' <returns>リターンコード</returns>
    Public Function LockMultiPatientData(ByVal piParameterList As String(), ByVal piIdKeyList As String(), ByVal piPatientIdList As String()) As String

        Dim cache_func As New CacheFunction
        Dim strRet As String = String.Empty
        Dim objLogFunc As New LogFileFunction
        Dim para As New CacheActiveX.Syslist

        Dim ret As Object = Nothing
        ' Only the first six entries are read here. The patient IDs come from the separate
        ' piPatientIdList instead.
        Dim sessionId As String = piParameterList(0)
        Dim moduleName As String = piParameterList(1)
        Dim terminalId As String = piParameterList(2)
        Dim userId As String = piParameterList(3)
        Dim departmentCode As String = piParameterList(4)
        Dim roomNumber As String = piParameterList(5)

        Try
            'DB接続
            If (Not cache_func.ConnectCache(sessionId, terminalId)) Then
                Return strRet
            End If

            ' Slots are assigned by 1-based index rather than appended. Slots 1 to 6 mirror the
            ' single-patient lock's order, with the key and patient lists in slots 7 and 8.
            para.ItemList(1) = sessionId
            para.ItemList(2) = moduleName
            para.ItemList(3) = terminalId
            para.ItemList(4) = userId
            para.ItemList(5) = departmentCode
            para.ItemList(6) = roomNumber
            ' Each array is converted by ConvertSysList and stored as one item, so the server
            ' receives the key list and the patient ID list as separate nested values.
            para.ItemList(7) = ConvertSysList(piIdKeyList)
            para.ItemList(8) = ConvertSysList(piPatientIdList)

            ret = cache_func.Factory.Static("Cm.PatientIdConversionLibrary")
            strRet = ret.LockMultiPatientData(para)

        Catch ex As Exception
            objLogFunc.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "LockMultiPatientData", ex.Message & ex.ToString)
        Finally
            cache_func.ReleaseObject(ret)
            cache_func.ReleaseObject(para)
            cache_func.DisConnectCache(terminalId)

            objLogFunc = Nothing
            cache_func = Nothing
        End Try

        ' An empty string is returned when the connection failed or an exception was logged.
        ' Otherwise the server's reply is returned unchanged.
        Return strRet
    End Function
#End Region

End Class
