' Reads and saves window layouts, builds and parses encrypted query strings, and searches and
' records usage history through server classes reached via CacheActiveX factories. The layout and
' history members pass their arguments to the server as Syslist condition lists, so the order of
' the Add calls is what the server receives. GetLayout uses a CacheFunction that the caller
' already holds, while each history method opens its own connection and, once past the connection
' check, releases its lists and disconnects in Finally. Errors are logged per terminal and mostly
' swallowed, so callers get default or partial results instead of exceptions. Option Strict Off
' permits the late-bound calls on Object values and the implicit Integer-to-String conversion in
' GetEncryptQueryString.
Option Strict Off
Imports System.Web.Mvc
Imports System.Web

Partial Public Class CommonModel

    ''' <summary>
    ''' レイアウト情報取得
    ''' </summary>
    Public Function GetLayout(ByVal terminalId As String, ByVal sessionId As String, ByVal programId As String, _
                              ByVal admitClass As String, ByVal layoutCode As String, ByVal ctrl As String, _
                              ByRef piCacheFunction As CacheFunction) As LayoutResultModel

        ' result keeps its default field values when the server returns anything other than 1. It
        ' can also be returned partly filled if an exception is caught before the With block
        ' finishes, for example when one of the CInt conversions fails partway through.
        Dim result As New LayoutResultModel
        Dim logFile As New LogFileFunction()

        Dim conditionList, resultList As CacheActiveX.Syslist
        conditionList = New CacheActiveX.Syslist
        resultList = New CacheActiveX.Syslist()

        ' objectData starts as a plain Object instance, so if Factory.Static throws, Finally
        ' passes that instance to ReleaseObject rather than Nothing.
        Dim objectData As Object = New Object

        Try

            Dim rc As Integer = 0

            conditionList = New CacheActiveX.Syslist()
            ' The four conditions go in the order program, admit class, layout code, control, and
            ' swapping two Add calls changes which value the server sees in each slot.
            conditionList.Add(programId)
            conditionList.Add(admitClass)
            conditionList.Add(layoutCode)
            conditionList.Add(ctrl)

            resultList = New CacheActiveX.Syslist()

            ' Cm.Layout is held as a late-bound Object, so GetData is resolved at run time, and a
            ' wrong name or argument count fails only when the call runs.
            objectData = piCacheFunction.Factory.Static("Cm.Layout")
            rc = objectData.GetData(sessionId, conditionList, resultList)

            ' Only return code 1 copies data. Items 1 through 7 of resultList are read as name,
            ' top, left, height, width, window status and other info, and the five numeric items
            ' are converted with CInt.
            If rc = 1 Then

                With result

                    .LayoutName = resultList(1)
                    .TopLocation = CInt(resultList(2))
                    .LeftLocation = CInt(resultList(3))
                    .HeightSize = CInt(resultList(4))
                    .WidthSize = CInt(resultList(5))
                    .WindowStatus = CInt(resultList(6))
                    .OtherInfo = resultList(7)

                End With

            End If

        Catch ex As Exception
            logFile.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "GetLayout", ex.ToString)
        Finally

            ' Objects are released through the caller's CacheFunction, and GetLayout never
            ' connects or disconnects. The caller must therefore have a connection open before the
            ' call and remains responsible for closing it.
            piCacheFunction.ReleaseObject(conditionList)
            piCacheFunction.ReleaseObject(resultList)
            piCacheFunction.ReleaseObject(objectData)

            If logFile IsNot Nothing Then
                logFile = Nothing
            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' フォームレイアウト情報保存
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="prgId">プログラムID</param>
    ''' <param name="formTop">フォーム上端</param>
    ''' <param name="formLeft">フォーム左端</param>
    ''' <param name="formHeight">フォーム高さ</param>
    ''' <param name="formWidth">フォーム幅</param>
    ''' <param name="formState">フォーム状態</param>
    ''' <returns>0=失敗 0以外=成功</returns>
    Public Function SaveFormLayout(ByVal terminalId As String, ByVal sessionId As String, ByVal prgId As String, _
                                   ByVal formTop As Integer, ByVal formLeft As Integer, _
                                   ByVal formHeight As Integer, ByVal formWidth As Integer, _
                                   ByVal formState As Integer, ByVal otherInfo As String) As Integer

        Dim rtn As Integer = 0

        ' Program ID "WinSchema" returns 1 at once without calling SetLayout, so a layout is never
        ' stored for it.
        If "WinSchema".Equals(prgId) Then
            rtn = 1
            Return rtn
        End If

        ' Fixed keys for the form-wide record: class "0", with "FormLayout" as both the layout
        ' code and the control. GetFormLayout uses the same class, layout code and control values
        ' when it reads.
        Dim classId As String = "0"
        Dim layoutCode As String = "FormLayout"
        Dim admit As String = "コンテナ表示"
        Dim ctrl As String = "FormLayout"
        Dim logFile As New LogFileFunction()

        Try

            'フォームレイアウト情報の保存
            rtn = SetLayout(terminalId, sessionId, prgId, classId, layoutCode, admit, ctrl, _
                            formTop, formLeft, formHeight, formWidth, formState, otherInfo)

        Catch ex As Exception
            ' The catch sets rtn to 1 after logging, so a thrown error looks the same as success
            ' to the caller.
            logFile.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "SaveFormLayout", ex.ToString)
            'フォームレイアウト情報の保存失敗は送っても意味がない
            rtn = 1
        Finally
            If logFile IsNot Nothing Then
                logFile = Nothing
            End If
        End Try

        Return rtn
    End Function

    ''' <summary>
    ''' FormLayout情報取得(未ログイン状態)
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="prgId">プログラムID</param>
    ''' <returns>FormLayout情報</returns>
    Public Function GetFormLayout(ByVal terminalId As String, ByVal sessionId As String, ByVal prgId As String) As FormLayoutResultModel

        ' Every position and size starts at 0, and LoginCheckResult carries ErrorHandle 0 with an
        ' empty one-button "OK" message. These defaults are what the caller receives if the lookup
        ' throws.
        Dim rtn As New FormLayoutResultModel
        Dim formInfo As New LayoutResultModel
        Dim classId As String = "0"
        Dim layoutCode As String = "FormLayout"
        Dim ctrl As String = "FormLayout"
        Dim logFile As New LogFileFunction()

        With rtn
            .TopLocation = 0
            .LeftLocation = 0
            .HeightSize = 0
            .WidthSize = 0
            .FormState = 0
            .LoginCheckResult = New LoginCheckResultModel
            With .LoginCheckResult
                .ErrorHandle = 0
                .ErrMsgInfo = New MessageInfo
                With .ErrMsgInfo
                    .MsgId = String.Empty
                    .Message = String.Empty
                    .FontSize = MessageInfo.FontSizeType.Normal
                    .FontColor = MessageInfo.FontColorType.Black
                    .Icon = MessageInfo.IconType.Err
                    .BottonCount = 1
                    ' ReDim with upper bound 0 makes a one-element caption array, which matches
                    ' BottonCount = 1 and BottonFocus = 1.
                    ReDim .BottonCaption(0)
                    .BottonCaption(0) = "OK"
                    .MessageType = MessageInfo.MsgType.Normal
                    .BottonFocus = 1
                End With
            End With
        End With

        Try
            ' Values from GetLayout overwrite the zeros set above, with WindowStatus going into
            ' FormState. If GetLayout found no row, the default values of its model are copied
            ' instead.
            formInfo = Me.GetLayout(terminalId, sessionId, prgId, classId, layoutCode, ctrl)

            With rtn
                .TopLocation = formInfo.TopLocation
                .LeftLocation = formInfo.LeftLocation
                .HeightSize = formInfo.HeightSize
                .WidthSize = formInfo.WidthSize
                .FormState = formInfo.WindowStatus
                .OtherInfo = formInfo.OtherInfo
            End With

        Catch ex As Exception
            logFile.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "GetFormLayout", ex.ToString)
        Finally

            If logFile IsNot Nothing Then
                logFile = Nothing
            End If

            If formInfo IsNot Nothing Then
                formInfo = Nothing
            End If

        End Try

        Return rtn

    End Function
    ''' <summary>
    ''' 画面遷移時のQueryString暗号化
    ''' </summary>
    ''' <param name="piObjData">QueryStringに設定するパラメータ（key:パラメータキー/value:パラメータ値）（MAX 20個）</param>
    ''' <returns>暗号化QueryString</returns>
    Public Function GetEncryptQueryString(ByVal piObjData As SortedDictionary(Of String, String)) As String

        Dim encObj As New CryptoFunction
        Dim strKey As String
        Dim strWorkQuery As String = String.Empty
        Dim strEncQuery As String = String.Empty

        Dim eachData As System.Collections.Generic.KeyValuePair(Of String, String)

        ' SortedDictionary enumerates in key order, so the same set of parameters gives the same
        ' plaintext and length whatever order they were added in.
        For Each eachData In piObjData

            ' An "&" inside a key or value becomes the full-width "＆", which keeps the ASCII "&"
            ' as the only pair separator. GetDcryptQueryString does not convert it back. For
            ' example, {"a":"1","b":"x&y"} becomes "a=1&b=x＆y".
            If strWorkQuery.Length = 0 Then
                If Not eachData.Value Is Nothing Then
                    strWorkQuery = eachData.Key.Replace("&", "＆") & "=" & eachData.Value.Replace("&", "＆")
                Else
                    ' A Nothing value concatenates as an empty string, which gives "key="; after
                    ' decoding, that key maps to an empty value.
                    strWorkQuery = eachData.Key.Replace("&", "＆") & "=" & eachData.Value
                End If
            Else
                If Not eachData.Value Is Nothing Then
                    strWorkQuery += "&" & eachData.Key.Replace("&", "＆") & "=" & eachData.Value.Replace("&", "＆")
                Else
                    strWorkQuery += "&" & eachData.Key.Replace("&", "＆") & "=" & eachData.Value
                End If
            End If
        Next

        ' strKey is the plaintext length before encryption, converted implicitly to text. For
        ' "a=1&b=x＆y" it is 9, so the result is "k=9&q=" followed by the escaped ciphertext.
        ' GetDcryptQueryString compares its piVal argument with this length.
        strKey = strWorkQuery.Length
        strWorkQuery = encObj.Encrypt(strWorkQuery)
        ' EscapeDataString percent-encodes characters such as "+", "/" and "=" that the ciphertext
        ' may contain, so the ciphertext travels as a single query value.
        strWorkQuery = Uri.EscapeDataString(strWorkQuery)

        strEncQuery = "k=" + strKey + "&q=" + strWorkQuery

        If encObj IsNot Nothing Then
            encObj = Nothing
        End If

        Return strEncQuery

    End Function

    ''' <summary>
    ''' 画面からのQueryString復号化
    ''' </summary>
    ''' <param name="piVal">QueryString長さ</param>
    ''' <param name="piData">QueryString</param>
    ''' <returns>パラメータ（HashTable）</returns>
    Public Function GetDcryptQueryString(ByVal piVal As Integer, ByVal piData As String) As Hashtable

        Dim decObj As New CryptoFunction
        Dim strDecryptQueryString As String = String.Empty
        Dim retVal As New Hashtable

        ' UrlDecode turns a literal "+" into a space, and the Replace changes spaces back to "+".
        ' This way a ciphertext whose "+" arrived unescaped still decrypts.
        strDecryptQueryString = System.Web.HttpUtility.UrlDecode(piData).Replace(" ", "+")
        strDecryptQueryString = decObj.Decrypt(strDecryptQueryString)
        ' The length check is the only validation. If the decrypted text is not exactly piVal
        ' characters long, nothing is parsed and an empty Hashtable is returned. With piVal 9 and
        ' "a=1&b=x＆y", the table holds a→"1" and b→"x＆y", and empty segments from "&&" are
        ' dropped.
        If piVal = strDecryptQueryString.Length Then
            Dim strData() As String = strDecryptQueryString.Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer = 0
            Dim strWork() As String
            While i <= strData.Length - 1
                ' The pair is split at its first "=", so a value may itself contain "=".
                ' Hashtable.Add throws on a repeated key.
                strWork = strData(i).Split(New Char() {"="c}, 2)
                retVal.Add(strWork(0), strWork(1))
                i = i + 1
            End While
        End If

        If decObj IsNot Nothing Then
            decObj = Nothing
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' 履歴項目の情報を取得する
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="moduleName">モジュール名</param>
    ''' <param name="startRow">取得開始件数</param>
    ''' <param name="userId">ユーザID</param>
    ''' <param name="itemType">項目種別CONST項目種別（Param．項目種別）</param>
    ''' <param name="subItemType">項目種別区分CONST項目種別（Param．項目種別区分）</param>
    ''' <param name="targetDate">参照基準日</param>
    ''' <param name="searchString">検索文字列</param>
    ''' <param name="privateList">施設間メニュー連携参照権限更新日</param>
    Public Function SearchUsageHistory(ByVal terminalId As String, ByVal sessionId As String, ByVal moduleName As String, _
                                       ByVal startRow As Integer, _
                                       ByVal userId As String, ByVal itemType As String, ByVal subItemType As String, _
                                       ByVal targetDate As Integer, ByVal searchString As String, _
                                       ByVal privateList As List(Of String)) _
                                       As List(Of UsageHistoryResultModel)

        Dim logFile As New LogFileFunction

        Dim conditionList, privateConditionList As CacheActiveX.Syslist
        Dim resultSet As CacheActiveX.ResultSet

        Dim result As UsageHistoryResultModel
        Dim result_list As New List(Of UsageHistoryResultModel)

        Dim j As Integer
        Dim list() As String

        Dim cache As New CacheFunction

        Dim idx As Integer = 0


        conditionList = New CacheActiveX.Syslist
        privateConditionList = New CacheActiveX.Syslist
        resultSet = New CacheActiveX.ResultSet


        'Client接続
        If cache.ConnectCache(sessionId, terminalId, True) = False Then
            ' When the connection fails, the method returns a one-element list whose item carries
            ' the connection error handle and message in LoginCheckResult. No search runs, and
            ' because the return comes before Try, DisConnectCache is not called.
            result = New UsageHistoryResultModel
            With result.LoginCheckResult
                .ErrorHandle = cache.ErrorHandle
                .ErrMsgInfo = cache.ErrorMessageInfo
            End With
            result_list.Insert(idx, result)
            Return result_list
        End If

        Try

            '***パラメータセット処理    ＝ＳＴＡＲＴ ＝
            conditionList.Add(userId)
            ' The conditions are user, item type, sub-item type, reference date and search text.
            ' The privateList entries go into a separate list in their own order, and a Nothing
            ' privateList sends that list empty.
            conditionList.Add(itemType)
            conditionList.Add(subItemType)
            conditionList.Add(targetDate)
            conditionList.Add(searchString)

            privateConditionList = New CacheActiveX.Syslist
            If privateList IsNot Nothing Then
                For j = 0 To privateList.Count - 1
                    privateConditionList.Add(privateList(j))
                Next
            End If

            '***パラメータセット処理    ＝ ＥＮＤ ＝

            '***共通関数CALL処理    ＝ＳＴＡＲＴ ＝
            resultSet = CType(cache.Factory.ResultSet("Cm.UsageHistory", "SearchUsageHistory"), CacheActiveX.ResultSet)

            resultSet.Execute(sessionId, moduleName, startRow, conditionList, privateConditionList)

            '***共通関数CALL処理    ＝ ＥＮＤ ＝

            Do While resultSet.Next

                ' The first column of each row is tab-separated text. Field 0 becomes RowCount,
                ' field 1 the item code and field 2 the name, so "12<TAB>A01<TAB>Name" gives
                ' RowCount 12 and code "A01". Rows whose second field is "NextDataExist" add
                ' nothing.
                list = resultSet.GetData(1).ToString.Split(Chr(9))
                If list(1) = "NextDataExist" Then
                    Continue Do
                Else

                    '***状態復帰処理    ＝ＳＴＡＲＴ ＝
                    result = New UsageHistoryResultModel()
                    With result
                        .RowCount = CInt(list(0))
                        .ItemCode = list(1)
                        .ItemName = list(2)
                    End With

                    ' Inserting at idx and then incrementing idx appends each item, so rows keep
                    ' the order the result set returns them in.
                    result_list.Insert(idx, result)
                    idx += 1
                End If

            Loop

            ' If an exception occurs partway through the loop, the rows read so far stay in
            ' result_list, which is still returned after logging.
            resultSet.Close()


        Catch ex As Exception
            logFile.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "SearchUsageHistory", ex.ToString)
        Finally

            ' Finally releases both lists and the result set and disconnects on every path that
            ' reached Try, including one that threw.
            cache.ReleaseObject(conditionList)
            cache.ReleaseObject(privateConditionList)
            cache.ReleaseObject(resultSet)

            cache.DisConnectCache(terminalId)

            If logFile IsNot Nothing Then
                logFile = Nothing
            End If

        End Try

        Return result_list

    End Function


    ''' <summary>
    ''' 履歴項目の情報を取得する（頻用患者検索用）
    ''' </summary>
    ''' <param name="terminalId">端末ID</param>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="moduleName">モジュール名</param>
    ''' <param name="startRow">取得開始件数</param>
    ''' <param name="userId">ユーザID</param>
    ''' <param name="itemType">項目種別CONST項目種別（Param．項目種別）</param>
    ''' <param name="subItemType">項目種別区分CONST項目種別（Param．項目種別区分）</param>
    ''' <param name="targetDate">参照基準日</param>
    ''' <param name="searchString">検索文字列</param>
    ''' <param name="privateList">施設間メニュー連携参照権限更新日</param>
    Public Function SearchUsageHistoryFrequently(ByVal terminalId As String, ByVal sessionId As String, ByVal moduleName As String, _
                                                 ByVal startRow As Integer, _
                                                 ByVal userId As String, ByVal itemType As String, ByVal subItemType As String, _
                                                 ByVal targetDate As Integer, ByVal searchString As String, _
                                                 ByVal privateList As List(Of String), ByVal piPatientId As String) _
                                                 As List(Of UsageHistoryResultModel)

        Dim logFile As New LogFileFunction

        Dim conditionList, privateConditionList As CacheActiveX.Syslist
        Dim resultSet As CacheActiveX.ResultSet

        Dim result As UsageHistoryResultModel
        Dim result_list As New List(Of UsageHistoryResultModel)

        Dim j As Integer
        Dim list() As String

        Dim cache As New CacheFunction

        Dim idx As Integer = 0


        conditionList = New CacheActiveX.Syslist
        privateConditionList = New CacheActiveX.Syslist
        resultSet = New CacheActiveX.ResultSet


        'Client接続
        If cache.ConnectCache(sessionId, terminalId, True) = False Then
            ' Connection failure is handled as in SearchUsageHistory: one item carrying the error
            ' is returned, with no search and no disconnect.
            result = New UsageHistoryResultModel
            With result.LoginCheckResult
                .ErrorHandle = cache.ErrorHandle
                .ErrMsgInfo = cache.ErrorMessageInfo
            End With
            result_list.Insert(idx, result)
            Return result_list
        End If

        Try

            '***パラメータセット処理    ＝＝ Start ＝＝
            conditionList.Add(userId)
            conditionList.Add(itemType)
            conditionList.Add(subItemType)
            conditionList.Add(targetDate)
            conditionList.Add(searchString)
            ' This sixth condition, the patient ID, and the Cm.UsageHistoryFrequently server class
            ' are the only differences from SearchUsageHistory; parsing and cleanup are the same.
            conditionList.Add(piPatientId)

            privateConditionList = New CacheActiveX.Syslist
            If privateList IsNot Nothing Then
                For j = 0 To privateList.Count - 1
                    privateConditionList.Add(privateList(j))
                Next
            End If

            '***パラメータセット処理    ＝ ＥＮＤ ＝

            '***共通関数CALL処理    ＝＝ Start ＝＝
            resultSet = CType(cache.Factory.ResultSet("Cm.UsageHistoryFrequently", "SearchUsageHistory"), CacheActiveX.ResultSet)

            resultSet.Execute(sessionId, moduleName, startRow, conditionList, privateConditionList)

            '***共通関数CALL処理    ＝ ＥＮＤ ＝

            Do While resultSet.Next

                ' Rows use the same tab-separated layout of count, code and name, and
                ' "NextDataExist" rows are skipped here too.
                list = resultSet.GetData(1).ToString.Split(Chr(9))
                If list(1) = "NextDataExist" Then
                    Continue Do
                Else

                    '***状態復帰処理    ＝＝ Start ＝＝
                    result = New UsageHistoryResultModel()
                    With result
                        .RowCount = CInt(list(0))
                        .ItemCode = list(1)
                        .ItemName = list(2)
                    End With

                    ' Appends in result-set order, as in SearchUsageHistory.
                    result_list.Insert(idx, result)
                    idx += 1
                End If

            Loop

            resultSet.Close()


        Catch ex As Exception
            logFile.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "SearchUsageHistoryFrequently", ex.ToString)
        Finally

            cache.ReleaseObject(conditionList)
            cache.ReleaseObject(privateConditionList)
            cache.ReleaseObject(resultSet)

            cache.DisConnectCache(terminalId)

            If logFile IsNot Nothing Then
                logFile = Nothing
            End If

        End Try

        Return result_list

    End Function


    ''' <summary>
    ''' 履歴入力処理（頻用患者検索用）
    ''' </summary>
    ''' <remarks>処理区分はParam.処理区分を設定する</remarks>
    Public Function WriteUsageHistoryFrequently(ByVal terminalId As String, ByVal sessionId As String, ByVal moduleName As String, _
                                                ByVal userId As String, ByVal itemType As String, ByVal subItemType As String, _
                                                ByVal itemCode As String, ByVal usageDateTime As DateTime, _
                                                ByVal patientId As String, ByVal departmentCode As String, _
                                                ByVal inOutClass As String) As Integer

        ' Returns 1 on success and 0 when the connection fails or either server call throws.
        Dim rtn As Integer = 1

        'キャッシュオブジェクト取得
        Dim cache As New CacheFunction

        '接続チェック
        If cache.ConnectCache(sessionId, terminalId, True) = False Then
            '異常時
            rtn = 0
            Return rtn
        End If

        Dim conditionList As CacheActiveX.Syslist
        conditionList = New CacheActiveX.Syslist

        Dim o As Object = New Object
        Dim logFile As New LogFileFunction

        Try

            'ParamList
            conditionList = New CacheActiveX.Syslist()
            'パラメータセット処理    ＝＝ Start ＝＝
            conditionList.Add(userId)
            ' The order is user, item type, sub-item type, item code, usage time, patient, in/out
            ' class, department. The last two are added in the reverse of their parameter order.
            conditionList.Add(itemType)
            conditionList.Add(subItemType)
            conditionList.Add(itemCode)
            ' The usage time is formatted with a four-digit year and a 24-hour clock, so 3:05:09
            ' PM is written as "15:05:09".
            conditionList.Add(usageDateTime.ToString("yyyy-MM-dd HH:mm:ss"))
            conditionList.Add(patientId)    '患者ID
            conditionList.Add(inOutClass)    '入外区分
            conditionList.Add(departmentCode)    '診療科コード
            '***パラメータセット処理    ＝＝ ＥＮＤ ＝＝

            '共通関数CALL処理    ＝＝ Start ＝＝

            o = cache.Factory.Static("Cm.UsageHistoryFrequently")
            ' Both server calls receive the same conditionList, with WriteUsageHistory first. If
            ' it throws, the second call is skipped and rtn becomes 0.
            o.WriteUsageHistory(sessionId, moduleName, conditionList)

            '頻用履歴検索用テーブルの最終使用日時を更新する
            o.DeleteSearchUsageHistory(sessionId, moduleName, conditionList)

            '共通関数CALL処理    ＝＝ ＥＮＤ ＝＝


        Catch ex As Exception
            logFile.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "WriteUsageHistoryFrequently", ex.ToString)
            rtn = 0
        Finally

            cache.ReleaseObject(conditionList)
            ' The list and server object are released, and the connection closed, whether or not
            ' the calls succeed. A failed connection returns before either object is created.
            cache.ReleaseObject(o)

            '切断
            cache.DisConnectCache(terminalId)

            If logFile IsNot Nothing Then
                logFile = Nothing
            End If

        End Try

        Return rtn

    End Function


    ''' <summary>
    ''' 履歴入力処理
    ''' </summary>
    ''' <remarks>処理区分はParam.処理区分を設定する</remarks>
    Public Function WriteUsageHistory(ByVal terminalId As String, ByVal sessionId As String, ByVal moduleName As String, _
                                      ByVal userId As String, ByVal itemType As String, ByVal subItemType As String, _
                                      ByVal itemCode As String, ByVal usageDateTime As DateTime) As Integer

        ' Follows the same contract as WriteUsageHistoryFrequently, but sends only the first five
        ' conditions and uses the Cm.UsageHistory server class.
        Dim rtn As Integer = 1

        'キャッシュオブジェクト取得
        Dim cache As New CacheFunction

        '接続チェック
        If cache.ConnectCache(sessionId, terminalId, True) = False Then
            '異常時
            rtn = 0
            Return rtn
        End If

        Dim conditionList As CacheActiveX.Syslist
        conditionList = New CacheActiveX.Syslist

        Dim o As Object = New Object
        Dim logFile As New LogFileFunction

        Try

            'ParamList
            conditionList = New CacheActiveX.Syslist()
            'パラメータセット処理    ＝＝ Start ＝＝
            conditionList.Add(userId)
            conditionList.Add(itemType)
            conditionList.Add(subItemType)
            conditionList.Add(itemCode)
            ' Uses the same "yyyy-MM-dd HH:mm:ss" text as the frequently-used variant, so both
            ' history classes receive times in one format.
            conditionList.Add(usageDateTime.ToString("yyyy-MM-dd HH:mm:ss"))
            '***パラメータセット処理    ＝＝ ＥＮＤ ＝＝

            '共通関数CALL処理    ＝＝ Start ＝＝

            o = cache.Factory.Static("Cm.UsageHistory")
            ' The write happens before the second call on the same list, and an exception in
            ' either call sets rtn to 0 after logging.
            o.WriteUsageHistory(sessionId, moduleName, conditionList)

            '履歴検索用テーブルの最終使用日時を更新する
            o.DeleteSearchUsageHistory(sessionId, moduleName, conditionList)

            '共通関数CALL処理    ＝＝ ＥＮＤ ＝＝


        Catch ex As Exception
            logFile.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "WriteUsageHistory", ex.ToString)
            rtn = 0
        Finally

            cache.ReleaseObject(conditionList)
            cache.ReleaseObject(o)

            '切断
            cache.DisConnectCache(terminalId)

            If logFile IsNot Nothing Then
                logFile = Nothing
            End If

        End Try

        Return rtn

    End Function

End Class
