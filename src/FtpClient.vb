Imports System.Net
Imports System.IO

Namespace Global.FTP
    ''' <summary>
    ''' One folder on a warehouse's FTP server, addressed by its D_WAREHOUSE.FTP_URL
    ''' (ftp://host:port/folder/). Failures throw.
    ''' </summary>
    Public Class FtpClient
        Private url, user, password As String

        Public Sub New(ByVal url As String, ByVal user As String, ByVal password As String)
            Me.url = url.TrimEnd("/"c) & "/"
            Me.user = user
            Me.password = password
        End Sub

        Private Function Request(ByVal name As String, ByVal method As String) As FtpWebResponse
            ' Every call builds a new request carrying the stored credentials. An empty name
            ' addresses the folder itself. A refused login or a missing file makes GetResponse
            ' throw, and the exception reaches the caller.
            Dim req As FtpWebRequest = CType(WebRequest.Create(url & name), FtpWebRequest)
            req.Credentials = New NetworkCredential(user, password)
            req.Method = method
            Return CType(req.GetResponse(), FtpWebResponse)
        End Function

        Public Function GetFileList() As List(Of String)
            Dim list As New List(Of String)
            ' The directory listing returns bare names, one per line. Blank lines are dropped, so
            ' an empty folder gives an empty list.
            Using reader As New StreamReader(Request("", WebRequestMethods.Ftp.ListDirectory).GetResponseStream())
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    If line <> "" Then list.Add(line)
                    line = reader.ReadLine()
                End While
            End Using
            Return list
        End Function

        Public Sub Download(ByVal remoteName As String, ByVal localPath As String)
            ' The response is acquired before the local file, so a failed request throws before
            ' File.Create runs and leaves no local file behind.
            Using response As FtpWebResponse = Request(remoteName, WebRequestMethods.Ftp.DownloadFile), local As FileStream = File.Create(localPath)
                response.GetResponseStream().CopyTo(local)
            End Using
        End Sub

        Public Sub DeleteFile(ByVal remoteName As String)
            ' The server has already deleted the file when GetResponse returns; Close only
            ' releases the response.
            Request(remoteName, WebRequestMethods.Ftp.DeleteFile).Close()
        End Sub
    End Class
End Namespace
