Imports System.IO
Imports System.Text
Imports Xunit
Imports WebFunction

' The image server settings come from the stand-in's SysEnv.ImageServer, on a connected CacheFunction.
Public Class WebClientTests

    <Fact>
    Public Sub DownLoadFileAndUpLoadFileHTTPTalkToTheImageServer()
        ' Set by the handler on the server's worker thread and read only after the upload call has
        ' returned.
        Dim uploaded As String = Nothing
        Using server As New LocalHttpServer(
            Sub(context)
                ' GET answers "image data " plus the requested path, so the downloaded file shows
                ' which path was fetched. Any other method stores the request body.
                If context.Request.HttpMethod = "GET" Then
                    Dim body As Byte() = Encoding.UTF8.GetBytes("image data " & context.Request.Url.AbsolutePath)
                    context.Response.OutputStream.Write(body, 0, body.Length)
                Else
                    uploaded = New StreamReader(context.Request.InputStream).ReadToEnd()
                End If
            End Sub)
            Dim client As New WebClientFunction("S-HTTP", "T-HTTP", Behind.ConnectedCacheFunction())
            ' HttpAddress comes from the settings as scheme, host and port with no trailing slash,
            ' so paths are appended with a leading slash.
            Assert.Equal("http://127.0.0.1:" & LocalHttpServer.Port, client.HttpAddress)

            Dim local As String = Path.GetTempFileName()
            Assert.True(client.DownLoadFile(client.HttpAddress & "/images/a.jpg", local))
            Assert.Equal("image data /images/a.jpg", File.ReadAllText(local))

            File.WriteAllText(local, "uploaded body")
            Assert.True(client.UpLoadFileHTTP(local, client.HttpAddress & "/upload"))
            ' Contains, not Equal, because the sent body may wrap the file text in more content.
            Assert.Contains("uploaded body", uploaded)
            File.Delete(local)
        End Using
    End Sub

    <Fact>
    Public Sub UpLoadFileMakesTheFoldersAndDeletesRemoveThem()
        Using server As New LocalFtpServer
            Dim client As New WebClientFunction("S-FTP", "T-FTP", Behind.ConnectedCacheFunction())
            Dim local As String = Path.GetTempFileName()
            File.WriteAllText(local, "schema archive")

            ' The upload creates the missing folders a and b on the server, and the file lands
            ' under Root.
            Assert.True(client.UpLoadFile(local, "/a/b/name.txt"))
            Assert.Equal("schema archive", File.ReadAllText(Path.Combine(server.Root, "a/b/name.txt")))
            ' The journal records the remote path of each upload.
            Assert.Contains("/a/b/name.txt", CacheActiveX.Server.Nt.UploadData.Journal)

            Dim binary As Byte() = {&H89, &H50, 13, 10, 26, 10, 0, 255}
            File.WriteAllBytes(local, binary)
            Assert.True(client.UpLoadFile(local, "/a/b/second.txt"))
            ' The binary file must arrive byte for byte.
            Assert.Equal(binary, File.ReadAllBytes(Path.Combine(server.Root, "a/b/second.txt")))
            ' DeleteRemoteFile takes several paths in one call, and it empties b before
            ' DeleteRemoteDirectory, given with a trailing slash, removes it.
            Assert.True(client.DeleteRemoteFile({"/a/b/name.txt", "/a/b/second.txt"}))
            Assert.Empty(Directory.GetFiles(Path.Combine(server.Root, "a/b")))
            Assert.True(client.DeleteRemoteDirectory("/a/b/"))
            Assert.False(Directory.Exists(Path.Combine(server.Root, "a/b")))
            File.Delete(local)
        End Using
    End Sub

    <Fact>
    Public Sub ImagePathsTakeRootZeroWhenTheLicenceRefuses()
        Dim client As New WebClientFunction("S-PATH", "T-PATH", Behind.ConnectedCacheFunction())
        Dim month As String = DateTime.Now.ToString("yyyyMM")
        ' The path is the current month, then 0, then the id's last three characters (345), then
        ' the full id, the keys and the file name.
        Assert.Equal("/" & month & "/0/345/12345/K1/K2/x.jpg", client.GetFTPPath(1, "12345", "K1", "K2", "", "x.jpg"))
        ' The two-character id 12 appears twice. With the third argument empty, K2 does not appear
        ' in the path either.
        Assert.Equal("/" & month & "/0/12/12/x.jpg", client.GetHTTPPath(1, "12", "", "K2", "", "x.jpg"))
    End Sub
End Class
