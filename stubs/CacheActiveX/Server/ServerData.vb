' Stand-in for the data a Cache server holds: the sections of CacheServerData.txt, read once.
' A section starts with [Name]; each line below it is one row of tab-separated fields.
Imports System.IO

Namespace CacheActiveX.Server
    Friend Module ServerData

        Private _sections As Dictionary(Of String, List(Of String()))

        Friend Function Rows(ByVal section As String) As List(Of String())
            SyncLock GetType(ServerData)
                If _sections Is Nothing Then _sections = Load()
            End SyncLock
            Dim found As List(Of String()) = Nothing
            If _sections.TryGetValue(section, found) Then Return found
            Return New List(Of String())
        End Function

        ' The first row of the section whose leading fields equal keys.
        Friend Function Find(ByVal section As String, ByVal ParamArray keys() As String) As String()
            For Each row As String() In Rows(section)
                If Matches(row, keys) Then Return row
            Next
            Return Nothing
        End Function

        Friend Function Matches(ByVal row As String(), ByVal keys() As String) As Boolean
            If row.Length < keys.Length Then Return False
            For i As Integer = 0 To keys.Length - 1
                If row(i) <> If(keys(i), String.Empty) Then Return False
            Next
            Return True
        End Function

        Private Function Load() As Dictionary(Of String, List(Of String()))
            Dim sections As New Dictionary(Of String, List(Of String()))
            Dim current As List(Of String()) = Nothing
            Dim dataPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CacheServerData.txt")
            For Each line As String In File.ReadAllLines(dataPath)
                If line.Length = 0 OrElse line.StartsWith("#") Then Continue For
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    current = New List(Of String())
                    sections(line.Substring(1, line.Length - 2)) = current
                ElseIf current IsNot Nothing Then
                    current.Add(line.Split(ControlChars.Tab))
                End If
            Next
            Return sections
        End Function
    End Module
End Namespace
