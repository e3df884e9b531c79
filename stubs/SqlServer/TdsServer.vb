' Stand-in for the childcare product's SQL Server, which can't be had here: the TDS 7.4 side of
' it, enough for Mono's System.Data.SqlClient (no encryption, SQL logins, batches, RPC calls and
' transaction-manager requests). The formats follow the MS-TDS specification.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' An error raised as SQL Server raises it: number, severity class and message.
''' </summary>
Public Class SqlError
    Inherits Exception

    Public ReadOnly Property Number As Integer
    Public ReadOnly Property [Class] As Byte

    Public Sub New(ByVal number As Integer, ByVal errorClass As Byte, ByVal message As String)
        MyBase.New(message)
        Me.Number = number
        Me.Class = errorClass
    End Sub
End Class

''' <summary>
''' Listens on 127.0.0.1 and serves each connection on its own thread.
''' </summary>
Public Class TdsServer
    ''' <summary>
    ''' Packets are always cut at this fixed size, and Login sends no packet-size ENVCHANGE, unlike
    ''' SQL Server, which reports and uses the packet size the client asked for in LOGIN7.
    ''' </summary>
    Private Const PacketSize As Integer = 4096
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _database As Database
    Private ReadOnly _user As String
    Private ReadOnly _password As String
    Private ReadOnly _clients As New List(Of TcpClient)

    Public Sub New(ByVal port As Integer, ByVal database As Database, ByVal user As String, ByVal password As String)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _database = database
        _user = user
        _password = password
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim accept As New Thread(
            Sub()
                Try
                    Do
                        Dim client = _listener.AcceptTcpClient()
                        SyncLock _clients
                            _clients.Add(client)
                        End SyncLock
                        Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                        worker.Start()
                    Loop
                Catch ex As SocketException
                Catch ex As ObjectDisposedException
                Catch ex As InvalidOperationException
                End Try
            End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    ''' <summary>
    ''' Stops listening and closes every open connection.
    ''' </summary>
    Public Sub [Stop]()
        _listener.Stop()
        SyncLock _clients
            For Each client In _clients
                client.Close()
            Next
            _clients.Clear()
        End SyncLock
    End Sub

#Region " Connection "
    Private Sub Serve(ByVal client As TcpClient)
        Dim session As New Session()
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim type As Byte, status As Byte
                    Dim payload = ReadMessage(stream, type, status)
                    If payload Is Nothing Then Exit Do
                    Dim reply As New TokenWriter()
                    Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
                    ' A pooled connection that is used again arrives with the reset flag.
                    If (status And &H8) <> 0 Then _database.Rollback(session)
                    Select Case type
                        Case 18
                            WritePreLogin(reply)
                        Case 16
                            If Not Login(r, reply) Then
                                SendMessage(stream, reply.ToArray())
                                Exit Do
                            End If
                        Case 1
                            SkipAllHeaders(r)
                            RunBatch(Encoding.Unicode.GetString(r.ReadBytes(payload.Length)), reply)
                        Case 3
                            SkipAllHeaders(r)
                            RunRpc(r, session, reply)
                        Case 14
                            SkipAllHeaders(r)
                            RunTransactionRequest(r.ReadUInt16(), session, reply)
                        Case 6
                            reply.Done(&HFD, &H20, 0)
                    End Select
                    SendMessage(stream, reply.ToArray())
                Loop
            End Using
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            _database.Rollback(session)
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets up to the one marked end of message; Nothing when the client has gone.
    ''' </summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim first = True
        Do
            Dim header = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim data = ReadExactly(stream, (CInt(header(2)) << 8 Or header(3)) - 8)
            If data Is Nothing Then Return Nothing
            message.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Sends a tabular result in packets of at most PacketSize bytes.
    ''' </summary>
    Private Shared Sub SendMessage(ByVal stream As Stream, ByVal data As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim length = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + length >= data.Length
            Dim packet(length + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((length + 8) >> 8)
            packet(3) = CByte((length + 8) And &HFF)
            packet(5) = 51
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, length)
            stream.Write(packet, 0, packet.Length)
            offset += length
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Sub SkipAllHeaders(ByVal r As BinaryReader)
        r.ReadBytes(r.ReadInt32() - 4)
    End Sub
#End Region

#Region " Requests "
    ''' <summary>
    ''' Answers VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off).
    ''' </summary>
    Private Shared Sub WritePreLogin(ByVal reply As TokenWriter)
        reply.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>
    ''' Checks the LOGIN7 user and password; False after writing error 18456.
    ''' </summary>
    Private Function Login(ByVal r As BinaryReader, ByVal reply As TokenWriter) As Boolean
        Dim data = CType(r.BaseStream, MemoryStream).ToArray()
        Dim user = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 40), BitConverter.ToUInt16(data, 42) * 2)
        Dim secret(BitConverter.ToUInt16(data, 46) * 2 - 1) As Byte
        For i = 0 To secret.Length - 1
            ' LOGIN7 sends each password byte with its nibbles swapped and XORed with 0xA5.
            Dim b = data(BitConverter.ToUInt16(data, 44) + i) Xor &HA5
            secret(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        If user <> _user OrElse Encoding.Unicode.GetString(secret) <> _password Then
            reply.ErrorToken(New SqlError(18456, 14, "Login failed for user '" & user & "'."), "")
            reply.Done(&HFD, 2, 0)
            Return False
        End If
        reply.EnvChange(1, Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2), "")
        reply.EnvChange(7, New Byte() {9, 4, &HD0, 0, &H34}, New Byte() {})
        Dim name = Encoding.Unicode.GetBytes("SQL Server stand-in")
        reply.Write(CByte(&HAD))
        reply.Write(CUShort(1 + 4 + 1 + name.Length + 4))
        reply.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
        reply.Write(name)
        reply.Write(New Byte() {15, 0, 7, &HD0})
        reply.Done(&HFD, 0, 0)
        Return True
    End Function

    ''' <summary>
    ''' Runs the one SQL text the add-on sends: a read of an extended property.
    ''' </summary>
    Private Sub RunBatch(ByVal sql As String, ByVal reply As TokenWriter)
        Dim match = Regex.Match(sql, "fn_listextendedproperty\s*\(\s*'([^']*)'", RegexOptions.IgnoreCase)
        Try
            ' Only fn_listextendedproperty reads are answered here, and any other batch gets error
            ' 102. SQL Server parses and runs any T-SQL batch.
            If Not match.Success Then Throw New SqlError(102, 15, "Incorrect syntax: the stand-in runs only fn_listextendedproperty reads.")
            Dim result = _database.ExtendedProperty(match.Groups(1).Value)
            reply.Result(result)
            reply.Done(&HFD, &H10, result.Rows.Count)
        Catch ex As SqlError
            reply.ErrorToken(ex, "")
            reply.Done(&HFD, 2, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a stored procedure call and its parameters, runs it and writes its result sets.
    ''' </summary>
    Private Sub RunRpc(ByVal r As BinaryReader, ByVal session As Session, ByVal reply As TokenWriter)
        Dim nameLength = r.ReadUInt16()
        ' A call by procedure id turns into a name such as "#10", which Database.Execute must
        ' resolve. SQL Server maps these ids to its built-in procedures, such as sp_executesql.
        Dim name = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16()
        Try
            Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim named As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim parameterName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                If Not named.Add(parameterName) Then Throw New SqlError(8143, 16, "Parameter '" & parameterName & "' was supplied multiple times.")
                Dim flags = r.ReadByte()
                Dim value = ReadValue(r)
                ' A parameter sent with the default flag was given no value.
                If (flags And 2) = 0 Then parameters(parameterName) = value
            End While
            For Each result In _database.Execute(name, parameters, session)
                reply.Result(result)
                reply.Done(&HFF, &H11, result.Rows.Count)
            Next
            reply.Write(CByte(&H79))
            reply.Write(0)
            reply.Done(&HFE, 0, 0)
        Catch ex As SqlError
            reply.ErrorToken(ex, name)
            reply.Done(&HFE, 2, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a parameter's TYPE_INFO and value: int, tinyint, bit and nvarchar.
    ''' </summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim bytes = r.ReadBytes(length)
                If type = &H68 Then Return bytes(0) <> 0
                Select Case length
                    Case 1 : Return bytes(0)
                    Case 2 : Return BitConverter.ToInt16(bytes, 0)
                    Case 4 : Return BitConverter.ToInt32(bytes, 0)
                    Case Else : Return BitConverter.ToInt64(bytes, 0)
                End Select
            Case &HE7, &HEF
                Dim maxLength = r.ReadUInt16()
                r.ReadBytes(5)
                If maxLength <> &HFFFF Then
                    Dim length = r.ReadUInt16()
                    Return If(length = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(r.ReadBytes(length))))
                End If
                ' nvarchar(max) comes in chunks after its total length.
                If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                Dim text As New MemoryStream()
                Do
                    Dim chunk = r.ReadUInt32()
                    If chunk = 0 Then Exit Do
                    text.Write(r.ReadBytes(CInt(chunk)), 0, CInt(chunk))
                Loop
                Return Encoding.Unicode.GetString(text.ToArray())
            Case Else
                ' Only intn, bitn, nvarchar and nchar parameters are read, so a parameter of any
                ' other type fails here with error 8016. SQL Server accepts parameters of every
                ' TDS data type.
                Throw New SqlError(8016, 16, "The stand-in does not read parameters of TDS type " & type & ".")
        End Select
    End Function

    ''' <summary>
    ''' Begin (5), commit (7) and rollback (8), answered with the transaction's ENVCHANGE.
    ''' </summary>
    Private Sub RunTransactionRequest(ByVal request As Integer, ByVal session As Session, ByVal reply As TokenWriter)
        Dim descriptor = BitConverter.GetBytes(session.TransactionId)
        ' Only begin, commit and rollback act here, and any other transaction-manager request gets
        ' a bare DONE. SQL Server also handles other requests of this kind, such as save points
        ' and distributed enlistment.
        Select Case request
            Case 5
                session.TransactionId = Interlocked.Increment(_nextTransaction)
                session.Undo = New List(Of Action)
                reply.EnvChange(8, BitConverter.GetBytes(session.TransactionId), New Byte() {})
            Case 7
                If session.Undo IsNot Nothing Then reply.EnvChange(9, New Byte() {}, descriptor)
                session.Undo = Nothing
            Case 8
                If session.Undo IsNot Nothing Then reply.EnvChange(10, New Byte() {}, descriptor)
                _database.Rollback(session)
        End Select
        reply.Done(&HFD, 0, 0)
    End Sub

    Private Shared _nextTransaction As Long
#End Region

End Class

''' <summary>
''' One connection's state: the open transaction's undo steps, Nothing outside a transaction.
''' </summary>
Public Class Session
    Public Property TransactionId As Long
    Public Property Undo As List(Of Action)
End Class

''' <summary>
''' Writes TDS tokens into a message.
''' </summary>
Public Class TokenWriter
    Inherits BinaryWriter

    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Public Sub New()
        MyBase.New(New MemoryStream())
    End Sub

    Public Function ToArray() As Byte()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function

    Private Sub BVarChar(ByVal text As String)
        Write(CByte(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub Done(ByVal token As Byte, ByVal status As UShort, ByVal count As Long)
        Write(token)
        Write(status)
        Write(CUShort(0))
        Write(count)
    End Sub

    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        Write(CByte(&HE3))
        Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        Write(CByte(&HE3))
        Write(CUShort(3 + newValue.Length + oldValue.Length))
        Write(type)
        Write(CByte(newValue.Length))
        Write(newValue)
        Write(CByte(oldValue.Length))
        Write(oldValue)
    End Sub

    Public Sub ErrorToken(ByVal sqlError As SqlError, ByVal procedure As String)
        ' Every error carries this fixed server name and line number 1. SQL Server reports its own
        ' instance name and the line the error arose on.
        Dim server = "STANDIN"
        Write(CByte(&HAA))
        Write(CUShort(4 + 1 + 1 + 2 + 2 * sqlError.Message.Length + 1 + 2 * server.Length + 1 + 2 * procedure.Length + 4))
        Write(sqlError.Number)
        Write(CByte(1))
        Write(sqlError.Class)
        Write(CUShort(sqlError.Message.Length))
        Write(Encoding.Unicode.GetBytes(sqlError.Message))
        BVarChar(server)
        BVarChar(procedure)
        Write(1)
    End Sub

    ''' <summary>
    ''' COLMETADATA and ROW tokens: Integer as int, Boolean as bit, Date as datetime, Decimal as
    ''' decimal(38,4), anything else as nvarchar(4000).
    ''' </summary>
    Public Sub Result(ByVal table As DataTable)
        Write(CByte(&H81))
        Write(CUShort(table.Columns.Count))
        For Each column As DataColumn In table.Columns
            Write(0)
            Write(CUShort(1))
            Select Case Type.GetTypeCode(column.DataType)
                Case TypeCode.Int32 : Write(New Byte() {&H26, 4})
                Case TypeCode.Boolean : Write(New Byte() {&H68, 1})
                Case TypeCode.DateTime : Write(New Byte() {&H6F, 8})
                ' Every Decimal column is described as decimal(38,4), with values truncated to
                ' four places further down, and every other non-numeric type becomes
                ' nvarchar(4000). SQL Server sends each column's own type, precision, scale and
                ' length.
                Case TypeCode.Decimal : Write(New Byte() {&H6A, 17, 38, 4})
                Case Else
                    Write(CByte(&HE7))
                    Write(CUShort(8000))
                    Write(Collation)
            End Select
            BVarChar(column.ColumnName)
        Next
        For Each row As DataRow In table.Rows
            Write(CByte(&HD1))
            For Each column As DataColumn In table.Columns
                Dim value = row(column)
                Dim isNull = value Is DBNull.Value
                Select Case Type.GetTypeCode(column.DataType)
                    Case TypeCode.Int32
                        Write(CByte(If(isNull, 0, 4)))
                        If Not isNull Then Write(CInt(value))
                    Case TypeCode.Boolean
                        Write(CByte(If(isNull, 0, 1)))
                        If Not isNull Then Write(CByte(If(CBool(value), 1, 0)))
                    Case TypeCode.DateTime
                        Write(CByte(If(isNull, 0, 8)))
                        If Not isNull Then
                            Dim since = CDate(value) - New Date(1900, 1, 1)
                            Write(CInt(Math.Floor(since.TotalDays)))
                            Write(CInt((since.TotalMilliseconds - Math.Floor(since.TotalDays) * 86400000.0) * 3 / 10))
                        End If
                    Case TypeCode.Decimal
                        Write(CByte(If(isNull, 0, 17)))
                        If Not isNull Then
                            Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(CDec(value)) * 10000D))
                            Write(CByte(If(CDec(value) < 0, 0, 1)))
                            Write(bits(0)) : Write(bits(1)) : Write(bits(2)) : Write(0)
                        End If
                    Case Else
                        If isNull Then
                            Write(UShort.MaxValue)
                        Else
                            Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                            Write(CUShort(bytes.Length))
                            Write(bytes)
                        End If
                End Select
            Next
        Next
    End Sub
End Class
