' Stands in for Microsoft SQL Server: one client connection. It reads TDS messages, runs their SQL batches and
' procedure calls on MariaDB, and answers with TDS tokens.
Public Class Session

    ' A parameter of a procedure call: its .NET type, for an output value to go back in
    Private Class Parameter
        Public Name As String
        Public Output As Boolean
        Public Type As Type
        Public Value As Object = DBNull.Value
    End Class

    ' Latin1_General_CI_AS, the collation of the server and of every string
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly database As MySqlConnection

    Public Sub New(ByVal client As TcpClient, ByVal connectionString As String)
        Me.client = client
        stream = client.GetStream()
        database = New MySqlConnection(connectionString)
    End Sub

    ''' <summary>
    ''' Serves one request at a time and answers each completely before reading the next message.
    ''' </summary>
    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = Receive(type)
                Dim response As New BinaryWriter(New MemoryStream)
                Try
                    Select Case type
                        Case 18 : PreLogin(response)
                        Case 16 : Login(response)
                        Case 1 : Batch(message, response)
                        Case 3 : Rpc(message, response)
                        Case 6 : Done(response, &HFD, &H20, 0)
                    End Select
                Catch ex As Exception When type = 1 OrElse type = 3
                    response = New BinaryWriter(New MemoryStream)
                    ' The error number is MariaDB's own, or 50000 for any other exception, always
                    ' with class 16 and state 1, so code that tests SQL Server's error numbers
                    ' will not match them.
                    Token(response, &HAA, Sub(w)
                                              w.Write(If(TryCast(ex, MySqlException)?.Number, 50000))
                                              w.Write(New Byte() {1, 16})
                                              w.Write(CUShort(ex.Message.Length))
                                              w.Write(Encoding.Unicode.GetBytes(ex.Message))
                                              BVarChar(w, "")
                                              BVarChar(w, "")
                                              w.Write(0I)
                                          End Sub)
                    Done(response, &HFD, 2, 0)
                End Try
                Send(CType(response.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As IOException
            ' the client went away
        Finally
            database.Dispose()
            client.Dispose()
        End Try
    End Sub

    ' A whole message: the data of its packets up to the one marked end of message
    Private Function Receive(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(data)
            message.Write(data)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(ByVal data As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(offset + size = data.Length, 1, 0)
            packet(2) = (size + 8) >> 8
            packet(3) = (size + 8) And 255
            packet(6) = 1
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet)
            offset += size
        Loop Until offset = data.Length
    End Sub

    Private Sub PreLogin(ByVal response As BinaryWriter)
        ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS, the terminator, then their data
        response.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>
    ''' Accepts every login without checking the user, password or database in the login message,
    ''' and opens one MariaDB connection for the session, where SQL Server would authenticate and
    ''' can refuse the login.
    ''' </summary>
    Private Sub Login(ByVal response As BinaryWriter)
        database.Open()
        Token(response, &HE3, Sub(w)
                                  w.Write(New Byte() {7, 5})
                                  w.Write(Collation)
                                  w.Write(CByte(0))
                              End Sub)
        Token(response, &HAD, Sub(w)
                                  w.Write(New Byte() {1, &H74, 0, 0, 4})
                                  BVarChar(w, "SQL Server stand-in")
                                  w.Write(New Byte() {11, 0, 0, 0})
                              End Sub)
        Done(response, &HFD, 0, 0)
    End Sub

    Private Sub Batch(ByVal message As Byte(), ByVal response As BinaryWriter)
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        ' The batch text goes to MariaDB unchanged, so it has to be in MariaDB's dialect; T-SQL
        ' that MariaDB does not know fails there instead of running as on SQL Server.
        Execute(New MySqlCommand(Encoding.Unicode.GetString(message, headers, message.Length - headers), database), response, Nothing)
    End Sub

    ' A procedure call by name, bound by name, or sp_executesql with its statement's parameters
    Private Sub Rpc(ByVal message As Byte(), ByVal response As BinaryWriter)
        Dim reader As New BinaryReader(New MemoryStream(message))
        reader.ReadBytes(reader.ReadInt32() - 4)
        Dim nameLength As Integer = reader.ReadUInt16()
        Dim name As String = If(nameLength = &HFFFF, "sp_executesql", Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2)))
        reader.ReadBytes(If(nameLength = &HFFFF, 4, 2))
        Dim parameters As New List(Of Parameter)
        While reader.BaseStream.Position < message.Length
            parameters.Add(ReadParameter(reader))
        End While

        Dim command As New MySqlCommand(name, database)
        If nameLength = &HFFFF Then
            command.CommandText = parameters(0).Value
            ' Only the values are passed on; the declaration string in the second parameter is
            ' skipped, so the types that SQL Server would take from it play no part.
            For Each given As Parameter In parameters.Skip(2)
                command.Parameters.AddWithValue(given.Name, given.Value)
            Next
        Else
            command.CommandType = CommandType.StoredProcedure
            MySqlCommandBuilder.DeriveParameters(command)
            For Each target As MySqlParameter In command.Parameters
                Dim given As Parameter = parameters.Find(Function(p) String.Equals(p.Name.TrimStart("@"c), target.ParameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
                ' A procedure parameter that the call leaves out gets NULL, where SQL Server would
                ' use its declared default or fail; a given parameter that the procedure lacks is
                ' dropped instead of raising an error.
                target.Value = If(given Is Nothing, DBNull.Value, given.Value)
            Next
        End If
        Execute(command, response, parameters)
    End Sub

    Private Shared Function ReadParameter(ByVal reader As BinaryReader) As Parameter
        Dim parameter As New Parameter With {.Name = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))}
        Dim status As Byte = reader.ReadByte()
        parameter.Output = (status And 1) = 1
        Dim type As Byte = reader.ReadByte()
        Dim data As Byte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                Dim size As Byte = reader.ReadByte()
                parameter.Type = If(type = &H68, GetType(Boolean), If(type = &H6D, GetType(Double), If(type = &H6F, GetType(Date),
                    If(size = 1, GetType(Byte), If(size = 2, GetType(Short), If(size = 4, GetType(Integer), GetType(Long)))))))
                data = reader.ReadBytes(reader.ReadByte())
                If data.Length = 0 Then Return parameter
                Select Case type
                    Case &H68 : parameter.Value = data(0) <> 0
                    Case &H6D : parameter.Value = If(data.Length = 4, BitConverter.ToSingle(data), BitConverter.ToDouble(data))
                    Case &H6F : parameter.Value = If(data.Length = 4, #1/1/1900#.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2)),
                                                     #1/1/1900#.AddDays(BitConverter.ToInt32(data, 0)).AddTicks(BitConverter.ToUInt32(data, 4) * 100000L \ 3))
                    Case Else : parameter.Value = If(data.Length = 1, data(0), If(data.Length = 2, BitConverter.ToInt16(data), If(data.Length = 4, BitConverter.ToInt32(data), BitConverter.ToInt64(data))))
                End Select
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR: up to 8000 bytes, or PLP
                Dim size As Integer = reader.ReadUInt16()
                reader.ReadBytes(5)
                If size = &HFFFF Then
                    data = ReadPlp(reader)
                Else
                    size = reader.ReadUInt16()
                    data = If(size = &HFFFF, Nothing, reader.ReadBytes(size))
                End If
                parameter.Type = GetType(String)
                If data IsNot Nothing Then parameter.Value = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(data)
            Case &H63, &H23 ' NTEXT, TEXT
                reader.ReadBytes(9)
                Dim size As Integer = reader.ReadInt32()
                parameter.Type = GetType(String)
                If size >= 0 Then parameter.Value = If(type = &H63, Encoding.Unicode, Encoding.Latin1).GetString(reader.ReadBytes(size))
            Case Else
                ' Any other parameter type fails the call here, though SQL Server accepts it.
                Throw New NotSupportedException("Parameter type " & type & " is not supported")
        End Select
        If (status And 2) = 2 Then parameter.Value = DBNull.Value
        Return parameter
    End Function

    Private Shared Function ReadPlp(ByVal reader As BinaryReader) As Byte()
        If reader.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = reader.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(reader.ReadBytes(chunk))
        Loop
    End Function

    ' Runs the command to its end on MariaDB, then sends the rows that it changed, its result sets and,
    ' for a procedure call, its output parameters
    Private Sub Execute(ByVal command As MySqlCommand, ByVal response As BinaryWriter, ByVal parameters As List(Of Parameter))
        Dim doneToken As Byte = If(parameters Is Nothing, &HFD, &HFF)
        Dim results As New List(Of (Columns As ObjectModel.ReadOnlyCollection(Of DbColumn), Rows As List(Of Object())))
        Dim affected As Integer
        ' Every result set is read to its end before anything is sent, so rows reach the client
        ' only after the whole command has finished on MariaDB, rather than as they are produced.
        Using reader As MySqlDataReader = command.ExecuteReader()
            Do
                If reader.FieldCount > 0 Then
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                    results.Add((reader.GetColumnSchema(), rows))
                End If
            Loop While reader.NextResult()
            affected = reader.RecordsAffected
        End Using

        If affected >= 0 Then Done(response, doneToken, &H11, affected)
        For Each result In results
            response.Write(CByte(&H81))
            response.Write(CUShort(result.Columns.Count))
            For Each column As DbColumn In result.Columns
                response.Write(0I)
                response.Write(CUShort(1))
                WriteType(response, column.DataType, If(column.NumericScale, 0))
                BVarChar(response, column.ColumnName)
            Next
            For Each row As Object() In result.Rows
                response.Write(CByte(&HD1))
                For i As Integer = 0 To row.Length - 1
                    WriteValue(response, result.Columns(i).DataType, row(i), If(result.Columns(i).NumericScale, 0))
                Next
            Next
            Done(response, doneToken, 1, 0, &HC1)
        Next
        If parameters Is Nothing Then
            Done(response, &HFD, 0, 0)
            Return
        End If

        response.Write(CByte(&H79))
        response.Write(0I)
        For i As Integer = 0 To parameters.Count - 1
            Dim given As Parameter = parameters(i)
            If Not given.Output OrElse Not command.Parameters.Contains(given.Name) Then Continue For
            response.Write(CByte(&HAC))
            response.Write(CUShort(i))
            BVarChar(response, given.Name)
            response.Write(New Byte() {1, 0, 0, 0, 0, 1, 0})
            WriteType(response, given.Type, 0)
            Dim value As Object = command.Parameters(given.Name).Value
            WriteValue(response, given.Type, If(IsDBNull(value), value, Convert.ChangeType(value, given.Type)), 0)
        Next
        Done(response, &HFE, 0, 0)
    End Sub

    Private Shared Sub WriteType(ByVal response As BinaryWriter, ByVal type As Type, ByVal scale As Integer)
        Select Case System.Type.GetTypeCode(type)
            Case TypeCode.Boolean : response.Write(New Byte() {&H68, 1})
            Case TypeCode.Byte : response.Write(New Byte() {&H26, 1})
            Case TypeCode.Int16 : response.Write(New Byte() {&H26, 2})
            Case TypeCode.Int32, TypeCode.UInt16, TypeCode.SByte : response.Write(New Byte() {&H26, 4})
            Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64 : response.Write(New Byte() {&H26, 8})
            Case TypeCode.Double, TypeCode.Single : response.Write(New Byte() {&H6D, 8})
            ' Decimals always go out with precision 38 and floats of either size as 8-byte values,
            ' whatever the column's declared type; every type not listed above goes out as
            ' NVARCHAR(MAX) instead of its own SQL Server type.
            Case TypeCode.Decimal : response.Write(New Byte() {&H6A, 17, 38, scale})
            Case TypeCode.DateTime : response.Write(New Byte() {&H6F, 8})
            Case Else
                response.Write(New Byte() {&HE7, &HFF, &HFF})
                response.Write(Collation)
        End Select
    End Sub

    Private Shared Sub WriteValue(ByVal response As BinaryWriter, ByVal type As Type, ByVal value As Object, ByVal scale As Integer)
        Dim code As TypeCode = System.Type.GetTypeCode(type)
        If IsDBNull(value) Then
            If code = TypeCode.String OrElse code = TypeCode.Object Then response.Write(ULong.MaxValue) Else response.Write(CByte(0))
            Return
        End If
        Select Case code
            Case TypeCode.Boolean : response.Write(CByte(1)) : response.Write(CBool(value))
            Case TypeCode.Byte : response.Write(CByte(1)) : response.Write(CByte(value))
            Case TypeCode.Int16 : response.Write(CByte(2)) : response.Write(CShort(value))
            Case TypeCode.Int32, TypeCode.UInt16, TypeCode.SByte : response.Write(CByte(4)) : response.Write(CInt(value))
            Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64 : response.Write(CByte(8)) : response.Write(CLng(value))
            Case TypeCode.Double, TypeCode.Single : response.Write(CByte(8)) : response.Write(CDbl(value))
            Case TypeCode.Decimal
                ' sign, then the value without its decimal point as a 128-bit integer
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(CDec(value)) * CDec(10 ^ scale)))
                response.Write(New Byte() {17, If(CDec(value) < 0, 0, 1)})
                response.Write(bits(0)) : response.Write(bits(1)) : response.Write(bits(2)) : response.Write(0I)
            Case TypeCode.DateTime
                ' days since 1900, and the time of day in 300ths of a second
                Dim time As Date = value
                response.Write(CByte(8))
                response.Write((time.Date - #1/1/1900#).Days)
                response.Write(Math.Min(25919999, CInt(time.TimeOfDay.Ticks * 3 \ 100000)))
            Case Else
                Dim data As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value))
                response.Write(CULng(data.Length))
                If data.Length > 0 Then response.Write(data.Length) : response.Write(data)
                response.Write(0I)
        End Select
    End Sub

    ' A token that starts with the length of what follows
    Private Shared Sub Token(ByVal response As BinaryWriter, ByVal type As Byte, ByVal body As Action(Of BinaryWriter))
        Dim content As New BinaryWriter(New MemoryStream)
        body(content)
        Dim data As Byte() = CType(content.BaseStream, MemoryStream).ToArray()
        response.Write(type)
        response.Write(CUShort(data.Length))
        response.Write(data)
    End Sub

    Private Shared Sub Done(ByVal response As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal count As Long, Optional ByVal command As Integer = 0)
        response.Write(token)
        response.Write(CUShort(status))
        response.Write(CUShort(command))
        response.Write(count)
    End Sub

    Private Shared Sub BVarChar(ByVal response As BinaryWriter, ByVal text As String)
        response.Write(CByte(text.Length))
        response.Write(Encoding.Unicode.GetBytes(text))
    End Sub

End Class
