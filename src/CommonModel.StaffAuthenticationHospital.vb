' These CommonModel members read and update records through late-bound objects that
' CacheFunction.Factory.Static returns for a class name. Most methods open their own connection,
' pass positional arguments in a 1-based CacheActiveX.Syslist, call one method on the object, then
' release every handle and disconnect in Finally. GetStaffTagValue is the exception: it uses a
' CacheFunction the caller has already connected and leaves the connection to that caller.
' Failures never propagate. Each method logs them and returns a marker instead: Nothing, a pair of
' "-1" strings, an empty string, -9999, or a ResultModel/PatientAuthenticationInfo whose message
' info is filled in.
Imports System.Web
Imports NLog
Imports System.Web.Mvc

Partial Public Class CommonModel

    ''' <summary>
    ''' スタッフタグ値取得
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piUserId">ユーザーID</param>
    '''<param name="piTagName">タグ名</param>
    ''' <param name="piTargetDate">対象日</param>
    ''' <param name="piCacheFunction">キャッシュ関数</param>
    ''' <returns>List(Of String)　結果リスト</returns>
    ''' <remarks></remarks>
    Public Function GetStaffTagValue(piSessionId As String,
                                     piTerminalId As String,
                                     piUserId As String,
                                     piTagName As String,
                                     piTargetDate As String,
                                     ByRef piCacheFunction As CacheFunction) As List(Of String)
        ' The logger is created before Try so the Catch block can use it, and it is dropped in
        ' Finally.
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        '変数宣言
        Dim objStaff As Object = Nothing
        Dim objResult As CacheActiveX.Syslist = Nothing

        ' No ConnectCache or DisConnectCache happens here. The ByRef piCacheFunction must already
        ' be connected, and this method only releases the handles it obtains itself.
        Try
            '値取得
            objStaff = piCacheFunction.Factory.Static("Sm.Staff")
            objResult = objStaff.GetTagValue(piUserId, piTagName, piTargetDate)
            ' Nothing from GetTagValue is passed through as Nothing. A Syslist with Count 0
            ' instead skips the loop and returns an empty list, so callers must check for both.
            If objResult Is Nothing Then
                Return Nothing
            Else
                Dim pstrReturn As New List(Of String)
                ' Syslist positions run from 1 to Count. For Count 3, items 1, 2 and 3 become list
                ' indexes 0, 1 and 2.
                For i As Integer = 1 To objResult.Count
                    pstrReturn.Add(CStr(objResult(i)))
                Next
                Return pstrReturn
            End If
        Catch objException As Exception
            ' On any exception the error is logged and a message is looked up, but that message is
            ' not returned. The method yields Nothing, exactly as in the no-result case.
            objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPostName", objException.Message & objException.ToString)
            Dim objMessageFunction As MessageFunction = New MessageFunction(piCacheFunction)
            objMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(WebFunction.MessageFunction.FunctionError.Exception), (objException.Message & objException.ToString))
            Return Nothing
        Finally
            ' Finally also runs after the Return statements above. Each release is guarded because
            ' an exception can occur before objResult or objStaff is assigned.
            If objResult IsNot Nothing Then
                piCacheFunction.ReleaseObject(objResult)
            End If


            If objStaff IsNot Nothing Then piCacheFunction.ReleaseObject(objStaff)

            objLogFunction = Nothing
        End Try
    End Function

    ''' <summary>
    ''' ユーザーパスワードを取得する
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piUserId">ユーザーID</param>
    ''' <returns>String　取得データ</returns>
    ''' <remarks>ユーザーパスワードを取得する</remarks>
    Public Function GetUserPassword(piSessionId As String,
                                    piTerminalId As String,
                                    piUserId As String) As String
        ' strPassword starts as String.Empty, so a missing tag, an empty value or any exception
        ' all return an empty string rather than Nothing.
        Dim strPassword As String = String.Empty
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        Dim objCryptoFunction As CryptoFunction = New CryptoFunction
        Try
            Dim strReturnValue As String = String.Empty
            ' Reads the "PassWord" tag with an empty target date through a five-argument
            ' GetStaffTagValue call. Only the first returned value is used.
            Dim strResultList As List(Of String) = GetStaffTagValue(piSessionId, piTerminalId, piUserId, "PassWord", String.Empty)
            ' Guards both the Nothing result and an empty list before reading item 0.
            If strResultList IsNot Nothing AndAlso 0 < strResultList.Count Then
                strReturnValue = strResultList.Item(0)
            End If

            ' Only a non-empty stored value is passed to Decrypt. If decryption throws, the Catch
            ' leaves strPassword empty.
            If strReturnValue.Length <> 0 Then
                strPassword = objCryptoFunction.Decrypt(strReturnValue)
            End If
        Catch objException As Exception
            ' This method only logs. Unlike its neighbours, it does not build a user-facing
            ' message.
            objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetUserPassword", objException.Message & objException.ToString)
        Finally
            objLogFunction = Nothing
            objCryptoFunction = Nothing
        End Try
        Return strPassword
    End Function

    ''' <summary>
    ''' 最終Moveキー情報取得
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piModuleName">モジュール名</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piUserId">ユーザーID</param>
    ''' <param name="piPatientId">患者ID</param>
    ''' <param name="piTargetDate">対象日</param>
    ''' <param name="piOrderNo">オーダー番号</param>
    ''' <returns>List(Of String)　取得データ</returns>
    ''' <remarks>最終Moveキー情報を取得する</remarks>
    Public Function getRatestMoveKey(piSessionId As String, piModuleName As String, piTerminalId As String, piUserId As String, piPatientId As String, Optional piTargetDate As String = "", Optional piOrderNo As String = "") As List(Of String)
        ' Unlike GetStaffTagValue, this method owns its connection: it connects here and always
        ' disconnects in Finally.
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        Dim objCacheFunction As CacheFunction = New CacheFunction
        Dim objPp As Object = Nothing
        Dim objArguments As New CacheActiveX.Syslist
        Dim objResult As CacheActiveX.Syslist = Nothing
        Dim pstrReturn As List(Of String)

        Try
            ' A failed connection returns Nothing, while every later failure returns the "-1","-1"
            ' pair, so callers see two different failure shapes. Finally still runs after this
            ' Return and calls DisConnectCache.
            If objCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
                objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "getRatestMoveKey", "接続エラー")
                Return Nothing
            End If

            ' GetLatestMoveKeyInfo reads its arguments by position: patient id, target date, an
            ' empty third slot, then order number. Reordering these Adds changes their meaning.
            objArguments.Add(piPatientId)
            objArguments.Add(piTargetDate)
            objArguments.Add("")
            objArguments.Add(piOrderNo)

            objPp = objCacheFunction.Factory.Static("Pp.Library")
            objResult = objPp.GetLatestMoveKeyInfo(piSessionId, piModuleName, objArguments)

            ' From here on, the result always holds exactly two strings, both on success and on
            ' failure.
            pstrReturn = New List(Of String)
            If objResult Is Nothing Then
                pstrReturn.Add("-1")
                pstrReturn.Add("-1")
                ' Exit Try skips the parsing below, runs Finally, and returns the ["-1","-1"]
                ' pair.
                Exit Try
            End If

            ' Only the first item is used, split on tabs, keeping its first two fields. For
            ' example, "K1<tab>K2<tab>X" gives ["K1","K2"]. A value without a tab throws
            ' IndexOutOfRange, and the Catch turns that into ["-1","-1"].
            pstrReturn.Add(objResult.Item(1).Split(vbTab)(0))
            pstrReturn.Add(objResult.Item(1).Split(vbTab)(1))


        Catch objException As Exception
            '取得失敗
            pstrReturn = New List(Of String)
            pstrReturn.Add("-1")
            pstrReturn.Add("-1")
        Finally

            ' Here the connection is closed before the handles are released.
            objCacheFunction.DisConnectCache(piTerminalId)

            '解放
            If objResult IsNot Nothing Then
                objCacheFunction.ReleaseObject(objResult)
            End If
            If objArguments IsNot Nothing Then
                objCacheFunction.ReleaseObject(objArguments)
            End If

            If objPp IsNot Nothing Then
                objCacheFunction.ReleaseObject(objPp)
            End If

            objLogFunction = Nothing
            objCacheFunction = Nothing
            objArguments = Nothing

        End Try
        Return pstrReturn
    End Function

    ''' <summary>
    ''' 認証台帳情報登録（更新）
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piModuleName">モジュール名</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piPatientId">患者ID</param>
    ''' <param name="piAuthentication">認証台帳</param>
    ''' <returns>ResultModel</returns>
    ''' <remarks></remarks>
    Public Function UpdateAuthentication(piSessionId As String,
                                         piModuleName As String,
                                         piTerminalId As String,
                                         piPatientId As String,
                                         piAuthentication As String) As ResultModel
        ' The ResultModel carries either the remote call's result in Result or an error in
        ' MessageInfo.
        Dim objResult As New ResultModel
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        Dim objCacheFunction As CacheFunction = New CacheFunction


        'キャッシュ接続
        If objCacheFunction.ConnectCache(piSessionId, piTerminalId, True) = False Then
            objResult.MessageInfo.ErrorHandle = CInt(objCacheFunction.ErrorHandle)
            objResult.MessageInfo.ErrMsgInfo = objCacheFunction.ErrorMessageInfo
            Return objResult
        End If

        ' objCm starts as a plain object rather than Nothing, so the unguarded ReleaseObject in
        ' Finally receives a non-null value even if Static throws.
        Dim objCm As Object = New Object
        Dim objArguments As New CacheActiveX.Syslist
        Try
            ' Arguments are set by 1-based index: 1 terminal id, 2 patient id, 3 authentication
            ' value.
            objArguments(1) = piTerminalId
            objArguments(2) = piPatientId
            objArguments(3) = piAuthentication

            objCm = objCacheFunction.Factory.Static("Cm.Authentication")
            ' The late-bound return value is stored as a string. What it means is decided by
            ' Cm.Authentication.UpdateAuthentication.
            objResult.Result = objCm.UpdateAuthentication(objArguments).ToString

        Catch objException As Exception
            objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "UpdateAuthentication", objException.ToString)

            ' On exception, ErrorHandle gets the generic Exception code. The message is looked up
            ' with the exception text wrapped in angle brackets and copied into the result, and
            ' Result keeps its default value.
            objResult.MessageInfo.ErrorHandle = CInt(WebFunction.MessageFunction.FunctionError.Exception)
            Dim objMessageFunction As MessageFunction = New MessageFunction(objCacheFunction)
            objMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(objResult.MessageInfo.ErrorHandle), "<" & objException.ToString & ">")
            objResult.MessageInfo.ErrMsgInfo = objMessageFunction.MessageInfo

        Finally
            ' Finally releases the argument list and the Cm handle first, then disconnects. This
            ' runs whether or not the call succeeded.
            objCacheFunction.ReleaseObject(objArguments)
            objCacheFunction.ReleaseObject(objCm)
            objCacheFunction.DisConnectCache(piTerminalId)
            objLogFunction = Nothing
            objCacheFunction = Nothing
        End Try

        Return objResult

    End Function

    ''' <summary>
    ''' 認証台帳情報削除
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piModuleName">モジュール名</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <returns>ResultModel</returns>
    ''' <remarks></remarks>
    Public Function DeleteAuthentication(piSessionId As String,
                                         piModuleName As String,
                                         piTerminalId As String) As ResultModel
        ' The same connect, call, release, disconnect flow as UpdateAuthentication, but with only
        ' the terminal id as an argument.
        Dim objResult As New ResultModel
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        Dim objCacheFunction As CacheFunction = New CacheFunction

        'キャッシュ接続
        If objCacheFunction.ConnectCache(piSessionId, piTerminalId, True) = False Then
            ' A failed connection returns the CacheFunction's error details before Try, so no
            ' release or disconnect happens on that path.
            objResult.MessageInfo.ErrorHandle = CInt(objCacheFunction.ErrorHandle)
            objResult.MessageInfo.ErrMsgInfo = objCacheFunction.ErrorMessageInfo
            Return objResult
        End If
        Dim objCm As Object = New Object
        Dim objArguments As New CacheActiveX.Syslist
        Try
            ' The terminal id alone is passed in slot 1.
            objArguments(1) = piTerminalId
            objCm = objCacheFunction.Factory.Static("Cm.Authentication")
            ' Result holds the string form of whatever DeleteAuthentication returns.
            objResult.Result = objCm.DeleteAuthentication(objArguments).ToString

        Catch objException As Exception
            objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "DeleteAuthentication", objException.ToString)

            ' The error path matches UpdateAuthentication: generic Exception code plus a message
            ' built from the bracketed exception text.
            objResult.MessageInfo.ErrorHandle = CInt(WebFunction.MessageFunction.FunctionError.Exception)
            Dim objMessageFunction As MessageFunction = New MessageFunction(objCacheFunction)
            objMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(objResult.MessageInfo.ErrorHandle), "<" & objException.ToString & ">")
            objResult.MessageInfo.ErrMsgInfo = objMessageFunction.MessageInfo

        Finally
            objCacheFunction.ReleaseObject(objArguments)
            objCacheFunction.ReleaseObject(objCm)
            objCacheFunction.DisConnectCache(piTerminalId)
            objLogFunction = Nothing
            objCacheFunction = Nothing
        End Try

        Return objResult

    End Function

    ''' <summary>
    ''' 認証台帳情報取得
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piModuleName">モジュール名</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piPatientId">患者ID</param>
    ''' <returns>ResultModel</returns>
    ''' <remarks></remarks>
    Public Function GetAuthentication(piSessionId As String,
                                      piModuleName As String,
                                      piTerminalId As String,
                                      piPatientId As String) As ResultModel
        ' The same pattern as UpdateAuthentication, passing terminal id and patient id and
        ' returning the call's result as a string.
        Dim objResult As New ResultModel
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        Dim objCacheFunction As CacheFunction = New CacheFunction


        'キャッシュ接続
        If objCacheFunction.ConnectCache(piSessionId, piTerminalId, True) = False Then
            objResult.MessageInfo.ErrorHandle = CInt(objCacheFunction.ErrorHandle)
            objResult.MessageInfo.ErrMsgInfo = objCacheFunction.ErrorMessageInfo
            Return objResult
        End If

        Dim objCm As Object = New Object
        Dim objArguments As New CacheActiveX.Syslist
        Try
            ' Slot 1 holds the terminal id and slot 2 the patient id.
            objArguments(1) = piTerminalId
            objArguments(2) = piPatientId
            objCm = objCacheFunction.Factory.Static("Cm.Authentication")
            ' The returned value is converted with ToString; an exception here is reported through
            ' MessageInfo.
            objResult.Result = objCm.GetAuthentication(objArguments).ToString

        Catch objException As Exception
            objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetAuthentication", objException.ToString)

            ' Failures leave Result at its default and fill MessageInfo with the Exception code
            ' and message.
            objResult.MessageInfo.ErrorHandle = CInt(WebFunction.MessageFunction.FunctionError.Exception)
            Dim objMessageFunction As MessageFunction = New MessageFunction(objCacheFunction)
            objMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(objResult.MessageInfo.ErrorHandle), "<" & objException.ToString & ">")
            objResult.MessageInfo.ErrMsgInfo = objMessageFunction.MessageInfo

        Finally
            objCacheFunction.ReleaseObject(objArguments)
            objCacheFunction.ReleaseObject(objCm)
            objCacheFunction.DisConnectCache(piTerminalId)
            objLogFunction = Nothing
            objCacheFunction = Nothing
        End Try

        Return objResult

    End Function

    ''' <summary>
    ''' 選択患者取得
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piModuleName">モジュール名</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <returns>PatientAuthenticationInfo</returns>
    ''' <remarks></remarks>
    Public Function GetSelectPatientInfo(piSessionId As String,
                                         piModuleName As String,
                                         piTerminalId As String) As PatientAuthenticationInfo
        ' Errors here go into MessageInfoModel instead of MessageInfo, because the result type is
        ' PatientAuthenticationInfo.
        Dim objResult As New PatientAuthenticationInfo
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        ' objData is created up front so the ReleaseObject in Finally receives an object even when
        ' the remote call throws.
        Dim objData As New CacheActiveX.Syslist


        Dim objCacheFunction As New CacheFunction
        'キャッシュ接続
        If objCacheFunction.ConnectCache(piSessionId, piTerminalId, True) = False Then
            objResult.MessageInfoModel.ErrorHandle = CInt(objCacheFunction.ErrorHandle)
            objResult.MessageInfoModel.ErrMsgInfo = objCacheFunction.ErrorMessageInfo
            Return objResult
        End If

        ' objCm starts as a plain object so the unguarded release in Finally never receives
        ' Nothing.
        Dim objCm As Object = New Object
        Dim objArguments As New CacheActiveX.Syslist

        Try
            objArguments(1) = piTerminalId
            objCm = objCacheFunction.Factory.Static("Cm.Authentication")
            ' objData is replaced by the Syslist that GetSelectPatientInfo returns.
            objData = objCm.GetSelectPatientInfo(objArguments)
            ' An empty list leaves PatientId and Authentication at their defaults. Otherwise item
            ' 1 is the patient id and item 2 the authentication value. A one-item list would throw
            ' on item 2 and be reported as an error.
            If objData.Count <> 0 Then
                objResult.PatientId = objData(1).ToString
                objResult.Authentication = objData(2).ToString
            End If

        Catch objException As Exception
            objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetSelectPatientInfo", objException.ToString)

            ' On exception the Exception code and message go into MessageInfoModel, and any fields
            ' already set are kept.
            objResult.MessageInfoModel.ErrorHandle = CInt(WebFunction.MessageFunction.FunctionError.Exception)
            Dim objMessageFunction As MessageFunction = New MessageFunction(objCacheFunction)
            objMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(objResult.MessageInfoModel.ErrorHandle), "<" & objException.ToString & ">")
            objResult.MessageInfoModel.ErrMsgInfo = objMessageFunction.MessageInfo

        Finally
            ' All three handles are released before disconnecting.
            objCacheFunction.ReleaseObject(objCm)
            objCacheFunction.ReleaseObject(objData)
            objCacheFunction.ReleaseObject(objArguments)
            objCacheFunction.DisConnectCache(piTerminalId)
            objLogFunction = Nothing
            objCacheFunction = Nothing
        End Try

        Return objResult

    End Function

    ''' <summary>
    ''' 病院情報取得
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piItemId">項目ID</param>
    ''' <param name="piDate">日付</param>
    ''' <returns>String　取得データ</returns>
    ''' <remarks>病院情報を取得する</remarks>
    Public Function GetHospitalInfo(piSessionId As String, piTerminalId As String, piItemId As String, piDate As String) As String
        ' Returns String.Empty both on connection failure and on exception. Only the logs tell
        ' these cases apart from a genuinely empty value.
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        Dim objCacheFunction As CacheFunction = New CacheFunction
        Dim objMst As Object = Nothing
        Dim pstrReturn As String = String.Empty
        Try

            ' This uses the two-argument ConnectCache. Exit Try leaves pstrReturn empty and still
            ' runs Finally.
            If objCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
                objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetHospitalInfo", "接続エラー")
                Exit Try
            End If

            ' The late-bound call result is assigned straight to a String, so a return value that
            ' cannot be converted raises an exception handled below.
            objMst = objCacheFunction.Factory.Static("Mst.Hospital")
            pstrReturn = objMst.GetHospitalInfo(piItemId, piDate)

        Catch objException As Exception
            objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetHospitalInfo", objException.Message & objException.ToString)

            ' The message lookup runs for its side effects only; nothing from it reaches the
            ' caller.
            Dim objMessageFunction As MessageFunction = New MessageFunction(objCacheFunction)
            objMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(WebFunction.MessageFunction.FunctionError.Exception), (objException.Message & objException.ToString))
        Finally
            ' Disconnecting happens before the handle is released, and objMst is guarded because
            ' Static may not have run.
            objCacheFunction.DisConnectCache(piTerminalId)
            If objMst IsNot Nothing Then
                objCacheFunction.ReleaseObject(objMst)
            End If

            objLogFunction = Nothing
            objCacheFunction = Nothing
        End Try
        Return pstrReturn
    End Function

    ''' <summary>
    ''' 表示説明メモURL情報取得
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末ID</param>
    ''' <param name="piViewId">表示説明メモID</param>
    ''' <returns>String　取得データ</returns>
    ''' <remarks>表示説明メモURL情報を取得する</remarks>
    Public Function GetExplanatoryNoteURL(piSessionId As String, piTerminalId As String, piViewId As String) As String
        ' The same flow as GetHospitalInfo, with one argument. Failures of any kind return an
        ' empty string.
        Dim objLogFunction As LogFileFunction = New LogFileFunction
        Dim objCacheFunction As CacheFunction = New CacheFunction
        Dim objMst As Object = Nothing
        Dim pstrReturn As String = String.Empty
        Try

            ' A failed connection is logged and Exit Try goes straight to Finally, which still
            ' disconnects.
            If objCacheFunction.ConnectCache(piSessionId, piTerminalId) = False Then
                objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetExplanatoryNoteURL", "接続エラー")
                Exit Try
            End If

            ' The URL is whatever Mst.ExplanatoryNote returns for the view id, assigned to a
            ' String.
            objMst = objCacheFunction.Factory.Static("Mst.ExplanatoryNote")
            pstrReturn = objMst.GetExplanatoryNoteURL(piViewId)

        Catch objException As Exception
            objLogFunction.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetExplanatoryNoteURL", objException.Message & objException.ToString)

            Dim objMessageFunction As MessageFunction = New MessageFunction(objCacheFunction)
            objMessageFunction.GetMessage(piSessionId, piTerminalId, "WebFunction", CStr(WebFunction.MessageFunction.FunctionError.Exception), (objException.Message & objException.ToString))
        Finally
            ' Here the handle is released before disconnecting, the reverse of GetHospitalInfo.
            If objMst IsNot Nothing Then
                objCacheFunction.ReleaseObject(objMst)
            End If

            objCacheFunction.DisConnectCache(piTerminalId)
            objLogFunction = Nothing
            objCacheFunction = Nothing
        End Try
        Return pstrReturn
    End Function

    ''' <summary>
    ''' 性能ログの書き込み
    ''' </summary>
    ''' <param name="sessionId"></param>
    ''' <param name="terminalId"></param>
    ''' <param name="terminalName"></param>
    ''' <param name="ipAddress"></param>
    ''' <param name="programId"></param>
    ''' <param name="seq"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WritePerformanceLog(sessionId As String, terminalId As String, terminalName As String, ipAddress As String, programId As String, seq As Integer) As Integer

        ' -9999 is returned both when the connection fails and, through intResult's initial value,
        ' when the call throws.
        Dim objCacheFunction As New CacheFunction()
        'キャッシュ接続
        If objCacheFunction.ConnectCache(sessionId, terminalId, True) = False Then
            ' This return happens before Try, so no release or disconnect runs on this path.
            Return -9999
        End If
        Dim logger As LogFileFunction = New LogFileFunction()
        Dim objArguments As New CacheActiveX.Syslist
        Dim intResult As Integer = -9999
        ' objCm starts as a plain object so the unguarded release in Finally always has a value.
        Dim objCm As Object = New Object
        Try
            ' The list is recreated here and filled positionally: terminal name, IP address,
            ' program id. seq is passed as a separate first argument.
            objArguments = New CacheActiveX.Syslist
            objArguments.Add(terminalName)
            objArguments.Add(ipAddress)
            objArguments.Add(programId)
            objCm = objCacheFunction.Factory.Static("Cm.PerformanceLog")
            ' CInt throws if the returned value is not numeric, which leaves intResult at -9999.
            intResult = CInt(objCm.WritePerformanceLog(seq, objArguments))
        Catch ex As Exception
            ' Errors are only logged; no message is looked up.
            logger.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "WritePerformanceLog", ex.ToString)
        Finally
            ' Both handles are released, then the connection is closed, on every path past the
            ' connection check.
            objCacheFunction.ReleaseObject(objCm)
            objCacheFunction.ReleaseObject(objArguments)
            objCacheFunction.DisConnectCache(terminalId)
            logger = Nothing
            objCacheFunction = Nothing
        End Try
        Return intResult
    End Function

End Class
