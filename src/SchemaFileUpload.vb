' Three schema-file operations share the session id and terminal id captured by the constructor.
' The Boolean Execute builds a space-separated argument line and starts an external uploader
' executable found in a WinBin folder above the application base. The Integer Execute downloads
' each listed remote file into a per-terminal local folder, deletes the old remote files and their
' folder, uploads the local copies under a new remote path, and then removes the local folder.
' GetUrlCheck probes a URL with limited retries and reports the outcome in a checkResult.
Imports System.IO
Imports System.Net

Public Class SchemaFileUpload
    ''' <summary>
    ''' Set only by the constructor. Every method uses them for logging, and they are also passed to
    ''' the uploader process and to WebClientFunction.
    ''' </summary>
    Private _SessionId As String
    Private _TerminalId As String

    Public Sub New(ByVal sessionId As String, ByVal terminalId As String)

        _SessionId = sessionId
        _TerminalId = terminalId

    End Sub

    ''' <summary>
    ''' スキーマファイルアップロード
    ''' </summary>
    ''' <param name="piTempPath">スキーマファイルの圧縮ファイルパス</param>
    ''' <param name="processMode">mode</param>
    ''' <param name="startClass">startClass</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Execute(ByVal piTempPath As String,
                            ByVal processMode As String,
                            ByVal startClass As String) As Boolean

        Dim logFile As New LogFileFunction
        Dim schemaFileUploadProcess As System.Diagnostics.Process = Nothing

        Try

            Dim sysPath As String
            Dim extraPath As String

            Dim startupPath As String
            Dim commandVal As String

            ' The argument order is session, terminal, mode, class, path, joined by single spaces.
            ' Nothing quotes the values, so none of them may contain a space or later arguments
            ' shift.
            commandVal = _SessionId
            commandVal = commandVal & Space(1) & _TerminalId
            commandVal = commandVal & Space(1) & processMode
            commandVal = commandVal & Space(1) & startClass
            commandVal = commandVal & Space(1) & piTempPath


            startupPath = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
            ' When ApplicationBase ends with a separator, as it normally does, the first GetParent
            ' returns the same folder and the second climbs one level. For example, "C:\Sys\App\"
            ' gives "C:\Sys", so the executable is "C:\Sys\WinBin\DocFileUpload.exe".
            sysPath = IO.Directory.GetParent(IO.Directory.GetParent(startupPath).ToString()).ToString()
            extraPath = Path.Combine(sysPath, "WinBin", "DocFileUpload.exe")

            logFile.WriteLog(_TerminalId,
                             LogFileFunction.LogType.TraceLog,
                             "SchemaFileUpload",
                             "execute",
                             "物理ファイルアップロードEXEパス:" & extraPath & " " & commandVal)

            schemaFileUploadProcess = New System.Diagnostics.Process
            schemaFileUploadProcess.StartInfo.FileName = extraPath
            schemaFileUploadProcess.StartInfo.Arguments = commandVal
            schemaFileUploadProcess.Start()
            ' Waits at most three seconds and ignores both the wait result and the exit code. A
            ' slow or failing uploader still leads to True.
            schemaFileUploadProcess.WaitForExit(3000 * 1)
            Execute = True

        Catch ex As Exception
            logFile.WriteLog(_TerminalId,
                              LogFileFunction.LogType.ErrorLog,
                              "SchemaFileUpload",
                              "execute",
                              ex.ToString)
        Finally
            logFile.WriteLog(_TerminalId,
                      LogFileFunction.LogType.TraceLog,
                      "SchemaFileUpload",
                      "execute",
                      "終了:")
            logFile = Nothing

            ' Dispose only releases this object's handle. An uploader still running after the
            ' three-second wait keeps running.
            If IsNothing(schemaFileUploadProcess) = False Then
                schemaFileUploadProcess.Dispose()
                schemaFileUploadProcess = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' スキーマファイルアップロード
    ''' </summary>
    ''' <param name="tempFile"></param>
    ''' <param name="uploadPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Execute(ByVal tempFile As String,
                            ByVal uploadPath As String) As Integer

        Dim logFile As LogFileFunction = Nothing
        Dim webClientFunction As WebClientFunction = Nothing
        Dim cacheFunction As CacheFunction = Nothing

        Try

            Dim tempFiles() As String
            Dim tempDir As String

            Dim fileName As String
            Dim tempRemoteFile As String
            Dim dirPath As String
            Dim tempLocalFile As String

            logFile = New LogFileFunction

            ' tempFile is a comma-separated list of remote URLs. Entries are not trimmed, so a
            ' space after a comma stays part of the next URL.
            tempFiles = tempFile.Split(","c)

            tempRemoteFile = String.Empty

            fileName = String.Empty

            tempLocalFile = String.Empty

            Dim tempPath = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
            ' Uses the same two-level climb as the other Execute, giving
            ' "<sys>\NT_UL\Schema\<terminal id>". Colons are removed from the terminal id because
            ' Windows folder names cannot contain them.
            tempDir = IO.Directory.GetParent(IO.Directory.GetParent(tempPath).ToString()).ToString()
            tempDir = Path.Combine(tempDir, "NT_UL")
            tempDir = Path.Combine(tempDir, "Schema")
            tempDir = Path.Combine(tempDir, _TerminalId.Replace(":", ""))

            dirPath = tempDir

            cacheFunction = New CacheFunction
            webClientFunction = New WebClientFunction(_SessionId, _TerminalId, cacheFunction)

            ' A failed download is only logged. The loop continues, and the delete and upload
            ' steps still run for every file.
            For i As Integer = 0 To tempFiles.Length - 1
                fileName = Path.GetFileName(tempFiles(i))
                tempLocalFile = Path.Combine(tempDir, fileName)
                If webClientFunction.DownLoadFile(tempFiles(i), tempLocalFile) = False Then
                    logFile.WriteLog(_TerminalId,
                                     LogFileFunction.LogType.ErrorLog,
                                     "WebFunction",
                                     "Execute",
                                     "ダウンロードエラー")
                End If
            Next

            Dim tempRemoteFiles() As String
            Dim tempList As String
            Dim remoteFileSp() As String

            tempList = String.Empty
            ReDim tempRemoteFiles(tempFiles.Length - 1)
            For i As Integer = 0 To tempFiles.Length - 1
                remoteFileSp = tempFiles(i).Split("/"c)
                tempList = String.Empty
                For d As Integer = 3 To remoteFileSp.Length - 1
                    tempList = tempList & "/" & remoteFileSp(d)
                Next
                tempRemoteFiles(i) = tempList
            Next

            '前の圧縮ファイルを削除
            If webClientFunction.DeleteRemoteFile(tempRemoteFiles) = True Then
                Dim tempRemoteFileSp As String()
                Dim tempRemoteDir As String

                tempRemoteFileSp = tempFiles(0).Split("/"c)
                tempRemoteDir = "/"
                For d As Integer = 3 To tempRemoteFileSp.Length - 2
                    tempRemoteDir = tempRemoteDir & tempRemoteFileSp(d) & "/"
                Next

                If webClientFunction.DeleteRemoteDirectory(tempRemoteDir) = False Then
                    logFile.WriteLog(_TerminalId,
                                    LogFileFunction.LogType.ErrorLog,
                                    "WebFunction",
                                    "Execute",
                                    "リモートフォルダ削除エラー")
                    logFile.WriteLog(_TerminalId,
                                    LogFileFunction.LogType.ErrorLog,
                                    "WebFunction",
                                    "Execute",
                                    "削除フォルダー:" & tempRemoteDir)
                End If
            Else
                '前の圧縮ファイル削除に失敗する場合
                logFile.WriteLog(_TerminalId,
                                LogFileFunction.LogType.ErrorLog,
                                "WebFunction",
                                "Execute",
                                "リモートファイル削除エラー:")
            End If

            For i2 As Integer = 0 To tempFiles.Length - 1
                fileName = Path.GetFileName(tempFiles(i2))
                ' Joins the local path with "/" instead of Path.Combine. Windows file APIs accept
                ' either separator, and the file names match those used for the download.
                tempLocalFile = tempDir & "/" & fileName
                ' uploadPath should not end with "/", or the remote name gets a double slash.
                tempRemoteFile = uploadPath & "/" & fileName
                If webClientFunction.UpLoadFile(tempLocalFile, tempRemoteFile) = False Then
                    logFile.WriteLog(_TerminalId,
                                     LogFileFunction.LogType.ErrorLog,
                                     "WebFunction",
                                     "Execute",
                                     "アップロードエラー")
                    logFile.WriteLog(_TerminalId,
                                     LogFileFunction.LogType.ErrorLog,
                                     "WebFunction",
                                     "Execute",
                                     "ローカル:" & tempLocalFile)
                    logFile.WriteLog(_TerminalId,
                                     LogFileFunction.LogType.ErrorLog,
                                     "WebFunction",
                                     "Execute",
                                     "リモート:" & tempRemoteFile)
                End If
            Next

            ' Failure to remove the local folder is logged at trace level only and does not change
            ' the result.
            Try
                IO.Directory.Delete(dirPath, True)
            Catch ex As Exception
                logFile.WriteLog(_TerminalId,
                                     LogFileFunction.LogType.TraceLog,
                                     "WebFunction",
                                     "Execute",
                                     "フォルダー削除:" & dirPath)

                logFile.WriteLog(_TerminalId,
                                     LogFileFunction.LogType.TraceLog,
                                     "WebFunction",
                                     "Execute",
                                     "例外:" & ex.ToString)
            End Try
            ' Returns 0 even if individual downloads, deletions or uploads failed, because those
            ' are only logged. Only an unhandled exception, such as a Nothing tempFile failing in
            ' Split, leads to -1.
            Execute = 0

        Catch ex As Exception
            logFile.WriteLog(_TerminalId,
                             LogFileFunction.LogType.ErrorLog,
                             "SchemaFileUpload",
                             "Execute",
                             ex.ToString)
            Execute = -1
        Finally
            logFile = Nothing
            webClientFunction = Nothing

            ' The Finally block calls DisConnectCache for this terminal whenever the cache object
            ' was created, on both the success and the failure path.
            If IsNothing(cacheFunction) = False Then
                cacheFunction.DisConnectCache(_TerminalId)
                cacheFunction = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Result of GetUrlCheck. Status is True only when a response was received. errres holds the
    ''' last error response, already closed, for an HTTP error status.
    ''' </summary>
    Public Structure checkResult
        Public Status As Boolean
        Public ResponseUri As Uri
        Public StatusCode As HttpStatusCode
        Public StatusDescription As String
        Public errres As HttpWebResponse
        Public Exception As String
    End Structure

    ''' <summary>
    ''' WEBサービスの存在チェック
    ''' </summary>
    ''' <param name="url">URL</param>
    ''' <param name="retryMax">再試行最大数</param>
    ''' <param name="inteval">再試行間隔</param>
    ''' <returns>チェック結果</returns>
    ''' <remarks></remarks>
    Public Function GetUrlCheck(ByVal url As String,
                                Optional ByVal retryMax As Integer = 3,
                                Optional ByVal inteval As Integer = 500) As SchemaFileUpload.checkResult

        Dim retVal As New SchemaFileUpload.checkResult
        Dim res As HttpWebResponse = Nothing
        Dim req As HttpWebRequest = Nothing

        Dim logFile As LogFileFunction = Nothing

        Try
            logFile = New LogFileFunction
            logFile.WriteLog(_TerminalId,
                LogFileFunction.LogType.TraceLog,
                "SchemaFileUpload",
                "GetUrlCheck",
                "開始")
            logFile.WriteLog(_TerminalId,
                             LogFileFunction.LogType.TraceLog,
                             "SchemaFileUpload",
                             "GetUrlCheck",
                             "url:" & url)
            ' Assigning Nothing to the structure resets every field to its default. StatusCode
            ' therefore stays 0 unless a response or error sets it.
            retVal = Nothing
            retVal.Status = False
            retVal.StatusDescription = String.Empty
            retVal.Exception = String.Empty

            ' Makes up to retryMax attempts. Only an HTTP error status (ProtocolError) is retried,
            ' while any other WebException, such as a failed name lookup or refused connection,
            ' ends the loop at once. A retryMax of 0 or less makes no request and leaves Status
            ' False.
            For i As Integer = 1 To retryMax
                Try
                    logFile.WriteLog(_TerminalId,
                             LogFileFunction.LogType.TraceLog,
                             "SchemaFileUpload",
                             "GetUrlCheck",
                             "GetResponse(Start)")
                    ' A URL that is malformed or not http/https makes Create or the cast to
                    ' HttpWebRequest throw a non-WebException. That skips the retry handling and
                    ' is caught by the outer Catch, which copies the message into Exception.
                    req = HttpWebRequest.Create(url)
                    ' GetResponse throws a WebException for an HTTP error status, so reaching the
                    ' next lines means a response was accepted.
                    res = req.GetResponse
                    logFile.WriteLog(_TerminalId,
                             LogFileFunction.LogType.TraceLog,
                             "SchemaFileUpload",
                             "GetUrlCheck",
                             "GetResponse(End)")
                    retVal.Status = True
                    retVal.ResponseUri = res.ResponseUri
                    retVal.StatusCode = res.StatusCode
                    retVal.StatusDescription = res.StatusDescription
                    ' A success leaves the loop at once, so later attempts never overwrite the
                    ' captured status.
                    Exit For

                Catch ex As WebException
                    retVal.Status = False
                    If ex.Status = WebExceptionStatus.ProtocolError Then
                        retVal.errres = CType(ex.Response, HttpWebResponse)
                        logFile.WriteLog(_TerminalId,
                            LogFileFunction.LogType.TraceLog,
                            "SchemaFileUpload",
                             "GetUrlCheck",
                             "HTTPプロトコルエラー(" & i.ToString & ":" & retVal.errres.StatusDescription.ToString)
                        retVal.errres.Close()
                        If IsNothing(res) = False Then
                            retVal.ResponseUri = res.ResponseUri
                            retVal.StatusCode = res.StatusCode
                            retVal.StatusDescription = res.StatusDescription
                        End If
                        ' The delay also follows the last failed attempt. With the defaults, a URL
                        ' that keeps returning an error status costs three requests plus about 1.5
                        ' seconds of sleep.
                        System.Threading.Thread.Sleep(inteval)
                    Else
                        ' For a transport-level failure, only the message is recorded. StatusCode
                        ' keeps its default and errres stays Nothing.
                        retVal.Exception = ex.Message
                        logFile.WriteLog(_TerminalId,
                            LogFileFunction.LogType.ErrorLog,
                            "SchemaFileUpload",
                            "GetUrlCheck",
                             "HTTPプロトコルエラー:" & ex.Message)

                        Exit For
                    End If
                End Try
                req = Nothing

            Next

        Catch ex As Exception
            logFile.WriteLog(_TerminalId,
            LogFileFunction.LogType.ErrorLog,
            "SchemaFileUpload",
            "GetUrlCheck",
             ex.ToString)
            If IsNothing(retVal) = False Then
                retVal.Exception = ex.Message
            End If
        Finally
            logFile.WriteLog(_TerminalId,
            LogFileFunction.LogType.TraceLog,
            "SchemaFileUpload",
            "GetUrlCheck",
             "終了")
            ' The successful response is closed here after its fields were copied into retVal, so
            ' the caller never receives an open response.
            If IsNothing(res) = False Then
                res.Close()
            End If
            logFile = Nothing
            req = Nothing

        End Try
        Return retVal
    End Function


End Class
