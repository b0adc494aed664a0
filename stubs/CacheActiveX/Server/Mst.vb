' Stand-ins for the master tables of the Cache server.
Imports System.Data

Namespace CacheActiveX.Server.MstC
    Public Class Message
        ' Fills 1 text, 2 size, 3 colour, 4 icon, 5 button count, 6 to 8 captions, 9 type,
        ' 10 focus, 11 contact text. "%1" in the text takes changeString.
        Public Function GetMessage(ByVal sessionId As String, ByVal subId As String, ByVal msgId As String,
                                   ByVal changeString As String, ByVal syslist As Syslist) As Integer
            Dim row As String() = ServerData.Find("Message", subId, msgId)
            If row Is Nothing Then Return 0
            syslist.Add(row(2).Replace("%1", If(changeString, String.Empty)))
            For i As Integer = 3 To 12
                syslist.Add(row(i))
            Next
            Return 1
        End Function
    End Class
End Namespace

Namespace CacheActiveX.Server.Mst
    Public Class EnvironmentSetup
        ' Rows: sub id, process id, section id, item id, then up to ten values.
        Public Function GetEnvironmentSetupData(ByVal subId As String, ByVal processId As String, ByVal sectionId As String,
                                                ByVal itemId As String, ByVal valueNumber As Integer) As String
            Dim row As String() = ServerData.Find("EnvironmentSetup", subId, processId, sectionId, itemId)
            If row Is Nothing OrElse valueNumber < 1 OrElse row.Length < 4 + valueNumber Then Return String.Empty
            Return row(3 + valueNumber)
        End Function

        ' syslist: sub id, process id, section id, item id. The values joined by commas.
        Public Function GetEnvironmentSetupAllValueData(ByVal syslist As Syslist) As String
            Dim row As String() = ServerData.Find("EnvironmentSetup", CStr(syslist(1)), CStr(syslist(2)),
                                                  CStr(syslist(3)), CStr(syslist(4)))
            If row Is Nothing Then Return String.Empty
            Return String.Join(",", row.Skip(4))
        End Function
    End Class

    Public Class ClassificationItem
        ' Query GetData: one row "code<TAB>name" an item of the class code.
        Public Shared Function GetData(ByVal classCode As String) As DataTable
            Dim table As New DataTable
            table.Columns.Add("Data")
            For Each row As String() In ServerData.Rows("ClassificationItem")
                If row(0) = classCode Then table.Rows.Add(row(1) & ControlChars.Tab & row(2))
            Next
            Return table
        End Function
    End Class
End Namespace

Namespace CacheActiveX.Server.Sm
    Public Class Staff
        ' syslist: staff id, program id, detail code, base date. 1 when the right is held.
        Public Function GetFuncRight(ByVal sessionId As String, ByVal moduleName As String, ByVal syslist As Syslist) As Integer
            Return If(ServerData.Find("StaffRight", CStr(syslist(1)), CStr(syslist(2)), CStr(syslist(3))) Is Nothing, 0, 1)
        End Function

        ' Rows: user id, tag name, valid from, valid to (yyyyMMdd), value. An empty date is today.
        Public Function GetTagValue(ByVal userId As String, ByVal tagName As String, ByVal targetDate As String) As Syslist
            Dim day As String = If(String.IsNullOrEmpty(targetDate), DateTime.Today.ToString("yyyyMMdd"), targetDate)
            Dim values As New Syslist
            For Each row As String() In ServerData.Rows("StaffTag")
                If row(0) = userId AndAlso row(1) = tagName AndAlso
                   String.CompareOrdinal(row(2), day) <= 0 AndAlso String.CompareOrdinal(day, row(3)) <= 0 Then
                    values.Add(row(4))
                End If
            Next
            Return values
        End Function
    End Class
End Namespace

Namespace CacheActiveX.Server.User
    Public Class Test
        Public Function GetProcessID() As String
            Return Process.GetCurrentProcess().Id.ToString()
        End Function
    End Class
End Namespace
