' Stand-in for the Cache ActiveX Syslist: a list of values counted from 1.
Namespace CacheActiveX
    Public Class Syslist
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Object)

        Public Sub Add(ByVal val As Object)
            _items.Add(val)
        End Sub

        ' Setting past the end lengthens the list, as $LIST does.
        Default Public Property Item(ByVal idx As Integer) As Object
            Get
                Return _items(idx - 1)
            End Get
            Set(ByVal value As Object)
                While _items.Count < idx
                    _items.Add(String.Empty)
                End While
                _items(idx - 1) = value
            End Set
        End Property

        Public Property ItemList(ByVal idx As Integer) As Object
            Get
                Return Item(idx)
            End Get
            Set(ByVal value As Object)
                Item(idx) = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class
End Namespace
