Imports System.IO
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Xunit

Public Class UtilityTests

    <Fact>
    Public Sub EncryptThenDecryptGivesTheText()
        Dim crypto As New WebFunction.CryptoFunction
        ' The round trip must hold for non-ASCII text and spaces too.
        Dim cipher As String = crypto.Encrypt("pass-ワード 1")
        Assert.NotEqual("pass-ワード 1", cipher)
        Assert.Equal("pass-ワード 1", crypto.Decrypt(cipher))
    End Sub

    <Fact>
    Public Sub QueryStringRoundTripsAndRejectsAWrongLength()
        Dim model As New WebFunction.CommonModel
        Dim data As New SortedDictionary(Of String, String) From {
            {"TerminalId", "T:01"}, {"LoginSId", "S 1"}, {"Memo", "A&B"}, {"Code", "x=1"}}
        Dim query As String = model.GetEncryptQueryString(data)
        ' The query is two parts joined by "&", each with a two-character prefix. The first part
        ' carries the length and the second the cipher text.
        Dim parts As String() = query.Split("&"c)
        Assert.Equal(2, parts.Length)
        Dim length As Integer = CInt(parts(0).Substring(2))
        Dim cipher As String = parts(1).Substring(2)

        Dim table As Hashtable = model.GetDcryptQueryString(length, cipher)
        Assert.Equal(4, table.Count)
        Assert.Equal("T:01", table("TerminalId"))
        Assert.Equal("S 1", table("LoginSId"))
        ' An "&" inside a value comes back as the fullwidth "＆", so it cannot split the query. The
        ' colon, space and "=" come back unchanged.
        Assert.Equal("A＆B", table("Memo"))
        Assert.Equal("x=1", table("Code"))

        ' A length off by one gives an empty table rather than an exception.
        Assert.Empty(model.GetDcryptQueryString(length + 1, cipher))
    End Sub

    <Fact>
    Public Sub XmlSettingsFallBackToTheDefault()
        Dim file As String = Path.GetTempFileName()
        ' Port is numeric, Name is text, and Bad is present but not a number.
        IO.File.WriteAllText(file, "<Root><Db><Port>1972</Port><Name>NS</Name><Bad>x1</Bad></Db></Root>")
        Dim xml As New WebFunction.XmlFileFunction
        xml.FilePath = file
        Assert.Equal("NS", xml.GetStringValue("Db", "Name", "default"))
        ' A missing element, or a missing section on the next line, gives the default.
        Assert.Equal("default", xml.GetStringValue("Db", "Missing", "default"))
        Assert.Equal("default", xml.GetStringValue("Other", "Name", "default"))
        Assert.Equal(1972, xml.GetIntValue("Db", "Port", 5))
        Assert.Equal(5, xml.GetIntValue("Db", "Missing", 5))
        ' An element that is present but unparsable gives 0, not the default, unlike a missing
        ' one.
        Assert.Equal(0, xml.GetIntValue("Db", "Bad", 5))
        IO.File.Delete(file)
    End Sub

    ''' <summary>
    ''' A concrete Controller, since Controller is MustInherit, used only to carry the
    ''' ControllerContext.
    ''' </summary>
    Private Class ScreenController
        Inherits Controller
    End Class

    ' A request as the web server hands it on; Mono's HttpServerUtility needs a running server.
    Private Class ScreenContext
        Inherits HttpContextBase
        Private ReadOnly _request As HttpRequestBase
        Public Sub New(ByVal request As HttpRequest)
            _request = New HttpRequestWrapper(request)
        End Sub
        Public Overrides ReadOnly Property Request As HttpRequestBase
            Get
                Return _request
            End Get
        End Property
        ''' <summary>
        ''' Returns a new ScreenServer on each call. It overrides only UrlDecode, so its other
        ''' members fall back to the base class, which throws NotImplementedException.
        ''' </summary>
        Public Overrides ReadOnly Property Server As HttpServerUtilityBase
            Get
                Return New ScreenServer
            End Get
        End Property
    End Class

    Private Class ScreenServer
        Inherits HttpServerUtilityBase
        Public Overrides Function UrlDecode(ByVal s As String) As String
            Return HttpUtility.UrlDecode(s)
        End Function
    End Class

    <Fact>
    Public Sub CommonFunctionReadsTheLoginCookie()
        Dim request As New HttpRequest("", "http://localhost/", "")
        Dim cookie As New HttpCookie("LoginSettings")
        cookie("LoginSId") = "S-1"
        ' The name is stored URL-encoded, and reading it back through Server.UrlDecode must
        ' restore the text with its space.
        cookie("UserName") = HttpUtility.UrlEncode("山田 太郎")
        request.Cookies.Add(cookie)
        Dim controller As New ScreenController
        ' The request reaches CommonFunction only through this ControllerContext.
        controller.ControllerContext = New ControllerContext(New ScreenContext(request), New RouteData, controller)

        Dim common As New WebFunction.CommonFunction(controller)
        Assert.Equal("S-1", common.SessionId)
        Assert.Equal("山田 太郎", common.UserName)
        ' Keys absent from the cookie give "0" for FontSize and an empty string for TerminalId.
        Assert.Equal("0", common.FontSize)
        Assert.Equal(String.Empty, common.TerminalId)
    End Sub
End Class
