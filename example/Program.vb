' Does the part of a web screen that calls the library, and prints what it gets back.
Imports WebFunction

Module Program
    Sub Main()
        Dim model As New CommonModel

        ' A screen hands its parameters on in an encrypted query string.
        Dim query As String = model.GetEncryptQueryString(New SortedDictionary(Of String, String) From {
            {"TerminalId", "EX:01"}, {"LoginSId", "EXAMPLE-SESSION"}})
        Dim parts As String() = query.Split("&"c)
        Dim back As Hashtable = model.GetDcryptQueryString(CInt(parts(0).Substring(2)), parts(1).Substring(2))
        Console.WriteLine("query string: " & query)
        Console.WriteLine("  decrypted: TerminalId=" & CStr(back("TerminalId")) & " LoginSId=" & CStr(back("LoginSId")))

        ' The menu opens its own connection, which the licence refuses.
        Dim menu As MenuResultModel = model.GetMenuInfo("EX:01", "EXAMPLE-SESSION", "Menu", "1", "P001", "0")
        Console.WriteLine("menu: error " & menu.LoginCheckResult.ErrorHandle & " " & menu.LoginCheckResult.ErrMsgInfo.Message)

        ' Behind the licence check, on a connected stand-in Factory.
        Dim factory As New CacheActiveX.Factory
        factory.Connect("cn_iptcp:localhost[1972]:WATATUMI")
        Dim cacheFunction As New CacheFunction
        cacheFunction.Factory = factory

        Dim login As New LoginFunction(cacheFunction)
        Dim loggedIn As Boolean = login.Login("EXAMPLE-SESSION", "EX:01", "u001", "secret1", "1", "Example", "0")
        Console.WriteLine("login: " & loggedIn & " " & login.UserName & " AP server " & login.PriorityAPServer)

        Dim message As New MessageFunction(cacheFunction)
        message.GetMessage("EXAMPLE-SESSION", "EX:01", "Common", "1", "カルテ")
        Console.WriteLine("message: " & message.MessageInfo.Message & " [" & String.Join("/", message.MessageInfo.BottonCaption) & "]")

        Dim output As New OutputFileFunction("EXAMPLE-SESSION", "EX:01", cacheFunction)
        If output.CsvFileOpen("patients.csv") Then
            For Each part As String In {"ID", ",", "氏名", vbCrLf, "12345", ",", "山田, 太郎", vbCrLf}
                output.CsvWrite(part)
            Next
            output.CsvFileClose()
            Console.WriteLine("csv: " & IO.Path.Combine(output.TempFilePath, "patients.csv") & " at " & output.TempFileURL)
        Else
            Console.WriteLine("csv: error " & output.ErrorHandle & " " & output.ErrorMessageInfo.Message)
        End If

        login.Logout("EXAMPLE-SESSION", "EX:01")
        cacheFunction.DisConnectCache("EX:01")
    End Sub
End Module
