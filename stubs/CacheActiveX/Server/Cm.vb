' Stand-ins for the Cm package of the Cache server: licences, logins and layouts.
Namespace CacheActiveX.Server.Cm

    Public Class License

        ' One login a session: terminal id, user id, device type, terminal name, AP server.
        Private Shared ReadOnly Logins As New Dictionary(Of String, String())

        ' The licence server of this stand-in never hands out a licence.
        Public Function LicenseLogin(ByVal sessionId As String, ByVal licenseIdMode As Integer) As Integer
            Return 1
        End Function

        Public Function GetPriorityARPServer(ByVal natMode As String) As String
            Dim row As String() = ServerData.Find("APServer", natMode)
            Return If(row Is Nothing, String.Empty, row(1))
        End Function

        ' 0 valid; 1 no user, 2 deleted, 3 ID expired, 4 password expired, 5 title expired,
        ' 6 not accepted: the state column of the user's row.
        Public Function CheckLoginUser(ByVal userId As String, ByRef userName As String,
                                       ByRef password As String, ByRef fontSize As Integer) As Integer
            Dim row As String() = ServerData.Find("User", userId)
            If row Is Nothing Then Return 1
            userName = row(1)
            password = row(2)
            fontSize = CInt(row(3))
            Return CInt(row(4))
        End Function

        Public Function CheckPasswordResetTargetUser(ByVal userId As String) As Integer
            Dim row As String() = ServerData.Find("User", userId)
            Return If(row Is Nothing, 0, CInt(row(5)))
        End Function

        ' userList: terminal id, user id, device type, terminal name. Returns 1 and lists the
        ' user's other terminals when the user is logged in elsewhere, else 0.
        Public Function Login(ByVal sessionId As String, ByVal userList As Syslist,
                              ByVal otherLoginUserList As Syslist, ByRef multiLoginLimit As Integer) As Integer
            Dim terminalId As String = CStr(userList(1))
            Dim userId As String = CStr(userList(2))
            Dim user As String() = ServerData.Find("User", userId)
            If user IsNot Nothing Then multiLoginLimit = CInt(user(6))
            SyncLock Logins
                Dim others As Integer = 0
                For Each entry As String() In Logins.Values
                    If entry(1) = userId AndAlso entry(0) <> terminalId Then
                        otherLoginUserList.Add(entry(0) & ControlChars.Tab & entry(3))
                        others += 1
                    End If
                Next
                Logins(sessionId) = {terminalId, userId, CStr(userList(3)), CStr(userList(4)), String.Empty}
                Return If(others > 0, 1, 0)
            End SyncLock
        End Function

        ' Ends the logins of the terminal, only the given user's when userId is set.
        Public Function Logout(ByVal terminalId As String, ByVal userId As String) As Integer
            SyncLock Logins
                Dim ended = Logins.Where(Function(e) e.Value(0) = terminalId AndAlso
                                                     (String.IsNullOrEmpty(userId) OrElse e.Value(1) = userId)).
                                   Select(Function(e) e.Key).ToList()
                For Each sessionId As String In ended
                    Logins.Remove(sessionId)
                Next
                Return If(ended.Count > 0, 0, 1)
            End SyncLock
        End Function

        Public Function CheckLogin(ByVal sessionId As String) As Integer
            SyncLock Logins
                Return If(Logins.ContainsKey(sessionId), 0, 1)
            End SyncLock
        End Function

        Public Function ChangeAPServer(ByVal terminalId As String, ByVal address As String) As Integer
            Dim changed As Integer = 0
            SyncLock Logins
                For Each entry As String() In Logins.Values
                    If entry(0) = terminalId Then
                        entry(4) = address
                        changed += 1
                    End If
                Next
            End SyncLock
            Return If(changed > 0, 0, 1)
        End Function
    End Class

    Public Class Layout
        ' conditionList: program id, admit class, layout code, control. Fills resultList with
        ' name, top, left, height, width, window status and other info.
        Public Function GetData(ByVal sessionId As String, ByVal conditionList As Syslist, ByVal resultList As Syslist) As Integer
            Dim row As String() = ServerData.Find("Layout", CStr(conditionList(1)), CStr(conditionList(2)),
                                                  CStr(conditionList(3)), CStr(conditionList(4)))
            If row Is Nothing Then Return 0
            For i As Integer = 4 To 10
                resultList.Add(row(i))
            Next
            Return 1
        End Function
    End Class
End Namespace

Namespace CacheActiveX.Server.Im
    Public Class CommonLibrary
        ' The licence server of this stand-in never hands out a licence.
        Public Function LicenseLogin(ByVal sessionId As String, ByVal licenseIdMode As Integer) As Integer
            Return 1
        End Function
    End Class
End Namespace
