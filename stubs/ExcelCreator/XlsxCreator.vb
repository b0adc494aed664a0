' Stand-in for the Excel book writer (XlsxCreator). It writes a plain .xlsx with empty sheets
' through DocumentFormat.OpenXml; cell writing is not stood in, as nothing here calls it.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Namespace AdvanceSoftware.ExcelCreator
    Public Enum StreamMode
        Normal = 0
        Stream = 1
    End Enum

    Public Enum xlsxVersion
        ver2007 = 2007
        ver2010 = 2010
        ver2013 = 2013
    End Enum
End Namespace

Namespace AdvanceSoftware.ExcelCreator.Xlsx
    Public Class XlsxCreator
        Implements IDisposable

        Private _fileName As String
        Private _sheetCount As Integer

        Public Property StreamMode As AdvanceSoftware.ExcelCreator.StreamMode

        Public Sub CreateBook(ByVal fileName As String, ByVal sheetCount As Integer, ByVal version As AdvanceSoftware.ExcelCreator.xlsxVersion)
            If sheetCount < 1 Then Throw New ArgumentOutOfRangeException(NameOf(sheetCount))
            _fileName = fileName
            _sheetCount = sheetCount
        End Sub

        ' Saves the book when save is True; False drops it and writes nothing.
        Public Sub CloseBook(ByVal save As Boolean)
            If _fileName Is Nothing Then Throw New InvalidOperationException("No book is open.")
            If save Then
                Using document = SpreadsheetDocument.Create(_fileName, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
                    Dim book = document.AddWorkbookPart()
                    book.Workbook = New Workbook(New Sheets())
                    For i As UInteger = 1 To CUInt(_sheetCount)
                        Dim sheetPart = book.AddNewPart(Of WorksheetPart)()
                        sheetPart.Worksheet = New Worksheet(New SheetData())
                        book.Workbook.Sheets.Append(New Sheet() With {.Id = book.GetIdOfPart(sheetPart), .SheetId = i, .Name = "Sheet" & i})
                    Next
                End Using
            End If
            _fileName = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _fileName = Nothing
        End Sub
    End Class
End Namespace
