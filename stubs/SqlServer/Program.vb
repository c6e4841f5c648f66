' Stand-in for Microsoft SQL Server, which can't be had here: a small TDS 7.4 listener on
' 127.0.0.1 that speaks as much of the protocol as SqlClient uses for what Ventas does and hands
' every statement on to PostgreSQL through Npgsql. Every result is what PostgreSQL computed.
' Usage: SqlServer [port] [T-SQL files...]; the files run at start, split at lines holding only GO.
Module Program
    Public ConnectionString As String

    Function Main(args As String()) As Integer
        Dim port = 1433
        Dim files As New List(Of String)
        For Each a In args
            If a.All(AddressOf Char.IsDigit) Then port = CInt(a) Else files.Add(a)
        Next
        ' Day-first date text, as SQL Server reads it for a Spanish login.
        Dim server = "Host=/var/run/postgresql;Username=" & Environment.UserName & ";Options=-c DateStyle=ISO,DMY"
        Using admin As New NpgsqlConnection(server & ";Database=postgres")
            admin.Open()
            Exec(admin, "DROP DATABASE IF EXISTS sentventas WITH (FORCE)")
            Exec(admin, "CREATE DATABASE sentventas")
        End Using
        ConnectionString = server & ";Database=sentventas"
        Using pg As New NpgsqlConnection(ConnectionString)
            pg.Open()
            ' Told rather than rewritten: + joins text, and text is stored into numeric columns.
            Exec(pg, "CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat)")
            Exec(pg, "CREATE CAST (text AS numeric) WITH INOUT AS ASSIGNMENT")
            For Each f In files
                For Each batch In Regex.Split(File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Tsql.Run(pg, batch, Tsql.Variables(), Nothing, False)
                Next
            Next
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim session As New Session(listener.AcceptTcpClient())
            Dim thread As New Thread(AddressOf session.Serve) With {.IsBackground = True}
            thread.Start()
        Loop
    End Function

    Public Sub Exec(pg As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module

''' <summary>
''' One client connection: reads TDS messages and answers each, on a PostgreSQL connection of its own.
''' </summary>
Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly out As New Tds
    Private pg As NpgsqlConnection
    Private packetSize As Integer = 4096
    Private descriptor As Long
    Private inTransaction As Boolean

    Public Sub New(client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    Public Sub Serve()
        Try
            Dim type, status As Byte
            Dim message = Receive(type, status)
            While message IsNot Nothing
                Try
                    ' A pooled connection used again: end what the last user left open.
                    If (status And &H18) <> 0 Then
                        If inTransaction Then Transact("ROLLBACK")
                        ' Only the open transaction is rolled back on a connection reset. SQL
                        ' Server's reset also clears the session's SET options and temporary
                        ' tables, which this stub leaves in place on the PostgreSQL connection.
                        out.EnvChange(18, {}, {})
                    End If
                    Select Case type
                        Case &H12 : out.Raw({0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                             12, 0, 15, &HA0, 0, 0, 2, 0, 0, 0, 0, 0, 0}) ' PRELOGIN: encryption not supported
                        Case &H10 : Login(message)
                        Case &H1
                            Dim at = BitConverter.ToInt32(message, 0)
                            Tsql.Run(pg, Encoding.Unicode.GetString(message, at, message.Length - at), Tsql.Variables(), out, False)
                            out.Done(&HFD, 0, 0, 0)
                        Case &H3 : Rpc(message)
                        Case &HE : TransactionManager(message)
                        ' Attention is only acknowledged, so nothing is cancelled. Each request
                        ' has already run to its end before the next message is read. SQL Server
                        ' instead stops the request that is running.
                        Case &H6 : out.Done(&HFD, &H20, 0, 0) ' attention
                    End Select
                Catch ex As Exception
                    out.Error(ex.Message)
                    out.Done(If(type = &H3, CByte(&HFE), CByte(&HFD)), &H2, 0, 0)
                End Try
                out.Send(stream, packetSize)
                message = Receive(type, status)
            End While
        Catch ex As IOException
        Finally
            pg?.Dispose()
            client.Dispose()
        End Try
    End Sub

    ''' <summary>One whole message, its packets joined; Nothing when the client has gone.</summary>
    Private Function Receive(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not Fill(header) Then Return Nothing
            If message.Length = 0 Then type = header(0) : status = header(1)
            Dim data((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not Fill(data) Then Return Nothing
            message.Write(data)
        Loop Until (header(1) And 1) <> 0
        Return message.ToArray()
    End Function

    Private Function Fill(buffer As Byte()) As Boolean
        Dim n = 0
        While n < buffer.Length
            Dim k = stream.Read(buffer, n, buffer.Length - n)
            If k = 0 Then Return False
            n += k
        End While
        Return True
    End Function

    Private Sub Login(message As Byte())
        ' Login ignores the user name, password and database in the message, so any login is
        ' accepted and every session uses sentventas. SQL Server checks the credentials and opens
        ' the database the client asks for.
        pg = New NpgsqlConnection(Program.ConnectionString)
        pg.Open()
        Dim requested = BitConverter.ToInt32(message, 8)
        If requested = 0 Then requested = packetSize
        out.EnvChange(1, Tds.U("sentventas"), Tds.U("master"), 2)
        out.EnvChange(2, Tds.U("Español"), {}, 2)
        out.EnvChange(7, Tds.Collation, {})
        out.EnvChange(4, Tds.U(requested.ToString()), Tds.U(packetSize.ToString()), 2)
        Dim name = Tds.U("SqlServer stand-in")
        out.Raw({&HAD, CByte(10 + name.Length), 0, 1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
        out.Raw(name)
        out.Raw({12, 0, 15, &HA0})
        out.Done(&HFD, 0, 0, 0)
        out.Send(stream, packetSize)
        packetSize = requested
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then the values it names.</summary>
    Private Sub Rpc(message As Byte())
        ' The procedure's name or ID is skipped, not read, so every RPC runs as sp_executesql. SQL
        ' Server runs the procedure that the request names.
        Dim p = BitConverter.ToInt32(message, 0)
        Dim nameLength = BitConverter.ToUInt16(message, p)
        p += If(nameLength = &HFFFF, 4, 2 + nameLength * 2) + 2
        Dim vars = Tsql.Variables()
        Dim statement As String = Nothing
        Dim index = 0
        While p < message.Length
            Dim name = Encoding.Unicode.GetString(message, p + 1, message(p) * 2)
            p += 2 + message(p) * 2
            Dim value = ReadValue(message, p)
            ' Parameter 1, the declarations text, is dropped. No RETURNVALUE tokens are written,
            ' so output parameters never come back to the client as they do from SQL Server.
            If index = 0 Then statement = CStr(value) Else If index > 1 Then vars(name) = value
            index += 1
        End While
        Tsql.Run(pg, statement, vars, out, True)
        out.Raw({&H79, 0, 0, 0, 0}) ' RETURNSTATUS 0
        out.Done(&HFE, 0, 0, 0)
    End Sub

    Private Shared Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim type = m(p)
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMEN
                Dim n = m(p + 2), at = p + 3
                p = at + n
                If n = 0 Then Return DBNull.Value
                Select Case type
                    Case &H68 : Return m(at) <> 0
                    Case &H6D : Return If(n = 4, BitConverter.ToSingle(m, at), BitConverter.ToDouble(m, at))
                    Case &H6F : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(BitConverter.ToUInt32(m, at + 4) / 0.3)
                End Select
                Select Case n
                    Case 1 : Return m(at)
                    Case 2 : Return BitConverter.ToInt16(m, at)
                    Case 4 : Return BitConverter.ToInt32(m, at)
                    Case Else : Return BitConverter.ToInt64(m, at)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim scale = m(p + 3), n = m(p + 4), at = p + 5
                p = at + n
                If n = 0 Then Return DBNull.Value
                Dim mantissa(11) As Byte
                Array.Copy(m, at + 1, mantissa, 0, Math.Min(12, n - 1))
                Return New Decimal(BitConverter.ToInt32(mantissa, 0), BitConverter.ToInt32(mantissa, 4), BitConverter.ToInt32(mantissa, 8), m(at) = 0, scale)
            Case &HE7 ' NVARCHAR, with nvarchar(max) sent in chunks
                Dim text As New MemoryStream
                If BitConverter.ToUInt16(m, p + 1) = &HFFFF Then
                    p += 8
                    If BitConverter.ToInt64(m, p) = -1 Then p += 8 : Return DBNull.Value
                    p += 8
                    Do
                        Dim chunk = BitConverter.ToInt32(m, p)
                        text.Write(m, p + 4, chunk)
                        p += 4 + chunk
                        If chunk = 0 Then Exit Do
                    Loop
                Else
                    Dim n = BitConverter.ToUInt16(m, p + 8)
                    p += 10
                    If n = &HFFFF Then Return DBNull.Value
                    text.Write(m, p, n)
                    p += n
                End If
                Return Encoding.Unicode.GetString(text.ToArray())
        End Select
        Throw New NotSupportedException("TDS type " & type)
    End Function

    ''' <summary>Begin, commit and rollback requests, on this client's PostgreSQL connection.</summary>
    Private Sub TransactionManager(message As Byte())
        Dim p = BitConverter.ToInt32(message, 0)
        Select Case BitConverter.ToUInt16(message, p)
            Case 5
                Dim levels = {"READ COMMITTED", "READ UNCOMMITTED", "READ COMMITTED", "REPEATABLE READ", "SERIALIZABLE", "REPEATABLE READ"}
                Transact("BEGIN ISOLATION LEVEL " & levels(message(p + 2)))
                descriptor += 1
                out.EnvChange(8, BitConverter.GetBytes(descriptor), {})
            Case 7
                Transact("COMMIT")
                out.EnvChange(9, {}, BitConverter.GetBytes(descriptor))
            Case 8
                Transact("ROLLBACK")
                out.EnvChange(10, {}, BitConverter.GetBytes(descriptor))
        End Select
        out.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Transact(sql As String)
        inTransaction = sql.StartsWith("BEGIN")
        Program.Exec(pg, sql)
    End Sub
End Class
