' Part of the SQL Server stand-in (see Program.vb): the TDS 7.4 side, written from Microsoft's MS-TDS
' specification for what System.Data.SqlClient sends: PRELOGIN (no encryption), LOGIN7 (any user
' and password), SQL batches and RPC sp_executesql, answered with COLMETADATA, ROW, DONE and ERROR.

Public Class TdsServer
    Private Const PreLogin As Byte = &H12, Login7 As Byte = &H10, SqlBatch As Byte = &H1, Rpc As Byte = &H3, Attention As Byte = &H6
    Private Const TabularResult As Byte = &H4
    Private Const DoneToken As Byte = &HFD, DoneProcToken As Byte = &HFE, DoneInProcToken As Byte = &HFF
    Private Const DoneMore As UShort = &H1, DoneError As UShort = &H2, DoneCount As UShort = &H10, DoneAttention As UShort = &H20
    Private Const SelectCommand As UShort = &HC1, InsertCommand As UShort = &HC3
    Private Const ExecuteSqlProcId As UShort = 10
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Private ReadOnly listener As TcpListener
    Private ReadOnly database As New Database()

    Public Sub New(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    ''' <summary>The port listened on; with port 0 given, the free port that was picked.</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Dim acceptor As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        acceptor.Start()
    End Sub

    Private Sub AcceptClients()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            session.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim packetSize = 4096
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    Dim reply As New BinaryWriter(New MemoryStream())
                    Select Case type
                        Case PreLogin
                            WritePreLoginResponse(reply)
                        Case Login7
                            packetSize = BitConverter.ToInt32(message, 8)
                            WriteLoginResponse(reply, packetSize)
                        Case SqlBatch
                            Dim start = BitConverter.ToInt32(message, 0)
                            Execute(reply, Encoding.Unicode.GetString(message, start, message.Length - start), New List(Of KeyValuePair(Of String, Object)), False)
                        Case Rpc
                            ExecuteRpc(reply, message)
                        Case Attention
                            WriteDone(reply, DoneToken, DoneAttention, 0, 0)
                        Case Else
                            Exit Do
                    End Select
                    SendMessage(stream, CType(reply.BaseStream, MemoryStream).ToArray(), packetSize)
                Loop
            Catch ex As IOException
                ' The client closed the connection.
            End Try
        End Using
    End Sub

    ''' <summary>Reads packets up to the one marked end of message; a reset-connection flag needs nothing here.</summary>
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim payload((header(2) * 256 + header(3)) - 8 - 1) As Byte
            stream.ReadExactly(payload)
            message.Write(payload)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ''' <summary>Sends body as tabular-result packets no longer than packetSize.</summary>
    Private Shared Sub SendMessage(stream As Stream, body As Byte(), packetSize As Integer)
        Dim offset = 0, packetId = 1
        Do
            Dim length = Math.Min(packetSize - 8, body.Length - offset)
            Dim last = offset + length = body.Length
            Dim packet(length + 8 - 1) As Byte
            packet(0) = TabularResult
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((length + 8) >> 8)
            packet(3) = CByte((length + 8) And &HFF)
            packet(6) = CByte(packetId Mod 256)
            Array.Copy(body, offset, packet, 8, length)
            stream.Write(packet)
            offset += length
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Sub WritePreLoginResponse(w As BinaryWriter)
        ' Options VERSION (6 bytes at offset 11) and ENCRYPTION (1 byte at offset 17), then the terminator.
        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF})
        w.Write(New Byte() {16, 0, 0, 0, 0, 0})
        w.Write(CByte(2)) ' ENCRYPT_NOT_SUP
    End Sub

    Private Shared Sub WriteLoginResponse(w As BinaryWriter, packetSize As Integer)
        WriteToken(w, &HE3, Sub(t)
                                ' The database is always reported as master, whatever database the
                                ' LOGIN7 request names. SQL Server switches to the requested or
                                ' default database and reports that one.
                                t.Write(CByte(1)) ' database
                                WriteBVarChar(t, "master")
                                WriteBVarChar(t, "master")
                            End Sub)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(7)) ' collation
                                t.Write(CByte(Collation.Length))
                                ' The same fixed collation is reported for every session. SQL
                                ' Server reports the collation of the database in use.
                                t.Write(Collation)
                                t.Write(CByte(0))
                            End Sub)
        WriteToken(w, &HAD, Sub(t)
                                t.Write(CByte(1)) ' SQL_TSQL
                                t.Write(New Byte() {&H74, 0, 0, &H4}) ' TDS 7.4
                                WriteBVarChar(t, "SQL Server stand-in")
                                t.Write(New Byte() {16, 0, 0, 0})
                            End Sub)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(4)) ' packet size
                                WriteBVarChar(t, packetSize.ToString(CultureInfo.InvariantCulture))
                                WriteBVarChar(t, packetSize.ToString(CultureInfo.InvariantCulture))
                            End Sub)
        WriteDone(w, DoneToken, 0, 0, 0)
    End Sub

    ''' <summary>RPC: only sp_executesql, whose first two parameters are the statement and the parameter declarations.</summary>
    Private Sub ExecuteRpc(w As BinaryWriter, message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message))
        ' The transaction descriptor in ALL_HEADERS is skipped here, so client transactions have
        ' no effect. SQL Server binds the request to that transaction.
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim nameLength = r.ReadUInt16()
        Dim isExecuteSql = If(nameLength = &HFFFF, r.ReadUInt16() = ExecuteSqlProcId,
                              ReadUnicode(r, nameLength * 2).Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        r.ReadUInt16() ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = ReadUnicode(r, r.ReadByte() * 2)
            r.ReadByte() ' status flags
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        If Not isExecuteSql Then
            WriteError(w, "The stand-in runs no stored procedure but sp_executesql.", True)
            Return
        End If
        Execute(w, CStr(values(0).Value), values.Skip(2).ToList(), True)
    End Sub

    Private Sub Execute(w As BinaryWriter, sql As String, parameters As List(Of KeyValuePair(Of String, Object)), inProc As Boolean)
        Dim result As BatchResult
        Try
            result = database.Execute(sql, parameters)
        Catch ex As SqliteException
            WriteError(w, ex.Message, inProc)
            Return
        End Try
        Dim statementDone = If(inProc, DoneInProcToken, DoneToken)
        For Each resultSet In result.ResultSets
            WriteColumns(w, resultSet)
            For Each row In resultSet.Rows
                w.Write(CByte(&HD1))
                For i = 0 To row.Length - 1
                    WriteValue(w, resultSet.Types(i), resultSet.Scales(i), row(i))
                Next
            Next
            WriteDone(w, statementDone, DoneMore Or DoneCount, SelectCommand, resultSet.Rows.Count)
        Next
        If result.RecordsAffected >= 0 Then WriteDone(w, statementDone, DoneMore Or DoneCount, InsertCommand, result.RecordsAffected)
        WriteEnd(w, inProc, 0)
    End Sub

    Private Shared Sub WriteEnd(w As BinaryWriter, inProc As Boolean, status As UShort)
        If inProc Then
            w.Write(CByte(&H79)) ' RETURNSTATUS
            w.Write(0)
            WriteDone(w, DoneProcToken, status, 0, 0)
        Else
            WriteDone(w, DoneToken, status, 0, 0)
        End If
    End Sub

    ''' <summary>An ERROR token of severity 16, so that SqlClient throws SqlException.</summary>
    Private Shared Sub WriteError(w As BinaryWriter, text As String, inProc As Boolean)
        WriteToken(w, &HAA, Sub(t)
                                t.Write(50000)
                                t.Write(CByte(1)) ' state
                                t.Write(CByte(16)) ' class
                                t.Write(CUShort(text.Length))
                                t.Write(Encoding.Unicode.GetBytes(text))
                                WriteBVarChar(t, "stand-in")
                                WriteBVarChar(t, "")
                                t.Write(1) ' line number
                            End Sub)
        WriteEnd(w, inProc, DoneError)
    End Sub

    Private Shared Sub WriteColumns(w As BinaryWriter, resultSet As ResultSet)
        w.Write(CByte(&H81))
        w.Write(CUShort(resultSet.Names.Count))
        For i = 0 To resultSet.Names.Count - 1
            w.Write(0UI) ' user type
            ' Every column is declared nullable. SQL Server reports each column's actual
            ' nullability.
            w.Write(CUShort(1)) ' nullable
            Select Case resultSet.Types(i)
                Case SqlDbType.Int : w.Write(New Byte() {&H26, 4})
                Case SqlDbType.BigInt : w.Write(New Byte() {&H26, 8})
                Case SqlDbType.Float : w.Write(New Byte() {&H6D, 8})
                Case SqlDbType.Bit : w.Write(New Byte() {&H68, 1})
                Case SqlDbType.DateTime : w.Write(New Byte() {&H6F, 8})
                ' Precision is always 38, and the scale is the largest one found among the values.
                ' SQL Server sends the declared precision and scale, so DECIMAL(5,2) gives 5 and
                ' 2.
                Case SqlDbType.Decimal : w.Write(New Byte() {&H6A, 17, 38, resultSet.Scales(i)})
                Case Else
                    w.Write(CByte(&HE7))
                    ' Every text column is announced with a maximum of 8000 bytes. SQL Server
                    ' sends the declared length, so NVARCHAR(50) gives 100 bytes.
                    w.Write(CUShort(8000))
                    w.Write(Collation)
            End Select
            WriteBVarChar(w, resultSet.Names(i))
        Next
    End Sub

    Private Shared Sub WriteValue(w As BinaryWriter, type As SqlDbType, scale As Byte, value As Object)
        If value Is DBNull.Value Then
            If type = SqlDbType.NVarChar Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case type
            Case SqlDbType.Int : w.Write(CByte(4)) : w.Write(CInt(value))
            Case SqlDbType.BigInt : w.Write(CByte(8)) : w.Write(CLng(value))
            Case SqlDbType.Float : w.Write(CByte(8)) : w.Write(CDbl(value))
            Case SqlDbType.Bit : w.Write(CByte(1)) : w.Write(CBool(value))
            Case SqlDbType.DateTime
                ' Days since 1900-01-01, then 300ths of a second since midnight.
                Dim d = CDate(value)
                Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                w.Write(CByte(8))
                w.Write(CInt((d.Date - BaseDate).TotalDays + ticks \ 25920000))
                w.Write(CUInt(ticks Mod 25920000))
            Case SqlDbType.Decimal
                Dim d = Decimal.Round(CDec(value), scale)
                Dim digits = Math.Abs(d).ToString("F" & scale, CultureInfo.InvariantCulture).Replace(".", "")
                Dim magnitude = BigInteger.Parse(digits, CultureInfo.InvariantCulture).ToByteArray()
                Array.Resize(magnitude, 16)
                w.Write(CByte(17))
                w.Write(If(d < 0, CByte(0), CByte(1)))
                w.Write(magnitude)
            Case Else
                Dim bytes = Encoding.Unicode.GetBytes(CStr(value))
                w.Write(CUShort(bytes.Length))
                w.Write(bytes)
        End Select
    End Sub

    ''' <summary>Reads one RPC parameter's TYPE_INFO and value, for the types SqlParameter sends.</summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte() ' maximum length
                Dim length = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                If type = &H68 Then Return r.ReadByte() <> 0
                If type = &H6D Then Return If(length = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                If type = &H6F Then
                    If length = 4 Then Return BaseDate.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                    Return BaseDate.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
                End If
                Select Case length
                    Case 1 : Return CInt(r.ReadByte())
                    Case 2 : Return CInt(r.ReadInt16())
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte() ' maximum length
                r.ReadByte() ' precision
                Dim scale = r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive = r.ReadByte() = 1
                Dim magnitude = r.ReadBytes(length - 1)
                Array.Resize(magnitude, 16)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale)
            Case &HE7 ' NVARCHAR
                Dim maximum = r.ReadUInt16()
                r.ReadBytes(Collation.Length)
                If maximum = &HFFFF Then Return ReadPartlyLengthPrefixed(r)
                Dim length = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return ReadUnicode(r, length)
            Case Else
                Throw New IOException("The stand-in reads no parameter of TDS type 0x" & type.ToString("X2"))
        End Select
    End Function

    ''' <summary>nvarchar(max): a total length, then chunks up to one of length 0.</summary>
    Private Shared Function ReadPartlyLengthPrefixed(r As BinaryReader) As Object
        If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
        Dim text As New StringBuilder()
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Return text.ToString()
            text.Append(ReadUnicode(r, chunk))
        Loop
    End Function

    Private Shared Function ReadUnicode(r As BinaryReader, byteCount As Integer) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(byteCount))
    End Function

    Private Shared Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>A token with a USHORT length before its body.</summary>
    Private Shared Sub WriteToken(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim t As New BinaryWriter(New MemoryStream())
        body(t)
        Dim bytes = CType(t.BaseStream, MemoryStream).ToArray()
        w.Write(token)
        w.Write(CUShort(bytes.Length))
        w.Write(bytes)
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, command As UShort, rowCount As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(rowCount)
    End Sub
End Class
