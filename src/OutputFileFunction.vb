' Prepares Excel and CSV output files in a per-terminal temporary folder and exposes a web path
' for them. The constructor reads the temporary base folder and site name from a shared settings
' XML. The open methods reset the error message, create the folder and replace any file of the
' same name. They then leave an XlsxCreator or a Shift_JIS StreamWriter in the public properties
' for the caller to fill, and the matching close method finishes the file. On failure the open
' methods log the exception and load the error message for code 13 through MessageFunction,
' reusing the given cache connection.
Imports AdvanceSoftware.ExcelCreator.Xlsx

Public Class OutputFileFunction

    Private _SessionId As String
    Private _TerminalId As String

    Private CacheFunction As CacheFunction
    Private LogFileFunction As New LogFileFunction

    Public Property ExcelFile As XlsxCreator
    Public Property CsvFile As System.IO.StreamWriter
    Private _ErrorHandle As Integer
    Public ReadOnly Property ErrorHandle As Integer
        Get
            Return _ErrorHandle
        End Get
    End Property
    Private _ErrorMessageInfo As New MessageInfo
    Public ReadOnly Property ErrorMessageInfo As MessageInfo
        Get
            Return _ErrorMessageInfo
        End Get
    End Property

    Private _TempFilePathBase As String
    Private _TempFileSiteName As String
    Private _TempFilePath As String
    Private _TempFileFullName As String

    ReadOnly Property TempFilePath As String
        Get
            Return _TempFilePath
        End Get
    End Property

    ''' <summary>
    ''' Valid only after ExcelFileOpen or CsvFileOpen has set the full file name. Replaces the base
    ''' folder with the site name and turns backslashes into slashes: with TempPath "D:\Out" and
    ''' site name "Files", "D:\Out\PC01\a.csv" becomes "Files/PC01/a.csv".
    ''' </summary>
    ReadOnly Property TempFileURL As String
        Get
            Dim indexUrl As String
            indexUrl = _TempFileFullName.Replace(_TempFilePathBase, _TempFileSiteName)
            indexUrl = indexUrl.Replace("\", "/")
            Return indexUrl
        End Get
    End Property

    Public Sub New(ByVal sessionId As String, ByVal terminalId As String, ByVal CacheFunction As CacheFunction)

        Dim currDir As String
        Dim xmlfilePath As String

        _SessionId = sessionId
        _TerminalId = terminalId
        Me.CacheFunction = CacheFunction

        Dim xmlFileFunction As New XmlFileFunction
        If System.Web.HttpContext.Current Is Nothing Then
            currDir = System.AppDomain.CurrentDomain.BaseDirectory
        Else
            currDir = System.Web.HttpContext.Current.Server.MapPath(System.Web.HttpContext.Current.Request.ApplicationPath)
            currDir = System.IO.Path.Combine(currDir, "bin")
        End If
        ' The settings folder sits two levels above the bin folder: for a web application at
        ' "D:\Web\App", currDir is "D:\Web\App\bin" and the settings file is
        ' "D:\Web\WebCommon\Settings\WebCommon.xml".
        xmlfilePath = System.IO.Path.Combine(System.IO.Directory.GetParent(System.IO.Directory.GetParent(currDir).ToString).ToString, "WebCommon\Settings")

        xmlFileFunction.FilePath = System.IO.Path.Combine(xmlfilePath, "WebCommon.xml")
        ' Missing settings fall back to the defaults given here.
        _TempFilePathBase = xmlFileFunction.GetStringValue("OutputFile", "TempPath", "C:\Evleren\Temp")
        ' Colons are removed because they are not allowed in Windows folder names, so terminal
        ' "PC:01" gets the folder "PC01".
        _TempFilePath = System.IO.Path.Combine(_TempFilePathBase, Me._TerminalId.Replace(":", ""))
        _TempFileSiteName = xmlFileFunction.GetStringValue("OutputFile", "TempSiteName", "OutputFilePath")

        If Not xmlFileFunction Is Nothing Then xmlFileFunction = Nothing
    End Sub

    Public Function ExcelFileOpen(ByVal fileFullName As String, ByVal streamMode As Integer) As Boolean

        Dim result As Boolean = True
        Dim fileName As String

        Try
            _ErrorHandle = 0
            ' Reset to a generic error layout with a single "OK" button; this is kept only while
            ' the open succeeds.
            With _ErrorMessageInfo
                .MsgId = String.Empty
                .Message = String.Empty
                .FontSize = MessageInfo.FontSizeType.Normal
                .FontColor = MessageInfo.FontColorType.Black
                .Icon = MessageInfo.IconType.Err
                .BottonCount = 1
                .BottonCaption = New String(0) {}
                .BottonCaption(0) = "OK"
                .MessageType = MessageInfo.MsgType.Normal
                .BottonFocus = 1
            End With

            If Not System.IO.Directory.Exists(_TempFilePath) Then
                System.IO.Directory.CreateDirectory(_TempFilePath)
            End If

            ' Only the file name of the argument is kept and its folder is dropped, so the file
            ' always lands in the terminal's temporary folder.
            fileName = System.IO.Path.GetFileName(fileFullName)

            _TempFileFullName = System.IO.Path.Combine(_TempFilePath, fileName)

            ' A workbook still open from an earlier call is closed without saving before the new
            ' one starts.
            If Not ExcelFile Is Nothing Then
                ExcelFileClose(False)
            End If

            ' File.Delete does nothing when the file is absent, so this only removes a leftover
            ' file of the same name.
            System.IO.File.Delete(_TempFileFullName)

            ExcelFile = New XlsxCreator
            ' The integer is cast straight to the library's StreamMode enum, so the caller must
            ' pass one of that enum's values.
            ExcelFile.StreamMode = CType(streamMode, AdvanceSoftware.ExcelCreator.StreamMode)
            ExcelFile.CreateBook(_TempFileFullName, 1, CType(2010, AdvanceSoftware.ExcelCreator.xlsxVersion))

        Catch ex As Exception
            LogFileFunction.WriteLog(_TerminalId, LogFileFunction.LogType.ErrorLog, "OutputFileFunction", "ExcelFileOpen", ex.ToString)
            result = False
            GoTo ExitFunction
        End Try

' Reached both normally and from the Catch. On failure only, code 13 is also passed as the message
' ID to a "WebFunction" lookup, and whatever MessageInfo the lookup leaves, including its own
' error text, replaces the reset one.
ExitFunction:
        If result = False Then
            _ErrorHandle = 13
            Dim messageFunc As New MessageFunction(CacheFunction)
            messageFunc.GetMessage(_SessionId, _TerminalId, "WebFunction", _ErrorHandle, String.Empty)
            _ErrorMessageInfo = messageFunc.MessageInfo
            If Not messageFunc Is Nothing Then messageFunc = Nothing
        End If

        Return result

    End Function

    ''' <summary>
    ''' Assumes an open workbook; the property is cleared so that the next ExcelFileOpen finds no
    ''' book to close.
    ''' </summary>
    Public Sub ExcelFileClose(ByVal saveMode As Boolean)
        Me.ExcelFile.CloseBook(saveMode)
        Me.ExcelFile.Dispose()
        Me.ExcelFile = Nothing
    End Sub

    Public Function CsvFileOpen(ByVal fileFullName As String) As Boolean

        Dim result As Boolean = True
        Dim fileName As String
        Dim encoding As System.Text.Encoding

        Try

            _ErrorHandle = 0
            With _ErrorMessageInfo
                .MsgId = String.Empty
                .Message = String.Empty
                .FontSize = MessageInfo.FontSizeType.Normal
                .FontColor = MessageInfo.FontColorType.Black
                .Icon = MessageInfo.IconType.Err
                .BottonCount = 1
                .BottonCaption = New String(0) {}
                .BottonCaption(0) = "OK"
                .MessageType = MessageInfo.MsgType.Normal
                .BottonFocus = 1
            End With

            If Not System.IO.Directory.Exists(_TempFilePath) Then
                System.IO.Directory.CreateDirectory(_TempFilePath)
            End If

            fileName = System.IO.Path.GetFileName(fileFullName)

            _TempFileFullName = System.IO.Path.Combine(_TempFilePath, fileName)

            If Not CsvFile Is Nothing Then
                CsvFileClose()
            End If

            System.IO.File.Delete(_TempFileFullName)

            encoding = System.Text.Encoding.GetEncoding("Shift_JIS")

            ' Passing False for append overwrites any existing content rather than adding to it.
            CsvFile = New System.IO.StreamWriter(_TempFileFullName, False, encoding)

        Catch ex As Exception
            LogFileFunction.WriteLog(_TerminalId, LogFileFunction.LogType.ErrorLog, "OutputFileFunction", "CsvFileOpen", ex.ToString)
            result = False
            GoTo ExitFunction
        End Try

ExitFunction:
        If result = False Then
            _ErrorHandle = 13
            Dim messageFunc As New MessageFunction(CacheFunction)
            messageFunc.GetMessage(_SessionId, _TerminalId, "WebFunction", _ErrorHandle, String.Empty)
            _ErrorMessageInfo = messageFunc.MessageInfo
            If Not messageFunc Is Nothing Then messageFunc = Nothing
        End If

        Return result

    End Function

    ''' <summary>
    ''' Callers write fields and separators separately: a lone "," or vbCrLf is written as is, and
    ''' any other value is quoted only when needed, so a value of a,b is written with quotes around
    ''' it.
    ''' </summary>
    Public Sub CsvWrite(ByVal writeString As String)

        If writeString = "," Then
            'Nothing To Do
        ElseIf writeString = vbCrLf Then
            'Nothing To Do
        Else
            writeString = EncloseDoubleQuotesIfNeed(writeString)
        End If

        CsvFile.Write(writeString)

    End Sub

    Public Sub CsvFileClose()
        CsvFile.Close()
        CsvFile.Dispose()
        CsvFile = Nothing
    End Sub

    ''' <summary>
    ''' ダブルクォート突与による囲いが必要な場合に囲む
    ''' </summary>
    ''' <param name="writeString">値</param>
    ''' <returns>フォーマット後の値</returns>
    ''' <remarks>１．２をＣＳＶファイル化する。「""1.2""」などとならないようにする。</remarks>
    Private Function EncloseDoubleQuotesIfNeed(ByVal writeString As Object) As String
        If NeedEncloseDoubleQuotes(writeString) Then
            Return EncloseDoubleQuotes(writeString)
        End If
        Return writeString
    End Function

    ''' <summary>
    ''' ダブルクォートによる囲いを行う。ダブルクォートの重複対処も行われる。
    ''' </summary>
    ''' <param name="writeString">値</param>
    ''' <returns>フォーマット後の値</returns>
    Private Function EncloseDoubleQuotes(ByVal writeString As String) As String
        ' Each embedded quote is doubled before wrapping, so a"b is written as "a""b".
        If writeString.IndexOf(""""c) > -1 Then
            writeString = writeString.Replace("""", """""")
        End If
        Return Chr(34) & writeString & Chr(34)
    End Function

    ''' <summary>
    ''' ダブルクォートによる囲いが必要か検査する
    ''' </summary>
    ''' <param name="writeString">値</param>
    ''' <returns>ダブルクォートによる囲いが必要な場合にTrue</returns>
    Private Function NeedEncloseDoubleQuotes(ByVal writeString As String) As Boolean
        ' Quoting is needed for a quote, comma, CR or LF anywhere, or a leading or trailing space
        ' or tab; for example " 12" is quoted while "12" and "1.2" are not.
        If writeString.IndexOf(""""c) > -1 OrElse
           writeString.IndexOf(","c) > -1 OrElse
           writeString.IndexOf(Chr(13)) > -1 OrElse
           writeString.IndexOf(Chr(10)) > -1 OrElse
           writeString.StartsWith(" ") OrElse
           writeString.StartsWith(Chr(9)) OrElse
           writeString.EndsWith(" ") OrElse
           writeString.EndsWith(Chr(9)) Then
            Return True
        End If
        Return False
    End Function

End Class
