' Reads settings from an XML file whose path must be set through FilePath before any lookup. The
' string lookup reparses the whole file on each call. It takes the first element anywhere in the
' document whose tag equals node, then returns the inner text of that element's first direct child
' named key, or a default. The integer lookups build on the string lookup and parse its result.
Imports System.Xml
Public Class XmlFileFunction
    Private _FilePath As String
    Public WriteOnly Property FilePath As String
        Set(value As String)
            _FilePath = value
        End Set
    End Property
    Public Function GetStringValue(ByVal node As String, ByVal key As String) As String
        Return GetStringValue(node, key, String.Empty)
    End Function
    Public Function GetStringValue(ByVal node As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = String.Empty
        Dim doc As XmlDocument = New XmlDocument()
        ' Each call reloads the file, so edits show up right away, but every lookup pays a full
        ' parse, and load or parse errors reach the caller.
        doc.Load(_FilePath)
        Dim elem As XmlElement = doc.DocumentElement
        If elem Is Nothing Then
            Return defaultValue
        End If
        Dim xnList = elem.GetElementsByTagName(node)
        If xnList Is Nothing OrElse xnList.Count = 0 Then
            Return defaultValue
        End If
        ' Only the first matching element is searched, and child names are compared
        ' case-sensitively.
        For Each xn As XmlNode In xnList.Item(0).ChildNodes
            If xn.Name = key Then
                value = xn.InnerText
                Exit For
            End If
        Next
        ' This is a reference check against String.Empty, and value still holds that instance when
        ' no child matched.
        If value Is String.Empty Then
            value = defaultValue
        End If
        Return value
    End Function

    Public Function GetIntValue(ByVal node As String, ByVal key As String) As Integer
        Return GetIntValue(node, key, 0)
    End Function
    Public Function GetIntValue(ByVal node As String, ByVal key As String, ByVal defaultValue As Integer) As Integer
        ' The default goes in as text so that a missing key parses back to it: with default 5 and
        ' no key, the result is "5" and then 5.
        Dim value As String = GetStringValue(node, key, defaultValue.ToString())
        Dim num As Integer
        If value Is String.Empty Then
            Return 0
        End If
        ' Text that is not an integer, such as "abc", returns 0 rather than defaultValue.
        If Integer.TryParse(value, num) = False Then
            num = 0
        End If
        Return num
    End Function
End Class
