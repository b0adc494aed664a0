Imports System.Web
Imports NLog

'-----------------------------------------------------------------------
' <summary>
'     接続先のCache情報のうちのサーバー名、ポート番号、ネームスペースを
'     保持するクラス
' </summary>
'-----------------------------------------------------------------------
Public Class CacheFunction

    '接続先情報
    Private _ServerName As String   'Cacheサーバー名
    ''' <summary>
    ''' Held as text like the server name and joined into the connection string. ConnectCache fills
    ''' it from the profile or its argument. DisConnectCache and failed connects set it back to
    ''' empty.
    ''' </summary>
    Private _PortNo As String       'Cacheポート番号
    Private _NameSpace As String    'Cacheネームスペース名

    'Cache Factoryオブジェクト
    Private _Factory As CacheActiveX.Factory
    '遠隔地モード
    Private _NatMode As String
    'エラーハンドルフラグ
    Private _ErrorHandle As ErrorStatus

    ''' <summary>
    ''' The numeric values matter because ConnectCache passes CStr of the status as the message key
    ''' to MessageFunction.GetMessage, for example "2" for LicenseOver.
    ''' </summary>
    Public Enum ErrorStatus
        Connected = 0
        UnConnect = 1
        LicenseOver = 2
    End Enum

    'メッセージマスタよりエラーメッセージを取得するためのオブジェクト
    Private _ErrorMessageInfo As New MessageInfo

    'ライセンス用情報
    Private licenseIdMode As Integer

    ''' <summary>
    ''' Read by GetProfileInfo from the Retry entry of the Connect section. It sets how many
    ''' connect-and-login passes ConnectCache makes, and it stays 0 until the first ConnectCache
    ''' gets past its session check.
    ''' </summary>
    Private retryCount As Integer
    ''' <summary>
    ''' Milliseconds passed to Thread.Sleep after each failed pass in ConnectCache, read from the
    ''' SleepTime entry.
    ''' </summary>
    Private sleepTime As Integer

    '------------------------------------------------------------------
    '   ImサーバーCacheインスタンス
    '------------------------------------------------------------------

    'Imサーバー接続先情報
    Private _ImServerName As String = String.Empty
    ''' <summary>
    ''' The Im settings are all strings, including the retry, sleep and license values.
    ''' ImConnectCache stores these from integer reads and turns them back into numbers with CInt.
    ''' </summary>
    Private _ImPortNo As String = String.Empty
    Private _ImNameSpace As String = String.Empty
    Private _ImRetryCount As String = String.Empty
    Private _ImSleepTime As String = String.Empty
    Private _ImLicenseMode As String = String.Empty

    'Imサーバー用メインCacheオブジェクト
    Private _ImFactory As CacheActiveX.Factory

    ''' <summary>
    ''' Leaves every field at its initializer; the connection settings are loaded only when
    ''' ConnectCache or ImConnectCache runs.
    ''' </summary>
    Public Sub New()
    End Sub

    ' The session is handed again to ConnectCache, so it is not kept here.
    Public Sub New(ByVal sessionId As String)
        Me.New()
    End Sub

