Imports System.Text
Imports System.Net
Imports System.IO
Imports WebFunction.LogFileFunction
Imports System.Runtime.InteropServices

Public Class WebClientFunction

#Region " member "
    ''' <summary>
    ''' Session and terminal ids are passed to every ConnectCache call; the terminal id is also the
    ''' key for every log line this class writes.
    ''' </summary>
    Private _SessionId As String
    Private _TerminalId As String
    ''' <summary>
    ''' May be Nothing when the instance is constructed; GetHttpSetting, GetFtpSetting and
    ''' CreateUpLoadJNL then create a CacheFunction, store it in this field and disconnect it again
    ''' in their Finally blocks.
    ''' </summary>
    Private CacheFunction As CacheFunction
    Private LogFileFunction As New LogFileFunction

    ''' <summary>
    ''' Set to True inside GetHttpSetting once the cache connection succeeds, before any value is
    ''' read, so a later read that throws still leaves it True and the defaults assigned up to that
    ''' point are kept without a reload.
    ''' </summary>
    Private _HttpSetting As Boolean = False
    Private _HttpRetry As Integer
    Private _HttpTimeout As Integer
    Private _HttpWaitTime As Integer
    Private _HttpAddress As String
    ''' <summary>
    ''' Lazily triggers the HTTP settings load on first read and ignores its result; if the cache
    ''' connection fails the flag stays False, this returns Nothing, and the next read tries again.
    ''' </summary>
    Public ReadOnly Property HttpAddress As String
        Get
            If _HttpSetting = False Then
                Call GetHttpSetting()
            End If
            Return _HttpAddress
        End Get
    End Property
    ''' <summary>
    ''' Same lazy-load rule as _HttpSetting, for the FTP group of fields below; it is set before any
    ''' FTP value is read.
    ''' </summary>
    Private _FtpSetting As Boolean = False
    Private _FtpServer As String
    ''' <summary>
    ''' Each FTP property below loads all FTP settings on its first read, so reading any one of them
    ''' fills every FTP field at once.
    ''' </summary>
    Public ReadOnly Property FtpServer As String
        Get
            If _FtpSetting = False Then
                Call GetFtpSetting()
            End If
            Return _FtpServer
        End Get
    End Property
    Private _FtpPort As String
    Public ReadOnly Property FtpPort As String
        Get
            If _FtpSetting = False Then
                Call GetFtpSetting()
            End If
            Return _FtpPort
        End Get
    End Property
    Private _FtpUserId As String
    Public ReadOnly Property FtpUserId As String
        Get
            If _FtpSetting = False Then
                Call GetFtpSetting()
            End If
            Return _FtpUserId
        End Get
    End Property
    Private _FtpPassword As String
    Public ReadOnly Property FtpPassword As String
        Get
            If _FtpSetting = False Then
                Call GetFtpSetting()
            End If
            Return _FtpPassword
        End Get
    End Property
    ''' <summary>
    ''' 0 selects active mode in UpLoadFile; any other value, including the default 1, selects
    ''' passive mode.
    ''' </summary>
    Private _FtpPassive As Integer
    Public ReadOnly Property FtpPassive As Integer
        Get
            If _FtpSetting = False Then
                Call GetFtpSetting()
            End If
            Return _FtpPassive
        End Get
    End Property
    ''' <summary>
    ''' Shared by the MKD loop and the STOR loop in UpLoadFile; a value of 0 or less skips both
    ''' loops, so folder creation fails and the upload returns False.
    ''' </summary>
    Private _FtpRetry As Integer
    Public ReadOnly Property FtpRetry As Integer
        Get
            If _FtpSetting = False Then
                Call GetFtpSetting()
            End If
            Return _FtpRetry
        End Get
    End Property
    Private _FtpTimeout As Integer
    Public ReadOnly Property FtpTimeout As Integer
        Get
            If _FtpSetting = False Then
                Call GetFtpSetting()
            End If
            Return _FtpTimeout
        End Get
    End Property
    Private _FtpWaitTime As Integer
    Public ReadOnly Property FtpWaitTime As Integer
        Get
            If _FtpSetting = False Then
                Call GetFtpSetting()
            End If
            Return _FtpWaitTime
        End Get
    End Property
#End Region

