' Stand-in for SQL Server (stubs/): one client connection, speaking TDS 7.4 to the client and
' handing its statements to SQLite. Result columns are typed from the values SQLite returns.
Imports System.Globalization
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

Public Class TdsSession

    ' message types
    Private Const SqlBatch As Byte = &H1
    Private Const RpcRequest As Byte = &H3
    Private Const TabularResult As Byte = &H4
    Private Const Attention As Byte = &H6
    Private Const Login7 As Byte = &H10
    Private Const PreLogin As Byte = &H12

    ' tokens
    Private Const ReturnStatusToken As Byte = &H79
    Private Const ColMetadataToken As Byte = &H81
    Private Const LoginAckToken As Byte = &HAD
    Private Const RowToken As Byte = &HD1
    Private Const EnvChangeToken As Byte = &HE3
    Private Const DoneToken As Byte = &HFD
    Private Const DoneProcToken As Byte = &HFE
    Private Const DoneInProcToken As Byte = &HFF

    ' DONE status bits and the SELECT command code
    Private Const DoneMore As UShort = &H1
    Private Const DoneError As UShort = &H2
    Private Const DoneCount As UShort = &H10
    Private Const DoneAttention As UShort = &H20
    Private Const SelectCommand As UShort = &HC1

    ' data types
    Private Const IntN As Byte = &H26
    Private Const BitN As Byte = &H68
    Private Const DecimalN As Byte = &H6A
    Private Const NumericN As Byte = &H6C
    Private Const FloatN As Byte = &H6D
    Private Const DateTimeN As Byte = &H6F
    Private Const BigVarBinary As Byte = &HA5
    Private Const BigVarChar As Byte = &HA7
    Private Const BigChar As Byte = &HAF
    Private Const NVarChar As Byte = &HE7
    Private Const NChar As Byte = &HEF

    Private Const SpExecuteSqlId As UShort = 10
    Private Const UserErrorNumber As Integer = 50000

    ' Latin1_General_CI_AS
    Private Shared ReadOnly s_Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly s_BaseDate As New DateTime(1900, 1, 1)

    Private m_Client As TcpClient
    Private m_Stream As NetworkStream
    Private m_DatabaseFile As String
    Private m_Database As SqliteConnection
    Private m_PacketSize As Integer = 4096
    Private m_PacketId As Byte = 0

    Public Sub New(ByVal client As TcpClient, ByVal databaseFile As String)
        m_Client = client
        m_DatabaseFile = databaseFile
    End Sub

    Public Sub Run()
        Try
            m_Stream = m_Client.GetStream()
            m_Database = New SqliteConnection("Data Source=" & m_DatabaseFile & ";Version=3;Default Timeout=30")
            m_Database.Open()
            Do
                Dim type As Byte
                Dim message() As Byte = ReadMessage(type)
                If message Is Nothing Then Exit Do

                Select Case type
                    Case PreLogin
                        Send(PreLoginResponse())
                    ' Any login is accepted without checking user or password, and the client's
                    ' requested packet size is adopted as is. SQL Server authenticates the login
                    ' and may answer with a different size.
                    Case Login7
                        ' LOGIN7 starts with Length, TDSVersion and PacketSize; the login itself is accepted.
                        m_PacketSize = BitConverter.ToInt32(message, 8)
                        Send(LoginResponse())
                    Case SqlBatch
                        Dim headersLength As Integer = BitConverter.ToInt32(message, 0)
                        Dim sql As String = Encoding.Unicode.GetString(message, headersLength, message.Length - headersLength)
                        Execute(sql, New List(Of KeyValuePair(Of String, Object)), False)
                    Case RpcRequest
                        ExecuteRpc(message)
                    ' An attention is acknowledged but cancels nothing, because each request has
                    ' already been answered in full before the next message is read. SQL Server
                    ' stops the request that is running.
                    Case Attention
                        Dim w As New TokenWriter()
                        w.WriteDone(DoneToken, DoneAttention, 0, 0)
                        Send(w.ToArray())
                    Case Else
                        ' A transaction manager request, which SqlClient sends for
                        ' SqlConnection.BeginTransaction, ends up here and is refused, whereas SQL
                        ' Server handles it.
                        SendError(UserErrorNumber, String.Format("request type 0x{0:X2} is not supported", type), DoneToken)
                End Select
            Loop
        Catch ex As IOException
            ' the client went away
        Finally
            If m_Database IsNot Nothing Then m_Database.Close()
            m_Client.Close()
        End Try
    End Sub

