' Stand-in for SQL Server: builds the TDS tokens of one server response (little-endian, UCS-2 strings).
Public Class TokenWriter
    Private ReadOnly buffer As New MemoryStream()
    ''' <summary>
    ''' This one collation is announced at login and for every string column, whatever the database
    ''' uses, where SQL Server reports the real collation.
    ''' </summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' Latin1, code page 1252
    Private Shared ReadOnly Epoch As New Date(1900, 1, 1)

    Public Function ToArray() As Byte()
        Return buffer.ToArray()
    End Function

    Public Sub U8(value As Integer)
        buffer.WriteByte(CByte(value And &HFF))
    End Sub

    Public Sub U16(value As Integer)
        U8(value) : U8(value >> 8)
    End Sub

    Public Sub I32(value As Integer)
        buffer.Write(BitConverter.GetBytes(value), 0, 4)
    End Sub

    Public Sub I64(value As Long)
        buffer.Write(BitConverter.GetBytes(value), 0, 8)
    End Sub

    Public Sub Bytes(data As Byte())
        buffer.Write(data, 0, data.Length)
    End Sub

    Public Sub BVarChar(text As String)
        U8(text.Length) : Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub BVarByte(data As Byte())
        U8(data.Length) : Bytes(data)
    End Sub

    ' A token whose body starts with its own 2-byte length.
    Public Sub Sized(token As Integer, body As TokenWriter)
        Dim data As Byte() = body.ToArray()
        U8(token) : U16(data.Length) : Bytes(data)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim body As New TokenWriter()
        body.U8(type) : body.BVarByte(newValue) : body.BVarByte(oldValue)
        Sized(&HE3, body)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim body As New TokenWriter()
        body.U8(type) : body.BVarChar(newValue) : body.BVarChar(oldValue)
        Sized(&HE3, body)
    End Sub

    Public Sub LoginAck()
        Dim body As New TokenWriter()
        ' The acknowledgment carries a fixed TDS version and program version whatever the client
        ' sent, where SQL Server answers with the version it negotiated.
        body.U8(1) : body.Bytes({&H74, 0, 0, 4}) : body.BVarChar("SQL Server stand-in") : body.Bytes({16, 0, 7, &HD0})
        Sized(&HAD, body)
        EnvChange(7, Collation, New Byte() {})
    End Sub

    Public Sub Done(token As Integer, status As Integer, command As Integer, count As Long)
        U8(token) : U16(status) : U16(command) : I64(count)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        U8(&H79) : I32(value)
    End Sub

    Public Sub [Error](number As Integer, message As String, procedure As String)
        Dim body As New TokenWriter()
        body.I32(number) : body.U8(1) : body.U8(16)
        body.U16(message.Length) : body.Bytes(Encoding.Unicode.GetBytes(message))
        body.BVarChar("stand-in") : body.BVarChar(procedure) : body.I32(1)
        Sized(&HAA, body)
    End Sub

    ' COLMETADATA and ROW tokens for every row of the reader; each column's TDS type is taken from its
    ' PostgreSQL type, and strings and bytes are sent as PLP when a value is too long for 8000 bytes.
    Public Function ResultSet(reader As NpgsqlDataReader) As Integer
        Dim count As Integer = reader.FieldCount
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(count - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim kinds(count - 1) As String
        Dim longs(count - 1) As Boolean
        Dim scales(count - 1) As Integer
        For c As Integer = 0 To count - 1
            Dim t As Type = reader.GetFieldType(c)
            kinds(c) = If(reader.GetDataTypeName(c) = "date", "date", t.Name)
            If Array.IndexOf({"Int16", "Int32", "Int64", "Boolean", "Single", "Double", "Decimal", "Guid", "DateTime", "date", "Byte[]"}, kinds(c)) < 0 Then kinds(c) = "String"
            For Each row As Object() In rows
                Dim v As Object = row(c)
                If v Is DBNull.Value Then Continue For
                If kinds(c) = "String" Then longs(c) = longs(c) OrElse CStr(Convert.ToString(v, CultureInfo.InvariantCulture)).Length > 4000
                If kinds(c) = "Byte[]" Then longs(c) = longs(c) OrElse CType(v, Byte()).Length > 8000
                If kinds(c) = "Decimal" Then scales(c) = Math.Max(scales(c), Math.Min(12, (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF))
            Next
        Next
        U8(&H81) : U16(count)
        For c As Integer = 0 To count - 1
            ' Every column is announced with user type 0 and the nullable flag, where SQL Server
            ' reports each column's real nullability.
            I32(0) : U16(1)
            Select Case kinds(c)
                Case "Int16" : U8(&H26) : U8(2)
                Case "Int32" : U8(&H26) : U8(4)
                Case "Int64" : U8(&H26) : U8(8)
                Case "Boolean" : U8(&H68) : U8(1)
                Case "Single" : U8(&H6D) : U8(4)
                Case "Double" : U8(&H6D) : U8(8)
                ' Decimal columns always claim precision 38, with a scale equal to the largest
                ' scale found in the rows, capped at 12, rather than the column's declared
                ' precision and scale.
                Case "Decimal" : U8(&H6C) : U8(17) : U8(38) : U8(scales(c))
                Case "Guid" : U8(&H24) : U8(16)
                Case "DateTime" : U8(&H6F) : U8(8)
                Case "date" : U8(&H28)
                Case "Byte[]" : U8(&HA5) : U16(If(longs(c), &HFFFF, 8000))
                Case Else : U8(&HE7) : U16(If(longs(c), &HFFFF, 8000)) : Bytes(Collation)
            End Select
            BVarChar(reader.GetName(c))
        Next
        For Each row As Object() In rows
            U8(&HD1)
            For c As Integer = 0 To count - 1
                Value(kinds(c), longs(c), scales(c), row(c))
            Next
        Next
        Return rows.Count
    End Function

    Private Sub Value(kind As String, isLong As Boolean, scale As Integer, v As Object)
        Dim isNull As Boolean = v Is DBNull.Value
        Select Case kind
            Case "Int16", "Int32", "Int64", "Boolean", "Single", "Double", "Decimal", "Guid", "DateTime", "date"
                If isNull Then U8(0) : Return
        End Select
        Select Case kind
            Case "Int16" : U8(2) : U16(CShort(v))
            Case "Int32" : U8(4) : I32(CInt(v))
            Case "Int64" : U8(8) : I64(CLng(v))
            Case "Boolean" : U8(1) : U8(If(CBool(v), 1, 0))
            Case "Single" : U8(4) : Bytes(BitConverter.GetBytes(CSng(v)))
            Case "Double" : U8(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
            Case "Decimal"
                Dim unscaled As BigInteger = New BigInteger(Decimal.Round(CDec(v) * CDec(Math.Pow(10, scale))))
                Dim magnitude As Byte() = BigInteger.Abs(unscaled).ToByteArray()
                Dim sixteen(15) As Byte
                Array.Copy(magnitude, sixteen, Math.Min(16, magnitude.Length))
                U8(17) : U8(If(unscaled.Sign < 0, 0, 1)) : Bytes(sixteen)
            Case "Guid" : U8(16) : Bytes(CType(v, Guid).ToByteArray())
            Case "DateTime"
                Dim d As Date = CDate(v)
                Dim days As Integer = (d.Date - Epoch).Days
                Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                U8(8) : I32(days) : I32(CInt(ticks))
            Case "date"
                If TypeOf v Is DateOnly Then v = CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                Dim days As Integer = (CDate(v).Date - Date.MinValue).Days
                U8(3) : U8(days) : U8(days >> 8) : U8(days >> 16)
            Case Else
                Dim data As Byte() = Nothing
                If Not isNull Then
                    data = If(kind = "Byte[]", CType(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
                End If
                If isLong Then
                    If isNull Then I64(-1) : Return
                    I64(data.Length)
                    If data.Length > 0 Then I32(data.Length) : Bytes(data)
                    I32(0)
                ElseIf isNull Then
                    U16(&HFFFF)
                Else
                    U16(data.Length) : Bytes(data)
                End If
        End Select
    End Sub
End Class
