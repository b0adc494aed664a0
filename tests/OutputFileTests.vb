Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Xunit
Imports WebFunction

' The test settings put TempPath at /tmp/WebFunction.Tests/Temp and TempSiteName at OutputFilePath.
Public Class OutputFileTests

    <Fact>
    Public Sub ExcelFileOpenAndCloseWriteABookInTheTerminalFolder()
        ' The colon in "XL:01" is dropped from the folder name, so the book goes to XL01 under
        ' TempPath.
        Dim output As New OutputFileFunction("S-OUT", "XL:01", Behind.ConnectedCacheFunction())
        Assert.True(output.ExcelFileOpen("/client/list.xlsx", 0))
        output.ExcelFileClose(True)

        Dim book As String = "/tmp/WebFunction.Tests/Temp/XL01/list.xlsx"
        ' The URL is TempSiteName, then the folder, then the file name. The "/client" folder of
        ' the client path is dropped.
        Assert.Equal("OutputFilePath/XL01/list.xlsx", output.TempFileURL)
        ' A saved xlsx is a zip package, and the workbook.xml entry shows a real book was written.
        Using zip = ZipFile.OpenRead(book)
            Assert.Contains(zip.Entries, Function(e) e.FullName = "xl/workbook.xml")
        End Using

        ' Opening the same name again removes the saved book at once, and closing with False saves
        ' nothing.
        Assert.True(output.ExcelFileOpen("/client/list.xlsx", 0))
        Assert.False(File.Exists(book))
        output.ExcelFileClose(False)
        Assert.False(File.Exists(book))
    End Sub

    <Fact>
    Public Sub CsvWriteQuotesTheFieldsThatNeedIt()
        Dim output As New OutputFileFunction("S-OUT", "CSV:01", Behind.ConnectedCacheFunction())
        Assert.True(output.CsvFileOpen("list.csv"))
        ' The separators "," and CR LF are passed as parts of their own. They are written as they
        ' are, while data parts are quoted where needed.
        For Each part As String In {"a,b", ",", "1.2", ",", "say ""hi""", ",", " pad", ",", "日本語", vbCrLf}
            output.CsvWrite(part)
        Next
        output.CsvFileClose()

        Dim bytes As Byte() = File.ReadAllBytes("/tmp/WebFunction.Tests/Temp/CSV01/list.csv")
        Dim shiftJis As Encoding = Encoding.GetEncoding("Shift_JIS")
        ' A comma, double quotes (doubled) or a leading space cause quoting, while "1.2" and the
        ' Japanese text stay bare.
        Assert.Equal("""a,b"",1.2,""say """"hi"""""","" pad"",日本語" & vbCrLf, shiftJis.GetString(bytes))
        ' The last 8 bytes are 6 for the three double-byte characters plus CR and LF, which
        ' confirms the Shift_JIS encoding.
        Assert.Equal(shiftJis.GetBytes("日本語"), bytes.Skip(bytes.Length - 8).Take(6).ToArray())
    End Sub

    <Fact>
    Public Sub AFailedOpenGivesMessage13()
        Directory.CreateDirectory("/tmp/WebFunction.Tests/Temp")
        ' A plain file at the terminal folder's path makes creating that folder fail.
        File.WriteAllText("/tmp/WebFunction.Tests/Temp/BLOCKED", "a file where the terminal folder should be")
        Dim cacheFunction As CacheFunction = Behind.ConnectedCacheFunction()
        Dim output As New OutputFileFunction("S-OUT", "BLOCKED", cacheFunction)
        Assert.False(output.CsvFileOpen("list.csv"))
        Assert.Equal(13, output.ErrorHandle)
        Assert.Equal("ファイルを作成できません。", output.ErrorMessageInfo.Message)
        ' The CacheFunction keeps its Factory after the failed open.
        Assert.NotNull(cacheFunction.Factory)
    End Sub
End Class
