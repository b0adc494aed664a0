' Stand-in for DocFileUpload.exe, the schema upload program that SchemaFileUpload.Execute starts.
' It uploads nothing: it records the arguments it got (session, terminal, mode, start class,
' archive path), one tab-separated line a start, in DocFileUpload.log beside itself.
Imports System.IO

Module DocFileUpload
    Function Main(ByVal args As String()) As Integer
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DocFileUpload.log"),
                           String.Join(ControlChars.Tab, args) & Environment.NewLine)
        Return If(args.Length = 5, 0, 1)
    End Function
End Module
