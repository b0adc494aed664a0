Imports System.IO
Imports System.Net
Imports Xunit
Imports WebFunction

Public Class SchemaFileUploadTests

    ' Two folders above the base folder, as SchemaFileUpload looks.
    Private ReadOnly _top As String = Directory.GetParent(Directory.GetParent(AppDomain.CurrentDomain.SetupInformation.ApplicationBase).ToString()).ToString()

    <Fact>
    Public Sub ExecuteStartsTheUploadProgramWithTheFiveArguments()
        ' The program that Execute starts writes this record. Deleting it first means only this
        ' run's line is read.
        Dim record As String = Path.Combine(_top, "WinBin", "DocFileUpload.log")
        File.Delete(record)
        Assert.True(New SchemaFileUpload("S-SCHEMA", "T-SCHEMA").Execute("/tmp/schema.zip", "1", "StartClass"))
        ' One line with five tab-separated fields: session id, terminal id, the second and third
        ' arguments, then the file path last.
        Assert.Equal({"S-SCHEMA" & vbTab & "T-SCHEMA" & vbTab & "1" & vbTab & "StartClass" & vbTab & "/tmp/schema.zip"}, File.ReadAllLines(record))
    End Sub

    <Fact>
    Public Sub ExecuteWithFilesFailsBehindTheLicenceAndRemovesTheWorkFolder()
        ' The colon in "T:SCHEMA2" is dropped from the folder name. The planted leftover file
        ' shows the whole folder goes, contents and all.
        Dim work As String = Path.Combine(_top, "NT_UL", "Schema", "TSCHEMA2")
        Directory.CreateDirectory(work)
        File.WriteAllText(Path.Combine(work, "old.zip"), "left over")
        Dim upload As New SchemaFileUpload("S-SCHEMA2", "T:SCHEMA2")
        ' The two-argument Execute returns an Integer, which is 0 here.
        Assert.Equal(0, upload.Execute("http://127.0.0.1:18080/site/root/a/schema.zip", "/site/root/b"))
        Assert.False(Directory.Exists(work))
    End Sub

    <Fact>
    Public Sub GetUrlCheckRetriesOnlyAnErrorStatus()
        Dim upload As New SchemaFileUpload("S-URL", "T-URL")
        ' The handler answers 200 only for /ok and 404 for everything else.
        Using server As New LocalHttpServer(Sub(context) context.Response.StatusCode = If(context.Request.Url.AbsolutePath = "/ok", 200, 404))
            Dim found As SchemaFileUpload.checkResult = upload.GetUrlCheck("http://127.0.0.1:18080/ok")
            Assert.True(found.Status)
            Assert.Equal(HttpStatusCode.OK, found.StatusCode)
            ' A 200 takes exactly one request.
            Assert.Equal(1, server.Requests)

            Dim missing As SchemaFileUpload.checkResult = upload.GetUrlCheck("http://127.0.0.1:18080/missing", 2, 10)
            Assert.False(missing.Status)
            Assert.Equal(HttpStatusCode.NotFound, missing.errres.StatusCode)
            ' With arguments 2 and 10, the 404 costs two requests, taking the counter from 1 to 3,
            ' and errres holds the 404 response.
            Assert.Equal(3, server.Requests)
        End Using

        ' The server is gone, so the connection fails with no HTTP response. errres stays Nothing
        ' and Exception carries the text.
        Dim closed As SchemaFileUpload.checkResult = upload.GetUrlCheck("http://127.0.0.1:18080/ok", 3, 10)
        Assert.False(closed.Status)
        Assert.NotEqual(String.Empty, closed.Exception)
        Assert.Null(closed.errres)
    End Sub
End Class
