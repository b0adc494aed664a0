' Stand-ins for the image server settings and the upload journal of the Cache server.
Namespace CacheActiveX.Server.SysEnv
    Public Class ImageServer
        ' Rows of ImageServer: NAT mode, host, HTTP port, FTP port.
        Public Function GetServerNameARP(ByVal natMode As String) As String
            Return Field(natMode, 1)
        End Function

        Public Function GetServerPortARP(ByVal natMode As String) As String
            Return Field(natMode, 2)
        End Function

        Public Function GetServerPortARPFTP(ByVal natMode As String) As String
            Return Field(natMode, 3)
        End Function

        Public Function GetSettingValue(ByVal section As String, ByVal key As String) As String
            Dim row As String() = ServerData.Find("ImageServerSetting", section, key)
            Return If(row Is Nothing, String.Empty, row(2))
        End Function

        Private Function Field(ByVal natMode As String, ByVal index As Integer) As String
            Dim row As String() = ServerData.Find("ImageServer", If(String.IsNullOrEmpty(natMode), "0", natMode))
            Return If(row Is Nothing, String.Empty, row(index))
        End Function
    End Class
End Namespace

Namespace CacheActiveX.Server.Nt
    Public Class UploadData
        ' The upload journal: one entry an uploaded remote file.
        Public Shared ReadOnly Journal As New List(Of String)

        Public Function MakeData(ByVal remoteFileName As String) As Integer
            SyncLock Journal
                Journal.Add(remoteFileName)
            End SyncLock
            Return 1
        End Function
    End Class
End Namespace
