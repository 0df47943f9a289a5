'Stand-in for SQL Server, for this machine only (not a product part). A TDS server on 127.0.0.1 that speaks
'just what Mono's System.Data.SqlClient sends: pre-login (no encryption), login, SQL batches and sp_executesql
'with its parameters. It runs the statements on SQLite, one database for each name given at login, made from
'SCHEMA_FOLDER\NAME.sql, and answers the SQL Browser's question for an instance name (UDP 1434) with its port.
'dcsonline is the vendor's licence server: every connection gets it new and empty, and it takes no writes.
Public Class SqlServerStandIn
    Private Const LicenceServer As String = "dcsonline"
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Ansi As Text.Encoding = Text.Encoding.GetEncoding(1252)
    Private Const PacketSize As Integer = 4096
    Private SchemaFolder As String
    Private DataFolder As String
    Private Port As Integer

    Public Sub New(ByVal SchemaFolder As String, ByVal DataFolder As String, ByVal Port As Integer)
        Me.SchemaFolder = SchemaFolder
        Me.DataFolder = DataFolder
        Me.Port = Port
    End Sub

    Public Sub Start()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Port)
        listener.Start()
        Dim browser As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 1434))
        Background(Sub()
                       Do
                           Dim client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                           Background(Sub() Serve(client))
                       Loop
                   End Sub)
        Background(Sub()
                       Do
                           Dim asker As Net.IPEndPoint = Nothing
                           Dim question As Byte() = browser.Receive(asker)
                           If question(0) <> 4 Then Continue Do
                           ' Every instance name gets this server's one port and a fixed version;
                           ' the SQL Server Browser answers only for instances that exist.
                           Dim instance As String = Text.Encoding.ASCII.GetString(question, 1, question.Length - 1).TrimEnd(Chr(0))
                           Dim answer As Byte() = Text.Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;" & instance & _
                                                                              ";IsClustered;No;Version;11.0.0.0;tcp;" & Port & ";;")
                           Dim reply As New IO.BinaryWriter(New IO.MemoryStream)
                           reply.Write(CByte(5))
                           reply.Write(CUShort(answer.Length))
                           reply.Write(answer)
                           browser.Send(Bytes(reply), CInt(reply.BaseStream.Length), asker)
                       Loop
                   End Sub)
    End Sub

    Private Shared Function Bytes(ByVal w As IO.BinaryWriter) As Byte()
        Return CType(w.BaseStream, IO.MemoryStream).ToArray()
    End Function

    Private Sub Serve(ByVal client As Net.Sockets.TcpClient)
        Dim stream As Net.Sockets.NetworkStream = client.GetStream()
        Dim db As SqliteConnection = Nothing
        Try
            Do
                Dim type As Byte
                Dim request As TdsReader = ReadMessage(stream, type)
                If request Is Nothing Then Exit Do
                Dim w As New IO.BinaryWriter(New IO.MemoryStream, Text.Encoding.Unicode)
                Select Case type
                    Case &H12 'pre-login: version, and encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        db = Login(request, w)
                    Case &H1
                        request.Pos = request.I32()
                        Run(db, request.Unicode(request.Remaining \ 2), New List(Of SqliteParameter), w, False)
                    Case &H3
                        Rpc(db, request, w)
                    ' Any other message type, such as an attention (cancel) request, ends the
                    ' connection, where SQL Server answers it and keeps the session.
                    Case Else
                        Exit Do
                End Select
                Send(stream, Bytes(w))
            Loop
        Catch ex As Exception 'the client went away or sent what this stand-in does not speak
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    Private Shared Function ReadMessage(ByVal stream As IO.Stream, ByRef type As Byte) As TdsReader
        Dim message As New IO.MemoryStream
        Dim header(7) As Byte
        Do
            If Not Fill(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not Fill(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return New TdsReader(message.ToArray())
    End Function

    Private Shared Function Fill(ByVal stream As IO.Stream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    Private Shared Sub Send(ByVal stream As IO.Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim packet As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packet, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packet = CByte((packet + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Function Login(ByVal request As TdsReader, ByVal w As IO.BinaryWriter) As SqliteConnection
        ' Only the database name is read; the user name and password are never checked, where SQL
        ' Server refuses bad credentials with error 18456.
        request.Pos = 68
        Dim at As Integer = request.U16()
        Dim length As Integer = request.U16()
        request.Pos = at
        Dim database As String = request.Unicode(length)
        Dim db As SqliteConnection = Open(database)
        If db Is Nothing Then
            ErrorToken(w, 4060, "Cannot open database """ & database & """ requested by the login. The login failed.")
            Done(w, &HFD, 2, 0)
            Return Nothing
        End If
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + database.Length * 2))
        w.Write(CByte(1))
        BVarchar(w, database)
        w.Write(CByte(0))
        w.Write(New Byte() {&HE3, 8, 0, 7, 5})
        w.Write(Collation)
        w.Write(CByte(0))
        w.Write(New Byte() {&HE3, 19, 0, 4})
        BVarchar(w, PacketSize.ToString())
        BVarchar(w, PacketSize.ToString())
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + "Stand-in".Length * 2))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarchar(w, "Stand-in")
        w.Write(New Byte() {11, 0, 0, 0})
        Done(w, &HFD, 0, 0)
        Return db
    End Function

    Private Function Open(ByVal database As String) As SqliteConnection
        Dim schema As String = IO.Path.Combine(SchemaFolder, database & ".sql")
        If Not IO.File.Exists(schema) Then Return Nothing
        Dim licence As Boolean = database.ToLower() = LicenceServer
        Dim file As String = IO.Path.Combine(DataFolder, database & ".db")
        SyncLock Me
            Dim fresh As Boolean = licence OrElse Not IO.File.Exists(file)
            Dim db As New SqliteConnection("Data Source=" & If(licence, ":memory:", file))
            db.Open()
            If fresh Then Execute(db, IO.File.ReadAllText(schema))
            If licence Then Execute(db, "PRAGMA query_only = ON")
            Return db
        End SyncLock
    End Function

    Private Shared Sub Execute(ByVal db As SqliteConnection, ByVal sql As String)
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Rpc(ByVal db As SqliteConnection, ByVal request As TdsReader, ByVal w As IO.BinaryWriter)
        request.Pos = request.I32()
        request.Pos += 6 'sp_executesql, by its number, and the option flags
        Dim values As New List(Of SqliteParameter)
        While request.Remaining > 0
            Dim name As String = request.Unicode(request.U8())
            ' The status flags are skipped, so output parameters are never sent back as SQL Server
            ' would send them.
            request.Pos += 1
            values.Add(New SqliteParameter(name, If(request.Value(), DBNull.Value)))
        End While
        ' Whatever procedure the request names, its first parameter runs as the statement and the
        ' second, the declarations, is dropped unchecked, unlike SQL Server's sp_executesql.
        Dim sql As String = values(0).Value
        values.RemoveRange(0, Math.Min(2, values.Count))
        Run(db, sql, values, w, True)
    End Sub

    'Where SQLite reads the program's T-SQL otherwise: "INSERT table (...)" without INTO, "=5AND" without a space.
    Private Shared Function Bridge(ByVal sql As String) As String
        sql = Text.RegularExpressions.Regex.Replace(sql, "^\s*INSERT\s+(?!INTO\b)", "INSERT INTO ", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return Text.RegularExpressions.Regex.Replace(sql, "(\d)(AND|OR)\b", "$1 $2", Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Private Sub Run(ByVal db As SqliteConnection, ByVal sql As String, ByVal values As List(Of SqliteParameter), ByVal w As IO.BinaryWriter, ByVal inProcedure As Boolean)
        Dim doneToken As Byte = If(inProcedure, &HFF, &HFD)
        Try
            Using cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = Bridge(sql)
                cmd.Parameters.AddRange(values.ToArray())
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Dim count As Long = 0
                    ' Only the first result set is sent; SQL Server sends one for each statement
                    ' of a batch.
                    If reader.FieldCount > 0 Then
                        Dim types(reader.FieldCount - 1) As Type
                        w.Write(CByte(&H81))
                        w.Write(CUShort(reader.FieldCount))
                        For i As Integer = 0 To reader.FieldCount - 1
                            types(i) = reader.GetFieldType(i)
                            ' Every column is described as nullable with user type 0, whatever the
                            ' table declares.
                            w.Write(0)
                            w.Write(CUShort(1))
                            TypeInfo(w, types(i))
                            BVarchar(w, reader.GetName(i))
                        Next
                        While reader.Read()
                            w.Write(CByte(&HD1))
                            For i As Integer = 0 To reader.FieldCount - 1
                                Column(w, types(i), If(reader.IsDBNull(i), Nothing, reader.GetValue(i)))
                            Next
                            count += 1
                        End While
                    Else
                        count = Math.Max(reader.RecordsAffected, 0)
                    End If
                    Done(w, doneToken, &H10, count)
                End Using
            End Using
        Catch ex As Exception
            ' Every failure goes as error 50000, severity 16, with SQLite's message, where SQL
            ' Server sends its own number, such as 208 for an unknown table.
            ErrorToken(w, 50000, ex.Message)
            Done(w, doneToken, 2, 0)
        End Try
        If inProcedure Then
            w.Write(CByte(&H79))
            w.Write(0)
            Done(w, &HFE, 0, 0)
        End If
    End Sub

    Private Shared Sub TypeInfo(ByVal w As IO.BinaryWriter, ByVal fieldType As Type)
        Select Case Type.GetTypeCode(fieldType)
            Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
            Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
            ' Decimals always go as decimal(38,4), so Column rounds to four places: 12.34567
            ' arrives as 12.3457; SQL Server keeps each column's own precision and scale.
            Case TypeCode.Decimal : w.Write(New Byte() {&H6A, 17, 38, 4})
            Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
            ' Every other type, 64-bit integers and doubles included, goes as nvarchar text, where
            ' SQL Server sends bigint and float as themselves.
            Case Else
                w.Write(CByte(&HE7))
                w.Write(CUShort(8000))
                w.Write(Collation)
        End Select
    End Sub

    Private Shared Sub Column(ByVal w As IO.BinaryWriter, ByVal fieldType As Type, ByVal value As Object)
        Dim code As TypeCode = Type.GetTypeCode(fieldType)
        If value Is Nothing Then
            If code = TypeCode.Boolean OrElse code = TypeCode.Int32 OrElse code = TypeCode.Decimal OrElse code = TypeCode.DateTime Then w.Write(CByte(0)) Else w.Write(CUShort(&HFFFF))
            Return
        End If
        Select Case code
            Case TypeCode.Boolean
                w.Write(New Byte() {1, If(CBool(value), 1, 0)})
            Case TypeCode.Int32
                w.Write(CByte(4))
                w.Write(CInt(value))
            Case TypeCode.Decimal
                Dim number As Decimal = Convert.ToDecimal(value)
                Dim parts As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Round(Math.Abs(number) * 10000D)))
                w.Write(New Byte() {17, If(number < 0, 0, 1)})
                w.Write(parts(0))
                w.Write(parts(1))
                w.Write(parts(2))
                w.Write(0)
            Case TypeCode.DateTime
                Dim moment As DateTime = value
                w.Write(CByte(8))
                w.Write((moment.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 3 / 10)))
            Case Else
                Dim chars As String = Convert.ToString(value)
                w.Write(CUShort(chars.Length * 2))
                w.Write(Text.Encoding.Unicode.GetBytes(chars))
        End Select
    End Sub

    Private Shared Sub BVarchar(ByVal w As IO.BinaryWriter, ByVal chars As String)
        w.Write(CByte(chars.Length))
        w.Write(Text.Encoding.Unicode.GetBytes(chars))
    End Sub

    Private Shared Sub ErrorToken(ByVal w As IO.BinaryWriter, ByVal number As Integer, ByVal message As String)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + 4))
        w.Write(number)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(message.Length))
        w.Write(Text.Encoding.Unicode.GetBytes(message))
        w.Write(New Byte() {0, 0})
        w.Write(1)
    End Sub

    Private Shared Sub Done(ByVal w As IO.BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(&HC1))
        w.Write(count)
    End Sub

    'Reads a request's bytes: little-endian numbers, UCS-2 text, and the values of RPC parameters.
    Private Class TdsReader
        Private Data As Byte()
        Public Pos As Integer

        Public Sub New(ByVal Data As Byte())
            Me.Data = Data
        End Sub

        Public ReadOnly Property Remaining As Integer
            Get
                Return Data.Length - Pos
            End Get
        End Property

        Public Function U8() As Integer
            Pos += 1
            Return Data(Pos - 1)
        End Function

        Public Function U16() As Integer
            Pos += 2
            Return BitConverter.ToUInt16(Data, Pos - 2)
        End Function

        Public Function I32() As Integer
            Pos += 4
            Return BitConverter.ToInt32(Data, Pos - 4)
        End Function

        Public Function Take(ByVal count As Integer) As Byte()
            Dim part(count - 1) As Byte
            Array.Copy(Data, Pos, part, 0, count)
            Pos += count
            Return part
        End Function

        Public Function Unicode(ByVal chars As Integer) As String
            Return Text.Encoding.Unicode.GetString(Take(chars * 2))
        End Function

        Private Function Integer64(ByVal length As Integer) As Long
            Dim number(7) As Byte
            Array.Copy(Take(length), number, length)
            Return BitConverter.ToInt64(number, 0)
        End Function

        'One parameter value after its TYPE_INFO; Nothing for NULL.
        Public Function Value() As Object
            Dim type As Integer = U8()
            Select Case type
                Case &H26, &H6F 'INTN, DATETIMN
                    U8()
                    Dim length As Integer = U8()
                    If length = 0 Then Return Nothing
                    If type = &H26 Then Return Integer64(length)
                    Return New DateTime(1900, 1, 1).AddDays(I32()).AddMilliseconds(Math.Round((I32() And &HFFFFFFFFL) * 10 / 3))
                Case &H6C 'NUMERICN, as decimal parameters come
                    U8()
                    U8()
                    Dim scale As Integer = U8()
                    Dim length As Integer = U8()
                    If length = 0 Then Return Nothing
                    Dim positive As Boolean = U8() = 1
                    Dim number(15) As Byte
                    Array.Copy(Take(length - 1), number, length - 1)
                    Return New Decimal(BitConverter.ToInt32(number, 0), BitConverter.ToInt32(number, 4), BitConverter.ToInt32(number, 8), Not positive, CByte(scale))
                Case &H28 'DATEN
                    If U8() = 0 Then Return Nothing
                    Return New DateTime(1, 1, 1).AddDays(Integer64(3))
                Case &HE7, &HA7, &HAF 'NVARCHAR, BIGVARCHR, BIGCHAR
                    U16()
                    Pos += 5
                    Dim length As Integer = U16()
                    If length = &HFFFF Then Return Nothing
                    ' Non-Unicode text is always read as code page 1252, not the code page of the
                    ' collation it carries, as SQL Server would.
                    Return If(type > &HE0, Text.Encoding.Unicode, Ansi).GetString(Take(length))
                Case Else
                    ' Types such as float or varbinary throw here, and Serve then closes the
                    ' connection; SQL Server accepts them.
                    Throw New NotSupportedException("parameter type " & type)
            End Select
        End Function
    End Class
End Class
