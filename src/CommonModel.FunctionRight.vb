' Wraps calls to a Cache database (through CacheActiveX) that check a staff member's access
' rights, count unreceived instructions for a patient, read a doctor's category and read staff tag
' values. Most methods follow the same sequence: open a per-call connection with ConnectCache,
' pack the arguments into a positional Syslist, obtain the Cache class "Sm.Staff" or
' "Ns.Instructionlist" through Factory.Static or Factory.ResultSet, make a late-bound call, and
' turn a non-success result or an exception into message info on the returned model. The Finally
' block of each method disconnects and releases any Cache objects it created, so every exit path,
' including Exit Try and Return, cleans up. One GetFuncRight overload instead borrows a connection
' the caller already opened and leaves it open.
Imports System.Web
Imports CacheActiveX

Partial Public Class CommonModel

    ''' <summary>
    ''' アクセス可能な処理モードを取得する
    ''' </summary>
    ''' <param name="piStaffId"></param>
    ''' <param name="piProgramId"></param>
    ''' <param name="piBaseDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTransRight(ByVal piSessionId As String,
                                  ByVal piModuleName As String,
                                  ByVal piTerminalId As String,
                                  ByVal piStaffId As String,
                                  ByVal piProgramId As String,
                                  ByVal piBaseDate As String) As ResultModel

        ' The caller gets Result and MessageInfo back in this model; when the connection fails,
        ' neither MessageInfo field is set here, so the caller sees only the model's initial
        ' values.
        Dim retValue As New ResultModel
        Dim logFile As New LogFileFunction

        ' Each call owns its own CacheFunction connection: it is opened at the top of Try and
        ' closed in Finally.
        Dim cacheFunc As New CacheFunction
        Dim oStaff As Object = Nothing

        ' Starts as Nothing so that Finally releases the Syslist only if it was actually built.
        Dim cSysList As CacheActiveX.Syslist = Nothing

        Try

            ''######################################
            ''# Cache接続処理
            ''######################################

            If Not cacheFunc.ConnectCache(piSessionId, piTerminalId) Then

                logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetTransRight", "接続エラー")
                ' Exit Try skips the rest of the Try body, but Finally still runs, so
                ' DisConnectCache is called even though ConnectCache returned False.
                Exit Try

            End If

            ''######################################
            ''# パラメータ設定
            ''######################################

            Dim strBaseDate As String = ""

            ' Only a value of exactly 8 characters is passed on as the base date; any other
            ' length, including empty, is sent as an empty string. A Nothing piBaseDate throws at
            ' .Length and ends in the ERROR99 path.
            If piBaseDate.Length = 8 Then
                strBaseDate = piBaseDate
            Else
                strBaseDate = ""
            End If

            '各変数の設定
            cSysList = New CacheActiveX.Syslist
            ' The order of Add calls defines the positional arguments the Cache method reads:
            ' staff, program, base date. Reordering them would misalign the Cache-side parameters.
            cSysList.Add(piStaffId)         'ログインユーザー
            cSysList.Add(piProgramId)       '処理モード
            cSysList.Add(strBaseDate)       '基準日

            ' The class object is held as Object, so the calls on it are late-bound and resolved
            ' at run time. A misspelled method name fails only when it is called and then goes to
            ' Catch.
            oStaff = cacheFunc.Factory.Static("Sm.Staff")

            ''######################################
            ''# Cacheクラス呼出し
            ''######################################

            retValue.Result = oStaff.GetTransRight(piSessionId, piModuleName, cSysList)

            ''###########################################################
            ''# メッセージ情報取得
            ''###########################################################
            If CDbl(retValue.Result) <> 1 Then

                ' A result of 1 means the right is granted. Any other number, for example 0,
                ' produces the ERROR16 message. A non-numeric result makes CDbl throw, which leads
                ' to ERROR99 in Catch instead.
                Dim oMessage As New MessageFunction(cacheFunc)
                oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR16, " ")

                retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo
                retValue.MessageInfo.ErrorHandle = ERROR16
            End If

        Catch ex As Exception
            '例外時処理
            logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetTransRight", ex.Message + ex.ToString)
            ' Any exception in the body, including a failed CDbl conversion, is reported as
            ' ERROR99, with the exception text passed as the message detail.
            retValue.MessageInfo.ErrorHandle = ERROR99

            Dim oMessage As New MessageFunction(cacheFunc)
            oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.Message + ex.ToString)

            retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo

        Finally

            '切断処理
            cacheFunc.DisConnectCache(piTerminalId)

            'Cacheオブジェクト
            If cSysList IsNot Nothing Then cacheFunc.ReleaseObject(cSysList)

            If oStaff IsNot Nothing Then cacheFunc.ReleaseObject(oStaff)

            logFile = Nothing
            cacheFunc = Nothing

        End Try

        Return retValue

    End Function


    ''' <summary>
    ''' アクセス可能な機能項目詳細コードを取得する
    ''' </summary>
    ''' <param name="piStaffId"></param>
    ''' <param name="piProgramId"></param>
    ''' <param name="piDetailCode"></param>
    ''' <param name="piBaseDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFuncRight(ByVal piSessionId As String,
                                 ByVal piModuleName As String,
                                 ByVal piTerminalId As String,
                                 ByVal piStaffId As String,
                                 ByVal piProgramId As String,
                                  ByVal piDetailCode As String,
                                 ByVal piBaseDate As String) As ResultModel

        ' Uses the same connect, call, check and release sequence as GetTransRight, but asks the
        ' Cache GetFuncRight method about one function detail code.
        Dim retValue As New ResultModel
        Dim logFile As New LogFileFunction

        Dim cacheFunc As New CacheFunction
        Dim oStaff As Object = Nothing

        Dim cSysList As CacheActiveX.Syslist = Nothing

        Try

            ''######################################
            ''# Cache接続処理
            ''######################################

            If Not cacheFunc.ConnectCache(piSessionId, piTerminalId) Then

                logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetFuncRight", "接続エラー")
                Exit Try

            End If

            ''######################################
            ''# パラメータ設定
            ''######################################

            Dim strBaseDate As String = ""

            If piBaseDate.Length = 8 Then
                strBaseDate = piBaseDate
            Else
                strBaseDate = ""
            End If

            '各変数の設定
            cSysList = New CacheActiveX.Syslist
            ' Four positional entries are sent here: staff, program, detail code, base date. The
            ' base date moves to the fourth position compared with GetTransRight.
            cSysList.Add(piStaffId)         'ログインユーザー
            cSysList.Add(piProgramId)       '処理モード
            cSysList.Add(piDetailCode)      '機能項目コード
            cSysList.Add(strBaseDate)       '基準日

            oStaff = cacheFunc.Factory.Static("Sm.Staff")

            ''######################################
            ''# Cacheクラス呼出し
            ''######################################

            retValue.Result = oStaff.GetFuncRight(piSessionId, piModuleName, cSysList)

            ''###########################################################
            ''# メッセージ情報取得
            ''###########################################################
            If CDbl(retValue.Result) <> 1 Then

                Dim oMessage As New MessageFunction(cacheFunc)
                oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR16, "")

                retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo
                retValue.MessageInfo.ErrorHandle = ERROR16
            End If

        Catch ex As Exception
            '例外時処理
            logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetFuncRight", ex.Message + ex.ToString)
            retValue.MessageInfo.ErrorHandle = ERROR99

            Dim oMessage As New MessageFunction(cacheFunc)
            oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.Message + ex.ToString)

            retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo

        Finally

            '切断処理
            cacheFunc.DisConnectCache(piTerminalId)

            'Cacheオブジェクト
            If cSysList IsNot Nothing Then cacheFunc.ReleaseObject(cSysList)

            If oStaff IsNot Nothing Then cacheFunc.ReleaseObject(oStaff)

            logFile = Nothing
            cacheFunc = Nothing

        End Try

        Return retValue

    End Function
    ''' <summary>
    ''' This overload does not connect or disconnect. The caller must pass a CacheFunction that is
    ''' already connected and must close it later, which lets several right checks share one
    ''' connection. The parameter is ByRef but is never reassigned.
    ''' </summary>
    Public Function GetFuncRight(ByVal piSessionId As String,
                                 ByVal piModuleName As String,
                                 ByVal piTerminalId As String,
                                 ByVal piStaffId As String,
                                 ByVal piProgramId As String,
                                  ByVal piDetailCode As String,
                                 ByVal piBaseDate As String,
                                 ByRef piCacheFunction As CacheFunction) As ResultModel

        Dim retValue As New ResultModel
        Dim logFile As New LogFileFunction

        Dim oStaff As Object = Nothing

        Dim cSysList As CacheActiveX.Syslist = Nothing

        Try

            ''######################################
            ''# パラメータ設定
            ''######################################

            Dim strBaseDate As String = ""

            If piBaseDate.Length = 8 Then
                strBaseDate = piBaseDate
            Else
                strBaseDate = ""
            End If

            '各変数の設定
            cSysList = New CacheActiveX.Syslist
            cSysList.Add(piStaffId)         'ログインユーザー
            cSysList.Add(piProgramId)       '処理モード
            cSysList.Add(piDetailCode)      '機能項目コード
            cSysList.Add(strBaseDate)       '基準日

            ' The caller's connection supplies the factory, so a CacheFunction that was never
            ' connected fails here and is handled in Catch.
            oStaff = piCacheFunction.Factory.Static("Sm.Staff")

            ''######################################
            ''# Cacheクラス呼出し
            ''######################################

            retValue.Result = oStaff.GetFuncRight(piSessionId, piModuleName, cSysList)

            ''###########################################################
            ''# メッセージ情報取得
            ''###########################################################
            If CDbl(retValue.Result) <> 1 Then

                Dim oMessage As New MessageFunction(piCacheFunction)
                oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR16, "")

                retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo
                retValue.MessageInfo.ErrorHandle = ERROR16
            End If

        Catch ex As Exception
            '例外時処理
            logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetFuncRight", ex.Message + ex.ToString)
            retValue.MessageInfo.ErrorHandle = ERROR99

            Dim oMessage As New MessageFunction(piCacheFunction)
            oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.Message + ex.ToString)

            retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo

        Finally

            'Cacheオブジェクト
            If cSysList IsNot Nothing Then piCacheFunction.ReleaseObject(cSysList)

            ' Only the Syslist and the class handle created by this call are released; the
            ' connection stays open for the caller.
            If oStaff IsNot Nothing Then piCacheFunction.ReleaseObject(oStaff)

            logFile = Nothing

        End Try

        Return retValue

    End Function
    ''' <summary>
    ''' アクセス可能な機能項目詳細コードを取得する（部門つき）
    ''' </summary>
    ''' <param name="piStaffId"></param>
    ''' <param name="piProgramId"></param>
    ''' <param name="piDetailCode"></param>
    ''' <param name="piBaseDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFuncRightWithDep(ByVal piSessionId As String,
                                 ByVal piModuleName As String,
                                 ByVal piTerminalId As String,
                                 ByVal piStaffId As String,
                                 ByVal piProgramId As String,
                                 ByVal piDetailCode As String,
                                 ByVal piBaseDate As String,
                                 ByVal piDepertmentCode As String) As ResultModel

        ' Works like GetFuncRight, with a department code added so that the Cache side can judge
        ' the right per department.
        Dim retValue As New ResultModel
        Dim logFile As New LogFileFunction

        Dim cacheFunc As New CacheFunction
        Dim oStaff As Object = Nothing

        Dim cSysList As CacheActiveX.Syslist = Nothing

        Try

            ''######################################
            ''# Cache接続処理
            ''######################################

            If Not cacheFunc.ConnectCache(piSessionId, piTerminalId) Then

                logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetFuncRightWithDep", "接続エラー")
                Exit Try

            End If

            ''######################################
            ''# パラメータ設定
            ''######################################

            Dim strBaseDate As String = ""

            If piBaseDate.Length = 8 Then
                strBaseDate = piBaseDate
            Else
                strBaseDate = ""
            End If

            '各変数の設定
            cSysList = New CacheActiveX.Syslist
            cSysList.Add(piStaffId)         'ログインユーザー
            cSysList.Add(piProgramId)       '処理モード
            cSysList.Add(piDetailCode)      '機能項目コード
            cSysList.Add(strBaseDate)       '基準日
            ' The department is appended as the fifth entry, after the base date, so the first
            ' four positions match those of GetFuncRight.
            cSysList.Add(piDepertmentCode)  '部門

            oStaff = cacheFunc.Factory.Static("Sm.Staff")

            ''######################################
            ''# Cacheクラス呼出し
            ''######################################

            retValue.Result = oStaff.GetFuncRightWithDep(piSessionId, piModuleName, cSysList)

            ''###########################################################
            ''# メッセージ情報取得
            ''###########################################################
            If CDbl(retValue.Result) <> 1 Then

                Dim oMessage As New MessageFunction(cacheFunc)
                oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR16, "")

                retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo
                retValue.MessageInfo.ErrorHandle = ERROR16
            End If

        Catch ex As Exception
            '例外時処理
            logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetFuncRightWithDep", ex.Message + ex.ToString)
            retValue.MessageInfo.ErrorHandle = ERROR99

            Dim oMessage As New MessageFunction(cacheFunc)
            oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.Message + ex.ToString)

            retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo

        Finally

            '切断処理
            cacheFunc.DisConnectCache(piTerminalId)

            'Cacheオブジェクト
            If cSysList IsNot Nothing Then cacheFunc.ReleaseObject(cSysList)

            If oStaff IsNot Nothing Then cacheFunc.ReleaseObject(oStaff)

            logFile = Nothing
            cacheFunc = Nothing

        End Try

        Return retValue
    End Function
    ''' <summary>
    ''' アクセス可能な機能項目詳細コードすべて取得する
    ''' </summary>
    ''' <param name="piStaffId"></param>
    ''' <param name="piProgramId"></param>
    ''' <param name="piBaseDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFuncRightAll(ByVal piSessionId As String,
                             ByVal piModuleName As String,
                             ByVal piTerminalId As String,
                             ByVal piStaffId As String,
                             ByVal piProgramId As String,
                             ByVal piBaseDate As String) As RightFuncList

        ' Collects every permitted function item as RightFunc entries; if the connection fails,
        ' the list comes back empty with no error info set.
        Dim retValue As New RightFuncList
        Dim logFile As New LogFileFunction

        Dim cacheFunc As New CacheFunction
        Dim oStaff As Object = Nothing

        Dim cSysList As CacheActiveX.Syslist = Nothing

        Try
            ''######################################
            ''# Cache接続処理
            ''######################################

            If Not cacheFunc.ConnectCache(piSessionId, piTerminalId) Then

                logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetFuncRight", "接続エラー")
                Exit Try

            End If

            ''######################################
            ''# パラメータ設定
            ''######################################

            Dim strBaseDate As String = ""

            If piBaseDate.Length = 8 Then
                strBaseDate = piBaseDate
            Else
                strBaseDate = ""
            End If

            '各変数の設定
            cSysList = New CacheActiveX.Syslist
            cSysList.Add(piStaffId)         'ログインユーザー
            cSysList.Add(piProgramId)       '処理モード
            cSysList.Add(strBaseDate)       '基準日

            ' A ResultSet runs the Sm.Staff query GetFuncRightAll with the same three positional
            ' arguments as GetTransRight; Execute must run before the first Next.
            Dim oResultSet As CacheActiveX.ResultSet = cacheFunc.Factory.ResultSet("Sm.Staff", "GetFuncRightAll")
            oResultSet.Execute(piSessionId, piModuleName, cSysList)

            ' Next advances one row at a time and returns False after the last row, so a query
            ' with no rows leaves RightFuncItems empty.
            While oResultSet.Next

                Dim oRightFunc As New RightFunc

                Dim strValue As String = String.Empty

                ' Column 1 holds one tab-delimited string; fields 1 and 2, the second and third,
                ' become the code and the name, and field 0 is ignored. For "x<TAB>A01<TAB>Edit",
                ' the code is "A01" and the name is "Edit". A row with fewer than three fields
                ' throws IndexOutOfRangeException, which leaves the rows already added in the list
                ' and sets ERROR99.
                strValue = oResultSet.GetData(1).ToString()

                oRightFunc.RightCode = strValue.Split(vbTab)(1)
                oRightFunc.RightName = strValue.Split(vbTab)(2)

                retValue.RightFuncItems.Add(oRightFunc)
            End While

        Catch ex As Exception
            '例外時処理
            logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetFuncRightAll", ex.Message + ex.ToString)
            retValue.MessageInfo.ErrorHandle = ERROR99

            Dim oMessage As New MessageFunction(cacheFunc)
            oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.Message + ex.ToString)

            retValue.MessageInfo.ErrMsgInfo = oMessage.MessageInfo

        Finally

            '切断処理
            cacheFunc.DisConnectCache(piTerminalId)

            'Cacheオブジェクト
            If cSysList IsNot Nothing Then cacheFunc.ReleaseObject(cSysList)

            If oStaff IsNot Nothing Then cacheFunc.ReleaseObject(oStaff)

            logFile = Nothing
            cacheFunc = Nothing

        End Try

        Return retValue
    End Function
    Public Function GetCountUnReceived(ByVal piSessionId As String,
                                       ByVal piTerminalId As String,
                                       ByVal piPatientId As String,
                                       ByVal piBaseDate As String,
                                       ByVal piAdmitClass As String,
                                       ByVal piDepartmentCode As String) As RetCountUnReceived

        ' This model reports errors through ErrorMessageInfo rather than MessageInfo.
        Dim retValue As New RetCountUnReceived
        Dim logFile As New LogFileFunction
        Dim cacheFunc As New CacheFunction
        ' The Syslist is created at declaration, so Finally always has a list to release, even
        ' when the connection fails.
        Dim cSysList As New CacheActiveX.Syslist
        Dim oInstructionList As Object = Nothing
        Dim output As Integer = 0

        Try

            ''######################################
            ''# Cache接続処理
            ''######################################

            If Not cacheFunc.ConnectCache(piSessionId, piTerminalId) Then
                ' Unlike the other methods, a connection failure here copies the CacheFunction's
                ' own error info into the result, so the caller can see why it failed.
                retValue.ErrorMessageInfo.ErrMsgInfo = cacheFunc.ErrorMessageInfo
                retValue.ErrorMessageInfo.ErrorHandle = cacheFunc.ErrorHandle
                Exit Try

            End If


            ' Positional arguments: patient, base date, admit class, department. The base date is
            ' passed unchanged, without the 8-character check used by the right methods.
            cSysList.Add(piPatientId)           '患者ID
            cSysList.Add(piBaseDate)            '基準日
            cSysList.Add(piAdmitClass)          '区分
            cSysList.Add(piDepartmentCode)      '診療科

            oInstructionList = cacheFunc.Factory.Static("Ns.Instructionlist")

            ' This Cache call takes only the list, with no session or module name. Its late-bound
            ' return is converted to Integer on assignment; a non-numeric value throws and leaves
            ' CountUnReceived at 0 with ERROR99.
            output = oInstructionList.GetCountUnReceived(cSysList)

            retValue.CountUnReceived = output

        Catch ex As Exception
            '例外時処理
            logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetCountUnReceived", ex.Message + ex.ToString)

            Dim oMessage As New MessageFunction(cacheFunc)
            oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.Message + ex.ToString)

            retValue.ErrorMessageInfo.ErrMsgInfo = oMessage.MessageInfo
            retValue.ErrorMessageInfo.ErrorHandle = ERROR99

        Finally
            '切断処理
            cacheFunc.DisConnectCache(piTerminalId)

            'Cacheオブジェクト
            If cSysList IsNot Nothing Then cacheFunc.ReleaseObject(cSysList)
            If oInstructionList IsNot Nothing Then cacheFunc.ReleaseObject(oInstructionList)

            logFile = Nothing
            cacheFunc = Nothing
        End Try

        Return retValue

    End Function

    ''' <summary>
    ''' 医師の医師区分を返す
    ''' </summary>
    ''' <param name="piModuleName"></param>
    ''' <param name="piTerminalId"></param>
    ''' <param name="piUserId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckDoctorCategory(ByVal piSessionId As String, ByVal piModuleName As String, ByVal piTerminalId As String, ByVal piUserId As String) As String

        ' Stays String.Empty when the connection fails or an exception occurs. No message info is
        ' produced, so the caller cannot tell a failure from an empty category.
        Dim retValue As String = String.Empty

        Dim logFile As New LogFileFunction
        Dim cacheFunc As New CacheFunction
        Dim oStaff As Object = Nothing
        Dim cSysList As CacheActiveX.Syslist = Nothing

        Try

            ''######################################
            ''# Cache接続処理
            ''######################################

            If Not cacheFunc.ConnectCache(piSessionId, piTerminalId) Then
                logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "CheckDoctorCategory", "接続エラー")
                Exit Try

            End If

            cSysList = New CacheActiveX.Syslist
            ' A single-entry list that carries only the user ID.
            cSysList.Add(piUserId)

            oStaff = cacheFunc.Factory.Static("Sm.Staff")

            ' The string from the Cache method is returned as it is, without any check.
            retValue = oStaff.CheckDoctorCategory(piSessionId, piModuleName, cSysList)

        Catch ex As Exception
            '例外時処理
            logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "CheckDoctorCategory", ex.Message + ex.ToString)

        Finally
            '切断処理
            cacheFunc.DisConnectCache(piTerminalId)

            'Cacheオブジェクト
            If cSysList IsNot Nothing Then cacheFunc.ReleaseObject(cSysList)
            If oStaff IsNot Nothing Then cacheFunc.ReleaseObject(oStaff)

            logFile = Nothing
            cacheFunc = Nothing

        End Try

        Return retValue

    End Function

    ''' <summary>
    ''' スタッフマスタの指定されたタグ名、日付の値を取得する
    ''' </summary>
    ''' <param name="piTerminalId"></param>
    ''' <param name="piUserId">ユーザーID</param>
    ''' <param name="piTagName">タグ名</param>
    ''' <param name="piTargetDate"></param>
    ''' <returns>List(Of String)[タグ設定値]</returns>
    ''' <remarks></remarks>
    Public Function GetStaffTagValue(piSessionId As String, piTerminalId As String, piUserId As String, piTagName As String, piTargetDate As String) As List(Of String)
        ' Returns Nothing when the connection fails, when Cache returns no list, or when an
        ' exception occurs; it returns an empty list when the Cache list has no items.
        Dim logFile As New LogFileFunction
        Dim cacheFunc As New CacheFunction
        Dim oStaff As Object = Nothing
        Dim cSysList As CacheActiveX.Syslist = Nothing

        Try
            ' ''######################################
            ' ''# Cache接続処理
            ' ''######################################

            If Not cacheFunc.ConnectCache(piSessionId, piTerminalId) Then

                logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPostName", "接続エラー")
                ' Returning from inside Try still runs Finally, so the disconnect happens.
                Return Nothing

            End If

            oStaff = cacheFunc.Factory.Static("Sm.Staff")

            ' Here the Syslist comes back from Cache instead of being built locally. It is kept in
            ' the same variable so that Finally releases it.
            cSysList = oStaff.GetTagValue(piUserId, piTagName, piTargetDate)
            If cSysList Is Nothing Then Return Nothing

            Dim listValue As New List(Of String)

            ' Syslist items are indexed from 1 to Count. They are copied into a managed list
            ' before Finally releases the Syslist, so the returned values do not depend on the
            ' Cache object. A Count of 0 skips the loop and gives an empty list.
            For i As Integer = 1 To cSysList.Count
                listValue.Add(cSysList.Item(i))
            Next
            Return listValue

        Catch ex As Exception
            '例外時処理
            logFile.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "GetPostName", ex.Message + ex.ToString)

            Dim oMessage As New MessageFunction(cacheFunc)
            oMessage.GetMessage(piSessionId, piTerminalId, "WebFunction", ERROR99, ex.Message + ex.ToString)

            ' An exception yields Nothing, the same as a connection failure, so Nothing is the
            ' only failure signal the caller receives.
            Return Nothing

        Finally
            '切断処理
            cacheFunc.DisConnectCache(piTerminalId)

            'Cacheオブジェクト
            If cSysList IsNot Nothing Then cacheFunc.ReleaseObject(cSysList)
            If oStaff IsNot Nothing Then cacheFunc.ReleaseObject(oStaff)

            logFile = Nothing
            cacheFunc = Nothing

        End Try

    End Function


End Class
