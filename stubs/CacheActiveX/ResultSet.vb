' Stand-in for the Cache ActiveX ResultSet: runs a query method of a stand-in server class and
' walks the rows of the table it returns.
Imports System.Data
Imports System.Reflection

Namespace CacheActiveX
    Public Class ResultSet

        Private _query As MethodInfo
        Private _table As DataTable
        Private _row As Integer = -1

        Public Sub New()
        End Sub

        Friend Sub New(ByVal query As MethodInfo)
            _query = query
        End Sub

        Public Function Execute(ByVal ParamArray args() As Object) As Boolean
            If args.Length > 16 Then Throw New ArgumentException("Execute takes up to 16 arguments")
            _table = CType(_query.Invoke(Nothing, args), DataTable)
            _row = -1
            Return True
        End Function

        Public Function [Next]() As Boolean
            If _table Is Nothing Then Return False
            _row += 1
            Return _row < _table.Rows.Count
        End Function

        Public Function GetData(ByVal idx As Short) As Object
            Return _table.Rows(_row)(idx - 1)
        End Function

        Public Function GetDataByName(ByVal colName As String) As Object
            Return _table.Rows(_row)(colName)
        End Function

        Public Function Close() As Boolean
            _table = Nothing
            _row = -1
            Return True
        End Function
    End Class
End Namespace
