' Stand-in for SQL Server, which can't be had here: a small TDS server on 127.0.0.1 that hands each
' SQL batch and sp_executesql call to SQLite (Mono.Data.Sqlite) and answers with the result sets
' (every column as nvarchar), row counts, NULLs and errors that come back. A database attached as dbo
' lets [dbo].[name] and name both resolve. It accepts any login and offers no encryption.
' Usage: SqlServer.exe <port> <schema script>
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Public Module SqlServerStandIn
    Private ReadOnly database As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub Main(args As String())
        database.Open()
        ' SQLite runs each statement text as it is, so T-SQL syntax that SQLite lacks fails with
        ' an error here where SQL Server would run it.
        Using command As New SqliteCommand("ATTACH DATABASE ':memory:' AS dbo; " & File.ReadAllText(args(1)), database)
            command.ExecuteNonQuery()
        End Using
        Dim server As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        server.Start()
        Do
            Dim client = server.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using stream = client.GetStream()
            Do
                Dim header(7) As Byte
                If Not Fill(stream, header) Then Return
                Dim message As New List(Of Byte)
                Dim part(header(2) * 256 + header(3) - 9) As Byte
                Fill(stream, part)
                message.AddRange(part)
                Do While (header(1) And 1) = 0
                    Fill(stream, header)
                    ReDim part(header(2) * 256 + header(3) - 9)
                    Fill(stream, part)
                    message.AddRange(part)
                Loop
                Dim reply As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
                Select Case header(0)
                    Case &H12 ' pre-login: version 15.0, encryption not supported
                        reply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' login: collation, login acknowledgement for TDS 7.4
                        reply.Write(New Byte() {&HE3, 8, 0, 7, 5}) : reply.Write(collation) : reply.Write(CByte(0))
                        reply.Write(CByte(&HAD)) : reply.Write(CUShort(22)) : reply.Write(New Byte() {1, &H74, 0, 0, 4})
                        WriteName(reply, "SQLite") : reply.Write(New Byte() {15, 0, 0, 0})
                        WriteDone(reply, 0, 0)
                    Case 1 ' SQL batch
                        Dim start As Integer = BitConverter.ToInt32(message.ToArray(), 0)
                        Run(reply, Encoding.Unicode.GetString(message.ToArray(), start, message.Count - start), {})
                    Case 3 ' RPC: sp_executesql with its statement, declarations and parameters
                        Dim values = ReadParameters(message.ToArray())
                        Run(reply, values(0).Value, values.Skip(2).ToArray())
                    Case Else
                        ' Attention and transaction manager requests get only a plain DONE here;
                        ' SQL Server answers an attention with a DONE that carries the attention
                        ' flag, and it carries out transaction requests.
                        WriteDone(reply, 0, 0)
                End Select
                Dim data As Byte() = CType(reply.BaseStream, MemoryStream).ToArray()
                ' Replies are always split into packets of at most 4096 bytes whatever packet size
                ' the login asked for, while SQL Server uses the negotiated size.
                For offset As Integer = 0 To Math.Max(data.Length - 1, 0) Step 4088
                    Dim size As Integer = Math.Min(4088, data.Length - offset)
                    stream.Write(New Byte() {4, CByte(If(offset + size = data.Length, 1, 0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, 0, 0}, 0, 8)
                    stream.Write(data, offset, size)
                Next
            Loop
        End Using
    End Sub

    Private Function Fill(stream As Stream, buffer As Byte()) As Boolean
        Dim done As Integer = 0
        Do While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        Loop
        Return True
    End Function

    Private Function ReadParameters(message As Byte()) As List(Of SqliteParameter)
        Dim p As Integer = BitConverter.ToInt32(message, 0)
        p += If(BitConverter.ToUInt16(message, p) = &HFFFF, 4, 2 + 2 * BitConverter.ToUInt16(message, p)) + 2
        Dim values As New List(Of SqliteParameter)
        Do While p < message.Length
            Dim name As String = Encoding.Unicode.GetString(message, p + 1, 2 * message(p))
            p += 2 + 2 * message(p)
            Dim type As Byte = message(p)
            Dim bytes As Byte()
            If type = &HE7 OrElse type = &HA7 OrElse type = &HEF OrElse type = &HAF OrElse type = &HA5 OrElse type = &HAD Then
                Dim maxLength As Integer = BitConverter.ToUInt16(message, p + 1)
                p += If(type = &HA5 OrElse type = &HAD, 3, 8)
                If maxLength = &HFFFF Then ' PLP: total length, then chunks up to a zero-length one
                    Dim isNull As Boolean = BitConverter.ToInt64(message, p) = -1
                    p += 8
                    Dim chunks As New List(Of Byte)
                    Do Until isNull OrElse BitConverter.ToInt32(message, p) = 0
                        chunks.AddRange(message.Skip(p + 4).Take(BitConverter.ToInt32(message, p)))
                        p += 4 + BitConverter.ToInt32(message, p)
                    Loop
                    bytes = If(isNull, Nothing, chunks.ToArray())
                    p += If(isNull, 0, 4)
                Else
                    Dim length As Integer = BitConverter.ToUInt16(message, p)
                    bytes = If(length = &HFFFF, Nothing, message.Skip(p + 2).Take(length).ToArray())
                    p += 2 + If(bytes Is Nothing, 0, length)
                End If
            Else ' one length byte: uniqueidentifier, int, bit, float, datetime
                bytes = message.Skip(p + 3).Take(message(p + 2)).ToArray()
                p += 3 + bytes.Length
                If bytes.Length = 0 Then bytes = Nothing
            End If
            Dim value As Object = DBNull.Value
            If bytes IsNot Nothing Then
                Select Case type
                    Case &HE7, &HEF : value = Encoding.Unicode.GetString(bytes)
                    Case &HA7, &HAF : value = Encoding.UTF8.GetString(bytes)
                    Case &H24 : value = New Guid(bytes).ToString()
                    Case &H26, &H68 : value = bytes.Select(Function(b, i) CLng(b) << (8 * i)).Sum()
                    Case &H6D : value = If(bytes.Length = 4, BitConverter.ToSingle(bytes, 0), BitConverter.ToDouble(bytes, 0))
                    Case &H6F
                        value = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) * 10 / 3).ToString("yyyy-MM-dd HH:mm:ss.fff")
                    Case Else : value = bytes
                End Select
            End If
            values.Add(New SqliteParameter(name, value))
        Loop
        Return values
    End Function

    Private Sub Run(reply As BinaryWriter, text As String, parameters As SqliteParameter())
        SyncLock database
            Try
                Using command As New SqliteCommand(text, database)
                    command.Parameters.AddRange(parameters)
                    Using reader = command.ExecuteReader()
                        Do
                            If reader.FieldCount = 0 Then Continue Do
                            reply.Write(CByte(&H81)) : reply.Write(CUShort(reader.FieldCount))
                            For i As Integer = 0 To reader.FieldCount - 1
                                reply.Write(0UI) : reply.Write(CUShort(1)) : reply.Write(CByte(&HE7)) : reply.Write(CUShort(8000)) : reply.Write(collation)
                                WriteName(reply, reader.GetName(i))
                            Next
                            Dim rows As Long = 0
                            Do While reader.Read()
                                reply.Write(CByte(&HD1))
                                For i As Integer = 0 To reader.FieldCount - 1
                                    Dim bytes As Byte() = If(reader.IsDBNull(i), Nothing, Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture)))
                                    reply.Write(If(bytes Is Nothing, UShort.MaxValue, CUShort(bytes.Length)))
                                    If bytes IsNot Nothing Then reply.Write(bytes)
                                Next
                                rows += 1
                            Loop
                            WriteDone(reply, &H11, rows)
                        Loop While reader.NextResult()
                        WriteDone(reply, &H10, Math.Max(reader.RecordsAffected, 0))
                    End Using
                End Using
            Catch ex As SqliteException
                Dim message As String = ex.Message.Replace(vbCrLf, " ").Replace(vbLf, " ")
                reply.Write(CByte(&HAA)) : reply.Write(CUShort(26 + 2 * message.Length))
                reply.Write(50000) : reply.Write(CByte(1)) : reply.Write(CByte(16))
                reply.Write(CUShort(message.Length)) : reply.Write(message.ToCharArray())
                WriteName(reply, "SQLite") : reply.Write(CByte(0)) : reply.Write(1)
                WriteDone(reply, 2, 0)
            End Try
        End SyncLock
    End Sub

    Private Sub WriteName(reply As BinaryWriter, name As String)
        reply.Write(CByte(name.Length)) : reply.Write(name.ToCharArray())
    End Sub

    Private Sub WriteDone(reply As BinaryWriter, status As UShort, rows As Long)
        reply.Write(CByte(&HFD)) : reply.Write(status) : reply.Write(CUShort(0)) : reply.Write(rows)
    End Sub
End Module
