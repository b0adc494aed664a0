' Appends tab-separated entries to per-day log files through NLog, using settings read from a
' shared WebCommon.xml file. The constructor resolves the settings path, reads the save folder and
' the per-type on/off flags, and records the first IPv4 address and the machine name. WriteLog
' drops types that are switched off, builds the folder and file name, and then writes under a
' shared lock. Each write builds a new NLog configuration and file target and disposes the target
' when done, so no logger outlives a call.
Imports System.IO
Imports System.Web


Public Class LogFileFunction

#Region "定数"
    Const FILENAME_EXTENSION As String = "log"
    ''' <summary>
    ''' Fields are tab-separated, so WriteLog strips CR and LF from the message to keep each entry
    ''' on one line.
    ''' </summary>
    Const DELIMTER_CHR As String = vbTab
#End Region

#Region "列挙型"
    Public Enum LogType As Integer
        ErrorLog = 0
        TraceLog = 1
        OperationLog = 2
        ''' <summary>
        ''' InfoLog shares value 1 with TraceLog, so it is filtered by traceMode and tagged "TRC".
        ''' </summary>
        InfoLog = TraceLog
        DebugLog = 9
    End Enum
#End Region

#Region "変数"
    Private ServerName As String
    Private writePath As String
    ''' <summary>
    ''' All four flags start False, so if the constructor's Try fails before a flag is set, that log
    ''' type is suppressed by WriteLog.
    ''' </summary>
    Private operationMode As Boolean = False
    Private traceMode As Boolean = False
    Private errorMode As Boolean = False
    Private debugMode As Boolean = False

    ''' <summary>
    ''' Remains Nothing if no IPv4 address is found, and then the server IP column is written empty.
    ''' </summary>
    Private hostIPAddress As String
    ''' <summary>
    ''' Shared across all instances because NLog's LogManager.Configuration is global to the
    ''' process.
    ''' </summary>
    Private Shared ReadOnly WriteLock As New Object
#End Region

#Region "公開プロパティ"
#End Region

