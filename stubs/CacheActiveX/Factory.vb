' Stand-in for the Cache ActiveX client (CacheActiveX.Factory). The real client talks to a
' Cache server over TCP; this one parses the same connect string and hands out the stand-in
' server classes of the Server folder, which work on CacheServerData.txt and memory.
Imports System.Text.RegularExpressions

Namespace CacheActiveX
    Public Class Factory

        Private _connected As Boolean
        Private _options As New Dictionary(Of String, Object)
        Private _transactionLevel As Integer

        ' cn_iptcp:host[port]:namespace
        Public Function Connect(ByVal connectString As String) As Boolean
            Dim m As Match = Regex.Match(If(connectString, ""), "^cn_iptcp:([^\[\]:]+)\[(\d+)\]:(\w+)$")
            _connected = m.Success
            Return _connected
        End Function

        Public Sub Disconnect()
            _connected = False
            _transactionLevel = 0
        End Sub

        Public Sub SetOption(ByVal name As String, ByVal value As Object)
            _options(name) = value
        End Sub

        ' Returns the server class of that name, as the server would for ##class(name).
        Public Function [Static](ByVal className As String) As Object
            Return Activator.CreateInstance(ServerClass(className))
        End Function

        Public Function ResultSet(ByVal className As String, ByVal queryName As String) As ResultSet
            Dim query = ServerClass(className).GetMethod(queryName)
            If query Is Nothing Then
                Throw New MissingMethodException(className, queryName)
            End If
            Return New ResultSet(query)
        End Function

        Public Sub TransactionStart()
            CheckConnected()
            _transactionLevel += 1
        End Sub

        Public Sub TransactionCommit()
            CheckConnected()
            If _transactionLevel = 0 Then Throw New InvalidOperationException("<COMMIT> no transaction")
            _transactionLevel -= 1
        End Sub

        Public Sub TransactionRollBack()
            CheckConnected()
            _transactionLevel = 0
        End Sub

        Private Function ServerClass(ByVal className As String) As Type
            CheckConnected()
            Dim t As Type = GetType(Factory).Assembly.GetType("CacheActiveX.Server." & className)
            If t Is Nothing Then
                Throw New TypeLoadException("<CLASS DOES NOT EXIST> " & className)
            End If
            Return t
        End Function

        Private Sub CheckConnected()
            If Not _connected Then Throw New InvalidOperationException("<NOT CONNECTED>")
        End Sub
    End Class
End Namespace
