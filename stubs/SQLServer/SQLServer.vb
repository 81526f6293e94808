' Stand-in for Microsoft SQL Server, for the SqlClient calls of src/cls_SQLLogging.vb. It listens on
' 127.0.0.1 (port 1433 unless the first argument names another) and speaks the part of TDS that
' Mono's managed SqlClient uses: PRELOGIN (encryption not supported), LOGIN7 (no credentials are
' checked), RPC sp_executesql with its parameters, and SQL batches. Each statement is run by SQLite
' in one database file (the second argument, Compliance.db by default), made from Schema.sql when
' the file is new; the replies carry the real rows and the rows affected.
'   mono SQLServer.exe [port] [database file]
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

Module mdl_SQLServer

    Private Const byt_Reply As Byte = &H4
    Private ReadOnly byt_Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private sql_Database As SqliteConnection

    Sub Main(ByVal args As String())
        Dim int_Port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Dim str_File As String = Path.GetFullPath(If(args.Length > 1, args(1), "Compliance.db"))
        Dim bln_New As Boolean = Not File.Exists(str_File)
        sql_Database = New SqliteConnection("Data Source=" & str_File)
        sql_Database.Open()
        If bln_New Then
            Using sql_Schema As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")), sql_Database)
                sql_Schema.ExecuteNonQuery()
            End Using
        End If

        Dim tcp_Listener As New TcpListener(IPAddress.Loopback, int_Port)
        tcp_Listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & int_Port & ", database " & str_File)
        Do
            Dim tcp_Client As TcpClient = tcp_Listener.AcceptTcpClient()
            Dim thr_Client As New Threading.Thread(Sub() sub_Serve(tcp_Client))
            thr_Client.IsBackground = True
            thr_Client.Start()
        Loop
    End Sub

    Private Sub sub_Serve(ByVal tcp_Client As TcpClient)
        Using tcp_Client
            Dim stm_Client As NetworkStream = tcp_Client.GetStream()
            Try
                Do
                    Dim byt_Type As Byte
                    Dim byt_Message As Byte() = func_ReadMessage(stm_Client, byt_Type)
                    If byt_Message Is Nothing Then Exit Do
                    Select Case byt_Type
                        Case &H12 : sub_Send(stm_Client, func_PreLoginReply())
                        Case &H10 : sub_Send(stm_Client, func_LoginReply(byt_Message))
                        Case &H1
                            Dim int_Text As Integer = func_HeadersLength(byt_Message)
                            sub_Send(stm_Client, func_Execute(Encoding.Unicode.GetString(byt_Message, int_Text, byt_Message.Length - int_Text), New Dictionary(Of String, Object), False))
                        Case &H3 : sub_Send(stm_Client, func_RPC(byt_Message))
                        Case &H6 : sub_Send(stm_Client, func_Done(&HFD, &H20, 0, 0))
                        Case Else : Exit Do
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

