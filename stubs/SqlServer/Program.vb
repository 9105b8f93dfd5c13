' SQL Server stand-in for the 002_part edition: no SQL Server can be had on these machines.
' A small TDS server on 127.0.0.1 that speaks as much of the protocol as System.Data.SqlClient under Mono uses:
' PRELOGIN (encryption not supported, so no TLS follows), LOGIN7, SQL batches and RPC calls of sp_executesql.
' Each statement, with its parameters bound by name, runs in SQLite (Mono.Data.Sqlite) over one store file,
' and its real outcome goes back: result rows, the row count, or an ERROR token.
' Usage: mono SqlServer.exe PORT STORE
Module Program
    Private store As SqliteConnection
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        store = New SqliteConnection("Data Source=" & args(1) & ";Version=3")
        store.Open()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' Answers one connection's messages until it closes.
    Private Sub Serve(client As TcpClient)
        Dim packetSize As Integer = 4096
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New BinaryWriter(New MemoryStream())
                    Select Case type
                        Case 18 : PreLogin(reply)
                        Case 16 : packetSize = Login(reply, message)
                        Case 1 : Execute(reply, Encoding.Unicode.GetString(message, AllHeaders(message), message.Length - AllHeaders(message)), New KeyValuePair(Of String, Object)() {}, False)
                        Case 3 : Rpc(reply, message)
                        Case Else : Exit Do
                    End Select
                    Send(stream, CType(reply.BaseStream, MemoryStream).ToArray(), packetSize)
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Reads the packets of one message; Nothing once the client has gone.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Sends a reply as tabular-result packets of at most packetSize bytes.
    Private Sub Send(stream As Stream, data As Byte(), packetSize As Integer)
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim size As Integer = Math.Min(packetSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, id, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            id = CByte((id + 1) And 255)
        Loop Until offset = data.Length
    End Sub

    ' PRELOGIN answer: version, encryption not supported, instance accepted, no MARS.
    Private Sub PreLogin(w As BinaryWriter)
        Dim options As Byte()() = {New Byte() {0, 15, 0, 7, 208, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {4, 0}}
        Dim offset As Integer = options.Length * 5 + 1
        For Each o As Byte() In options
            w.Write(New Byte() {o(0), CByte(offset >> 8), CByte(offset And 255), 0, CByte(o.Length - 1)})
            offset += o.Length - 1
        Next
        w.Write(CByte(255))
        For Each o As Byte() In options
            w.Write(o, 1, o.Length - 1)
        Next
    End Sub

    ' LOGIN7: any login is taken; answers LOGINACK, the database, collation and packet size, and DONE.
    Private Function Login(w As BinaryWriter, message As Byte()) As Integer
        Dim packetSize As Integer = BitConverter.ToInt32(message, 8)
        ' The database named in the login is only echoed back in the ENVCHANGE below, and every
        ' connection works on the one store file; SQL Server would open that database or refuse
        ' the login.
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), 2 * BitConverter.ToUInt16(message, 70))
        Dim ack As BinaryWriter = Body()
        ack.Write(CByte(1))
        ack.Write(New Byte() {message(7), message(6), message(5), message(4)})
        BVarChar(ack, "SqlServer stand-in")
        ack.Write(New Byte() {15, 0, 7, 208})
        Token(w, &HAD, ack)
        EnvChange(w, 1, Encoding.Unicode.GetBytes(database))
        EnvChange(w, 7, Collation)
        EnvChange(w, 4, Encoding.Unicode.GetBytes(CStr(packetSize)))
        Done(w, &HFD, 0, 0)
        Return packetSize
    End Function

    ' An RPC call of sp_executesql: @stmt, @params, then the values, each bound by name.
    Private Sub Rpc(w As BinaryWriter, message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = AllHeaders(message)
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procedure As String = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(r.ReadBytes(2 * nameLength)))
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            If (r.ReadByte() And 2) <> 0 Then Refuse(w, "The parameterized query expects the parameter '" & name & "', which was not supplied.") : Return
            Dim type As Byte = r.ReadByte()
            ' Only nvarchar (0xE7) and nchar (0xEF) parameters are taken; SQL Server also accepts
            ' numeric, date, binary and other parameter types, which end in an error here.
            If type <> &HE7 AndAlso type <> &HEF Then Refuse(w, "stand-in: parameter type 0x" & Hex(type) & " is not supported") : Return
            Dim maxLength As Integer = r.ReadUInt16()
            r.ReadBytes(5)
            values.Add(New KeyValuePair(Of String, Object)(name, ReadNVarChar(r, maxLength = &HFFFF)))
        End While
        If procedure.ToLowerInvariant() <> "sp_executesql" OrElse values.Count = 0 Then Refuse(w, "stand-in: only sp_executesql is served") : Return
        Execute(w, CStr(values(0).Value), values.Skip(2), True)
    End Sub

    Private Function ReadNVarChar(r As BinaryReader, plp As Boolean) As Object
        If Not plp Then
            Dim length As Integer = r.ReadUInt16()
            Return If(length = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(r.ReadBytes(length))))
        End If
        If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
        Dim text As New MemoryStream()
        Do
            Dim chunk As Integer = CInt(r.ReadUInt32())
            If chunk = 0 Then Exit Do
            text.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return Encoding.Unicode.GetString(text.ToArray())
    End Function

    ' Runs one statement in SQLite and writes its outcome.
    Private Sub Execute(w As BinaryWriter, sql As String, values As IEnumerable(Of KeyValuePair(Of String, Object)), inProc As Boolean)
        Dim result As BinaryWriter = Body()
        Dim count As Long = 0
        Try
            ' All connections share one SQLite connection under this lock, so their statements run
            ' one at a time and share one transaction state, unlike SQL Server sessions, which
            ' each have their own.
            SyncLock store
                Using command As New SqliteCommand(sql, store)
                    For Each value As KeyValuePair(Of String, Object) In values
                        command.Parameters.AddWithValue(value.Key, value.Value)
                    Next
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        If reader.FieldCount = 0 Then
                            count = reader.RecordsAffected
                        Else
                            Dim types As String() = Columns(result, reader)
                            While reader.Read()
                                Row(result, reader, types)
                                count += 1
                            End While
                        End If
                    End Using
                End Using
            End SyncLock
        Catch ex As SqliteException
            Refuse(w, ex.Message)
            Return
        End Try
        w.Write(CType(result.BaseStream, MemoryStream).ToArray())
        If inProc Then
            Done(w, &HFF, &H10, count)
            w.Write(CByte(&H79))
            w.Write(0)
            Done(w, &HFE, 0, 0)
        Else
            Done(w, &HFD, &H10, count)
        End If
    End Sub

    ' COLMETADATA: bit, decimal or nvarchar by each column's declared type.
    Private Function Columns(w As BinaryWriter, reader As SqliteDataReader) As String()
        Dim types(reader.FieldCount - 1) As String
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = reader.GetDataTypeName(i).ToLowerInvariant()
            w.Write(0)
            w.Write(CUShort(1))
            If types(i).StartsWith("bit") Then
                w.Write(New Byte() {&H68, 1})
            ElseIf types(i).StartsWith("decimal") OrElse types(i).StartsWith("numeric") Then
                Dim size As Match = Regex.Match(types(i), "\((\d+)")
                w.Write(New Byte() {&H6A, 17, CByte(If(size.Success, size.Groups(1).Value, "18")), CByte(Scale(types(i)))})
            Else
                ' Every other column, integers and dates included, is described as nvarchar(8000),
                ' and its value is sent as invariant-culture text; SQL Server sends each column
                ' with its own type.
                w.Write(CByte(&HE7))
                w.Write(CUShort(8000))
                w.Write(Collation)
            End If
            BVarChar(w, reader.GetName(i))
        Next
        Return types
    End Function

    Private Function Scale(type As String) As Integer
        Dim size As Match = Regex.Match(type, ",\s*(\d+)\s*\)")
        Return If(size.Success, CInt(size.Groups(1).Value), 0)
    End Function

    Private Sub Row(w As BinaryWriter, reader As SqliteDataReader, types As String())
        w.Write(CByte(&HD1))
        For i As Integer = 0 To types.Length - 1
            Dim value As Object = reader.GetValue(i)
            If types(i).StartsWith("bit") Then
                w.Write(If(IsDBNull(value), New Byte() {0}, New Byte() {1, CByte(If(Convert.ToBoolean(value), 1, 0))}))
            ElseIf types(i).StartsWith("decimal") OrElse types(i).StartsWith("numeric") Then
                If IsDBNull(value) Then w.Write(CByte(0)) : Continue For
                Dim number As Decimal = Decimal.Truncate(Convert.ToDecimal(value) * CDec(10 ^ Scale(types(i))))
                Dim bits As Integer() = Decimal.GetBits(Math.Abs(number))
                w.Write(New Byte() {17, CByte(If(number < 0, 0, 1))})
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            ElseIf IsDBNull(value) Then
                w.Write(CUShort(&HFFFF))
            Else
                Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                w.Write(CUShort(text.Length))
                w.Write(text)
            End If
        Next
    End Sub

    ' ERROR token for a refused statement, then DONE with its error bit.
    Private Sub Refuse(w As BinaryWriter, text As String)
        Dim e As BinaryWriter = Body()
        ' Every error carries number 50000, state 1 and class 16, whatever went wrong; SQL Server
        ' gives each error its own number and severity.
        e.Write(50000)
        e.Write(New Byte() {1, 16})
        e.Write(CUShort(text.Length))
        e.Write(Encoding.Unicode.GetBytes(text))
        BVarChar(e, "stand-in")
        BVarChar(e, "")
        e.Write(1)
        Token(w, &HAA, e)
        Done(w, &HFD, 2, 0)
    End Sub

    Private Function AllHeaders(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Function Body() As BinaryWriter
        Return New BinaryWriter(New MemoryStream())
    End Function

    Private Sub Token(w As BinaryWriter, type As Byte, body As BinaryWriter)
        Dim data As Byte() = CType(body.BaseStream, MemoryStream).ToArray()
        w.Write(type)
        w.Write(CUShort(data.Length))
        w.Write(data)
    End Sub

    Private Sub EnvChange(w As BinaryWriter, type As Byte, value As Byte())
        Dim e As BinaryWriter = Body()
        e.Write(type)
        e.Write(CByte(If(type = 7, value.Length, value.Length \ 2)))
        e.Write(value)
        e.Write(CByte(0))
        Token(w, &HE3, e)
    End Sub

    Private Sub Done(w As BinaryWriter, type As Byte, status As UShort, count As Long)
        w.Write(type)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Module
