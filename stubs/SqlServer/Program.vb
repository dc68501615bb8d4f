''' <summary>
''' Stand-in for the SQLEXPRESS instance of SQL Server, which can't be had on these machines. It
''' answers the SQL Server Browser's question for SQLEXPRESS on UDP 127.0.0.1:1434, and speaks as
''' much TDS on 127.0.0.1:PORT (the first argument) as SqlClient needs to log in, with Windows
''' login or as the SQL login sa whose password is SQLSERVER_SA_PASSWORD, and run the attach and
''' detach statements of the Tools scripts. It refuses any other statement, and prints each login
''' and batch with its outcome.
''' </summary>
Module Program
    ReadOnly Attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 14330)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim browser As New Thread(Sub() AnswerBrowser(port)) With {.IsBackground = True}
        browser.Start()
        Console.WriteLine("SQL Server stand-in: SQLEXPRESS on 127.0.0.1:{0}", port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            session.Start()
        Loop
    End Sub

    ''' <summary>A request is byte 4, the instance name and byte 0; the reply names the TCP port.</summary>
    Sub AnswerBrowser(ByVal port As Integer)
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Do
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim request As Byte() = udp.Receive(from)
            Dim instance As String = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(Chr(0))
            If request(0) <> 4 OrElse Not instance.Equals("SQLEXPRESS", StringComparison.OrdinalIgnoreCase) Then Continue Do
            Dim text As Byte() = Encoding.ASCII.GetBytes(String.Format("ServerName;{0};InstanceName;SQLEXPRESS;IsClustered;No;Version;9.00.1399.06;tcp;{1};;", Environment.MachineName, port))
            Dim reply(text.Length + 2) As Byte
            reply(0) = 5
            BitConverter.GetBytes(CUShort(text.Length)).CopyTo(reply, 1)
            text.CopyTo(reply, 3)
            udp.Send(reply, reply.Length, from)
        Loop
    End Sub

    Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New BinaryWriter(New MemoryStream())
                    Select Case type
                        Case &H12 : Prelogin(reply)
                        Case &H10 : Login(message, reply)
                        Case &H1 : Batch(message, reply)
                        Case Else
                            Console.WriteLine("message type {0} is not handled; connection closed", type)
                            Exit Do
                    End Select
                    Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Joins the packets of one message; Nothing when the client has closed the connection.</summary>
    Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim payload((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim length As Integer = payload.Length + 8
        Dim header As Byte() = {4, 1, CByte(length >> 8), CByte(length And 255), 0, 0, 1, 0}
        stream.Write(header, 0, 8)
        stream.Write(payload, 0, payload.Length)
    End Sub

    ''' <summary>VERSION and ENCRYPTION (not supported), so no TLS follows.</summary>
    Sub Prelogin(ByVal reply As BinaryWriter)
        reply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 9, 0, 0, 0, 0, 0, 2})
    End Sub

    ''' <summary>
    ''' The Kerberos token stands as the Windows login (flag 0x80 of byte 25). Else the user name
    ''' and the password (each byte XOR 0xA5 with its halves swapped) must be sa's. Then the
    ''' database is checked.
    ''' </summary>
    Sub Login(ByVal message As Byte(), ByVal reply As BinaryWriter)
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), 2 * BitConverter.ToUInt16(message, 70))
        ' Any login that sets this flag is accepted without reading or checking its SSPI token and
        ' without an SSPI reply, whereas SQL Server authenticates the Windows login.
        If (message(25) And &H80) = 0 Then
            Dim user As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 40), 2 * BitConverter.ToUInt16(message, 42))
            Dim password(2 * BitConverter.ToUInt16(message, 46) - 1) As Byte
            Array.Copy(message, BitConverter.ToUInt16(message, 44), password, 0, password.Length)
            For i As Integer = 0 To password.Length - 1
                Dim swapped As Integer = password(i) Xor &HA5
                password(i) = CByte(((swapped << 4) Or (swapped >> 4)) And 255)
            Next
            Console.WriteLine("SQL login {0}", user)
            If user <> "sa" OrElse Encoding.Unicode.GetString(password) <> Environment.GetEnvironmentVariable("SQLSERVER_SA_PASSWORD") Then
                WriteError(reply, 18456, String.Format("Login failed for user '{0}'.", user))
                Return
            End If
        End If
        If database = "" Then database = "master"
        Dim known As Boolean
        SyncLock Attached
            known = database.Equals("master", StringComparison.OrdinalIgnoreCase) OrElse Attached.Contains(database)
        End SyncLock
        Console.WriteLine("login to {0}", database)
        If Not known Then
            WriteError(reply, 4060, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", database))
            Return
        End If
        reply.Write(CByte(&HE3))
        reply.Write(CUShort(3 + 2 * database.Length + 12))
        reply.Write(CByte(1))
        WriteBVarChar(reply, database)
        WriteBVarChar(reply, "master")
        Dim program As String = "SQL Server stand-in"
        reply.Write(CByte(&HAD))
        reply.Write(CUShort(10 + 2 * program.Length))
        reply.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(reply, program)
        reply.Write(New Byte() {9, 0, 5, &H77})
        WriteDone(reply, 0)
        Console.WriteLine("  done")
    End Sub

    ''' <summary>Skips ALL_HEADERS and runs the UTF-16 text of the batch as one statement.</summary>
    Sub Batch(ByVal message As Byte(), ByVal reply As BinaryWriter)
        Dim skip As Integer = BitConverter.ToInt32(message, 0)
        Dim sql As String = Encoding.Unicode.GetString(message, skip, message.Length - skip).Trim()
        Console.WriteLine("batch: {0}", sql)
        Dim failure As KeyValuePair(Of Integer, String)
        SyncLock Attached
            failure = Run(sql)
        End SyncLock
        If failure.Key = 0 Then
            WriteDone(reply, 0)
            Console.WriteLine("  done")
        Else
            WriteError(reply, failure.Key, failure.Value)
        End If
    End Sub

    ''' <summary>Runs an attach or a detach; the result is the error's number and text, or number 0.</summary>
    Function Run(ByVal sql As String) As KeyValuePair(Of Integer, String)
        Dim detach As Match = Regex.Match(sql, "^(IF\s+DB_ID\s*\(\s*'(?<guard>[^']*)'\s*\)\s+IS\s+NOT\s+NULL\s+)?(EXEC(UTE)?\s+)?sp_detach_db\s+'(?<name>[^']*)'\s*;?$", Options)
        Dim attach As Match = Regex.Match(sql, "^CREATE\s+DATABASE\s+\[?(?<name>\w+)\]?\s+ON\s+(?<files>.*)\s+FOR\s+ATTACH\s*;?$", Options)
        If detach.Success Then
            Dim name As String = detach.Groups("name").Value
            If detach.Groups("guard").Success AndAlso Not Attached.Contains(detach.Groups("guard").Value) Then Return Nothing
            If Attached.Remove(name) Then Return Nothing
            Return Failure(15010, "The database '{0}' does not exist. Supply a valid database name. To see available databases, use sys.databases.", name)
        ElseIf attach.Success Then
            Dim name As String = attach.Groups("name").Value
            If Attached.Contains(name) Then Return Failure(1801, "Database '{0}' already exists. Choose a different database name.", name)
            For Each file As Match In Regex.Matches(attach.Groups("files").Value, "FILENAME\s*=\s*N?'(?<path>[^']*)'", Options)
                Dim path As String = file.Groups("path").Value
                Try
                    ' Each file is only opened for reading and writing, never read, so even empty
                    ' files attach here, where SQL Server would reject a file that is not a valid
                    ' database file.
                    IO.File.Open(path.Replace("\"c, IO.Path.DirectorySeparatorChar), FileMode.Open, FileAccess.ReadWrite).Close()
                Catch ex As Exception
                    Return Failure(5120, "Unable to open the physical file ""{0}"". Operating system error: ""{1}"".", path, ex.Message)
                End Try
            Next
            Attached.Add(name)
            Return Nothing
        End If
        Return Failure(50000, "The SQL Server stand-in does not run this statement.")
    End Function

    Function Failure(ByVal number As Integer, ByVal text As String, ByVal ParamArray values As Object()) As KeyValuePair(Of Integer, String)
        Return New KeyValuePair(Of Integer, String)(number, String.Format(text, values))
    End Function

    Sub WriteError(ByVal reply As BinaryWriter, ByVal number As Integer, ByVal text As String)
        Dim server As String = Environment.MachineName & "\SQLEXPRESS"
        reply.Write(CByte(&HAA))
        reply.Write(CUShort(4 + 1 + 1 + 2 + 2 * text.Length + 1 + 2 * server.Length + 1 + 4))
        reply.Write(number)
        reply.Write(CByte(1))
        reply.Write(CByte(16))
        reply.Write(CUShort(text.Length))
        reply.Write(Encoding.Unicode.GetBytes(text))
        WriteBVarChar(reply, server)
        WriteBVarChar(reply, "")
        reply.Write(1)
        WriteDone(reply, 2)
        Console.WriteLine("  error {0}: {1}", number, text)
    End Sub

    Sub WriteBVarChar(ByVal reply As BinaryWriter, ByVal text As String)
        reply.Write(CByte(text.Length))
        reply.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Sub WriteDone(ByVal reply As BinaryWriter, ByVal status As UShort)
        reply.Write(CByte(&HFD))
        reply.Write(status)
        reply.Write(CUShort(0))
        reply.Write(CULng(0))
    End Sub
End Module
