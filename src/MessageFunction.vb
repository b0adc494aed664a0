' Looks up a display message by sub ID and message ID through a cache connection and fills a
' MessageInfo for the caller. GetMessage resets the shared MessageInfo and validates its
' arguments. It then reuses or opens the cache connection, calls the remote "MstC.Message" class
' and copies its result list into MessageInfo, reporting the outcome through ErrorHandle. Whether
' the connection is closed afterwards depends on whether a CacheFunction was passed to the
' constructor, so callers that already hold a connection keep it open.
Imports NLog

Public Class MessageFunction

    Private CacheFuncion As CacheFunction
    Private cacheFunctionExist As Boolean = False

    ''' <summary>
    ''' Members after OK take implicit consecutive values, so UnConnect is 1 and ParameterError is
    ''' 4; on a failed connect ErrorHandle instead holds the value copied from
    ''' CacheFunction.ErrorHandle.
    ''' </summary>
    Public Enum ErrorStatus
        OK = 0
        UnConnect
        LicenseOver
        NonMessage
        ParameterError
    End Enum
    ' メッセージマスタ(WebFunction)のメッセージID
    Public Enum FunctionError
        Exception = 99
    End Enum
    Public Enum MessageNo
        DataError = 17
    End Enum
    ''' <summary>
    ''' This object is replaced outright, not just edited, when connecting fails, so callers should
    ''' read MessageInfo after each GetMessage call rather than keep an earlier reference.
    ''' </summary>
    Private _MessageInfo As New MessageInfo
    Public ReadOnly Property MessageInfo() As MessageInfo
        Get
            Return _MessageInfo
        End Get
    End Property
    Private _ErrorHandle As ErrorStatus
    Public ReadOnly Property ErrorHandle() As ErrorStatus
        Get
            Return _ErrorHandle
        End Get
    End Property

    ''' <summary>
    ''' Records whether a connection was supplied; when Nothing is passed, GetMessage opens its own
    ''' connection and disconnects it again in its Finally block.
    ''' </summary>
    Sub New(ByVal CacheFuncion As CacheFunction)

        Me.CacheFuncion = CacheFuncion
        If Not CacheFuncion Is Nothing Then
            cacheFunctionExist = True
        End If

    End Sub


    ''' <summary>
    ''' Returns True only when the message was found and copied; the other False paths leave an
    ''' explanation in MessageInfo and ErrorHandle, while an exception is only logged and leaves the
    ''' reset defaults.
    ''' </summary>
    Public Function GetMessage(ByVal sessionId As String, ByVal terminalId As String, ByVal subId As String, ByVal msgId As String, ByVal changeString As String) As Boolean

        Dim syslist As CacheActiveX.Syslist = Nothing
        Dim messageClass As Object = Nothing
        Dim result As Boolean = False

        Dim LogFileFunction As New LogFileFunction

        Try

            _ErrorHandle = ErrorStatus.OK

            'メッセージ情報の初期化
            With Me._MessageInfo
                .SubId = subId
                .MsgId = msgId
                .Message = String.Empty
                .FontSize = MessageInfo.FontSizeType.Normal
                .FontColor = MessageInfo.FontColorType.Black
                .Icon = MessageInfo.IconType.None
                .BottonCount = 1
                .BottonCaption(0) = String.Empty
                .BottonCaption(1) = String.Empty
                .BottonCaption(2) = String.Empty
                .MessageType = MessageInfo.MsgType.Normal
                .BottonFocus = 1
                .ContactMessage = String.Empty
            End With

            ' VB's = treats Nothing like an empty string, so a missing argument also fails here;
            ' changeString is not checked and may be empty.
            If sessionId = String.Empty OrElse terminalId = String.Empty OrElse subId = String.Empty OrElse msgId = String.Empty Then
                LogFileFunction.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "MessageFunction", "GetMessage",
                                        "引数不正:sessionId=" & sessionId & " / terminalId=" & terminalId & " / subId=" & subId & " / msgId=" & msgId)
                _ErrorHandle = ErrorStatus.ParameterError
                With Me._MessageInfo
                    .Message = "パラメータエラーが発生しました。システム管理者へお問い合わせ下さい。"
                    .Icon = MessageInfo.IconType.Err
                    .BottonCount = 1
                    .BottonCaption(0) = "OK"
                End With
                Return False
            End If

            '2014.12.17 GetMessageはキャッシュに接続していれば繋がっているオブジェクトを使用するようにする
            If CacheFuncion Is Nothing Then
                CacheFuncion = New CacheFunction
                If Not CacheFuncion.ConnectCache(sessionId, terminalId) Then
                    _ErrorHandle = CacheFuncion.ErrorHandle
                    _MessageInfo = CacheFuncion.ErrorMessageInfo
                    Return False
                End If
            ElseIf CacheFuncion.Factory Is Nothing AndAlso Not CacheFuncion.ConnectCache(sessionId, terminalId) Then
                _ErrorHandle = CacheFuncion.ErrorHandle
                _MessageInfo = CacheFuncion.ErrorMessageInfo
                Return False
            End If

            syslist = New CacheActiveX.Syslist
            messageClass = CacheFuncion.Factory.Static("MstC.Message")
            ' A return of 0 means no entry exists for subId and msgId; changeString is handed to
            ' the remote call unchanged.
            Dim ret As Integer = messageClass.GetMessage(sessionId, subId, msgId, changeString, syslist)

            CacheFuncion.ReleaseObject(messageClass)

            If ret = 0 Then
                _ErrorHandle = ErrorStatus.NonMessage
                With Me._MessageInfo
                    .Message = "メッセージマスタに未登録です。(subId||msgId = " & subId & "||" & msgId & ")"
                    .Icon = MessageInfo.IconType.Err
                    .BottonCount = 1
                    .BottonCaption(0) = "OK"
                End With
                LogFileFunction.WriteLog(terminalId, LogFileFunction.LogType.TraceLog, "MessageFunction", "GetMessage", "ﾒｯｾｰｼﾞなし:subId||msgId=" & subId & "||" & msgId)
                Return False
            End If

            ' The result list is read from index 1 in fixed positions: 1 text, 2 to 4 font size,
            ' colour and icon, 5 button count, 6 to 8 captions, 9 message type, 10 focused button,
            ' 11 contact message. Numeric positions go through CInt, so a non-numeric entry throws
            ' and ends in the Catch.
            With Me._MessageInfo
                .Message = syslist(1)
                .FontSize = CInt(syslist(2))
                .FontColor = CInt(syslist(3))
                .Icon = CInt(syslist(4))
                .BottonCount = CInt(syslist(5))
                .BottonCaption(0) = syslist(6)
                .BottonCaption(1) = syslist(7)
                .BottonCaption(2) = syslist(8)
                .MessageType = CInt(syslist(9))
                .BottonFocus = CInt(syslist(10))
                '詳細データの表示
                .ContactMessage = syslist(11)
            End With

            Return True

        Catch ex As Exception
            LogFileFunction.WriteLog(terminalId, LogFileFunction.LogType.ErrorLog, "MessageFunction", "GetMessage", ex.ToString)
            GoTo ExitFunction
        Finally
            If Not CacheFuncion Is Nothing Then
                CacheFuncion.ReleaseObject(messageClass)

                CacheFuncion.ReleaseObject(syslist)
            End If

            If Not LogFileFunction Is Nothing Then LogFileFunction = Nothing

            'GetMessageが他の関数で呼ばれていた場合にDisconnectCacheをしないように対処
            If cacheFunctionExist = False AndAlso Not CacheFuncion Is Nothing Then
                CacheFuncion.DisConnectCache(terminalId)
            End If

        End Try
ExitFunction:
        Return result

    End Function


End Class