#Region "Publicメソッド"
    '*********************************
    '機能：コンストラクタ
    '引数：IN セッションID
    '　　：IN 端末ID
    '　　：IN キャッシュ
    '戻値：なし
    '機能説明：以降その値を使い回す
    '備考：
    '*********************************
    Public Sub New(ByVal sessionId As String, ByVal terminalId As String, ByVal CacheFunction As CacheFunction)
        ' The ids are kept unchanged and reused for each later cache connection and log entry.
        _SessionId = sessionId
        _TerminalId = terminalId
        Me.CacheFunction = CacheFunction
    End Sub

    '*********************************
    '機能：IIS上に格納されているファイルをクライアントのローカルディスクにダウンロードする
    '引数：
    '　　：
    '戻値：
    '機能説明：
    '備考：
    '*********************************
    Public Function DownLoadFile(ByVal remoteFileName As String, ByVal localFileName As String) As Boolean
        ' Starts False so that an Exit Function after a failed settings load returns False.
        DownLoadFile = False
        Dim RetStatus As Boolean = False

        If _HttpSetting = False Then
            If GetHttpSetting() = False Then
                Exit Function
            End If
        End If

        'ダウンロードはリトライ方式
        '引数HTTPサーバーのアドレスだが設定ファイルに持つようにする
        For intCnt As Integer = 1 To _HttpRetry
            Try
                LogFileFunction.WriteLog(_TerminalId, LogType.InfoLog, "WebClientFunction", "DownLoadFile", intCnt.ToString & "回目 " & remoteFileName & " → " & localFileName)
                ' Empty user name and password, showUI False, _HttpTimeout as the connection
                ' timeout in milliseconds (default 1000), and True to overwrite an existing local
                ' file.
                My.Computer.Network.DownloadFile(remoteFileName, localFileName, String.Empty, String.Empty, False, _HttpTimeout, True)
                RetStatus = True
                Exit For
            Catch exTime As TimeoutException
                ' Only a TimeoutException leads to another try, after _HttpWaitTime milliseconds;
                ' with the default _HttpRetry of 1 there is no second try.
                LogFileFunction.WriteLog(_TerminalId, LogType.InfoLog, "WebClientFunction", "DownLoadFile", "タイムアウト:" & _HttpTimeout & " " & exTime.Message & " " & exTime.ToString)
                Threading.Thread.Sleep(_HttpWaitTime)
            Catch ex As Exception
                ' Any other failure stops retrying at once and the method returns False.
                LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "DownLoadFile", ex.ToString)
                Exit For
            End Try
        Next
        ' True only when a DownloadFile call returned without throwing; a retry count of 0 or less
        ' skips the loop and gives False.
        Return RetStatus

    End Function

    '*********************************
    '機能：FTPサーバーにファイルをアップロードする
    '引数：In ローカルファイル名
    '　　：IN リモートファイル名
    '戻値：
    '機能説明：
    '備考：
    '*********************************
    Public Function UpLoadFile(ByVal localFileName As String, ByVal remoteFileName As String) As Boolean
        UpLoadFile = False
        Dim RetStatus As Boolean = False

        ' Settings must be loaded before the credential and the URLs below are built from the FTP
        ' fields.
        If _FtpSetting = False Then
            If GetFtpSetting() = False Then
                Exit Function
            End If
        End If

        Dim NetWorkCredential As New NetworkCredential(_FtpUserId, _FtpPassword)
        Dim FtpWebRequest As FtpWebRequest
        Dim FtpWebResponse As FtpWebResponse = Nothing
        Dim Stream As Stream = Nothing
        Dim Buffer As Byte()
        Dim ReadSize As Integer
        Dim FileStream As FileStream = Nothing


        Dim ExistDirectory As Boolean = False
        Dim NewDirectory As String

        '添付ファイル名に含まれるフォルダが存在するか確認
        Dim strFolders() As String = remoteFileName.Split("/"c)
        ' remoteFileName is appended right after the port, so it must begin with "/" (as
        ' GetFTPPath output does) for the URL to be well formed.
        Dim strRemoteFileName As String = "ftp://" & _FtpServer & ":" & _FtpPort & remoteFileName
        NewDirectory = "ftp://" & _FtpServer & ":" & _FtpPort & "/"
        For i As Integer = 1 To strFolders.Length - 2
            ' Assumed to exist until the NLST listing reports otherwise; a listing that succeeds
            ' keeps it True.
            ExistDirectory = True
            NewDirectory &= strFolders(i) & "/"
            Try
                FtpWebRequest = CType(WebRequest.Create(NewDirectory), FtpWebRequest)
                FtpWebRequest.Proxy = Nothing
                FtpWebRequest.Credentials = NetWorkCredential
                FtpWebRequest.Method = "NLST"
                FtpWebResponse = CType(FtpWebRequest.GetResponse(), FtpWebResponse)
            Catch ex_web As WebException
                If ex_web.Status = WebExceptionStatus.ProtocolError Then
                    Dim response As FtpWebResponse = CType(ex_web.Response, FtpWebResponse)
                    ' Only an FTP 550 reply (ActionNotTakenFileUnavailable) is read as "folder
                    ' missing"; it clears the flag so the MKD loop below runs.
                    If response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                        ExistDirectory = False
                    End If
                End If
                ' Any other WebException leaves the flag True, so it is logged and the upload is
                ' abandoned.
                If ExistDirectory Then
                    '他のエラーならエラーログ、return
                    LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "UpLoadFile", ex_web.ToString)
                    Return False
                End If
            Catch ex As Exception
                LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "UpLoadFile", ex.ToString)
                Return False
            Finally
                ' Closed in every case so a successful listing does not keep the FTP connection
                ' open before the next request.
                If FtpWebResponse IsNot Nothing Then
                    FtpWebResponse.Close()
                    FtpWebResponse = Nothing
                End If
                FtpWebRequest = Nothing
            End Try

            'ファイル名に含まれるフォルダなし
            If ExistDirectory = False Then
                'フォルダ新規作成
                For intCnt As Integer = 1 To _FtpRetry
                    Try
                        ' Creates the missing folder with MKD; parent folders were handled by
                        ' earlier passes, so each pass creates only one level.
                        FtpWebRequest = CType(WebRequest.Create(NewDirectory), FtpWebRequest)
                        FtpWebRequest.Proxy = Nothing
                        FtpWebRequest.Credentials = NetWorkCredential
                        FtpWebRequest.Method = "MKD"
                        FtpWebResponse = CType(FtpWebRequest.GetResponse(), FtpWebResponse)
                        ' Set only after the server accepted MKD; if every try times out the flag
                        ' stays False and the check below ends the upload.
                        ExistDirectory = True

                        Exit For
                    Catch exTime As TimeoutException
                        Threading.Thread.Sleep(_FtpWaitTime)
                    Catch ex As Exception
                        LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "UpLoadFile", ex.ToString)
                        Return False
                    Finally
                        If FtpWebResponse IsNot Nothing Then
                            FtpWebResponse.Close()
                            FtpWebResponse = Nothing
                        End If
                        FtpWebRequest = Nothing
                    End Try
                Next
            End If
            'フォルダ作成に失敗時、終了
            If ExistDirectory = False Then
                ' The logged directory is the one that could not be confirmed or created.
                LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "UpLoadFile", "ﾃﾞｨﾚｸﾄﾘ作成失敗:" & NewDirectory)
                Return False
            End If
        Next

        ' A 1024-byte buffer is used to copy the local file to the request stream in chunks, so
        ' large files are never held in memory at once.
        Buffer = New Byte(1023) {}
        'アップロードはリトライ方式
        For iCnt As Integer = 1 To _FtpRetry
            ' Each try builds a fresh request, because an FtpWebRequest cannot be sent twice.
            Try
                LogFileFunction.WriteLog(_TerminalId, LogType.InfoLog, "WebClientFunction", "UpLoadFile", iCnt.ToString & "回目 " & localFileName & " → " & strRemoteFileName)
                FtpWebRequest = CType(WebRequest.Create(strRemoteFileName), FtpWebRequest)
                FtpWebRequest.Proxy = Nothing
                FtpWebRequest.Credentials = NetWorkCredential
                FtpWebRequest.Method = "STOR"
                FtpWebRequest.KeepAlive = False
                ' UseBinary = True asks FtpWebRequest for a binary (TYPE I) transfer, so the bytes
                ' arrive unchanged.
                FtpWebRequest.UseBinary = True

                ' _FtpPassive comes from the "FTP"/"PASSIVE" setting; only 0 turns passive mode
                ' off.
                If _FtpPassive = 0 Then
                    FtpWebRequest.UsePassive = False
                Else
                    FtpWebRequest.UsePassive = True
                End If

                ' Timeout in milliseconds; the default from GetFtpSetting is 45000.
                FtpWebRequest.Timeout = _FtpTimeout

                ' The local file is opened after the request stream, for reading only, from the
                ' start on each try.
                Stream = FtpWebRequest.GetRequestStream
                FileStream = New FileStream(localFileName, FileMode.Open, FileAccess.Read)
                Do
                    ReadSize = FileStream.Read(Buffer, 0, Buffer.Length)
                    If 0 = ReadSize Then
                        Exit Do
                    End If
                    Stream.Write(Buffer, 0, ReadSize)
                Loop
                ' Both streams are closed before GetResponse so that the upload data is complete
                ' and the response carries the server's final status.
                FileStream.Close()
                Stream.Close()

                FtpWebResponse = CType(FtpWebRequest.GetResponse(), FtpWebResponse)
                ' Runs only after the STOR reply was received; its own errors are logged inside it
                ' and do not change the result of the upload.
                CreateUpLoadJNL(remoteFileName)
                RetStatus = True
                Exit For
            Catch exTime As TimeoutException
                ' A timeout waits _FtpWaitTime milliseconds and then tries again; the Finally
                ' below closes the streams first.
                Threading.Thread.Sleep(_FtpWaitTime)
            Catch ex As Exception
                ' Any other failure, such as a missing local file or a rejected STOR, ends the
                ' upload with False and no further tries.
                LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "UpLoadFile", ex.ToString)
                Return False
            Finally
                ' Runs on success, timeout and error alike, so a retry never reuses a stream from
                ' a failed try.
                If FileStream IsNot Nothing Then
                    FileStream.Close()
                    FileStream = Nothing
                End If
                If Stream IsNot Nothing Then
                    Stream.Close()
                    Stream = Nothing
                End If
                If FtpWebResponse IsNot Nothing Then
                    FtpWebResponse.Close()
                    FtpWebResponse = Nothing
                End If
            End Try
        Next
        ' True only when STOR completed on some try; if all tries time out it stays False.
        Return RetStatus
    End Function

    ''' <summary>
    ''' address is the full upload URL chosen by the caller; only the retry, wait and logging
    ''' settings come from the HTTP settings.
    ''' </summary>
    Public Function UpLoadFileHTTP(ByVal localFileName As String, ByVal address As String) As Boolean
        UpLoadFileHTTP = False
        Dim RetStatus As Boolean = False

        ' Loading settings here supplies _HttpRetry and _HttpWaitTime; the upload call itself uses
        ' no configured timeout.
        If _HttpSetting = False Then
            If GetHttpSetting() = False Then
                Exit Function
            End If
        End If

        'アップロードはリトライ方式
        'HTTPサーバーへのアドレスは設定ファイルのサーバー名　＋　部位を取得するようにする
        For intCnt As Integer = 1 To _HttpRetry
            Try
                LogFileFunction.WriteLog(_TerminalId, LogType.InfoLog, "WebClientFunction", "UpLoadFileHTTP", intCnt.ToString & "回目 " & address & " → " & localFileName)
                ' Sends the local file to address with My.Computer.Network.UploadFile, without
                ' credentials or a configured timeout.
                My.Computer.Network.UploadFile(localFileName, address)
                RetStatus = True
                Exit For
            Catch exTime As TimeoutException
                ' Only a timeout is retried; any other exception logs and stops, so the method
                ' returns False.
                Threading.Thread.Sleep(_HttpWaitTime)
            Catch ex As Exception
                LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "UpLoadFileHTTP", ex.ToString)
                Exit For
            End Try
        Next
        ' True only when UploadFile returned without throwing on some try.
        Return RetStatus


    End Function

