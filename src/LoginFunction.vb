Imports system.io
Imports CacheActiveX

''' <summary>
''' Wraps login, logout, session checks and AP server changes as calls to late-bound "Cm.License"
''' objects in the Cache database. Each public method reports success as its Boolean result and the
''' reason for a failure in ErrorHandle. A method borrows the CacheFunction passed to the
''' constructor when one exists, and otherwise opens its own connection and closes it before
''' returning.
''' </summary>
Public Class LoginFunction

    ''' <summary>
    ''' Each public method writes one of these values into ErrorHandle. The numbering jumps from 11
    ''' to 28, so code that compares raw numbers must use exactly these values.
    ''' </summary>
    Public Enum ErrorStatus
        OK = 0                  '正常
        UnConnect = 1           'Cache DB接続不良
        LicenseOver = 2         'ライセンス数オーバー
        NonUser = 3             '利用者なし
        UserDelete = 4          '利用者削除済み
        IDLimitOver = 5         'ID/Password有効期限オーバー
        PasswordLimitOver = 6   'Password間違いオーバー
        PasswordError = 7       'Password間違い
        LoginOver = 8           '複数ログイン制限オーバー
        ParameterError = 9      'パラメータエラー
        Logout = 10             'ログアウト済み
        NonAPServer = 11        'APサーバー準備中
        TitleLimitOver = 28     '役職有効期限外
        NonAcceptUser = 29      '未承認利用者ﾛｸﾞｲﾝ
    End Enum

    ''' <summary>
    ''' May be Nothing. In that case each method creates a holder, connects it, and sets the field
    ''' back to Nothing in its Finally block, so a connection made inside a call never outlives that
    ''' call.
    ''' </summary>
    Private CacheFunction As WebFunction.CacheFunction
    Dim _UserName As String
    Public ReadOnly Property UserName As String
        Get
            Return _UserName
        End Get
    End Property
    Dim _UserFontSize As Integer
    Public ReadOnly Property UserFontSize As Integer
        Get
            Return _UserFontSize
        End Get
    End Property
    ''' <summary>
    ''' Filled only when the Cache Login call returns 1. The array has Count+1 slots, index 0 is
    ''' left unset, and entries 1..Count match the 1-based Syslist. Login does not clear this field,
    ''' so otherwise it keeps the value from an earlier call.
    ''' </summary>
    Dim _OtherLoginInfo() As String
    Public ReadOnly Property OtherLoginInfo As String()
        Get
            Return _OtherLoginInfo
        End Get
    End Property
    ''' <summary>
    ''' Reset to OK at the start of each public method and set on the first failing check. An
    ''' exception goes to Catch without changing it, so a False result can come with ErrorHandle
    ''' still OK. Callers must check the Boolean result first.
    ''' </summary>
    Dim _ErrorHandle As ErrorStatus
    Public ReadOnly Property ErrorHandle As ErrorStatus
        Get
            Return _ErrorHandle
        End Get
    End Property
    ''' <summary>
    ''' Updated only when Login gets an empty password, and never reset, so after a call with a
    ''' password it still holds the earlier value.
    ''' </summary>
    Dim _PasswordResetUser As Integer = 0
    Public ReadOnly Property PasswordResetUser As Integer
        Get
            Return _PasswordResetUser
        End Get
    End Property
    Dim _PriorityAPServer As String
    Public ReadOnly Property PriorityAPServer As String
        Get
            Return _PriorityAPServer
        End Get
    End Property
    ''' <summary>
    ''' Set to 1 just before the Cache Login call and passed to it as the limit argument.
    ''' </summary>
    Dim _MultiLoginLimit As Integer
    Public ReadOnly Property MultiLoginLimit As Integer
        Get
            Return _MultiLoginLimit
        End Get
    End Property
    ''' <summary>
    ''' Set to 1 when CheckLoginUser returns 4. The login still goes on, so a caller reads this
    ''' after a successful Login to detect that case. Login resets it to 0 at its start.
    ''' </summary>
    Dim _IsPasswordLimitOver As Integer
    Public ReadOnly Property IsPasswordLimitOver As Integer
        Get
            Return _IsPasswordLimitOver
        End Get
    End Property

    ''' <summary>
    ''' Passing Nothing makes every call open and close its own Cache connection.
    ''' </summary>
    Public Sub New(CacheFunction As CacheFunction)
        Me.CacheFunction = CacheFunction
    End Sub

    ''' <summary>
    ''' Checks arguments, makes sure a connection exists, and reads the priority AP server. It then
    ''' checks the user, compares the decrypted stored password with the given one, and registers
    ''' the login with the list of other logins. Returns True only when every step passes.
    ''' </summary>
    Public Function Login(ByVal sessionId As String, _
                          ByVal terminalId As String, _
                          ByVal userId As String, _
                          ByVal password As String, _
                          ByVal deviceType As String, _
                          ByVal terminalName As String, _
                          ByVal natMode As String) As Boolean

        Dim otherLoginUserList As Syslist = Nothing
        Dim baseFactory As Object = Nothing
        Dim userList As Syslist = Nothing
        Dim ret As Boolean = False
        Dim logger As New LogFileFunction
        Dim connectStatus As Integer = 0
        Try
            ' Clears the name and server from any earlier call so a failed attempt does not expose
            ' them. _UserFontSize, _PasswordResetUser and _OtherLoginInfo are not cleared here.
            _ErrorHandle = ErrorStatus.OK
            _UserName = String.Empty
            _PriorityAPServer = String.Empty
            _IsPasswordLimitOver = 0
            'パラメータチェック
            If userId.Length = 0 Then
                _ErrorHandle = ErrorStatus.NonUser
                Return ret
            End If

            ' In VB, a Nothing string compares equal to String.Empty with "=", so Nothing values
            ' are also rejected here.
            If sessionId = String.Empty OrElse terminalId = String.Empty Then
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "引数不正:sessionId=" + sessionId + " / terminalId=" + terminalId + " / userId=" + userId)
                _ErrorHandle = ErrorStatus.ParameterError
                Return ret
            End If
            ' connectStatus records who owns the connection: 1 means it was created here and
            ' Finally closes it, 2 means the caller's holder was reconnected and stays open, and 0
            ' means the caller's connection was used as is.
            If Me.CacheFunction Is Nothing Then
                Me.CacheFunction = New WebFunction.CacheFunction
                If Not Me.CacheFunction.ConnectCache(sessionId, terminalId) Then
                    _ErrorHandle = Me.CacheFunction.ErrorHandle
                    Return ret
                Else
                    connectStatus = 1
                End If
            Else
                If Me.CacheFunction.Factory Is Nothing Then
                    'CacheFunctionは存在するがCache未接続
                    If Not Me.CacheFunction.ConnectCache(sessionId, terminalId) Then
                        _ErrorHandle = Me.CacheFunction.ErrorHandle
                        Return ret
                    Else
                        connectStatus = 2
                    End If
                End If
            End If

            ' The object is late-bound through Object, so method names and argument counts are
            ' checked only at run time. Each Cache call fetches a fresh "Cm.License" object and
            ' releases it right after use.
            baseFactory = CacheFunction.Factory.Static("Cm.License")

            'natModeを本番かverifyかを判定してパラメータに設定する。
            '本番の時verifyは空文字。verifyの時は"verify"
            '使用しないのであるが一応残しておく
            _PriorityAPServer = baseFactory.GetPriorityARPServer(natMode)
            CacheFunction.ReleaseObject(baseFactory)

            '利用者有無およびパスワード取得
            Dim returnCode As Integer
            Dim password_strCache As String = String.Empty
            Dim userName As String = String.Empty
            Dim userFontSize As Integer = 0
            baseFactory = CacheFunction.Factory.Static("Cm.License")
            ' userName, password_strCache and userFontSize are read afterwards as outputs of this
            ' call. Their initial values only matter if the call leaves them unchanged.
            returnCode = baseFactory.CheckLoginUser(userId, userName, password_strCache, userFontSize)
            CacheFunction.ReleaseObject(baseFactory)

            ' Codes 1, 2, 3, 5 and 6 reject the user. Code 4 only sets _IsPasswordLimitOver and
            ' continues. Code 0 or any other value continues as a found user. For example, 4 leads
            ' on to the password comparison with _IsPasswordLimitOver = 1.
            If returnCode = 1 Then
                _ErrorHandle = ErrorStatus.NonUser
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "利用者なし:userId=" + userId)
                Return ret
            ElseIf returnCode = 2 Then
                _ErrorHandle = ErrorStatus.UserDelete
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "利用者削除済み:userId=" + userId)
                Return ret
            ElseIf returnCode = 3 Then
                _ErrorHandle = ErrorStatus.IDLimitOver
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "ID有効期限外:userId=" + userId)
                Return ret
            ElseIf returnCode = 4 Then
                _IsPasswordLimitOver = 1
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "ID有効期限外:userId=" + userId)
            ElseIf returnCode = 5 Then
                    _ErrorHandle = ErrorStatus.TitleLimitOver
                    logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "役職有効期限外:userId=" + userId)
                    Return ret
                ElseIf returnCode = 6 Then
                _ErrorHandle = ErrorStatus.NonAcceptUser
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "未承認利用者ﾛｸﾞｲﾝ:userId=" + userId)
                Return ret
            End If

            ' Stored before the password check, so UserName and UserFontSize are filled even when
            ' the password then fails.
            _UserName = userName
            _UserFontSize = userFontSize

            'パスワードが取得できた場合は比較(パスワードを指定していない場合はパスワードチェックを行わない）
            If password = String.Empty Then
                baseFactory = CacheFunction.Factory.Static("Cm.License")
                _PasswordResetUser = baseFactory.CheckPasswordResetTargetUser(userId)
                CacheFunction.ReleaseObject(baseFactory)
                If _PasswordResetUser = 1 And deviceType = 1 Then
                    'スマートフォンの場合、初期パスワードでログインさせる
                    password_strCache = String.Empty
                End If
            End If
            Dim password_str As String = String.Empty
            ' Only a non-empty stored value is decrypted. If the stored value is empty,
            ' password_str stays empty and only an empty input password can match.
            If password_strCache.Length > 0 Then
                Dim crypto As New CryptoFunction
                password_str = crypto.Decrypt(password_strCache)
                If crypto IsNot Nothing Then
                    crypto = Nothing
                End If
            End If

            ' A wrong password is reported as NonUser, the same status as an unknown user; the
            ' trace log tells the two apart.
            If password_str.Equals(password) = False Then
                _ErrorHandle = ErrorStatus.NonUser
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "ﾊﾟｽﾜｰﾄﾞ間違い:userId=" + userId)
                Return ret
            End If

            'ログイン
            _MultiLoginLimit = 1
            ' The user list is built in a fixed order: terminal id, user id, device type, terminal
            ' name.
            userList = New Syslist
            otherLoginUserList = New Syslist
            userList.Add(terminalId) '宛先ユーザーのTerminalId
            userList.Add(userId) '宛先ユーザーのユーザーID
            userList.Add(deviceType) 'デバイスタイプ
            userList.Add(terminalName) '端末名(固定値)
            baseFactory = CacheFunction.Factory.Static("Cm.License")
            ' otherLoginUserList is passed in empty and read afterwards as the list of other
            ' logins.
            returnCode = baseFactory.Login(sessionId, userList, otherLoginUserList, _MultiLoginLimit)
            CacheFunction.ReleaseObject(baseFactory)
            '処理結果
            If returnCode = 1 Then
                ReDim _OtherLoginInfo(otherLoginUserList.Count)
                Dim i As Integer
                For i = 1 To otherLoginUserList.Count
                    _OtherLoginInfo(i) = otherLoginUserList(i).ToString
                Next
            End If
            logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Login", "ﾛｸﾞｲﾝ成功:userId=" + userId)
            ret = True
        Catch ex As Exception
            ' The exception is logged as an ErrorLog entry and ret stays False.
            logger.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "LoginFunction", "Login", ex.ToString)
        Finally
            ' Finally also runs after the early Returns inside Try. Releasing here covers paths
            ' where an exception left baseFactory or the lists unreleased.
            If CacheFunction IsNot Nothing Then
                CacheFunction.ReleaseObject(baseFactory)
                CacheFunction.ReleaseObject(userList)
                CacheFunction.ReleaseObject(otherLoginUserList)
            End If
            If logger IsNot Nothing Then
                logger = Nothing
            End If
            ' Only a connection opened by this call is closed and dropped; a holder owned by the
            ' caller stays connected.
            If connectStatus = 1 Then
                CacheFunction.DisConnectCache(terminalId)
                Me.CacheFunction = Nothing
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Logs out the caller's own terminal without a user id.
    ''' </summary>
    Public Function Logout(ByVal sessionId As String, ByVal terminalId As String) As Boolean
        Return Me.Logout(sessionId, terminalId, terminalId, "")
    End Function

    ''' <summary>
    ''' terminalId is used for connecting and logging, while deleteTerminalId and userId are what
    ''' the Cache Logout call removes. After a successful logout, the WorkGlobal data on the
    ''' integrated management server may also be deleted, depending on a setting.
    ''' </summary>
    Public Function Logout(ByVal sessionId As String, ByVal terminalId As String, ByVal deleteTerminalId As String, ByVal userId As String) As Boolean

        Dim baseFactory As Object = Nothing
        Dim ret As Boolean = False
        Dim logger As New LogFileFunction
        Dim connectStatus As Integer = 0
        Dim commonModel As New CommonModel
        Dim useImServer As String = String.Empty
        Try
            _ErrorHandle = ErrorStatus.OK
            'パラメータチェック
            If sessionId = String.Empty OrElse terminalId = String.Empty Then
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Logout", "引数不正:sessionId=" + sessionId + " / terminalId=" + terminalId)
                _ErrorHandle = ErrorStatus.ParameterError
                Return ret
            End If
            If Me.CacheFunction Is Nothing Then
                Me.CacheFunction = New WebFunction.CacheFunction
                If Not Me.CacheFunction.ConnectCache(sessionId, terminalId) Then
                    _ErrorHandle = Me.CacheFunction.ErrorHandle
                    Return ret
                Else
                    connectStatus = 1
                End If
            Else
                If Me.CacheFunction.Factory Is Nothing Then
                    'CacheFunctionは存在するがCache未接続
                    If Not Me.CacheFunction.ConnectCache(sessionId, terminalId) Then
                        _ErrorHandle = Me.CacheFunction.ErrorHandle
                        Return ret
                    Else
                        connectStatus = 2
                    End If
                End If
            End If

            baseFactory = CacheFunction.Factory.Static("Cm.License")

            Dim returnCode As Integer
            returnCode = baseFactory.Logout(deleteTerminalId, userId)

            '処理結果
            If returnCode <> 0 Then
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Logout", "失敗:terminalId=" + deleteTerminalId)
                _ErrorHandle = ErrorStatus.Logout
                Return ret
            End If

            'ログアウト時は統合管理のWorkGlobalの情報を削除する。
            useImServer = commonModel.GetEnvironmentSetupData(terminalId, sessionId, "Im", "Settings", "WorkGlobal", "DeleteFlg", 1, CacheFunction)
            logger.WriteLog(terminalId, LogFileFunction.LogType.OperationLog, "LoginFunction", "Logout", "GetEnvironmentSetupData=" + useImServer)
            If useImServer = "1" AndAlso CacheFunction.ImConnectCache(sessionId, terminalId) = True Then
                logger.WriteLog(terminalId, LogFileFunction.LogType.OperationLog, "LoginFunction", "Logout", "統合管理Server接続完了")
                ' The "Cm.License" object is released before the variable is reused, so the
                ' Finally block only has to release the Im object.
                CacheFunction.ReleaseObject(baseFactory)
                baseFactory = CacheFunction.ImFactory.Static("ImMst.WorkGlobalName")

                'ワーキンググローバルの全情報削除
                returnCode = baseFactory.DeleteWorkGlobal(sessionId)
                CacheFunction.ImDisConnectCache(terminalId)
                logger.WriteLog(terminalId, LogFileFunction.LogType.OperationLog, "LoginFunction", "Logout", "統合管理Server切断完了")
            End If

            logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "Logout", "成功:terminalId=" + deleteTerminalId)
            ret = True
        Catch ex As Exception
            ' An exception from either server is logged as an ErrorLog entry and ret stays False.
            logger.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "LoginFunction", "Logout", ex.ToString)
        Finally
            If CacheFunction IsNot Nothing Then
                CacheFunction.ReleaseObject(baseFactory)
            End If
            If logger IsNot Nothing Then
                logger = Nothing
            End If
            If commonModel IsNot Nothing Then
                commonModel = Nothing
            End If
            ' As in Login, only a connection opened by this call is closed.
            If connectStatus = 1 Then
                CacheFunction.DisConnectCache(terminalId)
                Me.CacheFunction = Nothing
            End If
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Logs out the caller's own terminal for the given user id.
    ''' </summary>
    Public Function LogoutUserId(ByVal sessionId As String, ByVal terminalId As String, ByVal userId As String) As Boolean
        Return Me.Logout(sessionId, terminalId, terminalId, userId)
    End Function

    ''' <summary>
    ''' Asks the Cache whether the session is still logged in. A return code of 0 means it is;
    ''' anything else sets the Logout status and returns False.
    ''' </summary>
    Public Function CheckLogin(ByVal sessionId As String, ByVal terminalId As String) As Boolean

        Dim baseFactory As Object = Nothing
        Dim ret As Boolean = False
        Dim logger As New LogFileFunction
        Dim connectStatus As Integer = 0
        Try
            _ErrorHandle = ErrorStatus.OK
            'パラメータチェック
            If sessionId = String.Empty OrElse terminalId = String.Empty Then
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "CheckLogin", "引数不正:sessionId=" + sessionId + " / terminalId=" + terminalId)
                _ErrorHandle = ErrorStatus.ParameterError
                Return ret
            End If

            If Me.CacheFunction Is Nothing Then
                Me.CacheFunction = New WebFunction.CacheFunction
                If Not Me.CacheFunction.ConnectCache(sessionId, terminalId) Then
                    _ErrorHandle = Me.CacheFunction.ErrorHandle
                    Return ret
                Else
                    connectStatus = 1
                End If
            Else
                If Me.CacheFunction.Factory Is Nothing Then
                    'CacheFunctionは存在するがCache未接続
                    If Not Me.CacheFunction.ConnectCache(sessionId, terminalId) Then
                        _ErrorHandle = Me.CacheFunction.ErrorHandle
                        Return ret
                    Else
                        connectStatus = 2
                    End If
                End If
            End If

            baseFactory = CacheFunction.Factory.Static("Cm.License")

            Dim returnCode As Integer
            returnCode = baseFactory.CheckLogin(sessionId)

            ' Every nonzero code maps to Logout, whatever its value.
            If returnCode <> 0 Then
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "CheckLogin", "ﾛｸﾞｱｳﾄ済み:sessionId=" + sessionId)
                _ErrorHandle = ErrorStatus.Logout
                Return ret
            End If

            ret = True
        Catch ex As Exception
            logger.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "LoginFunction", "CheckLogin", ex.ToString)
        Finally
            If CacheFunction IsNot Nothing Then
                CacheFunction.ReleaseObject(baseFactory)
            End If
            If logger IsNot Nothing Then
                logger = Nothing
            End If
            If connectStatus = 1 Then
                CacheFunction.DisConnectCache(terminalId)
                Me.CacheFunction = Nothing
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Asks the Cache to switch this terminal to the given AP server address. A nonzero return code
    ''' is reported as ParameterError.
    ''' </summary>
    Public Function ChangeAPServer(ByVal sessionId As String, ByVal terminalId As String, ByVal APServerAddress As String) As Boolean

        Dim baseFactory As Object = Nothing
        Dim ret As Boolean = False
        Dim logger As New LogFileFunction
        Dim connectStatus As Integer = 0
        Try
            _ErrorHandle = ErrorStatus.OK
            'パラメータチェック
            If sessionId = String.Empty OrElse terminalId = String.Empty Then
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "ChangeAPServer", "引数不正:sessionId=" + sessionId + " / terminalId=" + terminalId)
                _ErrorHandle = ErrorStatus.ParameterError
                Return ret
            End If

            If Me.CacheFunction Is Nothing Then
                Me.CacheFunction = New WebFunction.CacheFunction
                If Not Me.CacheFunction.ConnectCache(sessionId, terminalId) Then
                    _ErrorHandle = Me.CacheFunction.ErrorHandle
                    Return ret
                Else
                    connectStatus = 1
                End If
            Else
                If Me.CacheFunction.Factory Is Nothing Then
                    'CacheFunctionは存在するがCache未接続
                    If Not Me.CacheFunction.ConnectCache(sessionId, terminalId) Then
                        _ErrorHandle = Me.CacheFunction.ErrorHandle
                        Return ret
                    Else
                        connectStatus = 2
                    End If
                End If
            End If

            baseFactory = CacheFunction.Factory.Static("Cm.License")

            Dim returnCode As Integer
            ' terminalId serves both as the connection and log key and as the terminal whose
            ' server is changed.
            returnCode = baseFactory.ChangeAPServer(terminalId, APServerAddress)

            If returnCode <> 0 Then
                logger.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "LoginFunction", "ChangeAPServer", "ﾊﾟﾗﾒｰﾀｴﾗｰ:sessionId=" + sessionId + " / terminalId=" + terminalId)
                _ErrorHandle = ErrorStatus.ParameterError
                Return ret
            End If

            ret = True
        Catch ex As Exception
            logger.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "LoginFunction", "ChangeAPServer", ex.ToString)
        Finally
            If CacheFunction IsNot Nothing Then
                CacheFunction.ReleaseObject(baseFactory)
            End If
            If logger IsNot Nothing Then
                logger = Nothing
            End If
            ' Only a connection opened by this call is closed; the caller's holder is left as it
            ' was.
            If connectStatus = 1 Then
                CacheFunction.DisConnectCache(terminalId)
                Me.CacheFunction = Nothing
            End If
        End Try

        Return ret
    End Function
End Class
