Imports System.Web.Mvc

''' <summary>
''' Reads login values from the LoginSettings cookie of the controller's current request. Nothing is
''' cached, so each property read looks at the request again.
''' </summary>
Public Class CommonFunction

    Private _Controller As Controller

    ''' <summary>
    ''' Every property goes through this controller's Request, so it must be set before any property
    ''' is read.
    ''' </summary>
    Public Sub New(ByVal controller As Controller)
        Me._Controller = controller
    End Sub


    Public ReadOnly Property SessionId() As String
        Get
            Dim iSessionId As String : iSessionId = String.Empty
            ' A missing cookie and a missing LoginSId subkey both give an empty string, because
            ' the cookie indexer returns Nothing for an absent subkey.
            If Me._Controller.Request.Cookies("LoginSettings") IsNot Nothing Then
                If Me._Controller.Request.Cookies("LoginSettings")("LoginSId") IsNot Nothing Then
                    iSessionId = Me._Controller.Request.Cookies("LoginSettings")("LoginSId")
                End If
            End If

            Return iSessionId
        End Get
    End Property

    Public ReadOnly Property TerminalId() As String
        Get
            Dim iTerminalId As String : iTerminalId = String.Empty
            ' Returned as stored, without URL decoding, like SessionId and UserId.
            If Me._Controller.Request.Cookies("LoginSettings") IsNot Nothing Then
                If Me._Controller.Request.Cookies("LoginSettings")("TerminalId") IsNot Nothing Then
                    iTerminalId = Me._Controller.Request.Cookies("LoginSettings")("TerminalId")
                End If
            End If

            Return iTerminalId
        End Get
    End Property

    Public ReadOnly Property DeviceType() As String
        Get
            ' Defaults to "1" rather than empty when the cookie or the subkey is absent.
            Dim iDeviceType As String : iDeviceType = "1"
            If Me._Controller.Request.Cookies("LoginSettings") IsNot Nothing Then
                If Me._Controller.Request.Cookies("LoginSettings")("DeviceType") IsNot Nothing Then
                    iDeviceType = Me._Controller.Request.Cookies("LoginSettings")("DeviceType")
                End If
            End If

            Return iDeviceType
        End Get
    End Property

    Public ReadOnly Property UserId() As String
        Get
            Dim iUserId As String : iUserId = String.Empty
            If Me._Controller.Request.Cookies("LoginSettings") IsNot Nothing Then
                If Me._Controller.Request.Cookies("LoginSettings")("UserId") IsNot Nothing Then
                    iUserId = Me._Controller.Request.Cookies("LoginSettings")("UserId")
                End If
            End If

            Return iUserId
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Dim iUserName As String : iUserName = String.Empty
            If Me._Controller.Request.Cookies("LoginSettings") IsNot Nothing Then
                If Me._Controller.Request.Cookies("LoginSettings")("UserName") IsNot Nothing Then
                    iUserName = Me._Controller.Request.Cookies("LoginSettings")("UserName")
                    ' UrlDecode turns %-escapes back into characters, so "a%20b" becomes "a b".
                    ' SessionId, TerminalId, DeviceType and UserId skip this step.
                    iUserName = Me._Controller.Server.UrlDecode(iUserName)
                End If
            End If

            Return iUserName
        End Get
    End Property

    Public ReadOnly Property FontSize() As String
        Get
            Dim ifontSize As String : ifontSize = String.Empty
            If Me._Controller.Request.Cookies("LoginSettings") IsNot Nothing Then
                If Me._Controller.Request.Cookies("LoginSettings")("UserFontSize") IsNot Nothing Then
                    ifontSize = Me._Controller.Request.Cookies("LoginSettings")("UserFontSize")
                    ifontSize = Me._Controller.Server.UrlDecode(ifontSize)
                End If
            End If

            ' An absent or blank value becomes "0", so callers always get a non-empty string.
            If ifontSize = "" Then
                ifontSize = "0"
            End If

            Return ifontSize
        End Get
    End Property

    Public ReadOnly Property PatientId() As String
        Get
            Dim iPatientId As String : iPatientId = String.Empty
            If Me._Controller.Request.Cookies("LoginSettings") IsNot Nothing Then
                If Me._Controller.Request.Cookies("LoginSettings")("PatientId") IsNot Nothing Then
                    iPatientId = Me._Controller.Request.Cookies("LoginSettings")("PatientId")
                    iPatientId = Me._Controller.Server.UrlDecode(iPatientId)
                End If
            End If

            Return iPatientId
        End Get
    End Property

    Public ReadOnly Property ApsrvList() As String
        Get
            Dim iApsrvList As String : iApsrvList = String.Empty
            If Me._Controller.Request.Cookies("LoginSettings") IsNot Nothing Then
                If Me._Controller.Request.Cookies("LoginSettings")("ApsrvList") IsNot Nothing Then
                    ' Returned as one decoded string; the property does not split it into parts.
                    iApsrvList = Me._Controller.Request.Cookies("LoginSettings")("ApsrvList")
                    iApsrvList = Me._Controller.Server.UrlDecode(iApsrvList)
                End If
            End If

            Return iApsrvList
        End Get
    End Property

End Class
