'Sends one HTTP request and hands back the body of the response as text.
Public Class EasyHttp
    Public Enum HTTPMethod
        HTTP_GET
    End Enum

    Public Shared Function Send(ByVal URL As String, ByVal PostData As String, ByVal Method As HTTPMethod, ByVal ContentType As String) As String
        Dim request As Net.HttpWebRequest = Net.WebRequest.Create(URL)
        request.Method = Method.ToString.Substring(5) 'GET, which sends no body: PostData and ContentType stay unused
        Using response As Net.WebResponse = request.GetResponse, reader As New IO.StreamReader(response.GetResponseStream)
            Return reader.ReadToEnd
        End Using
    End Function
End Class
