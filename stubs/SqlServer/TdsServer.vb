''' <summary>
''' Stand-in for SQL Server, not the real server: it listens on loopback and speaks just enough TDS 7.4
''' for System.Data.SqlClient. It accepts one login, answers SELECT * FROM &lt;table&gt; WHERE &lt;condition&gt;
''' from the AdventureWorks data file beside it, and runs EXEC ClrReader &lt;n&gt; as SQL Server runs the
''' deployed procedure, through the project's own read loop over a connection back to itself.
''' </summary>
Public Class TdsServer
    Private Const ServerName As String = "SqlServerStandIn"
    Private listener As TcpListener
    Private user As String
    Private password As String
    Private data As New DataSet()

    Public Sub New(ByVal port As Integer, ByVal user As String, ByVal password As String, ByVal dataFile As String)
        Me.user = user
        Me.password = password
        data.ReadXml(dataFile)
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    ''' <summary>
    ''' The port listened on, also when 0 asked for a free one.
    ''' </summary>
    Public ReadOnly Property Port() As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Dim accepter As New Thread(AddressOf Accept)
        accepter.IsBackground = True
        accepter.Start()
    End Sub

    Private Sub Accept()
        Do
            ' A thread a connection, since ClrReader connects back while its caller waits.
            Dim session As New Thread(AddressOf Serve)
            session.IsBackground = True
            session.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(ByVal client As Object)
        Using connection As TcpClient = CType(client, TcpClient)
            Dim stream As NetworkStream = connection.GetStream()
            Try
                Dim type As Byte
                Dim body As Byte() = ReadMessage(stream, type)
                Do While body IsNot Nothing
                    Dim reply As New BinaryWriter(New MemoryStream())
                    Dim loggedIn As Boolean = True
                    Select Case type
                        Case &H12
                            ' PRELOGIN: VERSION, and ENCRYPTION 2 (not supported), so the client stays off TLS.
                            reply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2})
                        Case &H10
                            loggedIn = Login(body, reply)
                        Case &H1
                            Batch(body, reply)
                    End Select
                    Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
                    If Not loggedIn Then Exit Do
                    body = ReadMessage(stream, type)
                Loop
            Catch exp As IOException
                ' The client has gone.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads one client message, joining its packets; Nothing when the client has closed.
    ''' </summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim reader As New BinaryReader(stream)
        Dim body As New MemoryStream()
        Dim header As Byte()
        Do
            header = reader.ReadBytes(8)
            If header.Length < 8 Then Return Nothing
            type = header(0)
            Dim payload As Byte() = reader.ReadBytes(header(2) * 256 + header(3) - 8)
            body.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of at most 4096 bytes, the last one marked end of message,
    ''' in one write, so that the client's next request is not held back waiting for an ACK.
    ''' </summary>
    Private Shared Sub Send(ByVal stream As Stream, ByVal message As Byte())
        Dim packets As New MemoryStream()
        Dim offset As Integer = 0
        Dim last As Integer = 0
        Do
            Dim n As Integer = Math.Min(4088, message.Length - offset)
            last = If(offset + n = message.Length, 1, 0)
            packets.Write(New Byte() {4, last, (n + 8) >> 8, (n + 8) And &HFF, 0, 0, 1, 0}, 0, 8)
            packets.Write(message, offset, n)
            offset += n
        Loop Until last = 1
        stream.Write(packets.ToArray(), 0, CInt(packets.Length))
    End Sub

    ''' <summary>
    ''' LOGIN7: answers LOGINACK for the one login, else the server's login-failed error.
    ''' </summary>
    Private Function Login(ByVal body As Byte(), ByVal reply As BinaryWriter) As Boolean
        Dim loginUser As String = LoginText(body, 40, False)
        If loginUser <> user OrElse LoginText(body, 44, True) <> password Then
            WriteError(reply, 18456, 14, "Login failed for user '" & loginUser & "'.")
            Return False
        End If
        reply.Write(CByte(&HAD))
        reply.Write(CUShort(1 + 4 + 1 + ServerName.Length * 2 + 4))
        reply.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteName(reply, ServerName)
        reply.Write(New Byte() {14, 0, 0, 0})
        WriteDone(reply, 0, 0, 0)
        Return True
    End Function

    ''' <summary>
    ''' A LOGIN7 text field from its offset and length in characters; the password is scrambled by
    ''' swapping each byte's nibbles, then XOR &amp;HA5.
    ''' </summary>
    Private Shared Function LoginText(ByVal body As Byte(), ByVal field As Integer, ByVal scrambled As Boolean) As String
        Dim text(BitConverter.ToUInt16(body, field + 2) * 2 - 1) As Byte
        Array.Copy(body, BitConverter.ToUInt16(body, field), text, 0, text.Length)
        If scrambled Then
            For i As Integer = 0 To text.Length - 1
                Dim b As Integer = text(i) Xor &HA5
                text(i) = ((b << 4) And &HF0) Or (b >> 4)
            Next
        End If
        Return Encoding.Unicode.GetString(text)
    End Function

    Private Sub Batch(ByVal body As Byte(), ByVal reply As BinaryWriter)
        ' The batch text follows ALL_HEADERS, whose first 4 bytes give its length.
        Dim headers As Integer = BitConverter.ToInt32(body, 0)
        Dim sql As String = Encoding.Unicode.GetString(body, headers, body.Length - headers)
        Try
            Dim m As Match = Regex.Match(sql, "^\s*SELECT\s+\*\s+FROM\s+(\S+)\s+WHERE\s+(.+?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                Dim table As DataTable = data.Tables(m.Groups(1).Value)
                If table Is Nothing Then
                    WriteError(reply, 208, 16, "Invalid object name '" & m.Groups(1).Value & "'.")
                Else
                    WriteRows(reply, table, table.Select(m.Groups(2).Value))
                End If
                Return
            End If
            m = Regex.Match(sql, "^\s*EXEC\s+ClrReader\s+(-?\d+)\s*$", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim builder As New SqlConnectionStringBuilder()
                builder.DataSource = "localhost," & Port
                builder.InitialCatalog = "AdventureWorks"
                builder.UserID = user
                builder.Password = password
                Using cn As New SqlConnection(builder.ConnectionString)
                    cn.Open()
                    StoredProcedures.ReadEmployee(cn, CInt(m.Groups(1).Value))
                End Using
                WriteDone(reply, 0, 0, 0)
                Return
            End If
            WriteError(reply, 102, 15, "The SQL Server stand-in does not run: " & sql)
        Catch exp As Exception
            WriteError(reply, 50000, 16, exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' COLMETADATA, a ROW a row and DONE: int columns as nullable INTN, the rest as NVARCHAR.
    ''' </summary>
    Private Shared Sub WriteRows(ByVal reply As BinaryWriter, ByVal table As DataTable, ByVal rows As DataRow())
        reply.Write(CByte(&H81))
        reply.Write(CUShort(table.Columns.Count))
        For Each column As DataColumn In table.Columns
            reply.Write(0)
            reply.Write(CUShort(1))
            If column.DataType Is GetType(Integer) Then
                reply.Write(New Byte() {&H26, 4})
            Else
                reply.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            WriteName(reply, column.ColumnName)
        Next
        For Each row As DataRow In rows
            reply.Write(CByte(&HD1))
            For Each column As DataColumn In table.Columns
                If column.DataType Is GetType(Integer) Then
                    If row.IsNull(column) Then
                        reply.Write(CByte(0))
                    Else
                        reply.Write(CByte(4))
                        reply.Write(CInt(row(column)))
                    End If
                ElseIf row.IsNull(column) Then
                    reply.Write(CUShort(&HFFFF))
                Else
                    Dim text As Byte() = Encoding.Unicode.GetBytes(CStr(row(column)))
                    reply.Write(CUShort(text.Length))
                    reply.Write(text)
                End If
            Next
        Next
        WriteDone(reply, &H10, &HC1, rows.Length)
    End Sub

    ''' <summary>
    ''' An ERROR token and a DONE with its error bit.
    ''' </summary>
    Private Shared Sub WriteError(ByVal reply As BinaryWriter, ByVal number As Integer, ByVal severity As Byte, ByVal message As String)
        reply.Write(CByte(&HAA))
        reply.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + ServerName.Length * 2 + 1 + 4))
        reply.Write(number)
        reply.Write(CByte(1))
        reply.Write(severity)
        reply.Write(CUShort(message.Length))
        reply.Write(Encoding.Unicode.GetBytes(message))
        WriteName(reply, ServerName)
        reply.Write(CByte(0))
        reply.Write(0)
        WriteDone(reply, 2, 0, 0)
    End Sub

    Private Shared Sub WriteName(ByVal reply As BinaryWriter, ByVal name As String)
        reply.Write(CByte(name.Length))
        reply.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Shared Sub WriteDone(ByVal reply As BinaryWriter, ByVal status As UShort, ByVal command As UShort, ByVal rows As Long)
        reply.Write(CByte(&HFD))
        reply.Write(status)
        reply.Write(command)
        reply.Write(rows)
    End Sub
End Class

Module Program
    ''' <summary>
    ''' mono SqlServer.exe &lt;user&gt; &lt;password&gt; [port, 1433 if left out]
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim server As New TdsServer(If(args.Length > 2, CInt(args(2)), 1433), args(0), args(1),
                                    Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AdventureWorks.xml"))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on localhost," & server.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
