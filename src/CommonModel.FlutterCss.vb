' These CommonModel methods store and read per-session data on the Cache server through the
' Wk.FlutterWork class, and read joined style strings from Mst.CSS. Each call makes its own
' CacheFunction, connects with the session and terminal IDs, gets the class through
' Factory.Static, makes one late-bound call, then releases what it got back and disconnects in
' Finally, so no connection outlives a call. Exceptions are logged by terminal ID through
' LogFileFunction and are not thrown. The caller sees a failure as 0, an empty list or string, or
' the connection's error code.
Imports System.Guid
Imports System.Runtime.InteropServices.Marshal
Imports WebFunction.CacheFunction
Imports WebFunction.LogFileFunction
Imports CacheActiveX

Partial Public Class CommonModel

    ''' <summary>
    ''' Flutter共通データセット処理
    ''' </summary>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="terminalId">端末連番</param>
    ''' <param name="paraData">データ</param>
    ''' <returns>任意のデータ</returns>
    ''' <remarks></remarks>
    Public Function SetFlutterCommonData(ByVal sessionId As String, ByVal terminalId As String, paraData As List(Of String)) As Integer
        ' ret starts as 1 for success. It drops to 0 on a failed connection or on any exception,
        ' and the caller gets no other detail.
        Dim ret As Integer = 1
        Dim ConnectManager = New CacheFunction
        ' This check sits before the Try, so a failed connection returns at once. Nothing is
        ' logged and DisConnectCache is not called.
        If Not ConnectManager.ConnectCache(sessionId, terminalId) Then
            ret = 0
            Return ret
        End If

        Dim RetData As New Syslist
        Dim m As New Object
        Dim cls As New LogFileFunction
        Try
            ' Only paraData(0) to paraData(4) are sent, and anything after them is dropped. A list
            ' shorter than five raises ArgumentOutOfRangeException here, which the Catch turns
            ' into 0.
            Dim wMap As New Syslist
            wMap.Add(paraData(0))
            wMap.Add(paraData(1))
            wMap.Add(paraData(2))
            wMap.Add(paraData(3))
            wMap.Add(paraData(4))
            ' m is typed Object, so the member call below is late-bound. A wrong method name or
            ' argument count fails only at run time and ends up in the Catch.
            m = ConnectManager.Factory.Static("Wk.FlutterWork")
            m.SaveFlutterCommonData(sessionId, wMap)

        Catch ex As Exception
            cls.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "SaveFlutterWorkData", ex.ToString)
            ret = 0
        Finally
            ConnectManager.ReleaseObject(RetData)
            ConnectManager.ReleaseObject(m)
            ' The connection closes on every path past the connect check, after the objects are
            ' released.
            ConnectManager.DisConnectCache(terminalId)
            If Not (cls Is Nothing) Then
                cls = Nothing
            End If

        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Flutter共通データ取得処理
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末連番</param>
    ''' <param name="paramList">key</param>
    ''' <returns>任意のデータ</returns>
    ''' <remarks></remarks>
    Public Function GetFlutterCommonData(ByVal piSessionId As String, ByVal piTerminalId As String, paramList As List(Of String)) As List(Of String)
        'オブジェクト
        Dim cls As New LogFileFunction

        Dim ConnectManager As New CacheFunction
        Dim m As New Object
        Dim RetData As New Syslist
        Dim ReturnList As New List(Of String)

        Try
            ' This check is inside the Try, so Exit Try still runs the Finally. The connection and
            ' objects are cleaned up and an empty list is returned.
            If Not ConnectManager.ConnectCache(piSessionId, piTerminalId) Then
                cls.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "GetFlutterWorkData", "接続エラー")
                Exit Try
            End If

            Dim wMap As New Syslist
            Dim ui As Integer
            ' Every key is passed in its original order, so the server's answer can match them
            ' position by position.
            For ui = 0 To paramList.Count - 1
                wMap.Add(paramList(ui))
            Next

            m = ConnectManager.Factory.Static("Wk.FlutterWork")
            RetData = m.GetFlutterCommonData(piSessionId, wMap)
            ' The loop reads RetData(1) through RetData(Count), treating the server list as
            ' 1-based. Three returned values become ReturnList(0) to ReturnList(2).
            For ui = 1 To RetData.Count
                ReturnList.Add(RetData(ui))
            Next
        Catch ex As Exception
            '例外エラー
            ReturnList = New List(Of String)
            ' ReturnList was replaced just before this line. An exception partway through the copy
            ' therefore yields an empty list, never a partial one.
            cls.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog,
                         "CommonModel", "GetFlutterWorkData", ex.Message & ex.ToString)
        Finally
            ConnectManager.DisConnectCache(piTerminalId)
            If m IsNot Nothing Then
                ConnectManager.ReleaseObject(m)
            End If

            If RetData IsNot Nothing Then
                ConnectManager.ReleaseObject(RetData)
            End If
            cls = Nothing
            ConnectManager = Nothing
        End Try

        Return ReturnList
    End Function



    ''' <summary>
    ''' Flutter共通データセット処理
    ''' </summary>
    ''' <param name="sessionId">セッションID</param>
    ''' <param name="terminalId">端末連番</param>
    ''' <param name="key">キー</param>
    ''' <param name="value">バリュー</param>
    ''' <returns>任意のデータ</returns>
    ''' <remarks></remarks>
    Public Function setFlutterMapData(ByVal sessionId As String, ByVal terminalId As String, key As String, value As String) As Integer
        ' Only a failed connection or an exception sets 0. The value the server method returns in
        ' wRetInt does not affect ret.
        Dim ret As Integer = 1
        Dim ConnectManager = New CacheFunction
        If Not ConnectManager.ConnectCache(sessionId, terminalId) Then
            ret = 0
            Return ret
        End If

        Dim m As New Object
        Dim wRetInt As Integer
        Dim cls As New LogFileFunction
        Try
            m = ConnectManager.Factory.Static("Wk.FlutterWork")
            ' One key and value pair is written per call, scoped by the session ID.
            wRetInt = m.SetFlutterMapData(sessionId, key, value)

        Catch ex As Exception
            cls.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "CommonModel", "SaveFlutterWorkData", ex.ToString)
            ret = 0
        Finally
            ConnectManager.ReleaseObject(m)
            ConnectManager.DisConnectCache(terminalId)
            If Not (cls Is Nothing) Then
                cls = Nothing
            End If

        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Flutter共通データ取得処理
    ''' </summary>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piTerminalId">端末連番</param>
    ''' <param name="key">キー</param>
    ''' <returns>任意のデータ</returns>
    ''' <remarks></remarks>
    Public Function GetFlutterMapData(ByVal piSessionId As String, ByVal piTerminalId As String, key As String) As String
        'オブジェクト
        Dim cls As New LogFileFunction

        Dim m As New Object
        Dim ReturnList As New List(Of String)
        Dim RetValue As String = String.Empty
        Dim ConnectManager As New CacheFunction

        Try
            ' A failed connection is logged, and Exit Try still disconnects in Finally. The caller
            ' gets String.Empty, which looks the same as a stored empty value.
            If Not ConnectManager.ConnectCache(piSessionId, piTerminalId) Then
                cls.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, _
                             "CommonModel", "GetFlutterWorkData", "接続エラー")
                Exit Try
            End If

            m = ConnectManager.Factory.Static("Wk.FlutterWork")
            ' The late-bound result is converted to String on assignment. On an exception RetValue
            ' stays String.Empty.
            RetValue = m.GetFlutterMapData(piSessionId, key)
        Catch ex As Exception
            '例外エラー
            ReturnList = New List(Of String)
            cls.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog,
                         "CommonModel", "GetFlutterWorkData", ex.Message & ex.ToString)
        Finally
            ConnectManager.DisConnectCache(piTerminalId)
            If m IsNot Nothing Then
                ConnectManager.ReleaseObject(m)
            End If

            If ReturnList IsNot Nothing Then
                ConnectManager.ReleaseObject(ReturnList)
            End If
            cls = Nothing
            ConnectManager = Nothing
        End Try

        Return RetValue
    End Function

    ''' <summary>
    ''' CSS情報取得処理
    ''' </summary>
    ''' <param name="piTerminalId">端末</param>
    ''' <param name="piSessionId">セッションID</param>
    ''' <param name="piSubId">画面ID</param>
    ''' <param name="piItemId">項目ID</param>
    ''' <returns>CSS情報</returns>
    ''' <remarks></remarks>
    Public Function GetMstCSS(ByVal piTerminalId As String, _
                                         ByVal piSessionId As String, _
                                         ByVal piSubId As String, _
                                          ByVal piItemId As String) As String

        ' An empty result means the server returned no entries or an exception occurred. A failed
        ' connection instead returns the error code as text.
        Dim retCss As String = String.Empty

        Dim cls As New LogFileFunction
        Dim cntr As Object = Nothing
        Dim RetData As New Syslist
        Dim setData As String
        Dim setCnt As Integer = 0

        Dim ConnectManager As New CacheFunction
        ' The early return skips the Try, so no log is written and no disconnect runs for a failed
        ' connection.
        If Not ConnectManager.ConnectCache(piSessionId, piTerminalId) Then
            retCss = CStr(ConnectManager.ErrorHandle)
            Return retCss
        End If

        Try
            cntr = ConnectManager.Factory.Static("Mst.CSS")
            RetData = cntr.GetClassInfo(piSubId, piItemId)
            ' setCnt keeps the first entry without a leading separator. Entries "a", "b" and "c"
            ' give "a|b|c", and a single entry "a" gives "a".
            For Each setData In RetData
                setCnt = setCnt + 1
                If setCnt = 1 Then
                    retCss = setData
                Else
                    retCss = retCss & "|" & setData
                End If
            Next

        Catch ex As Exception
            ' If the loop fails partway, retCss keeps what it had joined so far, and that partial
            ' string is returned.
            cls.WriteLog(piTerminalId, LogFileFunction.LogType.ErrorLog, _
                              "CommonModel", "GetMstCSS", ex.ToString)
        Finally
            ConnectManager.ReleaseObject(cntr)
            ConnectManager.ReleaseObject(RetData)
            ' The connection closes only after the class object and the result list are released.
            ConnectManager.DisConnectCache(piTerminalId)
            If Not (cls Is Nothing) Then
                cls = Nothing
            End If
        End Try

        Return retCss
    End Function
End Class
