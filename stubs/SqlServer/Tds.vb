' Stand-in for the ERP's SQL Server: the part of TDS 7.4 that Mono's SqlClient uses. PRELOGIN is
' answered "encryption not supported", so no TLS follows; LOGIN7 is accepted as it comes;
' statements come as SQL batches, or as RPC calls of sp_executesql when they have parameters.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Class Tds
    ''' <summary>
    ''' Replies are cut into packets of this fixed size whatever packet size the client asks for in
    ''' LOGIN7, and no packet-size change is announced, whereas SQL Server agrees a packet size
    ''' during login.
    ''' </summary>
    Private Const PacketSize As Integer = 4096
    Private ReadOnly _Client As TcpClient
    Private ReadOnly _Stream As NetworkStream
    Private ReadOnly _Data As Engine

    Public Sub New(ByVal Client As TcpClient, ByVal Data As Engine)
        _Client = Client
        _Stream = Client.GetStream
        _Data = Data
    End Sub

    Public Sub Run()
        Try
            Dim Type As Byte
            Dim Payload As Byte() = ReadMessage(Type)
            Do Until Payload Is Nothing
                Select Case Type
                    Case &H12
                        Send(PreLoginReply)
                    Case &H10
                        Send(LoginReply)
                    Case &H1
                        Send(Answer(Encoding.Unicode.GetString(Payload, HeadersLength(Payload), Payload.Length - HeadersLength(Payload)), New Dictionary(Of String, Object), False))
                    Case &H3
                        Send(Rpc(Payload))
                    Case &H6
                        Send(New Tokens().Done(&HFD, &H20, 0, 0).ToArray)
                    Case Else
                        Send(New Tokens().Done(&HFD, 0, 0, 0).ToArray)
                End Select
                Payload = ReadMessage(Type)
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("session ended: " & ex.ToString)
        Finally
            _Client.Close()
        End Try
    End Sub

    ''' <summary>The payload of one message, its packets joined; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadExactly(Header) Then Return Nothing
            Type = Header(0)
            Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
            If Not ReadExactly(Body) Then Return Nothing
            Message.Write(Body, 0, Body.Length)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray
    End Function

    Private Function ReadExactly(ByVal Buffer As Byte()) As Boolean
        Dim Offset As Integer = 0
        Do While Offset < Buffer.Length
            Dim Count As Integer = _Stream.Read(Buffer, Offset, Buffer.Length - Offset)
            If Count = 0 Then Return False
            Offset += Count
        Loop
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets.</summary>
    Private Sub Send(ByVal Payload As Byte())
        Dim Offset As Integer = 0
        Dim Id As Byte = 1
        Do
            Dim Size As Integer = Math.Min(PacketSize - 8, Payload.Length - Offset)
            Dim Last As Boolean = Offset + Size = Payload.Length
            Dim Packet(Size + 7) As Byte
            Packet(0) = 4
            Packet(1) = CByte(If(Last, 1, 0))
            Packet(2) = CByte((Size + 8) >> 8)
            Packet(3) = CByte((Size + 8) And 255)
            Packet(6) = Id
            Buffer.BlockCopy(Payload, Offset, Packet, 8, Size)
            _Stream.Write(Packet, 0, Packet.Length)
            Offset += Size
            Id = CByte((Id + 1) And 255)
            If Last Then Exit Do
        Loop
    End Sub

    Private Shared Function PreLoginReply() As Byte()
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT and MARS, then their data.
        Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 255,
                           15, 0, 7, 208, 0, 0, 2, 0, 0}
    End Function

    Private Shared Function LoginReply() As Byte()
        Dim T As New Tokens
        ' The database, then the default collation (Latin1_General_CI_AS) that parameters carry.
        Dim Env As New Tokens
        Env.Bytes(1).BVarChar("IXRERA").BVarChar("master")
        T.Bytes(&HE3).UInt16Value(Env.Length).Append(Env)
        T.Bytes(&HE3, 8, 0, 7, 5, 9, 4, 208, 0, 52, 0)
        Dim Ack As New Tokens
        Ack.Bytes(1, &H74, 0, 0, 4).BVarChar("Microsoft SQL Server").Bytes(15, 0, 7, 208)
        T.Bytes(&HAD).UInt16Value(Ack.Length).Append(Ack)
        Return T.Done(&HFD, 0, 0, 0).ToArray
    End Function

    Private Shared Function HeadersLength(ByVal Payload As Byte()) As Integer
        Return BitConverter.ToInt32(Payload, 0)
    End Function

    ''' <summary>An RPC call: sp_executesql with the statement, its declarations, then its values.</summary>
    Private Function Rpc(ByVal Payload As Byte()) As Byte()
        Dim R As New BinaryReader(New MemoryStream(Payload))
        R.ReadBytes(HeadersLength(Payload))
        Dim NameLength As UShort = R.ReadUInt16
        ' The procedure's name or number is skipped unread, and the first parameter is always run
        ' as the statement, so every RPC is treated as sp_executesql, whereas SQL Server runs the
        ' procedure the call names.
        If NameLength = &HFFFF Then R.ReadUInt16() Else R.ReadBytes(NameLength * 2)
        R.ReadUInt16()
        Dim Values As New List(Of KeyValuePair(Of String, Object))
        Do While R.BaseStream.Position < R.BaseStream.Length
            Dim Name As String = Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte * 2))
            ' The parameter status byte is skipped, so output parameters are read as inputs and
            ' nothing is sent back for them, unlike SQL Server, which returns output parameter
            ' values after the call.
            R.ReadByte()
            Values.Add(New KeyValuePair(Of String, Object)(Name, ReadValue(R)))
        Loop
        Dim Parameters As New Dictionary(Of String, Object)
        For i As Integer = 2 To Values.Count - 1
            Parameters(Values(i).Key) = Values(i).Value
        Next
        Return Answer(CStr(Values(0).Value), Parameters, True)
    End Function

    Private Shared Function ReadValue(ByVal R As BinaryReader) As Object
        Dim Type As Byte = R.ReadByte
        Select Case Type
            Case &HE7, &HEF, &HA7, &HAF
                Dim MaxLength As UShort = R.ReadUInt16
                R.ReadBytes(5)
                Dim Data As Byte()
                If MaxLength = &HFFFF Then
                    If R.ReadUInt64 = UInt64.MaxValue Then Return DBNull.Value
                    Dim Plp As New MemoryStream
                    Dim Chunk As Integer = R.ReadInt32
                    Do While Chunk > 0
                        Plp.Write(R.ReadBytes(Chunk), 0, Chunk)
                        Chunk = R.ReadInt32
                    Loop
                    Data = Plp.ToArray
                Else
                    Dim Length As UShort = R.ReadUInt16
                    If Length = &HFFFF Then Return DBNull.Value
                    Data = R.ReadBytes(Length)
                End If
                Return If(Type = &HE7 Or Type = &HEF, Encoding.Unicode.GetString(Data), Encoding.GetEncoding(1252).GetString(Data))
            Case &H63
                R.ReadInt32()
                R.ReadBytes(5)
                Dim Length As Integer = R.ReadInt32
                If Length = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(R.ReadBytes(Length))
            Case &H26, &H68, &H6D, &H24
                R.ReadByte()
                Dim Length As Byte = R.ReadByte
                If Length = 0 Then Return DBNull.Value
                Dim Data As Byte() = R.ReadBytes(Length)
                If Type = &H68 Then Return Data(0) <> 0
                If Type = &H24 Then Return New Guid(Data)
                If Type = &H6D Then Return If(Length = 4, CDbl(BitConverter.ToSingle(Data, 0)), BitConverter.ToDouble(Data, 0))
                Return If(Length = 8, BitConverter.ToInt64(Data, 0), If(Length = 4, BitConverter.ToInt32(Data, 0), If(Length = 2, BitConverter.ToInt16(Data, 0), CInt(Data(0)))))
            Case &H6A, &H6C
                R.ReadByte()
                R.ReadByte()
                Dim Scale As Byte = R.ReadByte
                Dim Length As Byte = R.ReadByte
                If Length = 0 Then Return DBNull.Value
                Dim Positive As Boolean = R.ReadByte = 1
                Dim Magnitude(15) As Byte
                R.ReadBytes(Length - 1).CopyTo(Magnitude, 0)
                Return New Decimal(BitConverter.ToInt32(Magnitude, 0), BitConverter.ToInt32(Magnitude, 4), BitConverter.ToInt32(Magnitude, 8), Not Positive, Scale)
        End Select
        ' A parameter of any type not read above, such as datetime or binary, ends the session
        ' through the catch in Run, whereas SQL Server accepts those types.
        Throw New NotSupportedException("TDS type " & Type)
    End Function

    ''' <summary>Runs a statement and writes its result set, row count or error.</summary>
    Private Function Answer(ByVal Sql As String, ByVal Parameters As Dictionary(Of String, Object), ByVal InProc As Boolean) As Byte()
        Dim T As New Tokens
        Dim Status As UShort = &H10
        Dim Count As Long = 0
        Dim Command As UShort = &HC1
        Try
            Dim Result As Engine.Result = _Data.Execute(Sql, Parameters)
            If Result.Columns Is Nothing Then
                Count = Result.RecordsAffected
                Command = &HC3
            Else
                T.Rows(Result)
                Count = Result.Rows.Count
            End If
        Catch ex As Engine.StatementException
            T.ErrorToken(ex.Number, ex.Message)
            Status = &H2
        End Try
        If InProc Then
            T.Done(&HFF, Status Or CUShort(1), Command, Count)
            T.Bytes(&H79, 0, 0, 0, 0)
            T.Done(&HFE, Status, &HE0, Count)
        Else
            T.Done(&HFD, Status, Command, Count)
        End If
        Return T.ToArray
    End Function

    ''' <summary>The token stream of one reply.</summary>
    Private Class Tokens
        Private ReadOnly _Buffer As New MemoryStream
        Private ReadOnly _Writer As BinaryWriter

        Public Sub New()
            _Writer = New BinaryWriter(_Buffer)
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return CInt(_Buffer.Length)
            End Get
        End Property

        Public Function ToArray() As Byte()
            Return _Buffer.ToArray
        End Function

        Public Function Bytes(ParamArray Values As Byte()) As Tokens
            _Writer.Write(Values)
            Return Me
        End Function

        Public Function UInt16Value(ByVal Value As Integer) As Tokens
            _Writer.Write(CUShort(Value))
            Return Me
        End Function

        Public Function Append(ByVal Other As Tokens) As Tokens
            _Writer.Write(Other.ToArray)
            Return Me
        End Function

        Public Function BVarChar(ByVal Text As String) As Tokens
            _Writer.Write(CByte(Text.Length))
            _Writer.Write(Encoding.Unicode.GetBytes(Text))
            Return Me
        End Function

        Public Function Done(ByVal Token As Byte, ByVal Status As UShort, ByVal Command As UShort, ByVal Count As Long) As Tokens
            _Writer.Write(Token)
            _Writer.Write(Status)
            _Writer.Write(Command)
            _Writer.Write(Count)
            Return Me
        End Function

        Public Sub ErrorToken(ByVal Number As Integer, ByVal Message As String)
            Dim E As New Tokens
            E._Writer.Write(Number)
            ' Every error goes out with state 1 and class 16 whatever its number, with the server
            ' named IXRERA and no procedure name, whereas SQL Server gives each error its own
            ' class and state.
            E.Bytes(1, 16)
            E._Writer.Write(CUShort(Message.Length))
            E._Writer.Write(Encoding.Unicode.GetBytes(Message))
            E.BVarChar("IXRERA").BVarChar("")
            E._Writer.Write(1)
            Bytes(&HAA).UInt16Value(E.Length).Append(E)
        End Sub

        ''' <summary>COLMETADATA and ROW tokens, each column typed by its declared type.</summary>
        Public Sub Rows(ByVal Result As Engine.Result)
            Bytes(&H81).UInt16Value(Result.Columns.Count)
            For Each Column As Engine.Column In Result.Columns
                _Writer.Write(0)
                UInt16Value(If(Column.Writable, 9, 1))
                Select Case Column.Type
                    Case Engine.ColumnType.Int
                        Bytes(&H26, 4)
                    Case Engine.ColumnType.BigInt
                        Bytes(&H26, 8)
                    Case Engine.ColumnType.Bit
                        Bytes(&H68, 1)
                    Case Engine.ColumnType.Decimal
                        Bytes(&H6A, 17, 38, Column.Scale)
                    Case Engine.ColumnType.DateTime
                        Bytes(&H6F, 8)
                    Case Engine.ColumnType.Guid
                        Bytes(&H24, 16)
                    Case Else
                        Bytes(&HE7).UInt16Value(8000).Bytes(9, 4, 208, 0, 52)
                End Select
                BVarChar(Column.Name)
            Next
            For Each Row As Object() In Result.Rows
                _Writer.Write(CByte(&HD1))
                For i As Integer = 0 To Row.Length - 1
                    WriteValue(Result.Columns(i), Row(i))
                Next
            Next
        End Sub

        Private Sub WriteValue(ByVal Column As Engine.Column, ByVal Value As Object)
            Dim IsNull As Boolean = Value Is Nothing OrElse IsDBNull(Value)
            Select Case Column.Type
                Case Engine.ColumnType.Int
                    If IsNull Then Bytes(0) Else Bytes(4)._Writer.Write(CInt(Value))
                Case Engine.ColumnType.BigInt
                    If IsNull Then Bytes(0) Else Bytes(8)._Writer.Write(CLng(Value))
                Case Engine.ColumnType.Bit
                    If IsNull Then Bytes(0) Else Bytes(1, CByte(If(CBool(Value), 1, 0)))
                Case Engine.ColumnType.Decimal
                    If IsNull Then
                        Bytes(0)
                    Else
                        Dim Scaled As Decimal = Decimal.Truncate(Decimal.Round(CDec(Value), Column.Scale) * CDec(Math.Pow(10, Column.Scale)))
                        Dim Parts As Integer() = Decimal.GetBits(Math.Abs(Scaled))
                        Bytes(17, CByte(If(Scaled < 0, 0, 1)))
                        _Writer.Write(Parts(0))
                        _Writer.Write(Parts(1))
                        _Writer.Write(Parts(2))
                        _Writer.Write(0)
                    End If
                Case Engine.ColumnType.DateTime
                    If IsNull Then
                        Bytes(0)
                    Else
                        Dim Since As TimeSpan = CDate(Value) - New DateTime(1900, 1, 1)
                        Bytes(8)._Writer.Write(Since.Days)
                        _Writer.Write(CUInt(Math.Round((Since - TimeSpan.FromDays(Since.Days)).TotalMilliseconds * 0.3)))
                    End If
                Case Engine.ColumnType.Guid
                    If IsNull Then Bytes(0) Else Bytes(16)._Writer.Write(If(TypeOf Value Is Guid, CType(Value, Guid), New Guid(CStr(Value))).ToByteArray)
                Case Else
                    If IsNull Then
                        UInt16Value(&HFFFF)
                    Else
                        Dim Data As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
                        UInt16Value(Data.Length)._Writer.Write(Data)
                    End If
            End Select
        End Sub
    End Class
End Class
