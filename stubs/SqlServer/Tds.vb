' Stand-in for SQL Server: reads TDS packets and writes the reply tokens that Mono's managed
' SqlClient expects (see tds-notes.md in the shared folder for the facts seen on the wire).
Imports System.Net.Sockets

Public Enum ColumnKind
    Int
    Float
    Bit
    DateTime
    NVarChar
End Enum

Public Class TdsColumn
    Public Name As String
    Public Kind As ColumnKind
End Class

''' <summary>
''' Collects the tokens of one reply and sends them as TDS packets of type 0x04.
''' </summary>
Public Class TdsReply
    Private ReadOnly _data As New MemoryStream
    Private ReadOnly _w As New BinaryWriter(_data, Encoding.Unicode)
    Private _columns As List(Of TdsColumn)

    Public Sub Bytes(ParamArray values() As Byte)
        _w.Write(values)
    End Sub

    Public Sub Word(value As Integer)
        _w.Write(CUShort(value))
    End Sub

    Public Sub BVarChar(text As String)
        _w.Write(CByte(text.Length))
        _w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Bytes(&HE3)
        Word(3 + 2 * (newValue.Length + oldValue.Length))
        Bytes(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub LoginAck(database As String)
        EnvChange(1, database, "master")
        Bytes(&HE3, 8, 0, 7, 5, &H9, &H4, &HD0, 0, &H34, 0)
        EnvChange(2, "us_english", "")
        Dim program As String = "SqlServer stand-in"
        Bytes(&HAD)
        Word(1 + 4 + 1 + 2 * program.Length + 4)
        Bytes(1, &H74, 0, 0, 4)
        BVarChar(program)
        Bytes(16, 0, 0, 0)
        EnvChange(4, "8000", "8000")
        Done(&HFD, 0, 0)
    End Sub

    Public Sub [Error](number As Integer, severity As Byte, message As String)
        ' The server name is fixed and the line number is always 1, whereas SQL Server sends its
        ' own server name and the line of the batch that failed.
        Dim server As String = "stand-in"
        Bytes(&HAA)
        Word(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4)
        _w.Write(number)
        Bytes(1, severity)
        Word(message.Length)
        _w.Write(Encoding.Unicode.GetBytes(message))
        BVarChar(server)
        BVarChar("")
        _w.Write(1)
    End Sub

    Public Sub Done(token As Byte, status As Integer, count As Long)
        Bytes(token)
        Word(status)
        Word(&HC1)
        _w.Write(count)
    End Sub

    Private Sub TypeInfo(kind As ColumnKind)
        Select Case kind
            Case ColumnKind.Int : Bytes(&H26, 4)
            Case ColumnKind.Float : Bytes(&H6D, 8)
            Case ColumnKind.Bit : Bytes(&H68, 1)
            Case ColumnKind.DateTime : Bytes(&H6F, 8)
            Case Else
                Bytes(&HE7)
                Word(8000)
                Bytes(&H9, &H4, &HD0, 0, &H34)
        End Select
    End Sub

    Public Sub Columns(columns As List(Of TdsColumn))
        _columns = columns
        Bytes(&H81)
        Word(columns.Count)
        For Each column In columns
            _w.Write(0)
            Bytes(9, 0)
            TypeInfo(column.Kind)
            BVarChar(column.Name)
        Next
    End Sub

    Public Sub Row(values() As Object)
        Bytes(&HD1)
        For i = 0 To values.Length - 1
            Value(_columns(i).Kind, values(i))
        Next
    End Sub

    Private Sub Value(kind As ColumnKind, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Dim inv = Globalization.CultureInfo.InvariantCulture
        If kind = ColumnKind.NVarChar Then
            If isNull Then
                Word(&HFFFF)
            Else
                Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(v, inv))
                Word(bytes.Length)
                _w.Write(bytes)
            End If
        ElseIf isNull Then
            Bytes(0)
        Else
            Select Case kind
                Case ColumnKind.Int
                    Bytes(4)
                    _w.Write(Convert.ToInt32(v, inv))
                Case ColumnKind.Float
                    Bytes(8)
                    _w.Write(Convert.ToDouble(v, inv))
                Case ColumnKind.Bit
                    Bytes(1, If(Convert.ToInt64(v, inv) <> 0, CByte(1), CByte(0)))
                Case ColumnKind.DateTime
                    Dim d As Date = If(TypeOf v Is Date, CDate(v), Date.Parse(Convert.ToString(v, inv), inv))
                    Bytes(8)
                    _w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                    _w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' An output parameter of an RPC, sent back as an int under the name the client gave it.
    ''' </summary>
    Public Sub ReturnValue(ordinal As Integer, name As String, v As Object)
        Bytes(&HAC)
        Word(ordinal)
        BVarChar(name)
        Bytes(1)
        _w.Write(0)
        Bytes(9, 0)
        TypeInfo(ColumnKind.Int)
        Value(ColumnKind.Int, v)
    End Sub

    ''' <summary>
    ''' Packets are always at most 8000 bytes and carry a session id of 0, whereas SQL Server uses
    ''' the packet size agreed at login and puts the session's id in each header.
    ''' </summary>
    Public Sub Send(stream As Stream)
        Dim all = _data.ToArray()
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(8000 - 8, all.Length - offset)
            Dim last = offset + size >= all.Length
            Dim total = size + 8
            stream.Write({4, If(last, CByte(1), CByte(0)), CByte(total >> 8), CByte(total And &HFF), 0, 0, packetId, 0}, 0, 8)
            stream.Write(all, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
        Loop Until offset >= all.Length
        stream.Flush()
    End Sub
End Class

''' <summary>
''' One client connection: pre-login, LOGIN7, then SQL batches and RPC calls until it closes.
''' </summary>
Public Class TdsSession
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _database As HotelDatabase
    Private ReadOnly _user As String
    Private ReadOnly _password As String

    Public Sub New(client As TcpClient, database As HotelDatabase, user As String, password As String)
        _stream = client.GetStream()
        _database = database
        _user = user
        _password = password
    End Sub

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read As Integer = 0
        While read < count
            Dim n = _stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Reads one message (one or more packets up to the end-of-message status bit).
    ''' </summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body = ReadExactly((CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function LoginString(data() As Byte, at As Integer) As String
        Dim offset = BitConverter.ToUInt16(data, at)
        Dim length = BitConverter.ToUInt16(data, at + 2)
        Return Encoding.Unicode.GetString(data, offset, length * 2)
    End Function

    Public Sub Run()
        Try
            Serve()
        Catch ex As IOException
        Finally
            _stream.Close()
        End Try
    End Sub

    Private Sub Serve()
        Dim type As Byte
        Do
            Dim message = ReadMessage(type)
            If message Is Nothing Then Exit Do
            Dim reply As New TdsReply
            Select Case type
                ' The pre-login answer is the same fixed bytes whatever the client sent, whereas
                ' SQL Server builds it from the client's options and its own settings.
                Case &H12
                    reply.Bytes(0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                16, 0, &H10, 0, 0, 0, 2, 0, 0)
                Case &H10
                    Dim passwordBytes = message.Skip(BitConverter.ToUInt16(message, 44)).Take(2 * BitConverter.ToUInt16(message, 46)).
                        Select(Function(b) CByte((((b Xor &HA5) << 4) And &HF0) Or ((b Xor &HA5) >> 4))).ToArray()
                    Dim user = LoginString(message, 40)
                    If user = _user AndAlso Encoding.Unicode.GetString(passwordBytes) = _password Then
                        ' The database named in the login is accepted without any check, whereas
                        ' SQL Server refuses a login to a database that does not exist.
                        reply.LoginAck(LoginString(message, 68))
                    Else
                        reply.Error(18456, 14, $"Login failed for user '{user}'.")
                        reply.Done(&HFD, 2, 0)
                        reply.Send(_stream)
                        Exit Do
                    End If
                Case &H1
                    _database.Batch(Encoding.Unicode.GetString(message, BitConverter.ToInt32(message, 0), message.Length - BitConverter.ToInt32(message, 0)), reply)
                Case &H3
                    Rpc(message, BitConverter.ToInt32(message, 0), reply)
                Case &H6
                    reply.Done(&HFD, &H20, 0)
                ' Any other message type ends the session here, while SQL Server also answers
                ' others, such as transaction manager requests.
                Case Else
                    Exit Do
            End Select
            reply.Send(_stream)
        Loop
    End Sub

    ''' <summary>
    ''' Reads the procedure name and its parameters (name, output flag, value) and runs it.
    ''' </summary>
    Private Sub Rpc(data() As Byte, at As Integer, reply As TdsReply)
        Dim nameLength = BitConverter.ToUInt16(data, at)
        Dim procedure As String = Nothing
        ' Every procedure id is taken as sp_executesql here, whereas SQL Server runs whichever
        ' special procedure the id names.
        If nameLength = &HFFFF Then
            at += 4 + 2
        Else
            procedure = Encoding.Unicode.GetString(data, at + 2, nameLength * 2)
            at += 2 + nameLength * 2 + 2
        End If
        Dim parameters As New List(Of RpcParameter)
        While at < data.Length
            Dim p As New RpcParameter
            p.Name = Encoding.Unicode.GetString(data, at + 1, data(at) * 2)
            at += 1 + data(at) * 2
            p.IsOutput = (data(at) And 1) = 1
            Dim type = data(at + 1)
            at += 2
            Select Case type
                Case &H26, &H68, &H6D, &H6F
                    at += 1
                    Dim length = data(at)
                    If length > 0 Then p.Value = FixedValue(type, data, at + 1, length)
                    at += 1 + length
                Case &H6A, &H6C
                    Dim scale = data(at + 2)
                    at += 3
                    Dim length = data(at)
                    If length > 0 Then
                        Dim digits As Decimal = 0
                        For i = length - 1 To 1 Step -1
                            digits = digits * 256 + data(at + 1 + i)
                        Next
                        p.Value = If(data(at + 1) = 1, 1, -1) * digits / CDec(Math.Pow(10, scale))
                    End If
                    at += 1 + length
                Case &HE7
                    at += 7
                    Dim length = BitConverter.ToUInt16(data, at)
                    If length <> &HFFFF Then p.Value = Encoding.Unicode.GetString(data, at + 2, length)
                    at += 2 + If(length = &HFFFF, 0, length)
                ' A parameter of any other type fails the whole call here, whereas SQL Server
                ' reads every parameter type that TDS defines.
                Case Else
                    reply.Error(8016, 16, $"Parameter {p.Name} has a type (0x{type:x2}) that the stand-in does not read.")
                    reply.Done(&HFE, 2, 0)
                    Return
            End Select
            parameters.Add(p)
        End While
        If procedure Is Nothing Then
            ' sp_executesql (a text command with parameters): the statement, its parameter list, the values.
            _database.Batch(CStr(parameters(0).Value), reply, parameters.Skip(2).ToList())
        Else
            _database.Procedure(procedure, parameters, reply)
        End If
    End Sub

    Private Shared Function FixedValue(type As Byte, data() As Byte, at As Integer, length As Integer) As Object
        Select Case type
            Case &H26
                If length = 8 Then Return BitConverter.ToInt64(data, at)
                If length = 4 Then Return BitConverter.ToInt32(data, at)
                If length = 2 Then Return BitConverter.ToInt16(data, at)
                Return data(at)
            Case &H68
                Return data(at) <> 0
            Case &H6D
                Return If(length = 8, BitConverter.ToDouble(data, at), BitConverter.ToSingle(data, at))
            Case Else
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, at)).AddMilliseconds(BitConverter.ToUInt32(data, at + 4) / 0.3)
        End Select
    End Function
End Class

Public Class RpcParameter
    Public Name As String
    Public IsOutput As Boolean
    Public Value As Object
End Class
