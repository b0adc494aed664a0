Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' The image server of the tests on this machine; the stand-in data names these ports.
Friend Class LocalHttpServer
    Implements IDisposable

    ''' <summary>
    ''' The port is fixed, so a second instance made while one is still open fails when it starts
    ''' the listener.
    ''' </summary>
    Friend Const Port As Integer = 18080
    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _handler As Action(Of HttpListenerContext)
    ''' <summary>
    ''' Counts every accepted request. It is incremented with Interlocked on the worker thread and
    ''' read by the tests on their own thread.
    ''' </summary>
    Friend Requests As Integer
    Private _closed As Boolean

    Friend Sub New(ByVal handler As Action(Of HttpListenerContext))
        _handler = handler
        _listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        ' The listener starts before the worker thread does, so a request sent right after the
        ' constructor returns is queued rather than refused.
        _listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        While Not _closed
            ' GetContext throws once Dispose closes the listener. The filter below catches that
            ' only while _closed is set, so any other failure leaves the loop uncaught.
            Try
                Dim context As HttpListenerContext = _listener.GetContext()
                Interlocked.Increment(Requests)
                _handler(context)
                ' Handlers only set the status or write a body, and closing the response here
                ' sends it.
                context.Response.Close()
            Catch ex As Exception When _closed
                Exit While
            End Try
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This is set before Close, so the exception that Close raises inside GetContext matches
        ' the filter and ends the loop quietly.
        _closed = True
        _listener.Close()
    End Sub
End Class

Friend Class LocalFtpServer
    Implements IDisposable

    Friend Const Port As Integer = 18021
    ''' <summary>
    ''' Each instance gets a new folder, named with a GUID in N form, so runs never share files.
    ''' </summary>
    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "WebFunction.Tests.Ftp." & Guid.NewGuid().ToString("N"))
    Private ReadOnly _server As Process

    Friend Sub New()
        Directory.CreateDirectory(Root)
        ' Starts pyftpdlib as a child process, with a single write-enabled user whose home is
        ' Root.
        _server = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -u webfunction -P ftppass -w -d " & Root) With {
            .UseShellExecute = False, .RedirectStandardError = True})
        ' Reads the redirected error output asynchronously, so the child cannot stall on a full
        ' pipe.
        _server.BeginErrorReadLine()
        ' Polls the port every 100 ms for up to ten seconds. The first connection that opens means
        ' the server is listening, and after the deadline the SocketException escapes the
        ' constructor.
        Dim until As DateTime = DateTime.Now.AddSeconds(10)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Exit Do
                End Using
            Catch ex As SocketException When DateTime.Now < until
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        ' Waits for the process to end before deleting Root, so the folder is no longer in use.
        _server.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class