#Region "公開メソッド"

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Dim sPath As String
        Dim iOperationProfile As Integer
        Dim iTraceProfile As Integer
        Dim iErrorProfile As Integer
        Dim iDebugProfile As Integer

        Dim xmlFunc As WebFunction.XmlFileFunction = New WebFunction.XmlFileFunction
        Try
            ' Outside a web request the application base directory is used; inside one, the
            ' application's mapped root plus "bin".
            If HttpContext.Current Is Nothing Then
                sPath = System.AppDomain.CurrentDomain.BaseDirectory
            Else
                sPath = System.Web.HttpContext.Current.Server.MapPath(System.Web.HttpContext.Current.Request.ApplicationPath)
                sPath = System.IO.Path.Combine(sPath, "bin")
            End If
            ' Goes up two directory levels and into WebCommon\Settings; e.g. C:\Sites\App\bin →
            ' C:\Sites → C:\Sites\WebCommon\Settings.
            sPath = System.IO.Path.Combine(System.IO.Directory.GetParent(System.IO.Directory.GetParent(sPath).ToString).ToString, "WebCommon\Settings")

            xmlFunc.FilePath = Path.Combine(sPath, "WebCommon.xml")
            ' Falls back to C:\Web\Log when the Log/SavePath setting is absent.
            writePath = xmlFunc.GetStringValue("Log", "SavePath", "C:\Web\Log")

            ' オペレーション
            iOperationProfile = xmlFunc.GetIntValue("Log", "Operation", 0)
            ' 0, which is also the default when the setting is missing, enables the type; any
            ' other value disables it.
            If iOperationProfile = 0 Then
                operationMode = True
            Else
                operationMode = False
            End If

            ' トレース
            iTraceProfile = xmlFunc.GetIntValue("Log", "Trace", 0)
            If iTraceProfile = 0 Then
                traceMode = True
            Else
                traceMode = False
            End If

            ' エラー
            iErrorProfile = xmlFunc.GetIntValue("Log", "Error", 0)
            If iErrorProfile = 0 Then
                errorMode = True
            Else
                errorMode = False
            End If

            ' デバッグ
            iDebugProfile = xmlFunc.GetIntValue("Log", "Debug", 0)
            If iDebugProfile = 0 Then
                debugMode = True
            Else
                debugMode = False
            End If


            ' Takes the first InterNetwork (IPv4) address of the local host entry and stops
            ' looking.
            For Each iip As Net.IPAddress In System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
                If iip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    Me.hostIPAddress = iip.ToString
                    Exit For
                End If
            Next iip
            ServerName = System.Environment.MachineName

            ' Creates the root log folder up front; WriteLog creates the dated subfolders itself.
            If Not System.IO.Directory.Exists(writePath) Then
                System.IO.Directory.CreateDirectory(writePath)
            End If

        Catch ex As Exception
            ' 設定が無くてもエラーは上げない
        Finally
            ' Any failure above is swallowed, leaving whatever fields were already set and the
            ' rest at their defaults.
            If Not xmlFunc Is Nothing Then xmlFunc = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' ログの書き込み
    ''' </summary>
    ''' <param name="terminalID"></param>
    ''' <param name="logType"></param>
    ''' <param name="programID"></param>
    ''' <param name="functionName"></param>
    ''' <param name="message"></param>
    ''' <remarks>プロパティの設定</remarks>
    Public Sub WriteLog(ByVal terminalID As String, ByVal logType As LogType, _
                        ByVal programID As String, ByVal functionName As String, ByVal message As String)
        ' A value outside the enum (e.g. 5) matches none of these checks, so it is always written,
        ' with an empty type column.
        If (logType = LogFileFunction.LogType.TraceLog) And (Not traceMode) Then
            Exit Sub
        End If
        If (logType = LogFileFunction.LogType.OperationLog) And (Not operationMode) Then
            Exit Sub
        End If
        If (logType = LogFileFunction.LogType.ErrorLog) And (Not errorMode) Then
            Exit Sub
        End If
        If (logType = LogFileFunction.LogType.DebugLog) And (Not debugMode) Then
            Exit Sub
        End If

        Dim logWritePath As String = writePath

        'ロガーの設定
        Dim nLogConfig As NLog.Config.LoggingConfiguration
        Dim nTargetFile As NLog.Targets.FileTarget
        Dim nLogger As NLog.Logger

        Dim saveFolderName As String
        Dim saveFileName As String
        Dim fullSaveFilePath As String

        With DateTime.Now
            ' One subfolder per day under the save path, named yyyyMMdd.
            saveFolderName = Path.Combine(logWritePath, .ToString("yyyyMMdd"))
            If Not Directory.Exists(saveFolderName) Then
                Directory.CreateDirectory(saveFolderName)
            End If

            ' Invalid file-name characters become "-"; e.g. terminal "A/1" on server "SV" gives
            ' "A-1_SV_yyyyMMdd.log".
            saveFileName = ValidFileName(terminalID & "_" & Me.ServerName & "_" & DateTime.Now.ToString("yyyyMMdd")) & "." & WebFunction.LogFileFunction.FILENAME_EXTENSION
            fullSaveFilePath = Path.Combine(saveFolderName, saveFileName)
        End With

        ' Entry timestamp, taken to the second.
        Dim strNow As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")

        '========================================
        ' 書式設定
        '========================================
        ' NLog has one global configuration, so one call at a time sets it and writes.
        SyncLock WriteLock
            ' 設定オブジェクトの生成(既存のログインスタンスの再利用を無効にする)
            nLogConfig = New NLog.Config.LoggingConfiguration
            ' ファイル用ターゲットの生成
            nTargetFile = New NLog.Targets.FileTarget
            ' ログファイルのパス指定
            nTargetFile.FileName = fullSaveFilePath
            ' ファイルのレイアウト
            nTargetFile.Layout = "${message}"
            ' ファイルを開いたままにする
            nTargetFile.KeepFileOpen = True
            ' 複数プロセスの書き込みを有効にする
            nTargetFile.ConcurrentWrites = True
            ' ターゲットの追加
            nLogConfig.AddTarget("fileTarget", nTargetFile)
            ' デフォルトのルールの追加
            nLogConfig.LoggingRules.Add(New NLog.Config.LoggingRule("Logger", NLog.LogLevel.Trace, nTargetFile))
            ' 設定の登録
            NLog.LogManager.Configuration = nLogConfig
            ' ロガーの生成
            nLogger = NLog.LogManager.GetLogger("Logger")

            ' Any write failure is swallowed so that logging never throws to the caller.
            Try
                ' The existence check runs inside the lock, so two calls in this process cannot
                ' both write the header row to the same new file.
                If Not File.Exists(fullSaveFilePath) Then
                    ' ファイルが存在しない場合は項目タイトル行を書き込む
                    Dim titlesb As New System.Text.StringBuilder
                    titlesb.Append("端末識別ID")
                    titlesb.Append(DELIMTER_CHR)
                    titlesb.Append("ｻｰﾊﾞIP")
                    titlesb.Append(DELIMTER_CHR)
                    titlesb.Append("種別")
                    titlesb.Append(DELIMTER_CHR)
                    titlesb.Append("日時")
                    titlesb.Append(DELIMTER_CHR)
                    titlesb.Append("ﾌﾟﾛｸﾞﾗﾑID")
                    titlesb.Append(DELIMTER_CHR)
                    titlesb.Append("関数名")
                    titlesb.Append(DELIMTER_CHR)
                    titlesb.Append("メッセージ")

                    nLogger.Info(titlesb.ToString)
                    If Not titlesb Is Nothing Then
                        titlesb = Nothing
                    End If
                End If

                ' Column order matches the header row: terminal, server IP, type, timestamp,
                ' program, function, message.
                Dim sb As New System.Text.StringBuilder
                sb.Append(terminalID)
                sb.Append(DELIMTER_CHR)
                sb.Append(hostIPAddress)
                sb.Append(DELIMTER_CHR)

                Select Case logType
                    Case LogFileFunction.LogType.ErrorLog : sb.Append("ERR")
                    Case LogFileFunction.LogType.TraceLog : sb.Append("TRC")
                    Case LogFileFunction.LogType.OperationLog : sb.Append("OPE")
                    Case LogFileFunction.LogType.DebugLog : sb.Append("DBG")
                    Case Else : sb.Append("")
                End Select

                sb.Append(DELIMTER_CHR)
                sb.Append(strNow)
                sb.Append(DELIMTER_CHR)
                sb.Append(programID)
                sb.Append(DELIMTER_CHR)
                sb.Append(functionName)
                sb.Append(DELIMTER_CHR)
                ' A Nothing message throws here; the empty Catch below swallows it and the entry
                ' is silently not written.
                sb.Append(message.Replace(vbCr, "").Replace(vbLf, ""))

                nLogger.Info(sb.ToString)
                If Not sb Is Nothing Then
                    sb = Nothing
                End If

            Catch ex As Exception

            Finally
                ' 後処理
                NLog.LogManager.ReconfigExistingLoggers()
                ' After ReconfigExistingLoggers, the target is disposed, which closes the file
                ' that KeepFileOpen held open for this call.
                If Not nLogger Is Nothing Then nLogger = Nothing
                If Not nLogConfig Is Nothing Then nLogConfig = Nothing
                If Not nTargetFile Is Nothing Then
                    ' ファイルログ用ターゲットの破棄
                    nTargetFile.Dispose()
                    nTargetFile = Nothing
                End If
            End Try
        End SyncLock
    End Sub
#End Region

#Region "内部メソッド"
    ''' <summary>
    ''' ファイル名に使えない文字を"-"に置き換える
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    Private Function ValidFileName(s As String) As String
        ' Replaces each invalid character in turn with "-"; valid strings come back unchanged.
        Dim chars As Char() = Path.GetInvalidFileNameChars()
        Dim val As String = s
        For Each c As Char In chars
            val = val.Replace(c, "-")
        Next
        Return val
    End Function
#End Region



End Class