#Region "プロパティ"

    '-----------------------------------------------------------------------
    '   プロパティ
    '-----------------------------------------------------------------------

    Public ReadOnly Property ConnectServerName() As String
        Get
            ' Empty until ConnectCache succeeds. DisConnectCache and a failed connect reset it to
            ' empty, as they do for ConnectPortNo and ConnectNameSpace.
            Return _ServerName
        End Get
    End Property

    Public ReadOnly Property ConnectPortNo() As String
        Get
            Return _PortNo
        End Get
    End Property

    Public ReadOnly Property ConnectNameSpace() As String
        Get
            Return _NameSpace
        End Get
    End Property

    ''' <summary>
    ''' The setter swaps the factory without disconnecting the old one; the next DisConnectCache
    ''' disconnects and releases whatever object is held here at that time.
    ''' </summary>
    Public Property Factory() As CacheActiveX.Factory
        Get
            Return _Factory
        End Get
        Set(ByVal value As CacheActiveX.Factory)
            _Factory = value
        End Set
    End Property

    ''' <summary>
    ''' Overwritten from the NatMode profile entry, default "0", each time ConnectCache passes its
    ''' session check.
    ''' </summary>
    Public Property NatMode() As String
        Get
            Return _NatMode
        End Get
        Set(ByVal value As String)
            _NatMode = value
        End Set
    End Property

    ''' <summary>
    ''' Connected is set only after a successful ConnectCache. Otherwise the value is UnConnect or
    ''' LicenseOver, or the status copied from LoginFunction by the checkLogin overload.
    ''' </summary>
    Public ReadOnly Property ErrorHandle() As ErrorStatus
        Get
            Return _ErrorHandle
        End Get
    End Property

    ''' <summary>
    ''' ConnectCache resets the current object in place, but license failures replace it with the
    ''' object from MessageFunction. A reference taken earlier may therefore not show later
    ''' messages.
    ''' </summary>
    Public ReadOnly Property ErrorMessageInfo() As MessageInfo
        Get
            Return _ErrorMessageInfo
        End Get
    End Property
#End Region

#Region "接続処理"

    '-----------------------------------------------------------------------
    '   接続処理
    '-----------------------------------------------------------------------

    '-------------------------------------------------------------------------------
    '   Cache接続
    '   Cacheに接続する
    '-------------------------------------------------------------------------------
    Public Function ConnectCache(ByVal sessionId As String, ByVal terminalId As String) As Boolean

        ' Passing empty strings makes the five-argument overload keep the server, port and
        ' namespace read from WebCommon.xml.
        Return ConnectCache(sessionId, terminalId, String.Empty, String.Empty, String.Empty)

    End Function

    '-------------------------------------------------------------------------------
    '   Cache接続
    '   Cacheに接続する
    '-------------------------------------------------------------------------------
    Public Function ConnectCache(ByVal sessionId As String, ByVal terminalId As String, _
                                 ByVal checkLogin As Boolean) As Boolean

        Dim fncLicense As LoginFunction
        ConnectCache = False

        ' Connection and license login run first; LoginFunction is created with this instance only
        ' after the factory is open.
        If Not ConnectCache(sessionId, terminalId, String.Empty, String.Empty, String.Empty) Then
            Exit Function
        End If

        fncLicense = New LoginFunction(Me)

        ' On a failed check, LoginFunction's status replaces this one and its text is used as the
        ' message key. The connection is then closed before False is returned.
        If Not fncLicense.CheckLogin(sessionId, terminalId) Then

            _ErrorHandle = fncLicense.ErrorHandle
            Dim message As New MessageFunction(Me)
            message.GetMessage(sessionId, terminalId, _
                               "WebFunction", CStr(_ErrorHandle), String.Empty)
            _ErrorMessageInfo = message.MessageInfo
            DisConnectCache(terminalId)

            If fncLicense IsNot Nothing Then
                fncLicense = Nothing
            End If
            If message IsNot Nothing Then
                message = Nothing
            End If
            Return False
        End If
        If fncLicense IsNot Nothing Then
            fncLicense = Nothing
        End If

        Return True

    End Function

    '-----------------------------------------------------------------------
    '   Cache接続
    '   Cacheに接続する
    '-----------------------------------------------------------------------
    Public Function ConnectCache(ByVal sessionId As String, ByVal terminalId As String, _
                              ByVal connectServerName As String, ByVal connectPortNo As String, _
                              ByVal connectNameSpace As String) As Boolean

        ' checkNo records why the session check failed, 2 for Nothing and 1 for empty, and stays 0
        ' otherwise. The log after the Try uses it to tell the cases apart.
        Dim checkNo As Integer
        Dim writeLog As LogFileFunction
        Dim conCache As Boolean = False

        writeLog = New LogFileFunction()

        checkNo = 0

        Try

            'エラー発生時はメッセージマスタより取得
            With _ErrorMessageInfo
                ' The shared message object is reset to a one-button error dialog at the start of
                ' each call, so text left from an earlier failure does not carry over.
                .MsgId = String.Empty
                .Message = String.Empty
                .FontSize = MessageInfo.FontSizeType.Normal
                .FontColor = MessageInfo.FontColorType.Black
                .Icon = MessageInfo.IconType.Err
                .BottonCount = 1
                ' New String(0) {} is a one-element array, matching BottonCount = 1.
                .BottonCaption = New String(0) {}
                .BottonCaption(0) = "OK"
                .MessageType = MessageInfo.MsgType.Normal
                .BottonFocus = 1
            End With

            'セッションIDが設定されているかチェックする
            If sessionId Is Nothing Then
                _ErrorHandle = ErrorStatus.UnConnect
                'エラーログ
                checkNo = 2
                ' Exit Try jumps past End Try with conCache still False, so both session cases
                ' reach the failure branch without creating a factory.
                Exit Try
            ElseIf sessionId.Length = 0 Then
                _ErrorHandle = ErrorStatus.UnConnect
                'エラーログ
                checkNo = 1
                Exit Try
            End If

            ' Reloads all connection settings from WebCommon.xml on every call, overwriting what
            ' an earlier call stored in the fields.
            GetProfileInfo()

            ' VB string comparison treats Nothing as equal to String.Empty, so a Nothing argument
            ' also keeps the profile value.
            If connectServerName <> String.Empty Then
                _ServerName = connectServerName
            End If
            If connectPortNo <> String.Empty Then
                _PortNo = connectPortNo
            End If
            If connectNameSpace <> String.Empty Then
                _NameSpace = connectNameSpace
            End If

            ' The chosen values are copied back into the parameters because DisConnectCache,
            ' called at the top of each pass, empties the three fields. These copies feed the logs
            ' and are written back to the fields on success.
            connectServerName = _ServerName
            connectPortNo = _PortNo
            connectNameSpace = _NameSpace

            'Cache接続パラメタ作成
            Dim connect As String = "cn_iptcp:" + _ServerName + "[" + _PortNo + "]" + ":" + _NameSpace

            ' Example: Retry 3 and SleepTime 3000 give at most three passes, and if all fail the
            ' loop sleeps after each one, about 9 seconds in all. A Retry of 0 or less skips the
            ' loop, and the call returns False.
            For i As Integer = 1 To retryCount

                ' Closes the factory from the previous pass, or from an earlier connect on this
                ' instance, before a new one is created.
                Call DisConnectCache(terminalId)

                'Cache Factoryの生成
                Me._Factory = New CacheActiveX.Factory
                Me._Factory.SetOption("IgnoreNullSQL", 1)

                ' Reset on every pass, so only the last pass decides between UnConnect and
                ' LicenseOver. LicenseLogin raises it to LicenseOver when the license call
                ' refuses.
                _ErrorHandle = ErrorStatus.UnConnect
                'Cacheに接続
                If Me._Factory.Connect(connect) = True Then
                    'Cacheにログイン
                    If True = LicenseLogin(sessionId, terminalId) Then
                        conCache = True
                        Exit For
                    End If
                End If

                System.Threading.Thread.Sleep(sleepTime)

            Next

        Catch ex As Exception
            ' Any exception, including one from GetProfileInfo, ends the remaining passes and is
            ' reported as UnConnect.
            _ErrorHandle = ErrorStatus.UnConnect
            writeLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                                       "CacheFunction", "ConnectCache", ex.ToString)
        End Try

        If conCache = True Then
            'サーバー、ポート、ネームスペースの設定
            writeLog.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "CacheFunction", "ConnectCache", "接続:" + connectServerName + "[" + connectPortNo + "]:" + connectNameSpace)
            ' Restores the fields that DisConnectCache cleared during the loop.
            _ServerName = connectServerName
            _PortNo = connectPortNo
            _NameSpace = connectNameSpace
            _ErrorHandle = ErrorStatus.Connected
        Else
            ' A checkNo of 1 or 2 means the session check failed; otherwise the failure came from
            ' the connect loop or an exception.
            If checkNo = 1 Then
                'ログにパラメータエラーのメッセージを書き込む
                writeLog.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "CacheFunction", "ConnectCache", "ﾊﾟﾗﾒｰﾀｴﾗｰ:[SessionId]:" + sessionId + "[TerminalId]:" + terminalId)

            ElseIf checkNo = 2 Then
                writeLog.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "CacheFunction", "ConnectCache", "ﾊﾟﾗﾒｰﾀｴﾗｰ")
            Else
                'ログに接続失敗のメッセージを書き込む
                writeLog.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "CacheFunction", "ConnectCache", "接続失敗:" + connectServerName + "[" + connectPortNo + "]:" + connectNameSpace)
            End If
            ' Emptied on every failure, so the Connect properties read empty after a failed call.
            _ServerName = String.Empty
            _PortNo = String.Empty
            _NameSpace = String.Empty
            ' UnConnect gets a fixed message text. LicenseOver fetches its text through
            ' MessageFunction before DisConnectCache closes the factory.
            If _ErrorHandle = ErrorStatus.UnConnect Then
                _ErrorMessageInfo.Message = "データベースに接続できません。"
                If Not _Factory Is Nothing Then
                    Call DisConnectCache(terminalId)
                End If
            ElseIf _ErrorHandle = ErrorStatus.LicenseOver Then
                Dim message As New MessageFunction(Me)
                message.GetMessage(sessionId, terminalId, _
                                    "WebFunction", CStr(_ErrorHandle), String.Empty)
                _ErrorMessageInfo = message.MessageInfo
                Call DisConnectCache(terminalId)
                If message IsNot Nothing Then
                    message = Nothing
                End If
            End If
        End If

        If writeLog IsNot Nothing Then
            writeLog = Nothing
        End If

        Return conCache

    End Function

    '--------------------------------------------------------------------------
    '   Cache切断
    '   Cacheオブジェクトをリリースする
    '--------------------------------------------------------------------------
    Public Sub DisConnectCache(ByVal terminalId As String)

        Dim writeLog As New LogFileFunction()

        'Cache Factoryの切断とリリース
        If Not _Factory Is Nothing Then
            ' Disconnect has to run before the COM object is released, because after
            ' FinalReleaseComObject the object can no longer be called. With no factory this block
            ' is skipped and only the fields are cleared.
            _Factory.Disconnect()
            ReleaseObject(_Factory)
            _Factory = Nothing
            ' Logged before the fields below are emptied, so the entry still names the server,
            ' port and namespace being closed.
            writeLog.WriteLog(terminalId, _
                              LogFileFunction.LogType.TraceLog, "CacheFunction", _
                              "DisConnectCache", "切断:" + _ServerName + _
                                                 "[" + _PortNo + "]" + _
                                                 ":" + _NameSpace)
        End If

        If writeLog IsNot Nothing Then
            writeLog = Nothing
        End If

        'Cache情報をクリア
        _ServerName = String.Empty
        _PortNo = String.Empty
        _NameSpace = String.Empty

    End Sub

#End Region

#Region "オブジェクト解放処理"

    '-------------------------------------------------------------------------------
    '   オブジェクトの解放処理
    '   対象のオブジェクトを解放する
    '-------------------------------------------------------------------------------
    Public Sub ReleaseObject(ByVal targetObject As Object)

        ' FinalReleaseComObject drops the runtime wrapper's reference count to zero at once. It
        ' throws for objects that are not COM objects, and any such exception is ignored here.
        Try
            'targetObjectが生成されている場合、解放する
            If Not targetObject Is Nothing Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(targetObject)
            End If
        Catch ex As Exception
            'オブジェクトが解放できなかった場合何もしない
        Finally
            targetObject = Nothing
        End Try
    End Sub

    '-------------------------------------------------------------------------------
    '   オブジェクトの解放処理
    '   対象のResultSetオブジェクトを解放する
    '   ResultSetオブジェクトの場合、解放処理を明示的に行わないと
    '   データベースのトランザクションをロックし続け、処理が滞るため
    '   本処理を実行、解放されていないResultSetが解放される
    '-------------------------------------------------------------------------------
    Public Sub ReleaseObject(ByVal targetResultSet As CacheActiveX.ResultSet)

        ' Same pattern as the Object overload, typed so ResultSet arguments bind to this overload.
        Try
            'targetResultSetに値が設定されていれば、解放する
            If Not targetResultSet Is Nothing Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(targetResultSet)
            End If
        Catch ex As Exception
            'オブジェクトが解放できなかった場合何もしない
        Finally
            targetResultSet = Nothing
        End Try

    End Sub

    '-------------------------------------------------------------------------------
    '   オブジェクトの解放処理
    '   対象のSyslistオブジェクトを解放する
    '   Syslistオブジェクトの場合、解放処理を明示的に行わないと
    '   データベースのトランザクションをロックし続け、処理が滞るため
    '   本処理を実行、解放されていないSyslistが解放される
    '-------------------------------------------------------------------------------
    Public Sub ReleaseObject(ByVal targetSysList As CacheActiveX.Syslist)

        ' Same pattern as the Object overload, typed so Syslist arguments bind to this overload.
        Try
            'targetSysListに値が設定されていれば、解放する
            If Not targetSysList Is Nothing Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(targetSysList)
            End If
        Catch ex As Exception
            'オブジェクトが解放できなかった場合何もしない
        Finally
            targetSysList = Nothing
        End Try

    End Sub
#End Region

#Region "##ランタイムプロパティ"

    '-------------------------------------------------------
    ' pcodeの変更によりプロパティが参照できない WebCommon.xmlより取得に変更
    Private Sub GetProfileInfo()

        Dim fncProfile As New WebFunction.XmlFileFunction
        Dim writeLog As New LogFileFunction()
        Dim logFolder As String
        Dim commonFolder As String

        'デプロイフォルダー
        If HttpContext.Current Is Nothing Then
            ' Outside a web request, the application base directory is used instead of the bin
            ' folder.
            logFolder = AppDomain.CurrentDomain.BaseDirectory
        Else
            ' In a web request, the application root is mapped to disk and bin is appended.
            logFolder = HttpContext.Current.Server.MapPath(HttpContext.Current.Request.ApplicationPath)
            logFolder = System.IO.Path.Combine(logFolder, "bin")
        End If

        ' Goes two levels up from that folder. Example: C:\sites\App\bin gives C:\sites, so the
        ' file read is C:\sites\WebCommon\Settings\WebCommon.xml.
        commonFolder = IO.Path.Combine(IO.Directory.GetParent(IO.Directory.GetParent(logFolder).ToString).ToString, "WebCommon\Settings")

        fncProfile.FilePath = System.IO.Path.Combine(commonFolder, "WebCommon.xml")

        'サーバー
        _ServerName = fncProfile.GetStringValue("Connect", "ServerName", "127.0.0.1")
        'ポート
        _PortNo = fncProfile.GetStringValue("Connect", "PortNo", "1972")
        'ネームスペース
        _NameSpace = fncProfile.GetStringValue("Connect", "NameSpace", "WATATUMI")

        'ライセンスモード
        licenseIdMode = fncProfile.GetIntValue("Connect", "LicenseID", 1)

        ' Retry and SleepTime drive the loop in ConnectCache; SleepTime is in milliseconds, as
        ' Thread.Sleep expects.
        retryCount = fncProfile.GetIntValue("Connect", "Retry", 3)
        sleepTime = fncProfile.GetIntValue("Connect", "SleepTime", 3000)

        _NatMode = fncProfile.GetStringValue("Connect", "NatMode", "0")

        If fncProfile IsNot Nothing Then
            fncProfile = Nothing
        End If
        If writeLog IsNot Nothing Then
            writeLog = Nothing
        End If

    End Sub

    '-----------------------------------------------------------------------
    '   ライセンスを消費してCacheにログインする
    '-----------------------------------------------------------------------
    '   ログインする
    '   Cache初期設定が始まる前にライセンスの消費を行う
    '-----------------------------------------------------------------------
    Private Function LicenseLogin(ByVal sessionId As String, ByVal terminalId As String) As Boolean
        ' Declared as Object, so the LicenseLogin call below is resolved at run time on whatever
        ' Static returns.
        Dim cmLicense As Object = Nothing
        Dim writeLog As LogFileFunction
        Dim result As Integer
        LicenseLogin = False

        writeLog = New LogFileFunction
        Try
            'セッションIDが設定されているかチェックする
            If sessionId Is Nothing Then
                ' A missing session returns False without touching _ErrorHandle, so the UnConnect
                ' that ConnectCache set for the pass stays.
                Return False
            ElseIf sessionId.Length = 0 Then
                Return False
            End If
            ' Needs an open _Factory; ConnectCache calls this only after Connect returned True.
            cmLicense = _Factory.Static("Cm.License")
            result = cmLicense.LicenseLogin(sessionId, licenseIdMode)
            ' Zero from the license call means success. Any other value is reported as LicenseOver
            ' and logged with the session and license mode.
            If result = 0 Then
                LicenseLogin = True
            Else
                _ErrorHandle = ErrorStatus.LicenseOver
                writeLog.WriteLog(terminalId, LogFileFunction.LogType.TraceLog,
                                       "CacheFunction", "LicenseLogin", "ﾗｲｾﾝｽｵｰﾊﾞ:" + sessionId + " / " + licenseIdMode.ToString)
            End If
        Catch ex As Exception
            LicenseLogin = False
            ' Exceptions, such as a failing late-bound call, count as UnConnect rather than
            ' LicenseOver.
            _ErrorHandle = ErrorStatus.UnConnect
            writeLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog,
                                       "CacheFunction", "LicenseLogin", ex.ToString)
        Finally
            ' Runs on every path, including the early returns; ReleaseObject does nothing when
            ' cmLicense is still Nothing.
            ReleaseObject(cmLicense)
            If writeLog IsNot Nothing Then
                writeLog = Nothing
            End If
        End Try
        Return LicenseLogin

    End Function

#End Region

#Region "Imサーバー用Cache設定"

    Public Property ImServerName() As String
        Get
            Return _ImServerName
        End Get
        Set(ByVal value As String)
            _ImServerName = value
        End Set
    End Property

    Public Property ImPortNo() As String
        Get
            Return _ImPortNo
        End Get
        Set(ByVal value As String)
            _ImPortNo = value
        End Set
    End Property

    Public Property ImNameSpace() As String
        Get
            Return _ImNameSpace
        End Get
        Set(ByVal value As String)
            _ImNameSpace = value
        End Set
    End Property

    Public Property ImRetryCount() As String
        Get
            Return _ImRetryCount
        End Get
        Set(ByVal value As String)
            _ImRetryCount = value
        End Set
    End Property

    Public Property ImSleepTime() As String
        Get
            Return _ImSleepTime
        End Get
        Set(ByVal value As String)
            _ImSleepTime = value
        End Set
    End Property

    Public Property ImLicenseMode() As String
        Get
            Return _ImLicenseMode
        End Get
        Set(ByVal value As String)
            _ImLicenseMode = value
        End Set
    End Property

    ''' <summary>
    ''' A second factory, connected and released separately from Factory, so both connections can be
    ''' open at once.
    ''' </summary>
    Public Property ImFactory() As CacheActiveX.Factory
        Get
            Return _ImFactory
        End Get
        Set(ByVal value As CacheActiveX.Factory)
            _ImFactory = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the ImConnect section of the same WebCommon.xml that GetProfileInfo locates, then
    ''' tries to connect and license-login. Unlike ConnectCache, it never changes ErrorHandle or
    ''' ErrorMessageInfo, and it only logs exceptions.
    ''' </summary>
    Public Function ImConnectCache(ByVal sessionId As String, ByVal terminalId As String) As Boolean

        ImConnectCache = False

        Dim logFolder As String = String.Empty
        Dim commonFolder As String
        Dim writeLog As LogFileFunction
        Dim result As Integer = 0
        Dim license As Object = Nothing
        Dim fncProfile As New WebFunction.XmlFileFunction

        writeLog = New LogFileFunction()
        Try
            'デプロイフォルダー
            If HttpContext.Current Is Nothing Then
                logFolder = AppDomain.CurrentDomain.BaseDirectory
            Else
                logFolder = HttpContext.Current.Server.MapPath(HttpContext.Current.Request.ApplicationPath)
                logFolder = IO.Path.Combine(logFolder, "bin")
            End If

            commonFolder = IO.Path.Combine(IO.Directory.GetParent(IO.Directory.GetParent(logFolder).ToString).ToString, "WebCommon\Settings")

            fncProfile.FilePath = IO.Path.Combine(commonFolder, "WebCommon.xml")

            'サーバー
            ImServerName = fncProfile.GetStringValue("ImConnect", "ServerName", "127.0.0.1")
            'ポート
            ImPortNo = fncProfile.GetStringValue("ImConnect", "PortNo", "1972")
            'ネームスペース
            ImNameSpace = fncProfile.GetStringValue("ImConnect", "NameSpace", "ManGoIm")

            ' The integer reads are stored in String properties by implicit conversion, so 3
            ' becomes "3"; CInt turns them back into numbers in the loop.
            ImLicenseMode = fncProfile.GetIntValue("ImConnect", "LicenseID", 1)
            ImRetryCount = fncProfile.GetIntValue("ImConnect", "Retry", 3)
            ImSleepTime = fncProfile.GetIntValue("ImConnect", "SleepTime", 3000)

            'Cache接続パラメタ作成
            Dim connect As String = "cn_iptcp:" + ImServerName + "[" + ImPortNo + "]" + ":" + ImNameSpace

            ' The connection string is built once before the loop, so the clearing of the Im
            ' fields by ImDisConnectCache at the start of each pass does not change it.
            For i As Integer = 1 To CInt(ImRetryCount)

                '切断処理
                Call ImDisConnectCache(terminalId)

                'Cache Factoryの生成
                Me._ImFactory = New CacheActiveX.Factory
                Me._ImFactory.SetOption("IgnoreNullSQL", 1)

                'Cacheに接続
                If Me._ImFactory.Connect(connect) = True Then
                    ' The license call goes to a different class than in LicenseLogin, with
                    ' ImLicenseMode passed as a string through late binding.
                    license = Me._ImFactory.Static("Im.CommonLibrary")
                    result = license.LicenseLogin(sessionId, ImLicenseMode)
                    If result = 0 Then
                        ImConnectCache = True
                        'サーバー、ポート、ネームスペースの設定
                        writeLog.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "CacheFunction", _
                                            "ImConnectCache", "接続:" + ImServerName + "[" + ImPortNo + "]:" + ImNameSpace)
                        Exit For
                    End If
                End If

                ' Sleeps after every failed pass, including the last, as ConnectCache does.
                System.Threading.Thread.Sleep(CInt(ImSleepTime))

            Next

        Catch ex As Exception
            ' An exception ends the attempts, and the function returns False.
            writeLog.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, _
                               "CacheFunction", "ImConnectCache", ex.ToString)
        Finally
            ReleaseObject(license)
            If writeLog IsNot Nothing Then
                writeLog = Nothing
            End If
            If fncProfile IsNot Nothing Then
                fncProfile = Nothing
            End If
        End Try

        Return ImConnectCache

    End Function

    '--------------------------------------------------------------------------
    '   Cache-Imサーバー切断
    '   Cacheオブジェクトをリリースする
    '--------------------------------------------------------------------------
    Public Sub ImDisConnectCache(ByVal terminalId As String)

        Dim writeLog As New LogFileFunction()

        'Cache Factoryの切断とリリース
        If Not Me._ImFactory Is Nothing Then
            ' Mirrors DisConnectCache for the Im factory. It clears server, port and namespace but
            ' leaves the retry, sleep and license mode values in place.
            Me._ImFactory.Disconnect()
            ReleaseObject(Me._ImFactory)
            Me._ImFactory = Nothing
            writeLog.WriteLog(terminalId, _
                              LogFileFunction.LogType.TraceLog, "CacheFunction", _
                              "ImDisConnect", "切断:" + Me._ImServerName + _
                                                "[" + Me._ImPortNo + "]" + _
                                                ":" + Me._ImNameSpace)
        End If

        If writeLog IsNot Nothing Then
            writeLog = Nothing
        End If

        'Cache情報をクリア
        Me._ImServerName = String.Empty
        Me._ImPortNo = String.Empty
        Me._ImNameSpace = String.Empty

    End Sub

#End Region

End Class
