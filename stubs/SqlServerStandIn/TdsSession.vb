' SQL Server stand-in (stub): one client connection. PRELOGIN (no encryption), LOGIN7 (opens the
' PostgreSQL session of that user, password and database), SQL batches and RPC requests, each run on
' PostgreSQL; rows come back with integers as int, booleans as bit and the rest as nvarchar(max).
Public Class TdsSession

    Private Shared ReadOnly CatalogDone As New HashSet(Of String)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mPostgres As String
    Private mConnection As NpgsqlConnection
    Private mPacketSize As Integer = 4096
    Private mReply As New MemoryStream
    Private mOut As New BinaryWriter(mReply, Encoding.Unicode)

    Public Sub New(ByVal client As TcpClient, ByVal postgres As String)
        mClient = client
        mStream = client.GetStream()
        mPostgres = postgres
    End Sub

    Public Sub Run()
        Try
            Dim data As Byte() = Nothing
            Do
                Select Case ReadMessage(data)
                    Case -1
                        Exit Do
                    Case &H12
                        Prelogin()
                    Case &H10
                        If Not Login(data) Then Exit Do
                    Case &H1
                        Batch(Encoding.Unicode.GetString(data, HeadersLength(data), data.Length - HeadersLength(data)))
                    Case &H3
                        Rpc(data, HeadersLength(data))
                    Case &H6
                        ' An attention gets its acknowledging DONE at once; unlike SQL Server,
                        ' nothing is cancelled, since each request has already finished before the
                        ' next message is read.
                        WriteDone(&HFD, &H20, 0, 0)
                        Send()
                End Select
            Loop
        Catch ex As IOException
        Finally
            If mConnection IsNot Nothing Then mConnection.Dispose()
            mClient.Close()
        End Try
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef data As Byte()) As Integer
        Dim body As New MemoryStream
        Dim header As Byte()
        Do
            header = ReadExact(8)
            If header Is Nothing Then Return -1
            Dim part As Byte() = ReadExact(header(2) * 256 + header(3) - 8)
            If part Is Nothing Then Return -1
            body.Write(part, 0, part.Length)
        Loop Until (header(1) And 1) = 1
        data = body.ToArray()
        Return header(0)
    End Function

    Private Function ReadExact(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = mStream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Sends the reply written so far as tabular result packets of at most the packet size.
    ''' </summary>
    Private Sub Send()
        mOut.Flush()
        Dim reply As Byte() = mReply.ToArray()
        Dim position As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(mPacketSize - 8, reply.Length - position)
            Dim last As Boolean = position + size >= reply.Length
            ' The SPID bytes stay zero here, where SQL Server puts the session's process id.
            Dim header As Byte() = {&H4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}
            mStream.Write(header, 0, 8)
            mStream.Write(reply, position, size)
            position += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
        mReply.SetLength(0)
    End Sub

    ''' <summary>
    ''' SQL batches and RPC requests start with ALL_HEADERS, whose first four bytes give its length.
    ''' </summary>
    Private Shared Function HeadersLength(ByVal data As Byte()) As Integer
        Return BitConverter.ToInt32(data, 0)
    End Function
#End Region

#Region "Login"
    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS, then their data.
        mOut.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                               15, 0, 7, &HD0, 0, 0, 2, 0, 0})
        Send()
    End Sub

    Private Function Login(ByVal data As Byte()) As Boolean
        Dim field As Func(Of Integer, String) = Function(at) Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, at), BitConverter.ToUInt16(data, at + 2) * 2)
        Dim user As String = field(40)
        Dim database As String = field(68)
        Dim scrambled As Byte() = Encoding.Unicode.GetBytes(field(44))
        For i As Integer = 0 To scrambled.Length - 1
            Dim b As Integer = scrambled(i) Xor &HA5
            scrambled(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        mPacketSize = BitConverter.ToInt32(data, 8)

        ' Windows Authentication: the SSPI token (offset and length at bytes 78 and 80) names the login,
        ' whose PostgreSQL role this program's own login (in mPostgres) takes on.
        Dim token As Integer = BitConverter.ToUInt16(data, 80)
        Dim settings As New NpgsqlConnectionStringBuilder(mPostgres)
        If token = 0 Then
            settings.Username = user
            settings.Password = Encoding.Unicode.GetString(scrambled)
        End If
        If database <> "" Then settings.Database = database
        Try
            If token > 0 Then user = WindowsLogin(Convert.ToBase64String(data, BitConverter.ToUInt16(data, 78), token))
            mConnection = New NpgsqlConnection(settings.ConnectionString)
            mConnection.Open()
            If token > 0 Then
                Using command As New NpgsqlCommand("SELECT set_config('role', $1, false)", mConnection)
                    command.Parameters.Add(New NpgsqlParameter With {.Value = user})
                    command.ExecuteNonQuery()
                End Using
            End If
        Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is Security.Authentication.AuthenticationException
            ' Unlike SQL Server, whose login-failed message ends at the user's name and keeps the
            ' reason in its own log, this message carries PostgreSQL's reason to the client.
            WriteError(18456, 14, "Login failed for user '" & user & "'. " & ex.Message)
            WriteDone(&HFD, 2, 0, 0)
            Send()
            Return False
        End Try
        ApplyCatalog()

        WriteEnvChange(1, Encoding.Unicode.GetBytes(mConnection.Database), True)
        WriteEnvChange(7, Collation, False)
        WriteEnvChange(4, Encoding.Unicode.GetBytes(mPacketSize.ToString()), True)
        Dim program As Byte() = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        mOut.Write(CByte(&HAD))
        mOut.Write(CUShort(10 + program.Length))
        mOut.Write(New Byte() {1, &H74, 0, 0, 4, CByte(program.Length \ 2)})
        mOut.Write(program)
        mOut.Write(New Byte() {15, 0, 7, &HD0})
        WriteDone(&HFD, 0, 0, 0)
        Send()
        Return True
    End Function

    ''' <summary>
    ''' Checks a Kerberos token against the keytab that KRB5_KTNAME names; returns the principal's
    ''' name before '@'.
    ''' </summary>
    Private Shared Function WindowsLogin(ByVal token As String) As String
        Using check As New Security.NegotiateAuthentication(New Security.NegotiateAuthenticationServerOptions())
            Dim status As Security.NegotiateAuthenticationStatusCode
            check.GetOutgoingBlob(token, status)
            ' Only a token that completes in one step is accepted; SQL Server carries on a
            ' multi-step SSPI exchange, such as NTLM needs, which this stub refuses instead of
            ' answering.
            If status <> Security.NegotiateAuthenticationStatusCode.Completed Then Throw New Security.Authentication.AuthenticationException("Windows login refused: " & status.ToString())
            Return check.RemoteIdentity.Name.Split("@"c)(0)
        End Using
    End Function

    ''' <summary>
    ''' Makes schema sys (catalog.sql beside this program) once in each database that a login opens.
    ''' </summary>
    Private Sub ApplyCatalog()
        SyncLock CatalogDone
            If CatalogDone.Contains(mConnection.Database) Then Exit Sub
            Try
                Using command As New NpgsqlCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "catalog.sql")), mConnection)
                    command.ExecuteNonQuery()
                End Using
                mConnection.ReloadTypes()
                CatalogDone.Add(mConnection.Database)
            Catch ex As PostgresException
                Console.WriteLine("catalog.sql in {0}: {1}", mConnection.Database, ex.Message)
            End Try
        End SyncLock
    End Sub
#End Region

#Region "Requests"
    ''' <summary>
    ''' SqlClient's FillSchema wraps a query in SET FMTONLY / NO_BROWSETABLE: with FMTONLY on only the
    ''' columns go back. TOP (100) PERCENT has no PostgreSQL form and changes nothing, so it goes.
    ''' </summary>
    Private Sub Batch(ByVal sql As String)
        Dim formatOnly As Boolean = Regex.IsMatch(sql, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", " ", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "TOP\s*\(\s*100\s*\)\s*PERCENT", " ", RegexOptions.IgnoreCase)
        If sql.Trim() = "" Then
            WriteDone(&HFD, 0, 0, 0)
            Send()
        Else
            ' Apart from the two rewrites above, the text reaches PostgreSQL as sent, so it is
            ' read as PostgreSQL's SQL, not as the T-SQL that SQL Server would run.
            Execute(New NpgsqlCommand(sql, mConnection), If(formatOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default), &HFD)
        End If
    End Sub

    ''' <summary>
    ''' Runs the routine of the request's name with its parameters as named arguments: CALL for a
    ''' procedure, SELECT * FROM for a function, so the rows it returns come back.
    ''' </summary>
    Private Sub Rpc(ByVal data As Byte(), ByVal at As Integer)
        Dim command As New NpgsqlCommand("", mConnection)
        Try
            Dim nameLength As Integer = BitConverter.ToUInt16(data, at)
            If nameLength = &HFFFF Then Throw New NotSupportedException("RPC by procedure id is not supported")
            Dim name As String = Encoding.Unicode.GetString(data, at + 2, nameLength * 2)
            at += 2 + nameLength * 2 + 2
            Dim arguments As New List(Of String)
            While at < data.Length AndAlso data(at) <> &HFF AndAlso data(at) <> &H80
                Dim parameter As String = Encoding.Unicode.GetString(data, at + 1, data(at) * 2).TrimStart("@"c).ToLowerInvariant()
                at += 1 + data(at) * 2 + 1
                command.Parameters.Add(New NpgsqlParameter With {.Value = ReadValue(data, at)})
                arguments.Add("""" & parameter.Replace("""", """""") & """ => $" & command.Parameters.Count)
            End While

            Dim kind As Object
            Using lookup As New NpgsqlCommand("SELECT prokind::text FROM pg_proc WHERE oid = $1::regproc", mConnection)
                lookup.Parameters.Add(New NpgsqlParameter With {.Value = name})
                kind = lookup.ExecuteScalar()
            End Using
            command.CommandText = If(CStr(kind) = "p", "CALL ", "SELECT * FROM ") & name & "(" & String.Join(", ", arguments) & ")"
        Catch ex As Exception When TypeOf ex Is PostgresException OrElse TypeOf ex Is NotSupportedException
            WriteError(50000, 16, ex.Message)
            WriteDone(&HFE, 2, 0, 0)
            Send()
            Return
        End Try
        ' No RETURNSTATUS or output parameter values follow the rows, which SQL Server sends after
        ' a procedure call.
        Execute(command, CommandBehavior.Default, &HFE)
    End Sub

    ''' <summary>
    ''' Reads one RPC parameter's TYPE_INFO and value: the integer, bit, float and character types
    ''' that SqlClient sends for the program's parameters.
    ''' </summary>
    Private Shared Function ReadValue(ByVal data As Byte(), ByRef at As Integer) As Object
        Dim type As Byte = data(at)
        Select Case type
            Case &H26, &H68, &H6D
                Dim length As Integer = data(at + 2)
                at += 3 + length
                If length = 0 Then Return DBNull.Value
                Dim start As Integer = at - length
                If type = &H68 Then Return data(start) <> 0
                If type = &H6D Then Return If(length = 4, CDbl(BitConverter.ToSingle(data, start)), BitConverter.ToDouble(data, start))
                Select Case length
                    Case 1 : Return CShort(data(start))
                    Case 2 : Return BitConverter.ToInt16(data, start)
                    Case 4 : Return BitConverter.ToInt32(data, start)
                    Case Else : Return BitConverter.ToInt64(data, start)
                End Select
            Case &HE7, &HEF, &HA7, &HAF
                Dim encoding As Encoding = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1)
                Dim maximum As Integer = BitConverter.ToUInt16(data, at + 1)
                at += 8
                Dim text As New MemoryStream
                If maximum = &HFFFF Then
                    Dim total As ULong = BitConverter.ToUInt64(data, at)
                    at += 8
                    If total = ULong.MaxValue Then Return DBNull.Value
                    Do
                        Dim chunk As Integer = BitConverter.ToInt32(data, at)
                        text.Write(data, at + 4, chunk)
                        at += 4 + chunk
                        If chunk = 0 Then Exit Do
                    Loop
                Else
                    Dim length As Integer = BitConverter.ToUInt16(data, at)
                    at += 2
                    If length = &HFFFF Then Return DBNull.Value
                    text.Write(data, at, length)
                    at += length
                End If
                Return encoding.GetString(text.ToArray())
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported")
        End Select
    End Function

    ''' <summary>
    ''' Runs a command on PostgreSQL and writes each result set, then the final DONE (or DONEPROC);
    ''' PostgreSQL's error goes back as a TDS error.
    ''' </summary>
    Private Sub Execute(ByVal command As NpgsqlCommand, ByVal behavior As CommandBehavior, ByVal doneToken As Byte)
        Try
            Using reader As NpgsqlDataReader = command.ExecuteReader(behavior)
                Do
                    If reader.FieldCount > 0 Then WriteResult(reader)
                Loop While reader.NextResult()
                WriteDone(doneToken, &H10, 0, Math.Max(reader.RecordsAffected, 0))
            End Using
        Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is InvalidCastException
            ' Rows already written are dropped: the error is the whole reply.
            mOut.Flush()
            mReply.SetLength(0)
            WriteError(50000, 16, ex.Message)
            WriteDone(doneToken, 2, 0, 0)
        Finally
            command.Dispose()
        End Try
        Send()
    End Sub
#End Region

#Region "Tokens"
    Private Sub WriteResult(ByVal reader As NpgsqlDataReader)
        Dim types(reader.FieldCount - 1) As Type
        mOut.Write(CByte(&H81))
        mOut.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = reader.GetFieldType(i)
            ' User type 0; flags: nullable, updatability unknown (so no DataColumn is read-only).
            mOut.Write(0UI)
            mOut.Write(CUShort(&H9))
            Select Case Type.GetTypeCode(types(i))
                Case TypeCode.Int16 : mOut.Write(New Byte() {&H26, 2})
                Case TypeCode.Int32 : mOut.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : mOut.Write(New Byte() {&H26, 8})
                Case TypeCode.Boolean : mOut.Write(New Byte() {&H68, 1})
                Case Else
                    types(i) = GetType(String)
                    mOut.Write(New Byte() {&HE7, &HFF, &HFF})
                    mOut.Write(Collation)
            End Select
            WriteName(reader.GetName(i))
        Next

        Dim rows As Long = 0
        While reader.Read()
            mOut.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = reader.GetValue(i)
                Select Case Type.GetTypeCode(types(i))
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean
                        Dim size As Integer = If(types(i) Is GetType(Boolean), 1, Runtime.InteropServices.Marshal.SizeOf(types(i)))
                        If IsDBNull(value) Then
                            mOut.Write(CByte(0))
                        Else
                            mOut.Write(CByte(size))
                            mOut.Write(BitConverter.GetBytes(If(TypeOf value Is Boolean, -CLng(value), CLng(value))), 0, size)
                        End If
                    Case Else
                        If IsDBNull(value) Then
                            mOut.Write(ULong.MaxValue)
                        Else
                            Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                            mOut.Write(CULng(text.Length))
                            If text.Length > 0 Then
                                mOut.Write(text.Length)
                                mOut.Write(text)
                            End If
                            mOut.Write(0)
                        End If
                End Select
            Next
            rows += 1
        End While
        WriteDone(&HFD, &H11, &HC1, rows)
    End Sub

    Private Sub WriteName(ByVal name As String)
        mOut.Write(CByte(name.Length))
        mOut.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Sub WriteDone(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal rows As Long)
        mOut.Write(token)
        mOut.Write(CUShort(status))
        mOut.Write(CUShort(command))
        mOut.Write(rows)
    End Sub

    Private Sub WriteError(ByVal number As Integer, ByVal severity As Byte, ByVal message As String)
        Dim text As Byte() = Encoding.Unicode.GetBytes(message)
        mOut.Write(CByte(&HAA))
        mOut.Write(CUShort(4 + 1 + 1 + 2 + text.Length + 1 + 1 + 4))
        mOut.Write(number)
        mOut.Write(CByte(1))
        mOut.Write(severity)
        mOut.Write(CUShort(message.Length))
        mOut.Write(text)
        ' Server and procedure names go out empty and the line number is always 1, where SQL
        ' Server gives its server name, the procedure and the real line.
        mOut.Write(New Byte() {0, 0})
        mOut.Write(1)
    End Sub

    ''' <summary>
    ''' An ENVCHANGE with its new value and an empty old one; text values are counted in characters.
    ''' </summary>
    Private Sub WriteEnvChange(ByVal type As Byte, ByVal value As Byte(), ByVal isText As Boolean)
        mOut.Write(CByte(&HE3))
        mOut.Write(CUShort(1 + 1 + value.Length + 1))
        mOut.Write(type)
        mOut.Write(CByte(If(isText, value.Length \ 2, value.Length)))
        mOut.Write(value)
        mOut.Write(CByte(0))
    End Sub
#End Region

End Class