#Region " packets "

    Private Function ReadExactly(ByVal buffer() As Byte, ByVal count As Integer) As Boolean
        Dim offset As Integer = 0
        While offset < count
            Dim n As Integer = m_Stream.Read(buffer, offset, count - offset)
            If n = 0 Then Return False
            offset += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Reads packets up to the one marked end of message and returns their joined payload.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header, 8) Then Return Nothing
            type = header(0)
            Dim data((header(2) * 256 + header(3)) - 8 - 1) As Byte
            If Not ReadExactly(data, data.Length) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    ''' <summary>
    ''' Sends a tabular result, split into packets of the negotiated size.
    ''' </summary>
    Private Sub Send(ByVal payload() As Byte)
        Dim chunk As Integer = m_PacketSize - 8
        Dim offset As Integer = 0
        Do
            Dim length As Integer = Math.Min(chunk, payload.Length - offset)
            Dim last As Boolean = offset + length >= payload.Length
            Dim packet(length + 7) As Byte
            packet(0) = TabularResult
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((length + 8) >> 8)
            packet(3) = CByte((length + 8) And &HFF)
            packet(6) = m_PacketId
            m_PacketId = CByte((m_PacketId + 1) And &HFF)
            Array.Copy(payload, offset, packet, 8, length)
            m_Stream.Write(packet, 0, packet.Length)
            offset += length
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Answers a request with an ERROR token and a DONE (or DONEPROC) marked as failed.
    ''' </summary>
    Private Sub SendError(ByVal number As Integer, ByVal message As String, ByVal doneToken As Byte)
        Dim w As New TokenWriter()
        w.WriteError(number, message)
        w.WriteDone(doneToken, DoneError, 0, 0)
        Send(w.ToArray())
    End Sub

#End Region

