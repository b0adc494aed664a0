Imports System.IO
Imports Xunit

Public Class LogFileTests

    ' The test settings put the log under /tmp/WebFunction.Tests/Log and switch Debug off.
    Private Function DayFile(ByVal terminalId As String) As String
        Dim day As String = DateTime.Now.ToString("yyyyMMdd")
        ' The day folder and the file name both carry the day. Terminal LOGx on machine M gives
        ' <day>/LOGx_M_<day>.log.
        Return Path.Combine("/tmp/WebFunction.Tests/Log", day, terminalId & "_" & Environment.MachineName & "_" & day & ".log")
    End Function

    <Fact>
    Public Sub WriteLogPutsTheHeaderOnceThenOneRowACall()
        ' A GUID in the id gives a new file on each run, so the file holds only this test's lines
        ' and the header appears exactly once.
        Dim terminalId As String = "LOG" & Guid.NewGuid().ToString("N")
        Dim log As New WebFunction.LogFileFunction
        log.WriteLog(terminalId, WebFunction.LogFileFunction.LogType.ErrorLog, "Prog", "Func", "first" & vbCrLf & "line")
        log.WriteLog(terminalId, WebFunction.LogFileFunction.LogType.OperationLog, "Prog", "Func", "second")

        ' Three lines means one header and then one row per call. The CR LF inside the first
        ' message must not split its row, and field 6 shows it removed.
        Dim lines As String() = File.ReadAllLines(DayFile(terminalId))
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("端末識別ID" & vbTab, lines(0))
        ' Each row splits on tabs into seven fields: 0 is the terminal id, 2 the type code, 4 the
        ' program and 6 the message.
        Dim row As String() = lines(1).Split(ControlChars.Tab)
        Assert.Equal(7, row.Length)
        Assert.Equal(terminalId, row(0))
        Assert.Equal("ERR", row(2))
        Assert.Equal("Prog", row(4))
        Assert.Equal("firstline", row(6))
        Assert.Equal("OPE", lines(2).Split(ControlChars.Tab)(2))
    End Sub

    <Fact>
    Public Sub WritersAtOnceKeepToTheirOwnFiles()
        ' Four distinct terminals, each with its own LogFileFunction, all write at the same time.
        Dim terminals As String() = Enumerable.Range(0, 4).Select(Function(n) "LOG" & Guid.NewGuid().ToString("N")).ToArray()
        Threading.Tasks.Parallel.ForEach(terminals, Sub(terminalId)
                                                        Dim log As New WebFunction.LogFileFunction
                                                        For i As Integer = 1 To 50
                                                            log.WriteLog(terminalId, WebFunction.LogFileFunction.LogType.ErrorLog, "Prog", "Func", "row " & i)
                                                        Next
                                                    End Sub)
        For Each terminalId As String In terminals
            Dim lines As String() = File.ReadAllLines(DayFile(terminalId))
            ' 51 is one header plus 50 rows. Every row after the header starts with its own id, so
            ' no row landed in another terminal's file.
            Assert.Equal(51, lines.Length)
            Assert.All(lines.Skip(1), Sub(line) Assert.StartsWith(terminalId & vbTab, line))
        Next
    End Sub

    <Fact>
    Public Sub ATypeSwitchedOffWritesNothing()
        Dim terminalId As String = "LOG" & Guid.NewGuid().ToString("N")
        Dim log As New WebFunction.LogFileFunction
        ' Debug is off in the test settings, so this call must not even create the day file.
        log.WriteLog(terminalId, WebFunction.LogFileFunction.LogType.DebugLog, "Prog", "Func", "hidden")
        Assert.False(File.Exists(DayFile(terminalId)))
    End Sub
End Class
