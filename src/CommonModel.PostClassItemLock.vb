' Runs server-side routines over a cache connection and turns their results into model objects.
' The routines cover post lookup with paging, classification item lists, exception messages, and
' acquiring and releasing data locks. Most methods create their own CacheFunction, connect, call
' the routine, and then close, release and disconnect in Finally. The GetClassItemList overload
' instead borrows a caller's already connected CacheFunction and leaves that connection open.
' Failures come back inside the returned model through ErrorHandle and ErrMsgInfo rather than as
' exceptions. A failed connection copies the CacheFunction's own error, and a caught exception is
' logged and reported with an exception code.
Option Explicit On

Imports CacheActiveX
Partial Public Class CommonModel

#Region "メソッド"

#Region "Public"

    ''' <summary>
    ''' ポスト情報取得
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="moduleName">モジュール名</param>
    ''' <param name="startRow">開始行</param>
    ''' <param name="postClass">ポスト分類コード</param>
    ''' <param name="startDate">開始日付</param>
    ''' <param name="endDate">終了日付</param>
    ''' <returns>ポスト情報リスト</returns>
    ''' <remarks>ポスト情報を取得します、（ページング有）</remarks>
    Public Function GetPost(ByVal terminalId As String,
                              ByVal sessionId As String,
                              ByVal moduleName As String,
                              ByVal startRow As Integer,
                              ByVal postClass As String,
                              ByVal startDate As String,
                              ByVal endDate As String) As List(Of PostClassResultModel)
        'キャッシュファンクション
        Dim lo_CacheF As CacheFunction
        'ログファイル出力文字列
        Dim lo_LogFunc As LogFileFunction = New LogFileFunction()
        'オーダーパラメータ
        Dim vo_Params As CacheActiveX.Syslist
        'ポスト名称
        Dim lo_Post As PostClassResultModel
        'ポスト名称リスト
        Dim lo_PostList As List(Of PostClassResultModel)
        'ポスト名称格納インデックス
        Dim li_PostListIndex As Integer = 0
        ' The list is filled in server row order; on failure it is rebuilt to hold a single
        ' element that carries the error.
        lo_PostList = New List(Of PostClassResultModel)
        lo_Post = New PostClassResultModel()
        '行
        Dim lo_Result As CacheActiveX.ResultSet
        '取得データ
        Dim las_CacRes() As String
        'オーダーパラメータ
        vo_Params = New CacheActiveX.Syslist()
        ' This instance is replaced by the factory result set inside the Try, and the Finally
        ' releases whichever object lo_Result holds at that time.
        lo_Result = New CacheActiveX.ResultSet
        'キャッシュファンクション
        lo_CacheF = New CacheFunction()

        'キャッシュ接続
        If Not lo_CacheF.ConnectCache(sessionId, terminalId, True) Then
            ' This return happens before the Try, so for a failed connection the Finally release
            ' and disconnect steps are not reached. The list comes back with one element whose
            ' LoginCheckResult holds the connection error.
            lo_Post = New PostClassResultModel()
            With lo_Post.LoginCheckResult
                .ErrorHandle = lo_CacheF.ErrorHandle
                .ErrMsgInfo = lo_CacheF.ErrorMessageInfo
            End With
            ' Inserting at index 0 into the empty list gives a one-element list.
            lo_PostList.Insert(li_PostListIndex, lo_Post)
            Return lo_PostList
        End If

        Try
            '分類コード
            vo_Params.Add(postClass)
            '開始日付
            vo_Params.Add(startDate)
            '終了日付
            vo_Params.Add(endDate)
            'ポスト名称を取得
            lo_Result = CType(lo_CacheF.Factory.ResultSet("Mst.PostClass", "GetPostClass"), CacheActiveX.ResultSet)
            ' The three Add calls above fix the parameter order as class code, start date, end
            ' date. startRow and moduleName are passed to Execute alongside the session, and
            ' GetPost's summary says the result is paged.
            lo_Result.Execute(sessionId, moduleName, startRow, vo_Params)
            'ポストデータ取得
            While lo_Result.Next()
                ' Each row is one tab-separated string. A row whose second field is
                ' "NextDataExist" adds nothing to the list. Any other row is read as fields 0 to
                ' 7, and a row with fewer fields raises an index exception that the Catch handles.
                las_CacRes = lo_Result.GetData(1).ToString.Split(vbTab)
                '次データ有無フラグの場合
                If las_CacRes(1) = "NextDataExist" Then
                    '何もしない
                    'データの場合
                Else
                    ' A new instance is made for each row so that every list element is a separate
                    ' object.
                    lo_Post = New PostClassResultModel()
                    With lo_Post
                        ' CInt throws on a non-numeric or empty field, and so do the date fields
                        ' below. The catch logs it and returns a single element carrying error 99
                        ' in LoginCheckResult, as a failed connection does.
                        .RowCount = CInt(las_CacRes(0))
                        .PostCode = las_CacRes(1)
                        .PostName = las_CacRes(2)
                        .PostSName = las_CacRes(3)
                        .PostSName2 = las_CacRes(4)
                        .LimitStartDate = CInt(las_CacRes(5))
                        .LimitEndDate = CInt(las_CacRes(6))
                        .HospitalNo = las_CacRes(7)
                    End With
                    ' li_PostListIndex always equals the list's current Count, so this Insert
                    ' appends and keeps the server's row order.
                    lo_PostList.Insert(li_PostListIndex, lo_Post)
                    li_PostListIndex += 1
                End If
            End While
            ' Close is reached only when the loop ends normally; the Finally releases the object
            ' on both paths.
            lo_Result.Close()
        Catch ex As Exception
            ' The exception is logged with "GetPostModel" as the class label, so log searches
            ' should use that name rather than CommonModel.
            lo_LogFunc.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "GetPostModel", "GetPost", ex.ToString)
            lo_Post = New PostClassResultModel()
            ' The message is looked up with MessageFunction.FunctionError.Exception as the code,
            ' and the exception text is passed as detail.
            lo_Post.LoginCheckResult.ErrorHandle = MessageFunction.FunctionError.Exception
            Dim lo_Msg As New MessageFunction(lo_CacheF)
            lo_Msg.GetMessage(sessionId, terminalId, "WebFunction", lo_Post.LoginCheckResult.ErrorHandle, ex.Message)
            lo_Post.LoginCheckResult.ErrMsgInfo = lo_Msg.MessageInfo
            ' Building a new list discards any rows read before the failure, so callers get either
            ' the data rows or a single error element, never a mix.
            lo_PostList = New List(Of PostClassResultModel) From {lo_Post}
        Finally
            'メモリ開放処理
            lo_CacheF.ReleaseObject(vo_Params)
            ' Both COM objects are released before the disconnect below.
            lo_CacheF.ReleaseObject(lo_Result)
            'キャッシュ切断処理
            lo_CacheF.DisConnectCache(terminalId)
            'ログファイル書き込み用オブジェクト解放
            If (lo_LogFunc IsNot Nothing) Then
                lo_LogFunc = Nothing
            End If
        End Try
        ' On success the list is empty when the routine returns no data rows or only the
        ' NextDataExist marker.
        Return lo_PostList
    End Function

    ''' <summary>
    ''' キャッシュからエラーメッセージを取得
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piException">例外内容</param>
    ''' <returns>エラーメッセージ情報のモデル</returns>
    ''' <remarks>例外が発生した場合にエラーメッセージを作成します</remarks>
    Public Function GetExceptionErrorMessage(ByVal piSessionId As String,
                                             ByVal piTerminalId As String,
                                             ByVal piException As String) As MessageInfoModel

        ' The log object is needed only in the Catch.
        Dim lo_LogFunc As LogFileFunction = New LogFileFunction()
        Dim lo_MsgInfo As New MessageInfoModel()
        ' ErrorHandle is preset to ERROR99 so that the message lookup below uses that code. A
        ' connection failure overwrites it with the CacheFunction's own handle.
        lo_MsgInfo.ErrorHandle = ERROR99

        'キャッシュにログオン
        Dim cf As New CacheFunction()
        ' This call passes no third argument, unlike the ConnectCache call in GetPost.
        If Not cf.ConnectCache(piSessionId, piTerminalId) Then
            lo_MsgInfo.ErrorHandle = cf.ErrorHandle
            lo_MsgInfo.ErrMsgInfo = cf.ErrorMessageInfo
            ' The return comes before the Try, so no disconnect is attempted after a failed
            ' connection.
            Return lo_MsgInfo
        End If

        Try
            '共通メッセージよりメッセージ情報を取得
            Dim mf As MessageFunction = New MessageFunction(cf)
            ' CStr turns the preset ERROR99 into the message id, and piException is passed as the
            ' detail text.
            mf.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(lo_MsgInfo.ErrorHandle), piException)
            lo_MsgInfo.ErrMsgInfo = mf.MessageInfo
        Catch ex As Exception
            lo_LogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetExceptionErrorMessage", ex.ToString())

            'メッセージ作成
            lo_MsgInfo.ErrMsgInfo.MsgId = CStr(ERROR99)
            ' If the lookup itself throws, a fixed message is built locally, with the original
            ' exception text placed after an HTML line break; ErrorHandle stays at ERROR99.
            lo_MsgInfo.ErrMsgInfo.Message = "システムエラーが発生しました。システム管理者へお問い合わせ下さい。<br>" & piException
        Finally
            ' Disconnect runs whether or not the message lookup succeeded.
            cf.DisConnectCache(piTerminalId)
            If (lo_LogFunc IsNot Nothing) Then
                lo_LogFunc = Nothing
            End If
        End Try
        Return lo_MsgInfo
    End Function

    ''' <summary>
    ''' 汎用分類項目リストを取得する
    ''' </summary>
    ''' <param name="piSessionId">cache session Id</param>
    ''' <param name="piTerminalId">terminal Id</param>
    ''' <param name="piClassCode">分類コード</param>
    ''' <returns>Model</returns>
    ''' <remarks>Cache(Mst.ClassificationItem - GetData)を呼び出す</remarks>
    Public Function GetClassItemList(ByVal piSessionId As String,
                                     ByVal piTerminalId As String,
                                     ByVal piClassCode As String) As ClassItemListResultModel

        'キャッシュファンクション
        Dim cf As CacheFunction
        'Result
        Dim lo_Result As New ClassItemListResultModel
        'ログファイル出力文字列
        Dim lo_LogFunc As LogFileFunction = New LogFileFunction()

        ' The connection is made inside the Try below, so the Finally runs even when connecting
        ' fails.
        cf = New CacheFunction


        ' rs starts as Nothing so that Finally can tell whether a result set was ever created.
        Dim rs As CacheActiveX.ResultSet = Nothing
        Try

            'キャッシュ接続
            If Not cf.ConnectCache(piSessionId, piTerminalId) Then
                With lo_Result.ErrorMessageInfo
                    .ErrorHandle = cf.ErrorHandle
                    .ErrMsgInfo = cf.ErrorMessageInfo
                End With
                ' Exit Try jumps to Finally, which calls DisConnectCache even though the
                ' connection was not made. The model returns with an empty list and the connection
                ' error.
                Exit Try
            End If

            'データ一覧取得処理を行う。
            rs = cf.Factory.ResultSet("Mst.ClassificationItem", "GetData")

            ' Only the class code is passed; unlike GetPost there is no session, module or start
            ' row, so no paging applies.
            rs.Execute(piClassCode)
            While (rs.Next())
                Dim lo_Data As ClassItem = New ClassItem
                Dim ls_Work As String = String.Empty

                ' Each row is "code<TAB>name". For example "01<TAB>Outpatient" gives ItemCode "01"
                ' and ItemName "Outpatient". A row with no tab throws at the name split and is
                ' handled by the Catch.
                ls_Work = rs.GetData(1).ToString
                With lo_Data
                    'コード項目に値設定
                    .ItemCode = ls_Work.Split(vbTab)(0)

                    '名称項目に値設定
                    .ItemName = ls_Work.Split(vbTab)(1)
                End With

                'Resultに追加
                lo_Result.ClassItemList.Add(lo_Data)
            End While
        Catch ex As Exception
            ' Both the message and the full ToString are logged, so the message text appears
            ' twice.
            lo_LogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetClassItemList", ex.Message + ex.ToString)
            Dim mf As MessageFunction = New MessageFunction(cf)
            'ROOTメッセージよりメッセージ情報を取得
            mf.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(ERROR99), ex.Message + ex.ToString)
            lo_Result.ErrorMessageInfo.ErrMsgInfo = mf.MessageInfo
            ' Items added before the exception stay in ClassItemList. Callers should check
            ' ErrorHandle before trusting the list.
            lo_Result.ErrorMessageInfo.ErrorHandle = ERROR99

        Finally

            ' The result set is closed before the disconnect and released after it, and both steps
            ' are skipped when rs was never created.
            If rs IsNot Nothing Then
                rs.Close()
            End If
            'キャッシュ切断
            cf.DisConnectCache(piTerminalId)
            If rs IsNot Nothing Then
                cf.ReleaseObject(rs)
            End If
            lo_LogFunc = Nothing
            ' The local variable is cleared; the connection itself was ended above.
            cf = Nothing
        End Try
        Return lo_Result
    End Function

    ''' <summary>
    ''' 汎用分類項目リストを取得する(Overload)
    ''' </summary>
    ''' <param name="piSessionId">cache session Id</param>
    ''' <param name="piTerminalId">terminal Id</param>
    ''' <param name="piClassCode">分類コード</param>
    ''' <param name="piCacheFunction">接続済みキャッシュファンクション</param>
    ''' <returns>Model</returns>
    ''' <remarks>Cache(Mst.ClassificationItem - GetData)を呼び出す</remarks>
    Public Function GetClassItemList(ByVal piSessionId As String,
                                     ByVal piTerminalId As String,
                                     ByVal piClassCode As String,
                                     ByRef piCacheFunction As CacheFunction) As ClassItemListResultModel

        'Result
        Dim lo_Result As New ClassItemListResultModel
        'ログファイル出力文字列
        Dim lo_LogFunc As LogFileFunction = New LogFileFunction()

        ' This overload neither connects nor disconnects. The caller must pass an already
        ' connected CacheFunction and remains responsible for disconnecting it, so the overload
        ' can be called several times on one connection.
        Dim rs As CacheActiveX.ResultSet = Nothing
        Try
            'データ一覧取得処理を行う。
            rs = piCacheFunction.Factory.ResultSet("Mst.ClassificationItem", "GetData")

            ' Same query and row format as the other overload.
            rs.Execute(piClassCode)
            While (rs.Next())
                Dim lo_Data As ClassItem = New ClassItem
                Dim ls_Work As String = String.Empty

                ls_Work = rs.GetData(1).ToString
                With lo_Data
                    'コード項目に値設定
                    .ItemCode = ls_Work.Split(vbTab)(0)

                    '名称項目に値設定
                    .ItemName = ls_Work.Split(vbTab)(1)
                End With

                'Resultに追加
                lo_Result.ClassItemList.Add(lo_Data)
            End While
        Catch ex As Exception
            lo_LogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetClassItemList", ex.Message + ex.ToString)
            ' The error message is looked up through the caller's connection.
            Dim mf As MessageFunction = New MessageFunction(piCacheFunction)
            'ROOTメッセージよりメッセージ情報を取得
            mf.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(ERROR99), ex.Message + ex.ToString)
            lo_Result.ErrorMessageInfo.ErrMsgInfo = mf.MessageInfo
            lo_Result.ErrorMessageInfo.ErrorHandle = ERROR99

        Finally

            ' Only the result set is closed and released here; the caller's connection is left
            ' open.
            If rs IsNot Nothing Then
                rs.Close()
                piCacheFunction.ReleaseObject(rs)
            End If
            lo_LogFunc = Nothing
        End Try
        Return lo_Result
    End Function

    ''' <summary>
    ''' Globalの排他制御を行う
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piGlobalName">グローバル変数</param>
    ''' <param name="piIdKey">搬送オブジェのId</param>
    ''' <param name="piLockMode">ロックモード（I:照会="Lock"　U:更新　"NoLock"ロックない）</param>
    ''' <param name="piTimeOut">タイムアウト時間（秒）</param>
    ''' <param name="piPatientId">(OPTIONAL);患者ID</param>
    ''' <returns>MessageInfoModel</returns>
    ''' <remarks>キャッシュの中のメソッドを呼び出します。Cm.LockData</remarks>
    Public Function Lock(ByVal piSessionId As String,
                              ByVal piTerminalId As String,
                              ByVal piGlobalName As String,
                              ByVal piIdKey As String,
                              ByVal piLockMode As String,
                              ByVal piTimeOut As Integer,
                              Optional ByVal piPatientId As String = "") As MessageInfoModel

        ' The returned ErrorHandle is 1 when the server call returns 0, and 0 for any other
        ' return. It holds the connection's own handle if connecting fails, and ERROR99 on an
        ' exception.
        Dim lo_MsgInfo As New MessageInfoModel()
        Dim lo_CF As New CacheFunction()
        Dim lo_LogFunc As New LogFileFunction()
        Dim lvo_Obj As Object = Nothing
        Dim mf As MessageFunction
        Dim lvo_err As Integer
        Dim lo_Sl As CacheActiveX.Syslist

        ' The Syslist is passed to the server Lock call as an extra argument. LockAndGetLockInfo
        ' reads holder details from it afterwards, but this method ignores its contents.
        lo_Sl = New CacheActiveX.Syslist

        Try
            ' The connection is inside the Try, so Exit Try still reaches the disconnect and the
            ' Syslist release in Finally.
            If Not lo_CF.ConnectCache(piSessionId, piTerminalId) Then
                With lo_MsgInfo
                    .ErrorHandle = lo_CF.ErrorHandle
                    .ErrMsgInfo = lo_CF.ErrorMessageInfo
                End With
                Exit Try
            End If
            'Class作成/サーバー側コンポーネント
            lvo_Obj = lo_CF.Factory.Static("Cm.LockData")
            ' lvo_Obj is declared as Object, so the Lock call below is late bound and its argument
            ' count and types are checked only at run time.
            lvo_err = 0
            lvo_err = lvo_Obj.Lock(piGlobalName, piIdKey, piSessionId, piLockMode, piTimeOut, lo_Sl, piPatientId)
            'メッセージ情報を取得
            mf = New MessageFunction(lo_CF)
            ' For example, a server return of 0 gives ErrorHandle 1, and a return of 5 gives
            ' ErrorHandle 0. Only the 1 case copies MessageInfo, from a MessageFunction on which
            ' GetMessage was not called.
            If lvo_err = 0 Then
                lo_MsgInfo.ErrMsgInfo = mf.MessageInfo
                lo_MsgInfo.ErrorHandle = 1
            Else
                lo_MsgInfo.ErrorHandle = 0
            End If

            ' Resetting lvo_err has no effect on the returned model.
            lvo_err = 0
        Catch ex As Exception
            'エラーログの記録
            lo_LogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "Lock", ex.Message + ex.ToString)
            'エラーが発生した場合の処理
            mf = New MessageFunction(lo_CF)
            ' The log and the message both receive the exception message followed by its full
            ' ToString.
            mf.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(ERROR99), ex.Message + ex.ToString)
            lo_MsgInfo.ErrMsgInfo = mf.MessageInfo
            lo_MsgInfo.ErrorHandle = ERROR99
        Finally
            'キャッシュ切断処理
            lo_CF.DisConnectCache(piTerminalId)
            'ログファイル書き込み用オブジェクト削除処理
            lo_LogFunc = Nothing
            ' The Syslist is released on every path, including a failed connection, because it was
            ' created before the Try.
            lo_CF.ReleaseObject(lo_Sl)
            If lvo_Obj IsNot Nothing Then
                lo_CF.ReleaseObject(lvo_Obj)
            End If
        End Try
        Return lo_MsgInfo
    End Function

    ''' <summary>
    ''' Imグローバルの排他制御を行う
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piGlobalName">グローバル変数</param>
    ''' <param name="piIdKey">搬送オブジェのId</param>
    ''' <param name="piLockMode">ロックモード（I:照会="Lock"　U:更新　"NoLock"ロックない）</param>
    ''' <param name="piTimeOut">タイムアウト時間（秒）</param>
    ''' <param name="piPatientId">(OPTIONAL);患者ID</param>
    ''' <returns>MessageInfoModel</returns>
    ''' <remarks>キャッシュの中のメソッドを呼び出します。Im.CommonLibrary</remarks>
    Public Function ImLock(ByVal piSessionId As String,
                           ByVal piTerminalId As String,
                           ByVal piGlobalName As String,
                           ByVal piIdKey As String,
                           ByVal piLockMode As String,
                           ByVal piTimeOut As Integer,
                           Optional ByVal piPatientId As String = "") As MessageInfoModel

        ' This follows the same flow as Lock but goes through the separate Im connection, factory
        ' and disconnect on CacheFunction, and calls LockAllFacility on Im.CommonLibrary.
        Dim lo_MsgInfo As New MessageInfoModel()
        Dim lo_CF As New CacheFunction()
        Dim lo_LogFunc As New LogFileFunction()
        Dim lvo_Obj As Object = Nothing
        Dim lvo_err As Integer
        Dim lo_Sl As CacheActiveX.Syslist

        lo_Sl = New CacheActiveX.Syslist

        Try
            ' ImConnectCache opens the Im connection rather than the one used by ConnectCache; the
            ' matching ImDisConnectCache call is in Finally.
            If Not lo_CF.ImConnectCache(piSessionId, piTerminalId) Then
                With lo_MsgInfo
                    .ErrorHandle = lo_CF.ErrorHandle
                    .ErrMsgInfo = lo_CF.ErrorMessageInfo
                End With
                Exit Try
            End If
            'Class作成/サーバー側コンポーネント
            lvo_Obj = lo_CF.ImFactory.Static("Im.CommonLibrary")
            lvo_err = 0
            lvo_err = lvo_Obj.LockAllFacility(piGlobalName, piIdKey, piSessionId, piLockMode, piTimeOut, lo_Sl, piPatientId)
            ' The return code maps the same way as in Lock: 0 gives ErrorHandle 1 and any other
            ' value gives 0. No ErrMsgInfo is set on either branch.
            If lvo_err = 0 Then
                lo_MsgInfo.ErrorHandle = 1
            Else
                lo_MsgInfo.ErrorHandle = 0
            End If

            lvo_err = 0
        Catch ex As Exception
            'エラーログの記録
            lo_LogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "ImLock", ex.Message + ex.ToString)
            'エラーが発生した場合の処理
            lo_MsgInfo.ErrorHandle = ERROR99
            ' Unlike the other methods, the error message is built field by field here without
            ' MessageFunction, so the connection is not used to look it up.
            lo_MsgInfo.ErrMsgInfo.SubId = "WebFunction"
            lo_MsgInfo.ErrMsgInfo.MsgId = CStr(ERROR99)
            lo_MsgInfo.ErrMsgInfo.Message = ex.Message + ex.ToString
            lo_MsgInfo.ErrMsgInfo.MessageType = MessageInfo.MsgType.Normal
            lo_MsgInfo.ErrMsgInfo.FontSize = MessageInfo.FontSizeType.Normal
            lo_MsgInfo.ErrMsgInfo.FontColor = MessageInfo.FontColorType.Black
            lo_MsgInfo.ErrMsgInfo.Icon = MessageInfo.IconType.Err
            lo_MsgInfo.ErrMsgInfo.BottonCount = 1
            ' The message is shown with a single OK button; the assignment relies on BottonCaption
            ' already holding at least one element.
            lo_MsgInfo.ErrMsgInfo.BottonCaption(0) = "OK"
        Finally
            'キャッシュ切断処理
            lo_CF.ImDisConnectCache(piTerminalId)
            'ログファイル書き込み用オブジェクト削除処理
            lo_LogFunc = Nothing
            ' Release happens after ImDisConnectCache, in the same order as in Lock.
            lo_CF.ReleaseObject(lo_Sl)
            If lvo_Obj IsNot Nothing Then
                lo_CF.ReleaseObject(lvo_Obj)
            End If
        End Try
        Return lo_MsgInfo
    End Function

    ''' <summary>
    ''' Globalの排他制御を行いロックしている情報を返す
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piGlobalName">グローバル変数</param>
    ''' <param name="piIdKey">搬送オブジェのId</param>
    ''' <param name="piLockMode">ロックモード（I:照会="Lock"　U:更新　"NoLock"ロックない）</param>
    ''' <param name="piTimeOut">タイムアウト時間（秒）</param>
    ''' <param name="piPatientId">(OPTIONAL);患者ID</param>
    ''' <returns>LockInfoModel</returns>
    ''' <remarks>キャッシュの中のメソッドを呼び出します。Cm.LockData</remarks>
    Public Function LockAndGetLockInfo(ByVal piSessionId As String,
                              ByVal piTerminalId As String,
                              ByVal piGlobalName As String,
                              ByVal piIdKey As String,
                              ByVal piLockMode As String,
                              ByVal piTimeOut As Integer,
                              Optional ByVal piPatientId As String = "") As LockInfoModel

        ' LockInfoModel carries the lock holder fields in addition to ErrorHandle and ErrMsgInfo.
        Dim lo_MsgInfo As New LockInfoModel()

        Dim lo_CF As New CacheFunction()
        Dim lo_LogFunc As New LogFileFunction()
        Dim lvo_Obj As Object = Nothing
        Dim lvo_err As Integer
        Dim lo_Sl As CacheActiveX.Syslist
        Dim mf As MessageFunction
        lo_Sl = New CacheActiveX.Syslist

        Try
            If Not lo_CF.ConnectCache(piSessionId, piTerminalId) Then
                With lo_MsgInfo
                    .ErrorHandle = lo_CF.ErrorHandle
                    .ErrMsgInfo = lo_CF.ErrorMessageInfo
                End With
                Exit Try
            End If
            'Class作成/サーバー側コンポーネント
            lvo_Obj = lo_CF.Factory.Static("Cm.LockData")
            lvo_err = 0
            ' The call is identical to the one in Lock; only the reading of lo_Sl afterwards
            ' differs.
            lvo_err = lvo_Obj.Lock(piGlobalName, piIdKey, piSessionId, piLockMode, piTimeOut, lo_Sl, piPatientId)
            'メッセージ情報を取得
            mf = New MessageFunction(lo_CF)
            If lvo_err = 0 Then
                'SL情報の設定
                With lo_MsgInfo
                    ' After a zero return, Syslist positions 1 to 5 are read as user id, user
                    ' name, terminal id, process date and process time, with indexing starting at
                    ' 1. On a non-zero return these fields are left unset and ErrorHandle is 0.
                    .UserId = CStr(lo_Sl(1))
                    .UserName = CStr(lo_Sl(2))
                    .TerminalId = CStr(lo_Sl(3))
                    .ProcessDate = CStr(lo_Sl(4))
                    .ProcessTime = CStr(lo_Sl(5))
                    .ErrMsgInfo = mf.MessageInfo
                    .ErrorHandle = 1
                End With
            Else
                lo_MsgInfo.ErrorHandle = 0
            End If

            lvo_err = 0
        Catch ex As Exception
            'エラーログの記録
            lo_LogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "LockAndGetLockInfo", ex.Message + ex.ToString)
            'エラーが発生した場合の処理
            mf = New MessageFunction(lo_CF)
            mf.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(ERROR99), ex.Message + ex.ToString)
            lo_MsgInfo.ErrMsgInfo = mf.MessageInfo
            ' Holder fields stay unset on the exception path.
            lo_MsgInfo.ErrorHandle = ERROR99
        Finally
            'キャッシュ切断処理
            lo_CF.DisConnectCache(piTerminalId)
            'ログファイル書き込み用オブジェクト削除処理
            lo_LogFunc = Nothing
            lo_CF.ReleaseObject(lo_Sl)
            If lvo_Obj IsNot Nothing Then
                lo_CF.ReleaseObject(lvo_Obj)
            End If
        End Try
        Return lo_MsgInfo
    End Function

    ''' <summary>
    ''' ロックを解除する
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piGlobalName">グローバル変数</param>
    ''' <param name="piIdKey">ロック解除するパラメータ</param>
    ''' <param name="piLockMode">ロックモード（I:照会="Lock"　U:更新　"NoLock"ロックない）</param>
    ''' <returns>メッセージ情報(Model)</returns>
    ''' <remarks>キャッシュの中のメソッドを呼び出します。Cm.LockData</remarks>
    Public Function UnLock(ByVal piSessionId As String,
                              ByVal piTerminalId As String,
                              ByVal piGlobalName As String,
                              ByVal piIdKey As String,
                              ByVal piLockMode As String) As MessageInfoModel

        ' UnLock uses Cm.LockData like Lock, but passes no timeout, Syslist or patient id.
        Dim lo_MsgInfoModel As New MessageInfoModel()
        Dim lo_LogFunc As New LogFileFunction()
        Dim lo_CacheF As New CacheFunction()
        Dim lvo_Obj As Object = Nothing

        Try

            'キャッシュ接続
            If Not lo_CacheF.ConnectCache(piSessionId, piTerminalId) Then
                With lo_MsgInfoModel
                    .ErrorHandle = lo_CacheF.ErrorHandle
                    .ErrMsgInfo = lo_CacheF.ErrorMessageInfo
                End With
                Exit Try
            End If

            'Class作成/サーバー側コンポーネント
            lvo_Obj = lo_CacheF.Factory.Static("Cm.LockData")
            ' The variable is declared inside the Try, so it cannot be seen in the Catch or
            ' Finally.
            Dim lvo_err As Integer = 0

            'アンロック処理
            lvo_err = lvo_Obj.UnLock(piGlobalName, piIdKey, piSessionId, piLockMode)

            'メッセージ情報を取得
            Dim mf As MessageFunction = New MessageFunction(lo_CacheF)
            ' The mapping matches Lock: a return of 0 gives ErrorHandle 1, and anything else gives
            ' 0.
            If lvo_err = 0 Then
                lo_MsgInfoModel.ErrMsgInfo = mf.MessageInfo
                lo_MsgInfoModel.ErrorHandle = 1
            Else
                lo_MsgInfoModel.ErrorHandle = 0
            End If
        Catch ex As Exception
            'エラーログの記録
            lo_LogFunc.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "UnLock", ex.Message + ex.ToString)
            'エラーが発生した場合の処理
            Dim mf As New MessageFunction(lo_CacheF)
            ' The error message is looked up through the same connection, which Finally closes
            ' afterwards.
            mf.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(ERROR99), ex.Message + ex.ToString)
            lo_MsgInfoModel.ErrMsgInfo = mf.MessageInfo
            lo_MsgInfoModel.ErrorHandle = ERROR99
        Finally
            'キャッシュ切断処理
            lo_CacheF.DisConnectCache(piTerminalId)
            ' No Syslist is created in this method, so only the server object needs releasing.
            If lvo_Obj IsNot Nothing Then
                lo_CacheF.ReleaseObject(lvo_Obj)
            End If
            'ログファイル書き込み用オブジェクト削除処理
            lo_LogFunc = Nothing
            'CacheFunction
            lo_CacheF = Nothing
        End Try
        ' Assigning to the function name sets the return value in the same way as the Return
        ' statements used in the other methods.
        UnLock = lo_MsgInfoModel
    End Function
#End Region

#Region "Protected"

#End Region

#Region "Private"

#End Region

#End Region

End Class