#End Region

#Region "Privateメソッド"

    '*********************************
    '機能：HTTP接続設定情報セット
    '引数：なし
    '戻値：
    '機能説明：
    '備考：
    '*********************************
    Private Function GetHttpSetting() As Boolean
        ' Starts False, so the Catch path and an early Return both report failure.
        GetHttpSetting = False
        Dim bRelease As Boolean = False
        Dim CacheObj As Object = Nothing
        Try
            'キャッシュオブジェクト取得
            If CacheFunction Is Nothing Then
                ' bRelease marks a connection opened here, which the Finally block must close; a
                ' connection already open on a supplied CacheFunction is left open.
                bRelease = True
                CacheFunction = New CacheFunction
                If Not CacheFunction.ConnectCache(_SessionId, _TerminalId) Then
                    Return False
                End If
            Else
                If CacheFunction.Factory Is Nothing Then
                    bRelease = True
                    If Not CacheFunction.ConnectCache(_SessionId, _TerminalId) Then
                        Return False
                    End If
                End If
            End If

            ' Flag set before the defaults below, so a later CInt failure on a non-numeric setting
            ' keeps the defaults assigned so far and is not retried on the next call.
            _HttpSetting = True
            'デフォルト設定
            _HttpRetry = 1
            _HttpWaitTime = 500
            _HttpTimeout = 1000

            '返却変数
            _HttpAddress = String.Empty
            Dim wRet As String = String.Empty
            Dim wServerAddress As String = String.Empty

            'ｻｰﾊﾞｰ名取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetServerNameARP(CacheFunction.NatMode)
            If wRet <> "" Then
                wServerAddress = wRet
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'ポート取得
            Dim wPort As String = String.Empty
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetServerPortARP(CacheFunction.NatMode)
            If wRet <> "" Then
                wPort = wRet
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'HTTPのアドレスセット
            If wServerAddress <> String.Empty Then
                _HttpAddress = "http://" & wServerAddress & ":" & wPort
            End If

            'ﾘﾄﾗｲ取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("HTTP", "MAXRETRY")
            If wRet <> "" Then
                ' CInt throws on text that is not numeric; the Catch then logs and the method
                ' returns False.
                _HttpRetry = CInt(wRet)
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'リトライ間隔取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("HTTP", "WAITTIME")
            If wRet <> "" Then
                _HttpWaitTime = CInt(wRet)
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'タイムアウト取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("HTTP", "TIMEOUT")
            If wRet <> "" Then
                _HttpTimeout = CInt(wRet)
            End If
            CacheFunction.ReleaseObject(CacheObj)

            Return True
        Catch ex As Exception
            LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "GetHttpSetting", ex.ToString)
        Finally
            ' Releases whatever object the last step held if an exception left it unreleased, then
            ' closes a connection that this method opened.
            CacheFunction.ReleaseObject(CacheObj)
            If bRelease Then
                CacheFunction.DisConnectCache(_TerminalId)
            End If
        End Try
        Return GetHttpSetting
    End Function

    '*********************************
    '機能：FTP接続設定情報セット
    '引数：なし
    '戻値：
    '機能説明：
    '備考：
    '*********************************
    Private Function GetFtpSetting() As Boolean
        ' Mirrors GetHttpSetting with the FTP defaults and the FTP section of the settings.
        GetFtpSetting = False
        Dim bRelease As Boolean = False
        Dim CacheObj As Object = Nothing
        Try
            'キャッシュオブジェクト取得
            If CacheFunction Is Nothing Then
                bRelease = True
                CacheFunction = New CacheFunction
                If Not CacheFunction.ConnectCache(_SessionId, _TerminalId) Then
                    Return False
                End If
            Else
                If CacheFunction.Factory Is Nothing Then
                    bRelease = True
                    If Not CacheFunction.ConnectCache(_SessionId, _TerminalId) Then
                        Return False
                    End If
                End If
            End If

            ' Set before the defaults and reads, so the same partial-load rule as in
            ' GetHttpSetting applies.
            _FtpSetting = True
            'デフォルト値設定
            _FtpServer = String.Empty
            _FtpPort = String.Empty
            _FtpUserId = String.Empty
            _FtpPassword = String.Empty
            _FtpPassive = 1                 'パッシブはデフォルトONとする
            _FtpRetry = 3
            ' Defaults: passive mode on, three tries, 45000 ms timeout and 500 ms between tries,
            ' each replaced only by a non-blank setting.
            _FtpTimeout = 45000
            _FtpWaitTime = 500

            Dim wRet As String = String.Empty

            'ﾎｽﾄ名取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            ' The FTP host uses the same server-name lookup as HTTP; only the port lookup differs.
            wRet = CacheObj.GetServerNameARP(CacheFunction.NatMode)
            If wRet <> "" Then
                _FtpServer = wRet
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'ポート取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetServerPortARPFTP(CacheFunction.NatMode)
            If wRet <> "" Then
                _FtpPort = wRet
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'ユーザー取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("FTP", "USER")
            If wRet <> "" Then
                _FtpUserId = wRet
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'パスワード取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("FTP", "PASSWORD")
            If wRet <> "" Then
                _FtpPassword = wRet
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'パッシブ設定取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("FTP", "PASSIVE")
            If wRet <> "" Then
                ' CInt of a non-numeric value throws, ending the load with False through the
                ' Catch.
                _FtpPassive = CInt(wRet)
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'ﾘﾄﾗｲ取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("FTP", "MAXRETRY")
            If wRet <> "" Then
                _FtpRetry = CInt(wRet)
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'リトライ間隔取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("FTP", "WAITTIME")
            If wRet <> "" Then
                _FtpWaitTime = CInt(wRet)
            End If
            CacheFunction.ReleaseObject(CacheObj)

            'タイムアウト取得
            CacheObj = CacheFunction.Factory.Static("SysEnv.ImageServer")
            wRet = CacheObj.GetSettingValue("FTP", "TIMEOUT")
            If wRet <> "" Then
                _FtpTimeout = CInt(wRet)
            End If
            CacheFunction.ReleaseObject(CacheObj)

            Return True
        Catch ex As Exception
            LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "GetHttpSetting", ex.ToString)
        Finally
            ' Same cleanup as in GetHttpSetting: release any held object, then disconnect only a
            ' connection opened here.
            CacheFunction.ReleaseObject(CacheObj)
            If bRelease Then
                CacheFunction.DisConnectCache(_TerminalId)
            End If
        End Try
        Return GetFtpSetting
    End Function

    '*********************************
    '機能：ﾘﾓｰｽﾄ転送JNLデータ作成
    '引数：remoteFileName -- ファイル送信名
    '戻値：なし
    '機能説明：
    '備考：
    '*********************************
    Private Sub CreateUpLoadJNL(ByVal remoteFileName As String)

        ' bRelease follows the same ownership rule as in the settings methods.
        Dim bRelease As Boolean = False
        Dim ResultObject As Object = Nothing
        Try
            'キャッシュオブジェクト取得
            If CacheFunction Is Nothing Then
                bRelease = True
                CacheFunction = New CacheFunction
                If Not CacheFunction.ConnectCache(_SessionId, _TerminalId) Then
                    Exit Sub
                End If
            Else
                If CacheFunction.Factory Is Nothing Then
                    bRelease = True
                    If Not CacheFunction.ConnectCache(_SessionId, _TerminalId) Then
                        Exit Sub
                    End If
                End If
            End If

            ResultObject = CacheFunction.Factory.Static("Nt.UploadData")

            ' Passes the remote name as given to UpLoadFile, not the full ftp URL.
            Dim OutInt As Integer = ResultObject.MakeData(remoteFileName)

            CacheFunction.ReleaseObject(ResultObject)
        Catch ex As Exception
            ' Errors are only logged, so a failure here never reaches the caller of UpLoadFile.
            LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "CreateUpLoadJNL", ex.ToString)
        Finally
            CacheFunction.ReleaseObject(ResultObject)
            If bRelease Then
                CacheFunction.DisConnectCache(_TerminalId)
            End If
        End Try
    End Sub

    '*********************************
    '機能：FTP相対パスを取得する
    '引数：IN　パスを取得する内容を指定する文字列
    '戻値：IN　相対パス
    '機能説明：
    '備考：
    '*********************************
    Public Function GetFTPPath(ByVal piImageType As Integer, Optional ByVal piPatientId As String = "",
                            Optional ByVal piKey1 As String = "", Optional ByVal piKey2 As String = "",
                            Optional ByVal piKey3 As String = "", Optional ByVal piFileName As String = "") As String
        ' Empty is also the result on any exception, for example when Nothing is passed for one of
        ' the optional strings and its Length is read.
        GetFTPPath = String.Empty

        'パス文字列作成領域
        Dim strPath As New System.Text.StringBuilder

        Try
            '領域定義
            strPath.Length = 0

            'ｻｲﾄ：年月
            strPath.Append("/" & GetSite())

            '根
            strPath.Append("/" & GetImageServerRoot(piImageType))

            '患者IDﾌｪﾙﾀﾞ
            If piPatientId.Length > 0 Then
                ' The last three characters of the patient id form a grouping folder above the
                ' id's own folder; an id shorter than three characters is used whole by Right.
                strPath.Append("/" & Right(piPatientId, 3))
                '患者ID
                strPath.Append("/" & piPatientId)
            End If

            ' Keys nest: piKey2 is used only when piKey1 is present and piKey3 only when piKey2 is
            ' present. Example: patient "1234567", key1 "K1", file "a.jpg" give
            ' "/<yyyyMM>/<root>/567/1234567/K1/a.jpg".
            If piKey1.Length > 0 Then
                strPath.Append("/" & piKey1)

                If piKey2.Length > 0 Then
                    strPath.Append("/" & piKey2)

                    If piKey3.Length > 0 Then
                        strPath.Append("/" & piKey3)
                    End If
                End If
            End If

            'ﾌｧｲﾙ名
            If piFileName.Length > 0 Then
                strPath.Append("/" & piFileName)
            End If
            GetFTPPath = strPath.ToString

        Catch ex As Exception
            LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "GetFTPPath", ex.ToString)
            GetFTPPath = String.Empty

        Finally
            strPath = Nothing
        End Try

    End Function

    '*********************************
    '機能：HTTP相対パスを取得する
    '引数：IN　パスを取得する内容を指定する文字列
    '戻値：IN　相対パス
    '機能説明：
    '備考：
    '*********************************
    Public Function GetHTTPPath(ByVal piImageType As Integer, Optional ByVal piPatientId As String = "",
                            Optional ByVal piKey1 As String = "", Optional ByVal piKey2 As String = "",
                            Optional ByVal piKey3 As String = "", Optional ByVal piFileName As String = "") As String
        ' Builds exactly the same path as GetFTPPath from the same arguments, including the empty
        ' result on any exception.
        GetHTTPPath = String.Empty

        'パス文字列作成領域
        Dim strPath As New System.Text.StringBuilder

        Try
            '領域定義
            strPath.Length = 0

            'ｻｲﾄ：年月
            strPath.Append("/" & GetSite())

            '根
            strPath.Append("/" & GetImageServerRoot(piImageType))

            '患者IDﾌｪﾙﾀﾞ
            If piPatientId.Length > 0 Then
                ' Same three-character grouping folder as in GetFTPPath.
                strPath.Append("/" & Right(piPatientId, 3))
                '患者ID
                strPath.Append("/" & piPatientId)
            End If

            If piKey1.Length > 0 Then
                strPath.Append("/" & piKey1)

                If piKey2.Length > 0 Then
                    strPath.Append("/" & piKey2)

                    If piKey3.Length > 0 Then
                        strPath.Append("/" & piKey3)
                    End If
                End If
            End If

            'ﾌｧｲﾙ名
            If piFileName.Length > 0 Then
                strPath.Append("/" & piFileName)
            End If
            ' The leading "/" lets the result be appended directly after the HTTP address.
            GetHTTPPath = strPath.ToString

        Catch ex As Exception
            LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "GetHTTPPath", ex.ToString)
            GetHTTPPath = String.Empty

        Finally
            strPath = Nothing
        End Try

    End Function

    '*********************************
    '機能：サイト（年月）文字列を返す
    '引数：
    '戻値：
    '機能説明：
    '備考：
    '*********************************
    Private Function GetSite() As String

        '実行日を年月で切り抜き処理用
        Dim tdNow As String = DateTime.Now.ToString("yyyyMMdd")
        ' Takes the first six characters of the local date in yyyyMMdd form, giving a year-month
        ' string in yyyyMM form.
        GetSite = Mid(tdNow, 1, 6)

    End Function

    '*********************************
    '機能：画像ファイル格納部位の文字列を返す関数
    '引数：intImageType -- 画像種別
    '戻値：画像ファイル部位の文字列
    '機能説明：
    '備考：
    '*********************************
    Private Function GetImageServerRoot(ByVal intImageType As Integer) As String

        ' Uses its own CacheFunction, separate from the field, and always disconnects it. A failed
        ' connect or any exception (which is logged) yields "0", so the path then contains "/0" as
        ' its root.
        Dim LogFileFunction As New LogFileFunction
        ' The log and cache objects here are locals that hide the class fields of the same names.
        Dim CacheFunction As New CacheFunction
        Dim intResult As Integer = 0
        Dim ResultObject As Object = Nothing
        Dim SyslistObj As CacheActiveX.Syslist = Nothing

        Try
            'キャッシュオブジェクト取得
            If Not CacheFunction.ConnectCache(_SessionId, _TerminalId) Then
                Exit Try
            End If

            ' The list carries "ROOT" followed by the image type, in that order, as the query for
            ' GetValue.
            SyslistObj = New CacheActiveX.Syslist()
            SyslistObj.Add("ROOT")
            SyslistObj.Add(intImageType)

            'キャッシュオブジェクト実行
            ResultObject = CacheFunction.Factory.Static("SysEnv.ImageServer")
            ' The result is read as an Integer; GetImageServerRoot returns it as text with CStr.
            intResult = ResultObject.GetValue(_SessionId, _TerminalId, 1, SyslistObj)

        Catch ex As Exception
            '処理継続
            LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "GetImageServerRoot", ex.ToString)
        Finally
            ' Disconnects unconditionally, because the CacheFunction here is always created by
            ' this method.
            If CacheFunction IsNot Nothing Then CacheFunction.DisConnectCache(_TerminalId)
            If ResultObject IsNot Nothing Then CacheFunction.ReleaseObject(ResultObject)
            If SyslistObj IsNot Nothing Then CacheFunction.ReleaseObject(SyslistObj)
            LogFileFunction = Nothing
            CacheFunction = Nothing
        End Try

        Return CStr(intResult)

    End Function

    '*********************************
    '機能：ディレクトリ削除
    '引数：remoteDirectoryName -- 削除するディレクトリ
    '戻値：成否
    '機能説明：
    '備考：
    '*********************************
    Public Function DeleteRemoteDirectory(ByVal remoteDirectoryName As String) As Boolean
        ' Starts False so that a failed settings load or an exception before the request returns
        ' False.
        DeleteRemoteDirectory = False
        Dim strRemoteFileName As String = String.Empty
        Dim FtpWebResponse As FtpWebResponse = Nothing
        Dim FtpWebRequest As FtpWebRequest = Nothing
        Try
            If Not _FtpSetting Then
                If Not GetFtpSetting() Then
                    Exit Function
                End If
            End If

            Dim NetWorkCredential As New NetworkCredential(_FtpUserId, _FtpPassword)
            ' remoteDirectoryName must begin with "/", as it is appended right after the port.
            strRemoteFileName = "ftp://" & _FtpServer & ":" & _FtpPort & remoteDirectoryName
            FtpWebRequest = CType(WebRequest.Create(strRemoteFileName), FtpWebRequest)
            FtpWebRequest.Proxy = Nothing
            FtpWebRequest.Credentials = NetWorkCredential
            ' RMD removes only the named directory; the server decides whether a non-empty
            ' directory is refused.
            FtpWebRequest.Method = "RMD"
            Try
                ' A WebException from RMD, such as a missing directory, is logged under "Not
                ' Found:" and the method still goes on to return True.
                FtpWebResponse = CType(FtpWebRequest.GetResponse(), FtpWebResponse)
            Catch ex As WebException
                LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "Not Found:", strRemoteFileName)
            End Try
            ' True means the RMD request was made, whatever the server answered.
            DeleteRemoteDirectory = True
            Return DeleteRemoteDirectory

        Catch ex As Exception
            LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "DeleteRemoteDirectory", ex.ToString)
        Finally
            If Not FtpWebResponse Is Nothing Then
                FtpWebResponse.Close()
                FtpWebResponse = Nothing
            End If
            FtpWebRequest = Nothing
        End Try
        Return DeleteRemoteDirectory
    End Function


    ''' <summary>
    ''' Deletes each path in the array in turn with its own DELE request; each path must begin with
    ''' "/".
    ''' </summary>
    Public Function DeleteRemoteFile(ByVal remoteFileName() As String) As Boolean
        DeleteRemoteFile = False
        Dim strRemoteFileName As String = String.Empty
        Dim FtpWebResponse As FtpWebResponse = Nothing
        Dim NetWorkCredential As NetworkCredential = Nothing
        Dim FtpWebRequest As FtpWebRequest = Nothing

        Try
            If _FtpSetting = False Then
                If GetFtpSetting() = False Then
                    Exit Function
                End If
            End If
            NetWorkCredential = New NetworkCredential(_FtpUserId, _FtpPassword)

            ' An empty array sends no request and returns True; a Nothing array throws, which is
            ' logged and gives False.
            For index As Integer = 0 To remoteFileName.Length - 1
                strRemoteFileName = "ftp://" & _FtpServer & ":" & _FtpPort & remoteFileName(index)
                FtpWebRequest = CType(WebRequest.Create(strRemoteFileName), FtpWebRequest)
                FtpWebRequest.Proxy = Nothing
                FtpWebRequest.Credentials = NetWorkCredential
                FtpWebRequest.Method = "DELE"
                Try
                    ' Closed at once so each deletion releases its connection before the next
                    ' request.
                    FtpWebResponse = CType(FtpWebRequest.GetResponse(), FtpWebResponse)
                    FtpWebResponse.Close()
                    FtpWebResponse = Nothing
                Catch ex As WebException
                    ' A failed DELE for one path is logged and the loop goes on to the next path.
                    LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "Not Found:", strRemoteFileName)
                End Try
            Next

            ' True once every path has been attempted, even if some deletions failed and were only
            ' logged.
            DeleteRemoteFile = True
            Return DeleteRemoteFile
        Catch ex As Exception
            LogFileFunction.WriteLog(_TerminalId, LogType.ErrorLog, "WebClientFunction", "DeleteRemoteFile", ex.ToString)
        Finally
            ' Closes a response left open only if an exception struck between GetResponse and
            ' Close inside the loop.
            If Not FtpWebResponse Is Nothing Then
                FtpWebResponse.Close()
                FtpWebResponse = Nothing
            End If
            FtpWebRequest = Nothing
            If Not NetWorkCredential Is Nothing Then
                NetWorkCredential = Nothing
            End If
        End Try
        Return DeleteRemoteFile
    End Function
#End Region
End Class