#Region " Packets "

    ''' <summary>
    ''' Reads the packets of one message up to the one marked end of message; Nothing when the
    ''' client has closed the connection.
    ''' </summary>
    Private Function func_ReadMessage(ByVal stm_Client As Stream, ByRef byt_Type As Byte) As Byte()
        Using mem_Message As New MemoryStream
            Do
                Dim byt_Header As Byte() = func_ReadExactly(stm_Client, 8)
                If byt_Header Is Nothing Then Return Nothing
                byt_Type = byt_Header(0)
                Dim int_Length As Integer = (CInt(byt_Header(2)) << 8) Or byt_Header(3)
                Dim byt_Data As Byte() = func_ReadExactly(stm_Client, int_Length - 8)
                If byt_Data Is Nothing Then Return Nothing
                mem_Message.Write(byt_Data, 0, byt_Data.Length)
                If (byt_Header(1) And &H1) <> 0 Then Return mem_Message.ToArray()
            Loop
        End Using
    End Function

    Private Function func_ReadExactly(ByVal stm_Client As Stream, ByVal int_Count As Integer) As Byte()
        Dim byt_Data(int_Count - 1) As Byte
        Dim int_Read As Integer = 0
        While int_Read < int_Count
            Dim int_Now As Integer = stm_Client.Read(byt_Data, int_Read, int_Count - int_Read)
            If int_Now = 0 Then Return Nothing
            int_Read += int_Now
        End While
        Return byt_Data
    End Function

    ''' <summary>
    ''' Sends a reply in packets of at most 4096 bytes, the last one marked end of message.
    ''' </summary>
    Private Sub sub_Send(ByVal stm_Client As Stream, ByVal byt_Message As Byte())
        Dim int_Offset As Integer = 0
        Dim byt_Packet As Byte = 1
        Do
            Dim int_Size As Integer = Math.Min(4096 - 8, byt_Message.Length - int_Offset)
            Dim bln_Last As Boolean = int_Offset + int_Size = byt_Message.Length
            Dim int_Length As Integer = int_Size + 8
            stm_Client.Write({byt_Reply, CByte(If(bln_Last, 1, 0)), CByte(int_Length >> 8), CByte(int_Length And &HFF), 0, 0, byt_Packet, 0}, 0, 8)
            stm_Client.Write(byt_Message, int_Offset, int_Size)
            int_Offset += int_Size
            byt_Packet = CByte((byt_Packet + 1) Mod 256)
            If bln_Last Then Exit Do
        Loop
        stm_Client.Flush()
    End Sub

#End Region

#Region " Login "

    Private Function func_PreLoginReply() As Byte()
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID and MARS, then their data.
        Dim byt_Lengths As Byte() = {6, 1, 1, 4, 1}
        Dim byt_Data As Byte() = {16, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        Using mem_Reply As New MemoryStream
            Dim int_Offset As Integer = byt_Lengths.Length * 5 + 1
            For int_Option As Integer = 0 To byt_Lengths.Length - 1
                mem_Reply.Write({CByte(int_Option), 0, CByte(int_Offset), 0, byt_Lengths(int_Option)}, 0, 5)
                int_Offset += byt_Lengths(int_Option)
            Next
            mem_Reply.WriteByte(&HFF)
            mem_Reply.Write(byt_Data, 0, byt_Data.Length)
            Return mem_Reply.ToArray()
        End Using
    End Function

    Private Function func_LoginReply(ByVal byt_Login As Byte()) As Byte()
        Dim str_Database As String = Encoding.Unicode.GetString(byt_Login, BitConverter.ToUInt16(byt_Login, 68), BitConverter.ToUInt16(byt_Login, 70) * 2)
        Using mem_Reply As New MemoryStream, bw As New BinaryWriter(mem_Reply)
            sub_WriteEnvChange(bw, 1, func_BVarChar(str_Database), func_BVarChar(""))
            sub_WriteEnvChange(bw, 7, {CByte(byt_Collation.Length)}.Concat(byt_Collation).ToArray(), {0})
            ' The packet size is always reported as 4096, unlike SQL Server, which grants the size
            ' the client asks for in its login.
            sub_WriteEnvChange(bw, 4, func_BVarChar("4096"), func_BVarChar("4096"))
            ' LOGINACK with the client's own TDS version, high byte first.
            Dim byt_Name As Byte() = func_BVarChar("SQL Server stand-in")
            bw.Write(CByte(&HAD))
            bw.Write(CUShort(1 + 4 + byt_Name.Length + 4))
            bw.Write(CByte(1))
            ' SQL Server answers with the TDS version it supports; here the client's requested
            ' version is echoed back.
            bw.Write(byt_Login.Skip(4).Take(4).Reverse().ToArray())
            bw.Write(byt_Name)
            bw.Write(New Byte() {16, 0, 0, 0})
            bw.Write(func_Done(&HFD, 0, 0, 0))
            Return mem_Reply.ToArray()
        End Using
    End Function

    Private Sub sub_WriteEnvChange(ByVal bw As BinaryWriter, ByVal byt_Type As Byte, ByVal byt_New As Byte(), ByVal byt_Old As Byte())
        bw.Write(CByte(&HE3))
        bw.Write(CUShort(1 + byt_New.Length + byt_Old.Length))
        bw.Write(byt_Type)
        bw.Write(byt_New)
        bw.Write(byt_Old)
    End Sub

#End Region

#Region " Requests "

    Private Function func_HeadersLength(ByVal byt_Message As Byte()) As Integer
        Return BitConverter.ToInt32(byt_Message, 0)
    End Function

    ''' <summary>
    ''' An RPC request: sp_executesql (procedure 10) with the statement, the parameter declarations
    ''' and the named parameter values.
    ''' </summary>
    Private Function func_RPC(ByVal byt_Message As Byte()) As Byte()
        Using br As New BinaryReader(New MemoryStream(byt_Message))
            br.BaseStream.Position = func_HeadersLength(byt_Message)
            Dim int_NameLength As Integer = br.ReadUInt16()
            Dim str_Procedure As String
            If int_NameLength = &HFFFF Then
                str_Procedure = br.ReadUInt16().ToString()
            Else
                str_Procedure = Encoding.Unicode.GetString(br.ReadBytes(int_NameLength * 2))
            End If
            br.ReadUInt16()
            ' Any other procedure is refused with an error, unlike SQL Server, which runs any
            ' stored procedure the client names.
            If str_Procedure <> "10" AndAlso str_Procedure.ToLower <> "sp_executesql" Then
                Return func_Error("Only sp_executesql is served here, not " & str_Procedure)
            End If

            Dim arr_Values As New List(Of Object)
            Dim dic_Parameters As New Dictionary(Of String, Object)
            While br.BaseStream.Position < br.BaseStream.Length
                Dim str_Name As String = Encoding.Unicode.GetString(br.ReadBytes(br.ReadByte() * 2))
                br.ReadByte()
                Dim obj_Value As Object = func_ReadValue(br)
                ' The parameter declarations arrive as the second unnamed value and are never
                ' used, so names and types are not checked against them as SQL Server does.
                If str_Name = "" Then arr_Values.Add(obj_Value) Else dic_Parameters(str_Name) = obj_Value
            End While
            Return func_Execute(CStr(arr_Values(0)), dic_Parameters, True)
        End Using
    End Function

    ''' <summary>
    ''' Reads one TYPE_INFO and its value: the character types, INTN and BITN.
    ''' </summary>
    Private Function func_ReadValue(ByVal br As BinaryReader) As Object
        Dim byt_Type As Byte = br.ReadByte()
        Select Case byt_Type
            Case &HE7, &HEF, &HA7, &HAF
                Dim int_MaxLength As Integer = br.ReadUInt16()
                br.ReadBytes(5)
                Dim byt_Value As Byte()
                If int_MaxLength = &HFFFF Then
                    byt_Value = func_ReadPLP(br)
                Else
                    Dim int_Length As Integer = br.ReadUInt16()
                    byt_Value = If(int_Length = &HFFFF, Nothing, br.ReadBytes(int_Length))
                End If
                If byt_Value Is Nothing Then Return DBNull.Value
                If byt_Type = &HE7 OrElse byt_Type = &HEF Then Return Encoding.Unicode.GetString(byt_Value)
                Return Encoding.UTF8.GetString(byt_Value)
            Case &H26, &H68
                br.ReadByte()
                Dim int_Length As Integer = br.ReadByte()
                If int_Length = 0 Then Return DBNull.Value
                Dim byt_Value As Byte() = br.ReadBytes(int_Length).Concat(New Byte(7) {}).ToArray()
                Return BitConverter.ToInt64(byt_Value, 0)
            Case Else
                ' This differs from SQL Server, which also accepts other types such as datetime
                ' and decimal.
                Throw New NotSupportedException("Parameter type 0x" & byt_Type.ToString("X2") & " is not served here")
        End Select
    End Function

    Private Function func_ReadPLP(ByVal br As BinaryReader) As Byte()
        If br.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Using mem_Value As New MemoryStream
            Do
                Dim int_Chunk As Integer = br.ReadInt32()
                If int_Chunk = 0 Then Return mem_Value.ToArray()
                mem_Value.Write(br.ReadBytes(int_Chunk), 0, int_Chunk)
            Loop
        End Using
    End Function

    ''' <summary>
    ''' Runs a statement in SQLite and answers with its rows (COLMETADATA and ROW tokens) and the
    ''' count of rows read or changed; an error becomes an ERROR token.
    ''' </summary>
    Private Function func_Execute(ByVal str_Statement As String, ByVal dic_Parameters As Dictionary(Of String, Object), ByVal bln_Procedure As Boolean) As Byte()
        Console.WriteLine(str_Statement & " " & String.Join(", ", dic_Parameters.Select(Function(p) p.Key & "=" & If(TypeOf p.Value Is DBNull, "NULL", p.Value.ToString()))))
        Try
            Using mem_Reply As New MemoryStream, bw As New BinaryWriter(mem_Reply)
                SyncLock sql_Database
                    ' Statements run as SQLite SQL, so T-SQL that SQLite does not know gets an
                    ' error reply, unlike on SQL Server.
                    Using sql_Command As New SqliteCommand(str_Statement, sql_Database)
                        For Each kvp_Parameter In dic_Parameters
                            sql_Command.Parameters.AddWithValue(kvp_Parameter.Key, kvp_Parameter.Value)
                        Next
                        Using sql_Reader As SqliteDataReader = sql_Command.ExecuteReader()
                            Dim lng_Count As Long = sql_Reader.RecordsAffected
                            Dim int_Command As Integer = 0
                            If sql_Reader.FieldCount > 0 Then
                                int_Command = &HC1
                                lng_Count = func_WriteRows(bw, sql_Reader)
                            End If
                            If bln_Procedure Then
                                bw.Write(func_Done(&HFF, &H11, int_Command, lng_Count))
                                bw.Write(CByte(&H79))
                                bw.Write(0)
                                bw.Write(func_Done(&HFE, 0, 0, 0))
                            Else
                                bw.Write(func_Done(&HFD, &H10, int_Command, lng_Count))
                            End If
                        End Using
                    End Using
                End SyncLock
                Return mem_Reply.ToArray()
            End Using
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Return func_Error(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Whole numbers go out as bigint, other numbers as float and everything else as nvarchar.
    ''' </summary>
    Private Function func_WriteRows(ByVal bw As BinaryWriter, ByVal sql_Reader As SqliteDataReader) As Long
        Dim arr_Types As New List(Of Type)
        bw.Write(CByte(&H81))
        bw.Write(CUShort(sql_Reader.FieldCount))
        For int_Column As Integer = 0 To sql_Reader.FieldCount - 1
            Dim typ_Column As Type = sql_Reader.GetFieldType(int_Column)
            arr_Types.Add(typ_Column)
            bw.Write(0)
            bw.Write(CUShort(1))
            If typ_Column Is GetType(Long) OrElse typ_Column Is GetType(Integer) Then
                bw.Write(New Byte() {&H26, 8})
            ElseIf typ_Column Is GetType(Double) Then
                bw.Write(New Byte() {&H6D, 8})
            Else
                bw.Write(CByte(&HE7))
                bw.Write(CUShort(8000))
                bw.Write(byt_Collation)
            End If
            bw.Write(func_BVarChar(sql_Reader.GetName(int_Column)))
        Next

        Dim lng_Rows As Long = 0
        While sql_Reader.Read()
            bw.Write(CByte(&HD1))
            For int_Column As Integer = 0 To sql_Reader.FieldCount - 1
                Dim obj_Value As Object = sql_Reader.GetValue(int_Column)
                Dim bln_Null As Boolean = TypeOf obj_Value Is DBNull
                If arr_Types(int_Column) Is GetType(Long) OrElse arr_Types(int_Column) Is GetType(Integer) Then
                    bw.Write(CByte(If(bln_Null, 0, 8)))
                    If Not bln_Null Then bw.Write(Convert.ToInt64(obj_Value))
                ElseIf arr_Types(int_Column) Is GetType(Double) Then
                    bw.Write(CByte(If(bln_Null, 0, 8)))
                    If Not bln_Null Then bw.Write(Convert.ToDouble(obj_Value))
                ElseIf bln_Null Then
                    bw.Write(CUShort(&HFFFF))
                Else
                    Dim byt_Text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(obj_Value))
                    bw.Write(CUShort(byt_Text.Length))
                    bw.Write(byt_Text)
                End If
            Next
            lng_Rows += 1
        End While
        Return lng_Rows
    End Function

#End Region

#Region " Tokens "

    Private Function func_Done(ByVal byt_Token As Byte, ByVal int_Status As Integer, ByVal int_Command As Integer, ByVal lng_Count As Long) As Byte()
        Return {byt_Token}.Concat(BitConverter.GetBytes(CUShort(int_Status))).Concat(BitConverter.GetBytes(CUShort(int_Command))).Concat(BitConverter.GetBytes(lng_Count)).ToArray()
    End Function

    Private Function func_Error(ByVal str_Message As String) As Byte()
        Using mem_Reply As New MemoryStream, bw As New BinaryWriter(mem_Reply)
            Dim byt_Message As Byte() = Encoding.Unicode.GetBytes(str_Message)
            Dim byt_Server As Byte() = func_BVarChar("SQLServer")
            bw.Write(CByte(&HAA))
            bw.Write(CUShort(4 + 1 + 1 + 2 + byt_Message.Length + byt_Server.Length + 1 + 4))
            ' Every error carries the same fixed number, state and class, unlike SQL Server, which
            ' reports each error's own.
            bw.Write(50000)
            bw.Write(CByte(1))
            bw.Write(CByte(16))
            bw.Write(CUShort(str_Message.Length))
            bw.Write(byt_Message)
            bw.Write(byt_Server)
            bw.Write(CByte(0))
            bw.Write(1)
            bw.Write(func_Done(&HFD, &H2, 0, 0))
            Return mem_Reply.ToArray()
        End Using
    End Function

    Private Function func_BVarChar(ByVal str_Text As String) As Byte()
        Return {CByte(str_Text.Length)}.Concat(Encoding.Unicode.GetBytes(str_Text)).ToArray()
    End Function

#End Region

End Module
