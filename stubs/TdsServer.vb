''' <summary>
''' Stand-in for SQL Server, not the real product. It listens on 127.0.0.1 and speaks as much
''' TDS 7.4 ([MS-TDS]) as System.Data.SqlClient needs to reach the stored procedures in
''' Procedures.vb: PRELOGIN (encryption not supported, so no TLS), LOGIN7 (any login is
''' accepted) and RPC requests naming a procedure, answered with result sets, a return status and
''' done tokens, or an error token. Start: mono SqlServerStandIn.exe PORT DATAFILE
''' </summary>
Module TdsServer
    Const PacketSize As Integer = 4096
    ''' <summary>LCID 1033 with sort id 52: SQL_Latin1_General_CP1_CI_AS.</summary>
    ReadOnly Collation() As Byte = {9, 4, &HD0, 0, &H34}

    Sub Main(ByVal Args() As String)
        Procedures.Load(Args(1))
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & Args(0))
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Threading.Thread(Sub() Serve(Client))
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Sub

    ''' <summary>One connection: each request message gets one reply message.</summary>
    Sub Serve(ByVal Client As TcpClient)
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Try
                Do
                    Dim MessageType As Byte
                    Dim Message As BinaryReader = ReadMessage(Stream, MessageType)
                    If Message Is Nothing Then Exit Do
                    Dim Reply As New MemoryStream
                    Dim W As New BinaryWriter(Reply)
                    Select Case MessageType
                        Case &H12 : W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 : WriteLoginAck(W)
                        Case &H3 : WriteRpcReply(W, Message)
                        Case &H6 : WriteDone(W, &HFD, &H20, 0, 0)
                        Case Else
                            WriteError(W, "Only stored procedure calls are served.")
                            WriteDone(W, &HFD, 2, 0, 0)
                    End Select
                    Send(Stream, Reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>The body of the packets up to the one marked end of message, or Nothing once the client has gone.</summary>
    Function ReadMessage(ByVal Stream As Stream, ByRef MessageType As Byte) As BinaryReader
        Dim Body As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadFully(Stream, Header) Then Return Nothing
            MessageType = Header(0)
            Dim Data(Header(2) * 256 + Header(3) - 9) As Byte
            If Not ReadFully(Stream, Data) Then Return Nothing
            Body.Write(Data, 0, Data.Length)
        Loop Until (Header(1) And 1) = 1
        Body.Position = 0
        Return New BinaryReader(Body)
    End Function

    Function ReadFully(ByVal Stream As Stream, ByVal Buffer() As Byte) As Boolean
        Dim Done As Integer = 0
        While Done < Buffer.Length
            Dim Count As Integer = Stream.Read(Buffer, Done, Buffer.Length - Done)
            If Count = 0 Then Return False
            Done += Count
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets of at most PacketSize bytes.</summary>
    Sub Send(ByVal Stream As Stream, ByVal Body() As Byte)
        Dim Offset As Integer = 0
        Dim PacketId As Integer = 1
        Do
            Dim Count As Integer = Math.Min(PacketSize - 8, Body.Length - Offset)
            Dim Last As Boolean = Offset + Count = Body.Length
            Stream.Write(New Byte() {4, If(Last, 1, 0), (Count + 8) >> 8, (Count + 8) And 255, 0, 0, PacketId And 255, 0}, 0, 8)
            Stream.Write(Body, Offset, Count)
            Offset += Count
            PacketId += 1
            If Last Then Exit Do
        Loop
    End Sub

    Sub WriteLoginAck(ByVal W As BinaryWriter)
        ' The database change always reports OBSDB, and the LOGIN7 packet is never read. SQL
        ' Server instead switches to the catalog the client asked for, or fails the login.
        WriteEnvChange(W, 1, BVarchar("OBSDB"), BVarchar("master"))
        WriteEnvChange(W, 7, New Byte() {5}.Concat(Collation).ToArray(), New Byte() {0})
        ' The packet size is fixed at 4096 whatever the client requested. SQL Server adopts the
        ' size the client asks for in LOGIN7.
        WriteEnvChange(W, 4, BVarchar(CStr(PacketSize)), BVarchar(CStr(PacketSize)))
        Dim Name() As Byte = BVarchar("SQL Server stand-in")
        W.Write(CByte(&HAD))
        W.Write(CUShort(1 + 4 + Name.Length + 4))
        W.Write(New Byte() {1, &H74, 0, 0, 4})
        W.Write(Name)
        W.Write(New Byte() {15, 0, 0, 0})
        WriteDone(W, &HFD, 0, 0, 0)
    End Sub

    Sub WriteEnvChange(ByVal W As BinaryWriter, ByVal Kind As Byte, ByVal NewValue() As Byte, ByVal OldValue() As Byte)
        W.Write(CByte(&HE3))
        W.Write(CUShort(1 + NewValue.Length + OldValue.Length))
        W.Write(Kind)
        W.Write(NewValue)
        W.Write(OldValue)
    End Sub

    ''' <summary>A length in characters, then the text in UTF-16.</summary>
    Function BVarchar(ByVal Text As String) As Byte()
        Return New Byte() {Text.Length}.Concat(Encoding.Unicode.GetBytes(Text)).ToArray()
    End Function

    Function ReadText(ByVal R As BinaryReader, ByVal Length As Integer) As String
        Return Encoding.Unicode.GetString(R.ReadBytes(Length * 2))
    End Function

    ''' <summary>
    ''' ALL_HEADERS, the procedure's name, option flags, then named parameters up to the end of
    ''' the message. A failure anywhere is answered with an error token.
    ''' </summary>
    Sub WriteRpcReply(ByVal W As BinaryWriter, ByVal R As BinaryReader)
        Dim Result As DataTable
        Try
            R.ReadBytes(R.ReadInt32() - 4)
            Dim NameLength As Integer = R.ReadUInt16()
            If NameLength = &HFFFF Then Throw New NotSupportedException("Only procedures called by name are served.")
            Dim Name As String = ReadText(R, NameLength)
            R.ReadUInt16()
            Dim Parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            While R.BaseStream.Position < R.BaseStream.Length
                Dim ParameterName As String = ReadText(R, R.ReadByte())
                R.ReadByte()
                Parameters(ParameterName) = ReadValue(R)
            End While
            Result = Procedures.Run(Name, Parameters)
        Catch ex As Exception
            WriteError(W, ex.Message)
            WriteDone(W, &HFE, 2, 0, 0)
            Return
        End Try
        If Result IsNot Nothing Then WriteTable(W, Result)
        W.Write(CByte(&H79))
        W.Write(0)
        WriteDone(W, &HFE, 0, 0, 0)
    End Sub

    ''' <summary>A parameter's TYPE_INFO and value: nvarchar, int, bit, float, datetime or decimal.</summary>
    Function ReadValue(ByVal R As BinaryReader) As Object
        Dim TypeId As Byte = R.ReadByte()
        Select Case TypeId
            Case &HE7, &HEF
                Dim MaxLength As Integer = R.ReadUInt16()
                R.ReadBytes(5)
                If MaxLength = &HFFFF Then Return ReadPlp(R)
                Dim Length As Integer = R.ReadUInt16()
                If Length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(R.ReadBytes(Length))
            Case &H6A, &H6C
                R.ReadBytes(2)
                Dim Scale As Byte = R.ReadByte()
                Dim Length As Integer = R.ReadByte()
                If Length = 0 Then Return DBNull.Value
                Dim Negative As Boolean = R.ReadByte() = 0
                Dim Magnitude(15) As Byte
                R.ReadBytes(Length - 1).CopyTo(Magnitude, 0)
                Return New Decimal(BitConverter.ToInt32(Magnitude, 0), BitConverter.ToInt32(Magnitude, 4), BitConverter.ToInt32(Magnitude, 8), Negative, Scale)
            Case &H26, &H68, &H6D, &H6F
                R.ReadByte()
                Dim Data() As Byte = R.ReadBytes(R.ReadByte())
                If Data.Length = 0 Then Return DBNull.Value
                Select Case TypeId * 16 + Data.Length
                    Case &H681 : Return Data(0) <> 0
                    Case &H6D4 : Return BitConverter.ToSingle(Data, 0)
                    Case &H6D8 : Return BitConverter.ToDouble(Data, 0)
                    Case &H6F8 : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(Data, 0)).AddMilliseconds(Math.Round(BitConverter.ToInt32(Data, 4) * 10 / 3))
                    Case &H261 : Return Data(0)
                    Case &H262 : Return BitConverter.ToInt16(Data, 0)
                    Case &H264 : Return BitConverter.ToInt32(Data, 0)
                    Case &H268 : Return BitConverter.ToInt64(Data, 0)
                End Select
        End Select
        Throw New NotSupportedException("Parameter type " & TypeId & " is not served.")
    End Function

    ''' <summary>nvarchar(max): a total length, then chunks up to an empty one.</summary>
    Function ReadPlp(ByVal R As BinaryReader) As Object
        If R.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
        Dim Text As New MemoryStream
        Do
            Dim Chunk As Integer = R.ReadInt32()
            If Chunk = 0 Then Return Encoding.Unicode.GetString(Text.ToArray())
            Text.Write(R.ReadBytes(Chunk), 0, Chunk)
        Loop
    End Function

    ''' <summary>TYPE_INFO of a column: int, bigint, bit, float, datetime, else nvarchar(4000).</summary>
    Function TypeInfo(ByVal DataType As Type) As Byte()
        Select Case Type.GetTypeCode(DataType)
            Case TypeCode.Int32 : Return New Byte() {&H26, 4}
            Case TypeCode.Int64 : Return New Byte() {&H26, 8}
            Case TypeCode.Boolean : Return New Byte() {&H68, 1}
            Case TypeCode.Double : Return New Byte() {&H6D, 8}
            Case TypeCode.DateTime : Return New Byte() {&H6F, 8}
        End Select
        ' Any type other than these five goes out as nvarchar(4000) text, so a decimal or single
        ' column reaches the client as a string. SQL Server would send it with its own type.
        Return New Byte() {&HE7, &H40, &H1F}.Concat(Collation).ToArray()
    End Function

    ''' <summary>COLMETADATA, a ROW a row, and DONEINPROC with the row count.</summary>
    Sub WriteTable(ByVal W As BinaryWriter, ByVal Table As DataTable)
        W.Write(CByte(&H81))
        W.Write(CUShort(Table.Columns.Count))
        For Each Column As DataColumn In Table.Columns
            W.Write(0)
            W.Write(CUShort(1))
            W.Write(TypeInfo(Column.DataType))
            W.Write(BVarchar(Column.ColumnName))
        Next
        For Each Row As DataRow In Table.Rows
            W.Write(CByte(&HD1))
            For Each Column As DataColumn In Table.Columns
                Dim Value As Object = Row(Column)
                Dim IsText As Boolean = TypeInfo(Column.DataType)(0) = &HE7
                Dim Data() As Byte = Nothing
                Select Case True
                    Case IsDBNull(Value)
                    Case IsText : Data = Encoding.Unicode.GetBytes(CStr(Value))
                    Case Column.DataType Is GetType(Boolean) : Data = New Byte() {If(Value, 1, 0)}
                    Case Column.DataType Is GetType(DateTime)
                        Dim Time As DateTime = Value
                        Data = BitConverter.GetBytes(CInt((Time.Date - New DateTime(1900, 1, 1)).TotalDays)).Concat(BitConverter.GetBytes(CInt(Time.TimeOfDay.TotalMilliseconds * 3 / 10))).ToArray()
                    Case Else : Data = BitConverter.GetBytes(Value)
                End Select
                If IsText Then
                    W.Write(CUShort(If(Data Is Nothing, &HFFFF, Data.Length)))
                Else
                    W.Write(CByte(If(Data Is Nothing, 0, Data.Length)))
                End If
                If Data IsNot Nothing Then W.Write(Data)
            Next
        Next
        WriteDone(W, &HFF, &H11, &HC1, Table.Rows.Count)
    End Sub

    Sub WriteError(ByVal W As BinaryWriter, ByVal Message As String)
        Dim Server() As Byte = BVarchar("127.0.0.1")
        W.Write(CByte(&HAA))
        W.Write(CUShort(4 + 1 + 1 + 2 + Message.Length * 2 + Server.Length + 1 + 4))
        ' Every error is sent as number 50000, state 1, severity 16. SQL Server gives each failure
        ' its own number, such as 2812 for an unknown stored procedure.
        W.Write(50000)
        W.Write(New Byte() {1, 16})
        W.Write(CUShort(Message.Length))
        W.Write(Encoding.Unicode.GetBytes(Message))
        W.Write(Server)
        W.Write(CByte(0))
        W.Write(1)
    End Sub

    Sub WriteDone(ByVal W As BinaryWriter, ByVal Token As Byte, ByVal Status As UShort, ByVal Command As UShort, ByVal Count As Long)
        W.Write(Token)
        W.Write(Status)
        W.Write(Command)
        W.Write(Count)
    End Sub
End Module