#Region " login "

    ''' <summary>
    ''' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS, with big-endian offsets.
    ''' </summary>
    Private Function PreLoginResponse() As Byte()
        Dim options()() As Byte = { _
            New Byte() {12, 0, 0, 0, 0, 0}, _
            New Byte() {2}, _
            New Byte() {0}, _
            New Byte() {}, _
            New Byte() {0}}
        Dim result As New MemoryStream()
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            result.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)}, 0, 5)
            offset += options(i).Length
        Next
        result.WriteByte(&HFF)
        For Each data As Byte() In options
            result.Write(data, 0, data.Length)
        Next
        Return result.ToArray()
    End Function

    Private Function LoginResponse() As Byte()
        Dim w As New TokenWriter()

        Dim ack As New TokenWriter()
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, 0, 0, &H4})
        ack.WriteBVarChar("SQL Server stand-in")
        ack.Write(New Byte() {12, 0, 0, 0})
        w.Write(LoginAckToken)
        w.WriteBlock(ack.ToArray())

        Dim packetSize As New TokenWriter()
        packetSize.Write(CByte(4))
        packetSize.WriteBVarChar(m_PacketSize.ToString(CultureInfo.InvariantCulture))
        packetSize.WriteBVarChar(m_PacketSize.ToString(CultureInfo.InvariantCulture))
        w.Write(EnvChangeToken)
        w.WriteBlock(packetSize.ToArray())

        Dim collation As New TokenWriter()
        collation.Write(CByte(7))
        collation.Write(CByte(s_Collation.Length))
        collation.Write(s_Collation)
        collation.Write(CByte(0))
        w.Write(EnvChangeToken)
        w.WriteBlock(collation.ToArray())

        w.WriteDone(DoneToken, 0, 0, 0)
        Return w.ToArray()
    End Function

#End Region

#Region " requests "

    ''' <summary>
    ''' Only sp_executesql is served: its first parameter is the statement, the second declares
    ''' the parameters, and the rest are their values by name.
    ''' </summary>
    Private Sub ExecuteRpc(ByVal message() As Byte)
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)

        Dim nameLength As UShort = r.ReadUInt16()
        Dim procedure As String = "sp_executesql"
        If nameLength = &HFFFF Then
            If r.ReadUInt16() <> SpExecuteSqlId Then procedure = "#" & nameLength
        Else
            procedure = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        End If
        ' Only sp_executesql is run, and any other procedure gets error 2812, while SQL Server
        ' runs every stored procedure it has.
        If String.Compare(procedure, "sp_executesql", True, CultureInfo.InvariantCulture) <> 0 Then
            SendError(2812, String.Format("Could not find stored procedure '{0}'.", procedure), DoneProcToken)
            Return
        End If

        r.ReadUInt16()
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        Try
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                parameters.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
            End While
        Catch ex As NotSupportedException
            SendError(UserErrorNumber, ex.Message, DoneProcToken)
            Return
        End Try

        Dim sql As String = CStr(parameters(0).Value)
        parameters.RemoveRange(0, Math.Min(2, parameters.Count))
        Execute(sql, parameters, True)
    End Sub

    ''' <summary>
    ''' Runs the statements and answers with their result sets and row count, or with an ERROR
    ''' token carrying SQLite's message.
    ''' </summary>
    Private Sub Execute(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal isRpc As Boolean)
        Dim w As New TokenWriter()
        Dim status As UShort = 0
        Dim affected As Integer = 0
        Try
            ' The text is run as SQLite SQL, not T-SQL, so syntax that only SQL Server accepts
            ' fails here with SQLite's message.
            Using cmd As New SqliteCommand(sql, m_Database)
                For Each p As KeyValuePair(Of String, Object) In parameters
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Dim rows As Integer = WriteResultSet(w, reader)
                            w.WriteDone(If(isRpc, DoneInProcToken, DoneToken), DoneMore Or DoneCount, SelectCommand, rows)
                        End If
                    Loop While reader.NextResult()
                    affected = reader.RecordsAffected
                End Using
            End Using
            If affected >= 0 Then status = DoneCount
        Catch ex As Exception
            ' Every failure carries number 50000 and SQLite's own message, unlike SQL Server,
            ' which reports a distinct number for each kind of error.
            w.WriteError(UserErrorNumber, ex.Message)
            status = DoneError
        End Try

        If isRpc Then
            w.Write(ReturnStatusToken)
            w.Write(0)
            w.WriteDone(DoneProcToken, status, 0, affected)
        Else
            w.WriteDone(DoneToken, status, 0, affected)
        End If
        Send(w.ToArray())
    End Sub

#End Region

#Region " values "

    Private Shared Function ReadVarLength(ByVal r As BinaryReader, ByVal maxLength As UShort) As Byte()
        If maxLength = &HFFFF Then
            ' PLP: total length (all ones for NULL), then chunks up to a zero-length one
            If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
            Dim data As New MemoryStream()
            Dim chunk As Integer = r.ReadInt32()
            While chunk > 0
                data.Write(r.ReadBytes(chunk), 0, chunk)
                chunk = r.ReadInt32()
            End While
            Return data.ToArray()
        End If
        Dim length As UShort = r.ReadUInt16()
        If length = &HFFFF Then Return Nothing
        Return r.ReadBytes(length)
    End Function

    ''' <summary>
    ''' Reads one parameter's TYPE_INFO and value.
    ''' </summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case IntN, BitN, FloatN, DateTimeN
                r.ReadByte()
                Dim length As Byte = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data() As Byte = r.ReadBytes(length)
                If type = BitN Then Return data(0) <> 0
                If type = FloatN Then Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                If type = DateTimeN Then
                    If length = 4 Then Return s_BaseDate.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                    Return s_BaseDate.AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(BitConverter.ToUInt32(data, 4) * 10.0 / 3.0)
                End If
                Select Case length
                    ' Every integer parameter reaches SQLite widened to Long, whatever size the
                    ' client declared it with.
                    Case 1 : Return CLng(data(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(data, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(data, 0))
                    Case Else : Return BitConverter.ToInt64(data, 0)
                End Select
            Case DecimalN, NumericN
                r.ReadByte()
                r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim length As Byte = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim data() As Byte = r.ReadBytes(length - 1)
                Dim value As Decimal = 0
                For i As Integer = data.Length - 1 To 0 Step -1
                    value = value * 256 + data(i)
                Next
                value = value / CDec(Math.Pow(10, scale))
                ' Decimal and numeric parameters reach SQLite as Double and can lose digits,
                ' whereas SQL Server keeps them as exact decimals.
                Return CDbl(If(positive, value, -value))
            Case NVarChar, NChar, BigVarChar, BigChar
                Dim maxLength As UShort = r.ReadUInt16()
                r.ReadBytes(5)
                Dim data() As Byte = ReadVarLength(r, maxLength)
                If data Is Nothing Then Return DBNull.Value
                If type = NVarChar OrElse type = NChar Then Return Encoding.Unicode.GetString(data)
                Return Encoding.GetEncoding(1252).GetString(data)
            Case BigVarBinary
                Dim data() As Byte = ReadVarLength(r, r.ReadUInt16())
                If data Is Nothing Then Return DBNull.Value
                Return data
            Case Else
                Throw New NotSupportedException(String.Format("parameter type 0x{0:X2} is not supported", type))
        End Select
    End Function

    ''' <summary>
    ''' The TDS form of a .NET value type: integers by size, Boolean, Double, DateTime, Byte() and
    ''' otherwise text.
    ''' </summary>
    Private Shared Function ColumnType(ByVal valueType As Type) As Type
        Select Case Type.GetTypeCode(valueType)
            Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean, TypeCode.Double, TypeCode.DateTime
                Return valueType
            Case TypeCode.SByte, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
                Return GetType(Long)
            Case TypeCode.Single, TypeCode.Decimal
                Return GetType(Double)
        End Select
        If valueType Is GetType(Byte()) Then Return valueType
        Return GetType(String)
    End Function

    Private Shared Function IntegerSize(ByVal valueType As Type) As Integer
        Select Case Type.GetTypeCode(valueType)
            Case TypeCode.Byte : Return 1
            Case TypeCode.Int16 : Return 2
            Case TypeCode.Int32 : Return 4
            Case TypeCode.Int64 : Return 8
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Writes COLMETADATA and the rows; returns the row count. Each column takes the type of its
    ''' first non-null value, else the type SQLite declares for it.
    ''' </summary>
    Private Shared Function WriteResultSet(ByVal w As TokenWriter, ByVal reader As SqliteDataReader) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While

        Dim types(reader.FieldCount - 1) As Type
        For i As Integer = 0 To types.Length - 1
            ' A column's reported type comes from the values actually returned rather than from
            ' its declared type. A column of all nulls falls back to the type SQLite gives it.
            types(i) = reader.GetFieldType(i)
            For Each row As Object() In rows
                If Not IsDBNull(row(i)) Then
                    types(i) = row(i).GetType()
                    Exit For
                End If
            Next
            types(i) = ColumnType(types(i))
        Next

        ' A value that fails to convert leaves w untouched, so the answer is the error alone.
        Dim result As New TokenWriter()
        result.Write(ColMetadataToken)
        result.Write(CUShort(types.Length))
        For i As Integer = 0 To types.Length - 1
            result.Write(0UI)
            result.Write(CUShort(&H5))
            Dim size As Integer = IntegerSize(types(i))
            If size > 0 Then
                result.Write(IntN)
                result.Write(CByte(size))
            ElseIf types(i) Is GetType(Boolean) Then
                result.Write(BitN)
                result.Write(CByte(1))
            ElseIf types(i) Is GetType(Double) Then
                result.Write(FloatN)
                result.Write(CByte(8))
            ElseIf types(i) Is GetType(DateTime) Then
                result.Write(DateTimeN)
                result.Write(CByte(8))
            ElseIf types(i) Is GetType(Byte()) Then
                result.Write(BigVarBinary)
                result.Write(UShort.MaxValue)
            Else
                ' Every text column is described as NVARCHAR(max) whatever its declared length, so
                ' clients that read schema sizes see a different size than SQL Server would
                ' report.
                result.Write(NVarChar)
                result.Write(UShort.MaxValue)
                result.Write(s_Collation)
            End If
            result.WriteBVarChar(reader.GetName(i))
        Next

        For Each row As Object() In rows
            result.Write(RowToken)
            For i As Integer = 0 To types.Length - 1
                WriteValue(result, types(i), row(i))
            Next
        Next

        w.Write(result.ToArray())
        Return rows.Count
    End Function

    Private Shared Sub WriteValue(ByVal w As TokenWriter, ByVal columnType As Type, ByVal value As Object)
        Dim variableLength As Boolean = columnType Is GetType(String) OrElse columnType Is GetType(Byte())
        If IsDBNull(value) Then
            If variableLength Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
            Return
        End If

        If variableLength Then
            Dim data() As Byte
            If columnType Is GetType(String) Then
                data = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
            Else
                data = CType(value, Byte())
            End If
            w.Write(CULng(data.Length))
            If data.Length > 0 Then
                w.Write(data.Length)
                w.Write(data)
            End If
            w.Write(0)
            Return
        End If

        value = Convert.ChangeType(value, columnType, CultureInfo.InvariantCulture)
        Select Case Type.GetTypeCode(columnType)
            Case TypeCode.Byte
                w.Write(CByte(1))
                w.Write(CByte(value))
            Case TypeCode.Int16
                w.Write(CByte(2))
                w.Write(CShort(value))
            Case TypeCode.Int32
                w.Write(CByte(4))
                w.Write(CInt(value))
            Case TypeCode.Int64
                w.Write(CByte(8))
                w.Write(CLng(value))
            Case TypeCode.Boolean
                w.Write(CByte(1))
                w.Write(If(CBool(value), CByte(1), CByte(0)))
            Case TypeCode.Double
                w.Write(CByte(8))
                w.Write(CDbl(value))
            Case TypeCode.DateTime
                Dim time As DateTime = CDate(value)
                w.Write(CByte(8))
                w.Write((time.Date - s_BaseDate).Days)
                w.Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 3.0 / 10.0)))
        End Select
    End Sub

