' Each public method is a thin bridge to a Cache server class. It opens a connection through
' CacheFunction, packs its arguments into CacheActiveX.Syslist objects, gets the server class with
' Factory.Static (or ImFactory.Static) and calls a method of the same name late-bound. It then
' returns the reply as a String, an Integer or a model object. Exceptions are logged through
' LogFileFunction rather than rethrown. In most methods a Finally block releases the COM objects
' and disconnects. ConvertSysList and ConvertAry convert between zero-based arrays or lists and
' one-based Syslists.
Imports System.Web
Imports CacheActiveX
Partial Public Class CommonModel


        ''' <summary>
        ''' 患者ロック解除処理
        ''' </summary>
        ''' <param name="piParameterList"></param>
        ''' <returns>String</returns>
        ''' <remarks>
        ''' </remarks>
    Public Function UnLockPatientData(piParameterList() As String) As String

        ' Stays empty when the connection fails or the call throws, so callers cannot tell those
        ' cases apart from an empty server reply.
        Dim wresult As String = String.Empty

        Dim mLogFileFunction As New LogFileFunction
        Dim mCacheFunction As New CacheFunction

        Dim call_mt As Object = Nothing
        Dim wSysTem As New CacheActiveX.Syslist

        Dim piSessionId As String
        Dim piTerminalId As String
        Dim piModuleName As String
        Dim piUserId As String
        Dim piOperationId As String
        Dim pilockData As String

        ' piParameterList needs at least seven entries (indices 0 to 6). These reads sit before
        ' the Try, so a shorter array throws IndexOutOfRangeException straight to the caller,
        ' unlogged and before any connection is made.
        piSessionId = piParameterList(0)
        piTerminalId = piParameterList(1)
        piModuleName = piParameterList(2)
        piUserId = piParameterList(3)
        piOperationId = piParameterList(4)
        pilockData = piParameterList(5)

        Dim piTranFlag As String

        piTranFlag = piParameterList(6)

        Try

            'Cache接続
            If mCacheFunction.ConnectCache(piSessionId, piModuleName) = False Then
                ' Returning from inside the Try still runs Finally, so ReleaseObject and
                ' DisConnectCache run even though the connection failed and wSysTem is still
                ' empty.
                Return wresult
            End If

            ' Add order fixes the one-based positions the server reads: 1 session, 2 terminal, 3
            ' module, 4 user, 5 operation, 6 lock data, 7 transaction flag. Reordering these lines
            ' changes the meaning on the server side.
            wSysTem.Add(piSessionId)
            wSysTem.Add(piTerminalId)
            wSysTem.Add(piModuleName)
            wSysTem.Add(piUserId)
            wSysTem.Add(piOperationId)
            wSysTem.Add(pilockData)
            wSysTem.Add(piTranFlag)

            'オブジェクト生成
            call_mt = mCacheFunction.Factory.Static("Cm.PatientIdConversionLibrary")
            'メソッド呼び出し
            wresult = call_mt.UnLockPatientData(wSysTem)

        Catch ex As Exception
            'エラーログの書き込み
            mLogFileFunction.WriteLog(piModuleName, LogFileFunction.LogType.ErrorLog, "CommonModel", "UnLockPatientData", ex.Message & ex.ToString)
        Finally

            '開放処理
            mCacheFunction.ReleaseObject(call_mt)
            ' Released after call_mt. ReleaseObject receives call_mt even when it is still Nothing
            ' because Factory.Static never ran.
            mCacheFunction.ReleaseObject(wSysTem)
            'Cache切断
            mCacheFunction.DisConnectCache(piModuleName)
            '各種インスタンスの破棄
            mLogFileFunction = Nothing
            ' Clearing these locals only drops references; the connection was already closed by
            ' DisConnectCache above.
            mCacheFunction = Nothing
        End Try

        ' Either the server's reply or an empty string after a failed connection or a logged
        ' exception.
        Return wresult

    End Function

        ''' <summary>
        ''' 患者ロック解除（複数)処理
        ''' </summary>
        ''' <param name="piParameterList"></param>
        ''' <returns>String</returns>
        ''' <remarks>
        ''' </remarks>
    Public Function UnLockMultiPatientData(piParameterList() As String, piIdKeyList() As String, piPatientIdList() As String) As String

        Dim wResult As String = String.Empty

        Dim mLogFileFunction As New LogFileFunction
        Dim mCacheFunction As New CacheFunction

        Dim call_mt As Object = Nothing
        Dim wSysTem As New CacheActiveX.Syslist

        Dim piSessionId As String
        Dim piTerminalId As String
        Dim piModuleName As String
        Dim piUserId As String
        Dim piOperationId As String

        ' Only indices 0 to 4 are read here, so five entries are enough. As in UnLockPatientData,
        ' a shorter array throws before the Try.
        piSessionId = piParameterList(0)
        piTerminalId = piParameterList(1)
        piModuleName = piParameterList(2)
        piUserId = piParameterList(3)
        piOperationId = piParameterList(4)

        Try

            'Cache接続
            If mCacheFunction.ConnectCache(piSessionId, piModuleName) = False Then
                Return wResult
            End If

            ' Unlike the other methods, positions are set by index rather than by Add. Positions 1
            ' to 5 hold the scalar values and 6 and 7 hold nested lists, so the server receives a
            ' list containing lists.
            wSysTem(1) = piSessionId
            wSysTem(2) = piTerminalId
            wSysTem(3) = piModuleName
            wSysTem(4) = piUserId
            wSysTem(5) = piOperationId
            ' ConvertSysList turns a Nothing array into an empty Syslist, so a missing key list is
            ' sent as an empty nested list instead of failing. For example, {"A","B"} becomes a
            ' nested list with item 1 "A" and item 2 "B".
            wSysTem.ItemList(6) = ConvertSysList(piIdKeyList)
            wSysTem.ItemList(7) = ConvertSysList(piPatientIdList)

            'オブジェクト生成
            call_mt = mCacheFunction.Factory.Static("Cm.PatientIdConversionLibrary")
            'メソッド呼び出し
            wResult = call_mt.UnLockMultiPatientData(wSysTem)

        Catch ex As Exception
            'エラーログの書き込み
            mLogFileFunction.WriteLog(piModuleName, LogFileFunction.LogType.ErrorLog, "CommonModel", "UnLockMultiPatientData", ex.Message & ex.ToString)
        Finally

            '開放処理
            mCacheFunction.ReleaseObject(call_mt)
            mCacheFunction.ReleaseObject(wSysTem)
            'Cache切断
            mCacheFunction.DisConnectCache(piModuleName)
            '各種インスタンスの破棄
            mLogFileFunction = Nothing
            mCacheFunction = Nothing
        End Try

        ' Empty on a failed connection or an exception, otherwise the reply of the server's
        ' UnLockMultiPatientData.
        Return wResult

    End Function

        ''' <summary>
        ''' 変換ID取得処理
        ''' </summary>
        ''' <param name="piParameterList"></param>
        ''' <returns>String</returns>
        ''' <remarks>
        ''' </remarks>
    Public Function GetConversionId(piParameterList() As String) As String

        Dim wresult As String = String.Empty

        Dim mLogFileFunction As New LogFileFunction
        Dim mCacheFunction As New CacheFunction

        Dim call_mt As Object = Nothing
        Dim wSysTem As New CacheActiveX.Syslist

        Dim piSessionId As String
        Dim piTerminalId As String
        Dim piModuleName As String
        Dim piUserId As String
        Dim piOperationId As String

        ' Needs at least five entries; a shorter array throws before the Try without logging.
        piSessionId = piParameterList(0)
        piTerminalId = piParameterList(1)
        piModuleName = piParameterList(2)
        piUserId = piParameterList(3)
        piOperationId = piParameterList(4)

        Try

            'Cache接続
            If mCacheFunction.ConnectCache(piSessionId, piModuleName) = False Then
                Return wresult
            End If

            ' Same first five positions as UnLockPatientData, without the lock data and flag.
            wSysTem.Add(piSessionId)
            wSysTem.Add(piTerminalId)
            wSysTem.Add(piModuleName)
            wSysTem.Add(piUserId)
            wSysTem.Add(piOperationId)

            'オブジェクト生成
            call_mt = mCacheFunction.Factory.Static("Cm.PatientIdConversionLibrary")
            'メソッド呼び出し
            wresult = call_mt.GetConversionId(wSysTem)

        Catch ex As Exception
            'エラーログの書き込み
            mLogFileFunction.WriteLog(piModuleName, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetConversionId", ex.Message & ex.ToString)
        Finally

            '開放処理
            mCacheFunction.ReleaseObject(call_mt)
            mCacheFunction.ReleaseObject(wSysTem)
            'Cache切断
            mCacheFunction.DisConnectCache(piModuleName)
            '各種インスタンスの破棄
            mLogFileFunction = Nothing
            mCacheFunction = Nothing
        End Try

        ' Empty string signals a failed connection or an exception.
        Return wresult

    End Function
    ''' <summary>
    ''' 配列をSYSListへコンバート
    ''' </summary>
    ''' <param name="piStrArrayData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ConvertSysList(piStrArrayData() As String) As CacheActiveX.Syslist

        ' A new Syslist is created on every call; releasing it is left to whoever receives it.
        Dim wSyslistData As New CacheActiveX.Syslist
        Dim iLoop As Integer

        ' Nothing yields an empty Syslist rather than an exception.
        If piStrArrayData IsNot Nothing Then
            ' Counts from 1 to Length to match Syslist's one-based positions and reads the array
            ' at iLoop - 1. For {"x","y","z"}, array indices 0, 1 and 2 become items 1, 2 and 3.
            ' An empty array makes the loop run zero times.
            For iLoop = 1 To piStrArrayData.Length
                wSyslistData.Add(piStrArrayData(iLoop - 1))
            Next
        End If

        Return wSyslistData

    End Function

    ''' <summary>
    ''' Syslistを配列へコンバート
    ''' </summary>
    ''' <param name="piSysListData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ConvertAry(piSysListData As CacheActiveX.Syslist) As List(Of String)

        ' Inverse of ConvertSysList: Syslist item 1 ends up at list index 0.
        Dim wList As New List(Of String)
        Dim iLoop As Integer

        ' There is no Nothing check, so a Nothing argument throws NullReferenceException on Count.
        ' An empty Syslist gives an empty list.
        For iLoop = 1 To piSysListData.Count
            wList.Add(piSysListData(iLoop))
        Next

        Return wList

    End Function

        ''' <summary>
        ''' 和暦変換処理
        ''' </summary>
        ''' <param name="piTerminalId">ターミナルID</param>
        ''' <param name="piSessionId">セッションID</param>
        ''' <param name="piModuleName">モジュール名称</param>
        ''' <param name="piUserId">ユーザーID</param>
        ''' <param name="piSeireki">西暦(yyyy/mm/dd) or (yyyy/mm/dd hh:mm:ss)</param>
        ''' <param name="piConvertType">変換種別(date,datetime,wareki)</param>
        ''' <returns>wareki or mm/dd or mm/dd hh:mm</returns>
        ''' <remarks></remarks>
        Public Function ConvertWareki(piTerminalId As String, piSessionId As String, piModuleName As String, piUserId As String, piSeireki As String, piConvertType As String) As String

            ' ConnectCache gets the terminal id as its second argument here, and DisConnectCache
            ' uses the same value. The connection is made outside the Try.
            Dim mLogFileFunction As New LogFileFunction
            Dim mCacheFunction As CacheFunction
            Dim call_mt As Object
            Dim wResult As String

            wResult = String.Empty
            call_mt = Nothing
            mCacheFunction = New CacheFunction
            'Cache接続
            If mCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
                ' On a failed connection the CacheFunction error handle is returned as text. This
                ' Return sits before the Try, so no release or disconnect follows it.
                wResult = CStr(mCacheFunction.ErrorHandle)
                Return wResult
            End If

            Try
                'オブジェクト生成
                call_mt = mCacheFunction.Factory.Static("Cm.Library")
                'メソッド呼び出し
                wResult = call_mt.ConvertWareki(piSeireki, piConvertType)

            Catch ex As Exception
                'メッセージログの書き込み
                mLogFileFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "ConvertWareki", ex.ToString)

            Finally
                '開放処理
                mCacheFunction.ReleaseObject(call_mt)
                'Cache切断
                mCacheFunction.DisConnectCache(piTerminalId)
                If mLogFileFunction IsNot Nothing Then
                    mLogFileFunction = Nothing
                End If
            End Try

            Return wResult

        End Function

        ''' <summary>
        ''' 診療録画像保存要求
        ''' </summary>
        ''' <param name="sessionId">セションID</param>
        ''' <param name="terminalId">ターミナルID</param>
        ''' <param name="moduleName">モジュール名称</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetMedicalImageToMedicalRecord(sessionId As String, terminalId As String, moduleName As String,
                                                       parameterList As List(Of String)) As String

            Dim mLogFileFunction As New LogFileFunction
            ' Starts as Nothing and is created inside the Try, so Finally must test it before use
            ' in case the constructor throws.
            Dim mCacheFunction As CacheFunction = Nothing
            Dim call_mt As Object
            Dim wSysTem As CacheActiveX.Syslist
            Dim wResult As String
            Dim ii As Integer

            wSysTem = Nothing
            call_mt = Nothing
            wResult = String.Empty

            Try
                mCacheFunction = New CacheFunction
                'Cache接続
                If mCacheFunction.ConnectCache(sessionId, terminalId, True) = False Then
                    ' Exit Try jumps to Finally, which releases the still-Nothing objects and
                    ' disconnects. wResult stays empty.
                    Exit Try
                End If
                wSysTem = New CacheActiveX.Syslist

                'テーブル情報
                For ii = 0 To parameterList.Count - 1
                    wSysTem.Add(parameterList(ii).ToString)
                Next

                'オブジェクト生成
                call_mt = mCacheFunction.Factory.Static("Nt.MedicalRecord")
                'メソッド呼び出し
                wResult = call_mt.SetMedicalImageToMedicalRecord(sessionId, moduleName, wSysTem)

            Catch ex As Exception
                'メッセージログの書き込み
                mLogFileFunction.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "SetMedicalImageToMedicalRecord", ex.ToString)
                ' Resetting here makes every failure return an empty string, whatever the
                ' assignment above had reached.
                wResult = String.Empty
            Finally
                ' The guard matters only when creating CacheFunction failed. Otherwise release and
                ' disconnect always run.
                If IsNothing(mCacheFunction) = False Then
                    '開放処理
                    mCacheFunction.ReleaseObject(call_mt)
                    mCacheFunction.ReleaseObject(wSysTem)
                    'Cache切断
                    mCacheFunction.DisConnectCache(terminalId)
                End If
                mLogFileFunction = Nothing
            End Try

            Return wResult

        End Function

        ''' <summary>
        ''' 和暦変換処理
        ''' </summary>
        ''' <param name="piTerminalId">ターミナルID</param>
        ''' <param name="piSessionId">セッションID</param>
        ''' <param name="piWareki">和暦(GYYMMDD)</param>
        ''' <param name="piConvertType">変換種別(wareki,seireki)</param>
        ''' <returns>seireki yyyy/mm/dd</returns>
        ''' <remarks></remarks>
        Public Function ConvertSeirkei(piTerminalId As String, piSessionId As String, piWareki As String, piConvertType As String) As String

            Dim mLogFileFunction As New LogFileFunction
            Dim mCacheFunction As CacheFunction
            Dim call_mt As Object
            Dim wResult As String

            wResult = String.Empty
            call_mt = Nothing
            ' Same pattern as ConvertWareki, but it calls Cm.Library's ConvertSeirkei with the
            ' wareki string and type.
            mCacheFunction = New CacheFunction
            'Cache接続
            If mCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
                ' A connection failure returns the error handle as text without entering the Try,
                ' so nothing is released or disconnected.
                wResult = CStr(mCacheFunction.ErrorHandle)
                Return wResult
            End If

            Try
                'オブジェクト生成
                call_mt = mCacheFunction.Factory.Static("Cm.Library")
                'メソッド呼び出し
                wResult = call_mt.ConvertSeirkei(piWareki, piConvertType)

            Catch ex As Exception
                'メッセージログの書き込み
                mLogFileFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "ConvertSeirkei", ex.ToString)

            Finally
                '開放処理
                mCacheFunction.ReleaseObject(call_mt)
                'Cache切断
                mCacheFunction.DisConnectCache(piTerminalId)
                If mLogFileFunction IsNot Nothing Then
                    mLogFileFunction = Nothing
                End If
            End Try

            Return wResult

        End Function

        ''' <summary>
        ''' エラーログ書込み処理
        ''' </summary>
        ''' <param name="piSessionId">セッションID</param>
        ''' <param name="piTerminalId">ターミナルID</param>
        ''' <param name="piModuleName">モジュール名称</param>
        ''' <param name="piParameterList">データリスト</param>
        ''' <returns>RET（0=成功/0以外=失敗)</returns>
        ''' <remarks></remarks>
        Public Function WriteErrorLog(piSessionId As String, piTerminalId As String,
                                    piModuleName As String, piParameterList() As String) As Integer

            Dim mLogFileFunction As New LogFileFunction
            Dim mCacheFunction As New CacheFunction
            Dim call_mt As Object = Nothing
            ' Starting at 1 means a failed connection returns 1. Together with the -1 set in
            ' Catch, callers can tell a failed connection (1), an exception (-1) and the server's
            ' own return code apart.
            Dim wResult As Integer = 1
            Dim wSysTem As New CacheActiveX.Syslist
            Dim wLength As Integer = 6

            Try

                'Cache接続
                If mCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
                    ' Finally still runs, disconnecting and releasing the unused Syslist.
                    Return wResult
                End If
                ' Resizes the local copy to upper bound 6 (seven slots), keeping existing values.
                ' A caller passing only three entries leaves indices 3 to 5 as Nothing, and they
                ' are sent as such instead of throwing. Because the array is passed ByVal, the
                ' caller's variable keeps its original array.
                ReDim Preserve piParameterList(wLength)

                'データセット
                wSysTem.Add(piParameterList(0))
                ' Six values, indices 0 to 5, go to positions 1 to 6; slot 6 of the resized array
                ' is not read.
                wSysTem.Add(piParameterList(1))
                wSysTem.Add(piParameterList(2))
                wSysTem.Add(piParameterList(3))
                wSysTem.Add(piParameterList(4))
                wSysTem.Add(piParameterList(5))

                'オブジェクト生成
                call_mt = mCacheFunction.Factory.Static("Cm.Library")
                'メソッド呼び出し
                wResult = call_mt.WriteErrorLog(piSessionId, piModuleName, wSysTem)

            Catch ex As Exception
                mLogFileFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "WriteErrorLog", ex.Message & ex.ToString)
                ' Overwrites whatever the server call returned, so any exception yields -1.
                wResult = -1
            Finally
                '開放処理
                mCacheFunction.ReleaseObject(call_mt)
                mCacheFunction.ReleaseObject(wSysTem)
                'Cache切断
                mCacheFunction.DisConnectCache(piTerminalId)
                '各種インスタンスの破棄
                mLogFileFunction = Nothing
                mCacheFunction = Nothing
            End Try

            Return wResult

        End Function

        ''' <summary>
        ''' 指定した日付の患者入院情報を取得し、更新された日付と時刻を返します。
        ''' </summary>
        ''' <param name="terminalId">ターミナルID</param>
        ''' <param name="sessionId">セッションID</param>
        ''' <param name="piPatientId">患者ID</param>
        ''' <param name="piTargetDate">対象日付</param>
        ''' <returns>AdmissionDateTime</returns>
        ''' <remarks></remarks>
        Public Function GetAdmissiondata(terminalId As String, sessionId As String, piPatientId As String,
                                         piTargetDate As String) As AdmissionDateTime

            Dim mLogFileFunction As New LogFileFunction
            Dim mCacheFunction As New CacheFunction
            Dim call_mt As Object

            ' call_mt starts as a plain Object rather than Nothing, so the IsNothing check in
            ' Finally passes even when Factory.Static never ran.
            call_mt = New Object
            ' Returned in every case. After a failure its fields keep whatever AdmissionDateTime
            ' holds on construction.
            Dim admissionDt As New AdmissionDateTime

            Try

                If mCacheFunction.ConnectCache(sessionId, terminalId, True) = False Then
                    mLogFileFunction.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel",
                                              "GetAdmissiondata", "接続エラー")
                    ' Exit Try skips the call but still reaches Finally for disconnect and
                    ' release.
                    Exit Try
                End If

                Dim mResult As String = String.Empty
                call_mt = mCacheFunction.Factory.Static("Od.MoveLibrary")
                ' The reply is read as "date<TAB>time". For "A<TAB>B", AdmissionDate becomes A and
                ' AdmissionTime becomes B. With no tab, Split yields one element: the date is set,
                ' then index 1 throws and is logged, leaving the time unset. A Nothing reply
                ' throws before either field is set.
                mResult = call_mt.GetPatientEnforcedInfoDateTime(piPatientId, piTargetDate)
                With admissionDt
                    .AdmissionDate = mResult.Split(vbTab)(0)
                    .AdmissionTime = mResult.Split(vbTab)(1)
                End With

            Catch ex As Exception
                'エラーログの書き込み
                mLogFileFunction.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel",
                                           "GetAdmissiondata", ex.Message & ex.ToString)
            Finally
                'Cache切断
                mCacheFunction.DisConnectCache(terminalId)
                '開放処理
                If IsNothing(call_mt) = False Then
                    mCacheFunction.ReleaseObject(call_mt)
                End If
                '各種インスタンスの破棄
                mLogFileFunction = Nothing
                mCacheFunction = Nothing
            End Try

            Return admissionDt
        End Function

        ''' <summary>
        ''' マイプロファイル表示用データ作成
        ''' </summary>
        ''' <param name="piSessionId">セッションID</param>
        ''' <param name="piTerminalId">ターミナルID</param>
        ''' <param name="piModuleName">モジュール名称</param>
        ''' <param name="piUserId">ユーザーID</param>
        ''' <param name="piUniqueCode">一意コード</param>
        ''' <param name="piTargetDate">対象日時</param>
        ''' <param name="piProfileClass">プロファイル区分</param>
        ''' <param name="piItemIdList">項目ID</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function MakeMyProfileDispItem(piSessionId As String, piTerminalId As String, piModuleName As String,
                                              piUserId As String, piUniqueCode As String, piTargetDate As String,
                                              piProfileClass As String, piItemIdList() As String) As ResultModel

            Dim wResultModel As New ResultModel
            Dim mLogFileFunction As New LogFileFunction
            Dim call_mt As Object
            Dim wListData As CacheActiveX.Syslist
            Dim wSLData As New CacheActiveX.Syslist
            Dim idx As Integer

            'Cache接続
            Dim mCacheFunction As New CacheFunction
            ' Connecting happens before the Try. On failure the error handle and message info are
            ' copied into the model and returned at once, with Result unset and no disconnect.
            If mCacheFunction.ConnectCache(piSessionId, piTerminalId, True) = False Then
                wResultModel.MessageInfo.ErrorHandle = mCacheFunction.ErrorHandle
                wResultModel.MessageInfo.ErrMsgInfo = mCacheFunction.ErrorMessageInfo
                Return wResultModel
            End If
            call_mt = New Object
            wListData = New CacheActiveX.Syslist

            Try
                'データセット
                For idx = 0 To piItemIdList.Length - 1
                    wListData.Add(piItemIdList(idx))
                Next

                'SysList作成
                wSLData = New CacheActiveX.Syslist
                wSLData.Add(piUserId)
                wSLData.Add(piUniqueCode)
                wSLData.Add(piTargetDate)
                wSLData.Add(piProfileClass)
                ' Assigned after exactly four Adds, so the nested item-id list sits at position 5
                ' right after user, unique code, target date and profile class.
                wSLData.ItemList(5) = wListData
                'オブジェクト生成
                call_mt = mCacheFunction.Factory.Static("Pp.Library")
                With wResultModel
                    'メソッド呼び出し
                    .Result = call_mt.MakeMyProfileDispItem(piSessionId, piModuleName, wSLData).ToString
                    ' Only the exact text "0" is treated as failure. A DataError message is then
                    ' looked up through a MessageFunction given the same CacheFunction, with a
                    ' fixed description. Any other value is passed back as a success.
                    If .Result = "0" Then
                        .MessageInfo.ErrorHandle = MessageFunction.MessageNo.DataError
                        Dim lMf As New MessageFunction(mCacheFunction)
                        lMf.GetMessage(piSessionId, piTerminalId, "WebFunction", .MessageInfo.ErrorHandle,
                                       "プロファイル表示用データ作成失敗(Result=0)")
                        .MessageInfo.ErrMsgInfo = lMf.MessageInfo

                    End If
                End With

            Catch ex As Exception
                'メッセージログの書き込み
                mLogFileFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "MakeMyProfileDispItem", ex.ToString)
                'エラー情報の設定
                With wResultModel
                    ' The exception path matches the "0" path but uses ex.Message as the detail,
                    ' so callers can check Result = "0" and ErrorHandle for both kinds of failure.
                    .Result = "0"
                    .MessageInfo.ErrorHandle = MessageFunction.MessageNo.DataError
                    Dim lMf As New MessageFunction(mCacheFunction)
                    lMf.GetMessage(piSessionId, piTerminalId, "WebFunction", .MessageInfo.ErrorHandle, ex.Message)
                    .MessageInfo.ErrMsgInfo = lMf.MessageInfo
                End With
            Finally

                '開放処理
                mCacheFunction.ReleaseObject(call_mt)
                ' Both Syslists and the server object are released before disconnecting.
                mCacheFunction.ReleaseObject(wListData)
                mCacheFunction.ReleaseObject(wSLData)
                mCacheFunction.DisConnectCache(piTerminalId)

                mLogFileFunction = Nothing
                mCacheFunction = Nothing
            End Try

            Return wResultModel

        End Function

        ''' <summary>
        ''' 全施設一覧を取得します。
        ''' </summary>
        ''' <param name="piSessionId">セッションID</param>
        ''' <param name="piTerminalId">ターミナルID</param>
        ''' <returns>List(Of String)</returns>
        ''' <remarks></remarks>
        Public Function ImGetAllFacility(piSessionId As String, piTerminalId As String) As List(Of String)

            ' Uses the Im variants of connect, factory and disconnect instead of the ones in the
            ' other methods.
            Dim mLogFileFunction As New LogFileFunction
            Dim mCacheFunction As New CacheFunction
            Dim call_mt As Object = Nothing
            Dim wFaciltityList As New List(Of String)
            Dim wSysTem As New CacheActiveX.Syslist

            Try

                'Cache接続
                If mCacheFunction.ImConnectCache(piSessionId, piTerminalId) = False Then
                    'メッセージログの書き込み
                    mLogFileFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetAllFacility", "接続エラー")
                    ' Exit Try lands in Finally, so the method returns an empty list after a
                    ' failed connection.
                    Exit Try
                End If

                'オブジェクト生成
                call_mt = mCacheFunction.ImFactory.Static("Im.CommonLibrary")
                'メソッド呼び出し
                wSysTem = call_mt.GetAllFacility()

                ' The reply's one-based items are converted with CStr into a zero-based list in
                ' the same order.
                For i As Integer = 1 To wSysTem.Count
                    wFaciltityList.Add(CStr(wSysTem(i)))
                Next

            Catch ex As Exception
                ' Discards any partially filled list, so callers get either every facility or an
                ' empty list, the same as when no facilities exist.
                wFaciltityList = New List(Of String)
                'メッセージログの書き込み
                mLogFileFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetAllFacility", ex.Message & ex.ToString)
            Finally
                'Cache切断
                mCacheFunction.ImDisConnectCache(piTerminalId)
                '開放処理
                If call_mt IsNot Nothing Then
                    mCacheFunction.ReleaseObject(call_mt)
                End If
                ' If GetAllFacility returned Nothing, the Count above already threw and was
                ' logged. This test keeps Nothing away from ReleaseObject.
                If wSysTem IsNot Nothing Then
                    mCacheFunction.ReleaseObject(wSysTem)
                End If
                '各種インスタンスの破棄
                mLogFileFunction = Nothing
                mCacheFunction = Nothing
            End Try

            Return wFaciltityList

        End Function

    End Class
