'Stand-in for the CARFAX VIN decode service, for this machine only (not a product part): an HTTP server on
'127.0.0.1 that answers GET /?UID=...&VIN=...&REQUEST=VDX with a three-digit code, a line break and, for 500,
'the <carfax-vin-decode> XML. What the VIN itself tells is computed (17 characters and the check digit, else 800;
'the model year from the 10th character; the make from the first three); the trims come from vehicles.txt,
'found by the VIN's first eight characters, and a VIN with no vehicle there answers 600.
Public Class CarfaxVinDecodeStandIn
    Private Const Letters As String = "ABCDEFGHJKLMNPRSTUVWXYZ"
    Private Const LetterValues As String = "12345678123457923456789"
    Private Const Weights As String = "8765432X098765432"
    Private Const YearCodes As String = "ABCDEFGHJKLMNPRSTVWXY123456789"
    Private Makes As New Dictionary(Of String, String)
    Private Trims As New List(Of String())
    Private Port As Integer

    Public Sub New(ByVal DataFile As String, ByVal Port As Integer)
        Me.Port = Port
        For Each line As String In IO.File.ReadAllLines(DataFile)
            Dim fields As String() = line.Split(ControlChars.Tab)
            If fields(0) = "make" Then Makes(fields(1)) = fields(2)
            If fields(0) = "trim" Then Trims.Add(fields)
        Next
    End Sub

    Public Sub Start()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Port)
        listener.Start()
        Background(Sub()
                       Do
                           Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                               Answer(client.GetStream())
                           End Using
                       Loop
                   End Sub)
    End Sub

    Private Sub Answer(ByVal stream As IO.Stream)
        Dim reader As New IO.StreamReader(stream)
        Dim target As String = reader.ReadLine().Split(" "c)(1)
        While reader.ReadLine() <> ""
        End While
        Dim vin As String = Text.RegularExpressions.Regex.Match(target, "[?&]VIN=([^&]*)").Groups(1).Value
        Dim body As Byte() = Text.Encoding.UTF8.GetBytes(Decode(Uri.UnescapeDataString(vin).ToUpper()))
        Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & _
                                                         "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(body, 0, body.Length)
    End Sub

    Private Function Decode(ByVal vin As String) As String
        If Not ValidVin(vin) Then Return "800" & vbCrLf
        Dim make As String = Nothing
        Dim found As List(Of String()) = Trims.FindAll(Function(t) t(1) = vin.Substring(0, 8))
        If found.Count = 0 OrElse Not Makes.TryGetValue(vin.Substring(0, 3), make) Then Return "600" & vbCrLf
        Dim year As Integer = 1980 + YearCodes.IndexOf(vin(9)) + If(Char.IsLetter(vin(6)), 30, 0)
        Dim xml As New Text.StringBuilder("<carfax-vin-decode>")
        For Each t As String() In found
            xml.Append("<trim submodel=""" & Security.SecurityElement.Escape(t(2)) & """>")
            Dim children As String()() = {New String() {"year-model", year}, New String() {"make-name", make}, New String() {"series-name", t(3)}, _
                New String() {"engine-information", t(4)}, New String() {"its-eng-name", t(5)}, New String() {"transmission", t(6)}, _
                New String() {"optional-transmission-1", t(7)}, New String() {"optional-transmission-2", t(8)}, New String() {"body-type", t(9)}}
            For Each child As String() In children
                xml.Append("<" & child(0) & ">" & Security.SecurityElement.Escape(child(1)) & "</" & child(0) & ">")
            Next
            xml.Append("</trim>")
        Next
        Return "500" & vbCrLf & xml.Append("</carfax-vin-decode>").ToString()
    End Function

    Private Shared Function ValidVin(ByVal vin As String) As Boolean
        If vin.Length <> 17 OrElse YearCodes.IndexOf(vin(9)) < 0 Then Return False
        Dim sum As Integer = 0
        For i As Integer = 0 To 16
            Dim value As Integer
            If Char.IsDigit(vin(i)) Then
                value = AscW(vin(i)) - AscW("0"c)
            ElseIf Letters.IndexOf(vin(i)) >= 0 Then
                value = AscW(LetterValues(Letters.IndexOf(vin(i)))) - AscW("0"c)
            Else
                Return False
            End If
            sum += value * If(Weights(i) = "X"c, 10, AscW(Weights(i)) - AscW("0"c))
        Next
        Return vin(8) = If(sum Mod 11 = 10, "X"c, ChrW(AscW("0"c) + sum Mod 11))
    End Function
End Class