#End Region

End Class

''' <summary>
''' Little-endian token stream of the stand-in.
''' </summary>
Public Class TokenWriter
    Inherits BinaryWriter

    Public Sub New()
        MyBase.New(New MemoryStream(), Encoding.Unicode)
    End Sub

    Public Function ToArray() As Byte()
        Flush()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' Length in characters (one byte), then UCS-2.
    ''' </summary>
    Public Sub WriteBVarChar(ByVal text As String)
        Write(CByte(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>
    ''' A token body preceded by its length in bytes (two bytes).
    ''' </summary>
    Public Sub WriteBlock(ByVal body() As Byte)
        Write(CUShort(body.Length))
        Write(body)
    End Sub

    Public Sub WriteDone(ByVal token As Byte, ByVal status As UShort, ByVal command As UShort, ByVal count As Long)
        Write(token)
        Write(status)
        Write(command)
        Write(count)
    End Sub

    ''' <summary>
    ''' ERROR token of class 16, so that the client raises a SqlException.
    ''' </summary>
    Public Sub WriteError(ByVal number As Integer, ByVal message As String)
        Dim body As New TokenWriter()
        body.Write(number)
        body.Write(CByte(1))
        ' Every error is sent with class 16, whereas SQL Server picks the class per error.
        body.Write(CByte(16))
        body.Write(CUShort(message.Length))
        body.Write(Encoding.Unicode.GetBytes(message))
        body.WriteBVarChar("stand-in")
        body.WriteBVarChar("")
        body.Write(1)
        Write(ErrorTokenByte)
        WriteBlock(body.ToArray())
    End Sub

    Private Const ErrorTokenByte As Byte = &HAA

End Class
