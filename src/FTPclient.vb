Namespace Global.Utilities.FTP
    'Uploads files to an FTP server; the host may carry its own ftp:// scheme and port.
    Public Class FTPclient
        Private Hostname As String
        Private Credentials As Net.NetworkCredential

        Public Sub New(ByVal Hostname As String, ByVal Username As String, ByVal Password As String)
            Me.Hostname = If(Hostname.StartsWith("ftp://"), Hostname, "ftp://" & Hostname)
            Me.Credentials = New Net.NetworkCredential(Username, Password)
        End Sub

        Public Function Upload(ByVal LocalFile As String, ByVal TargetFilename As String) As Boolean
            Dim request As Net.FtpWebRequest = Net.WebRequest.Create(Hostname & "/" & TargetFilename)
            request.Method = Net.WebRequestMethods.Ftp.UploadFile
            request.Credentials = Credentials
            ' The whole local file is read before any connection opens, so a missing file throws
            ' here and nothing reaches the server.
            Dim data As Byte() = IO.File.ReadAllBytes(LocalFile)
            Using stream As IO.Stream = request.GetRequestStream
                stream.Write(data, 0, data.Length)
            End Using
            Using response As Net.FtpWebResponse = request.GetResponse
                ' True only for status 226 (ClosingData); a completed response with any other code
                ' gives False.
                Return response.StatusCode = Net.FtpStatusCode.ClosingData
            End Using
        End Function
    End Class
End Namespace
