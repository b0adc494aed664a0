Imports Xunit
Imports WebFunction

' Behind the licence check, on a connected CacheFunction.
Public Class LoginTests

    <Fact>
    Public Sub LoginGivesTheUserAndTheOtherTerminals()
        ' Both logins below share this one CacheFunction.
        Dim cacheFunction As CacheFunction = Behind.ConnectedCacheFunction()
        Dim first As New LoginFunction(cacheFunction)
        Assert.True(first.Login("S-LOGIN1", "T-LOGIN1", "u001", "secret1", "1", "病棟端末1", "0"))
        Assert.Equal("山田太郎", first.UserName)
        Assert.Equal(1, first.UserFontSize)
        Assert.Equal("apserver01", first.PriorityAPServer)
        ' The first login of u001 sees no other terminal.
        Assert.Null(first.OtherLoginInfo)

        Dim second As New LoginFunction(cacheFunction)
        ' Same user, second terminal, with "1" as the last argument where the first login used
        ' "0", and the priority server comes back different.
        Assert.True(second.Login("S-LOGIN2", "T-LOGIN2", "u001", "secret1", "1", "外来端末2", "1"))
        Assert.Equal("apserver-nat", second.PriorityAPServer)
        ' Entry 1 of OtherLoginInfo holds the first terminal's id and name, joined by a tab.
        Assert.Equal("T-LOGIN1" & vbTab & "病棟端末1", second.OtherLoginInfo(1))
        Assert.Equal(2, second.MultiLoginLimit)
        ' The shared CacheFunction still has its Factory after two logins.
        Assert.NotNull(cacheFunction.Factory)
    End Sub

    <Fact>
    Public Sub LoginRefusesWhatTheUserRowForbids()
        ' One LoginFunction is reused, so ErrorHandle reflects only the most recent call.
        Dim login As New LoginFunction(Behind.ConnectedCacheFunction())
        ' A wrong password and an unknown user give the same NonUser status.
        Assert.False(login.Login("S-LOGIN3", "T-LOGIN3", "u001", "wrong", "1", "端末", "0"))
        Assert.Equal(LoginFunction.ErrorStatus.NonUser, login.ErrorHandle)
        Assert.False(login.Login("S-LOGIN3", "T-LOGIN3", "nobody", "secret1", "1", "端末", "0"))
        Assert.Equal(LoginFunction.ErrorStatus.NonUser, login.ErrorHandle)
        ' u002 is refused as UserDelete even with its correct password.
        Assert.False(login.Login("S-LOGIN3", "T-LOGIN3", "u002", "secret2", "1", "端末", "0"))
        Assert.Equal(LoginFunction.ErrorStatus.UserDelete, login.ErrorHandle)
        ' An empty first argument gives ParameterError.
        Assert.False(login.Login(String.Empty, "T-LOGIN3", "u001", "secret1", "1", "端末", "0"))
        Assert.Equal(LoginFunction.ErrorStatus.ParameterError, login.ErrorHandle)
    End Sub

    <Fact>
    Public Sub AnExpiredPasswordStillLogsIn()
        Dim login As New LoginFunction(Behind.ConnectedCacheFunction())
        Assert.True(login.Login("S-LOGIN4", "T-LOGIN4", "u003", "secret3", "1", "端末", "0"))
        ' The login succeeds, and IsPasswordLimitOver set to 1 is the only sign that the password
        ' has expired.
        Assert.Equal(1, login.IsPasswordLimitOver)
    End Sub

    <Fact>
    Public Sub CheckLoginChangeAPServerAndLogoutWorkOnTheLogin()
        Dim login As New LoginFunction(Behind.ConnectedCacheFunction())
        Assert.True(login.Login("S-LOGIN5", "T-LOGIN5", "u001", "secret1", "1", "端末5", "0"))
        Assert.True(login.CheckLogin("S-LOGIN5", "T-LOGIN5"))
        Assert.True(login.ChangeAPServer("S-LOGIN5", "T-LOGIN5", "apserver02"))
        ' A terminal with no login, T-NONE, cannot change server and gives ParameterError.
        Assert.False(login.ChangeAPServer("S-LOGIN5", "T-NONE", "apserver02"))
        Assert.Equal(LoginFunction.ErrorStatus.ParameterError, login.ErrorHandle)

        ' Logging out a user other than the one logged in fails with the Logout status and keeps
        ' the login. The next call then really ends it, so these steps must stay in this order.
        Assert.False(login.LogoutUserId("S-LOGIN5", "T-LOGIN5", "u002"))
        Assert.Equal(LoginFunction.ErrorStatus.Logout, login.ErrorHandle)
        Assert.True(login.LogoutUserId("S-LOGIN5", "T-LOGIN5", "u001"))
        ' After logout, CheckLogin fails and reports the Logout status.
        Assert.False(login.CheckLogin("S-LOGIN5", "T-LOGIN5"))
        Assert.Equal(LoginFunction.ErrorStatus.Logout, login.ErrorHandle)

        Assert.True(login.Login("S-LOGIN6", "T-LOGIN6", "u001", "secret1", "1", "端末6", "0"))
        ' Logout with only the session and terminal also ends a login.
        Assert.True(login.Logout("S-LOGIN6", "T-LOGIN6"))
        Assert.False(login.CheckLogin("S-LOGIN6", "T-LOGIN6"))
    End Sub
End Class
