' Stand-in for SQL Server: the TDS 7.4 data formats (MS-TDS) that the stand-in writes (tokens, result
' sets) and reads (sp_executesql's typed parameters).
Imports System.IO
Imports System.Text

''' <summary>Writes TDS tokens, little-endian unless said otherwise.</summary>
Friend Class TokenWriter
    ''' <summary>Latin1_General, case-insensitive (LCID 0x0409), sort order 52.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)

    Private ReadOnly m_Data As New MemoryStream

    Public Function ToArray() As Byte()
        Return m_Data.ToArray
    End Function

    Public Sub [Byte](value As Byte)
        m_Data.WriteByte(value)
    End Sub

    Public Sub Bytes(value As Byte())
        m_Data.Write(value, 0, value.Length)
    End Sub

    Public Sub [UShort](value As Integer)
        Bytes(BitConverter.GetBytes(CUShort(value)))
    End Sub

    Public Sub UShortBigEndian(value As Integer)
        [Byte](CByte(value >> 8)) : [Byte](CByte(value And &HFF))
    End Sub

    Public Sub BVarChar(value As String)
        [Byte](CByte(value.Length)) : Bytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub UsVarChar(value As String)
        [UShort](value.Length) : Bytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub EnvChangeString(type As Byte, newValue As String, oldValue As String)
        [Byte](&HE3) : [UShort](1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2)
        [Byte](type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    Public Sub Done(token As Byte, status As UShort, command As UShort, count As Long)
        [Byte](token) : [UShort](status) : [UShort](command) : Bytes(BitConverter.GetBytes(count))
    End Sub

    Public Sub ErrorToken(number As Integer, message As String)
        Dim server = "STANDIN"
        [Byte](&HAA)
        [UShort](4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        Bytes(BitConverter.GetBytes(number)) : [Byte](1) : [Byte](16)
        UsVarChar(message) : BVarChar(server) : BVarChar("") : Bytes(BitConverter.GetBytes(1))
    End Sub

    ''' <summary>COLMETADATA, then a ROW for each row.</summary>
    Public Sub ResultSet(result As StatementResult)
        [Byte](&H81) : [UShort](result.Columns.Count)
        For Each column In result.Columns
            ' Every column goes out with user type 0 and flags 1 (nullable only), whatever the
            ' column is. SQL Server sets these flags per column, for example for identity or
            ' non-nullable columns.
            Bytes(BitConverter.GetBytes(0)) : [UShort](1)
            Select Case column.SqlType
                Case "int" : [Byte](&H26) : [Byte](4)
                Case "bigint" : [Byte](&H26) : [Byte](8)
                Case "smallint" : [Byte](&H26) : [Byte](2)
                Case "tinyint" : [Byte](&H26) : [Byte](1)
                Case "bit" : [Byte](&H68) : [Byte](1)
                Case "decimal" : [Byte](&H6A) : [Byte](17) : [Byte](column.Precision) : [Byte](column.Scale)
                Case "float" : [Byte](&H6D) : [Byte](8)
                Case "real" : [Byte](&H6D) : [Byte](4)
                Case "datetime" : [Byte](&H6F) : [Byte](8)
                ' The scale is always 7 here, and each datetime2 value is written with 5 time
                ' bytes. SQL Server sends the column's declared scale.
                Case "datetime2" : [Byte](&H2A) : [Byte](7)
                Case "date" : [Byte](&H28)
                Case "uniqueidentifier" : [Byte](&H24) : [Byte](16)
                Case "varbinary" : [Byte](&HA5) : [UShort](&HFFFF)
                ' Any type not named above, such as varchar or nvarchar(n), goes out as
                ' nvarchar(max) with the fixed collation. SQL Server sends the column's declared
                ' type, length and collation.
                Case Else : [Byte](&HE7) : [UShort](&HFFFF) : Bytes(Collation)
            End Select
            BVarChar(column.Name)
        Next
        For Each row In result.Rows
            [Byte](&HD1)
            For c = 0 To row.Length - 1
                Value(result.Columns(c), row(c))
            Next
        Next
    End Sub

    Private Sub Value(column As ResultColumn, value As Object)
        Dim isNull = value Is Nothing
        Select Case column.SqlType
            Case "int", "bigint", "smallint", "tinyint", "bit", "float", "real", "uniqueidentifier", "datetime", "datetime2", "date", "decimal"
                If isNull Then [Byte](0) : Return
        End Select
        Select Case column.SqlType
            Case "int" : [Byte](4) : Bytes(BitConverter.GetBytes(CInt(value)))
            Case "bigint" : [Byte](8) : Bytes(BitConverter.GetBytes(CLng(value)))
            Case "smallint" : [Byte](2) : Bytes(BitConverter.GetBytes(CShort(value)))
            Case "tinyint" : [Byte](1) : [Byte](CByte(value))
            Case "bit" : [Byte](1) : [Byte](If(CBool(value), CByte(1), CByte(0)))
            Case "float" : [Byte](8) : Bytes(BitConverter.GetBytes(CDbl(value)))
            Case "real" : [Byte](4) : Bytes(BitConverter.GetBytes(CSng(value)))
            Case "uniqueidentifier" : [Byte](16) : Bytes(DirectCast(value, Guid).ToByteArray)
            Case "datetime"
                Dim d = CDate(value)
                [Byte](8) : Bytes(BitConverter.GetBytes(CInt((d.Date - BaseDate).TotalDays)))
                Bytes(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.Ticks / (TimeSpan.TicksPerSecond / 300.0)))))
            Case "datetime2"
                Dim d = CDate(value)
                [Byte](8) : Bytes(BitConverter.GetBytes(d.TimeOfDay.Ticks).Take(5).ToArray) : DateBytes(d)
            Case "date" : [Byte](3) : DateBytes(CDate(value))
            Case "decimal"
                Dim scaled = Decimal.Round(CDec(value), column.Scale) * CDec(Math.Pow(10, column.Scale))
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(scaled)))
                [Byte](17) : [Byte](If(scaled < 0, CByte(0), CByte(1)))
                For i = 0 To 2
                    Bytes(BitConverter.GetBytes(bits(i)))
                Next
                Bytes(BitConverter.GetBytes(0))
            Case "varbinary" : Plp(If(isNull, Nothing, DirectCast(value, Byte())))
            Case Else : Plp(If(isNull, Nothing, Encoding.Unicode.GetBytes(CStr(value))))
        End Select
    End Sub

    Private Sub DateBytes(d As DateTime)
        Bytes(BitConverter.GetBytes(CInt((d.Date - DateTime.MinValue).TotalDays)).Take(3).ToArray)
    End Sub

    ''' <summary>A (MAX) value: its length, one chunk, and the terminator.</summary>
    Private Sub Plp(data As Byte())
        If data Is Nothing Then Bytes(BitConverter.GetBytes(ULong.MaxValue)) : Return
        Bytes(BitConverter.GetBytes(CULng(data.Length)))
        If data.Length > 0 Then Bytes(BitConverter.GetBytes(data.Length)) : Bytes(data)
        Bytes(BitConverter.GetBytes(0))
    End Sub
End Class

''' <summary>Reads an RPC request's parameters: name, status, TYPE_INFO and value.</summary>
Friend Class ParameterReader
    Private ReadOnly m_Data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte(), position As Integer)
        m_Data = data
        Me.Position = position
    End Sub

    Public Function [Byte]() As Byte
        Position += 1
        Return m_Data(Position - 1)
    End Function

    Public Function [UShort]() As Integer
        Position += 2
        Return BitConverter.ToUInt16(m_Data, Position - 2)
    End Function

    Public Function Bytes(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(m_Data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Function Chars(count As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(count * 2))
    End Function

    ''' <summary>A parameter as (name, value); the value is Nothing where the client asks for the default (a .NET null).</summary>
    Public Function Parameter() As Tuple(Of String, Object)
        Dim name = Chars([Byte]())
        Dim isDefault = ([Byte]() And 2) <> 0
        Dim value = Me.Value([Byte]())
        Return Tuple.Create(name, If(isDefault, Nothing, value))
    End Function

    Private Function Value(type As Byte) As Object
        Select Case type
            Case &H30 : Return CLng([Byte]())
            Case &H32 : Return [Byte]() <> 0
            Case &H34 : Return CLng(BitConverter.ToInt16(Bytes(2), 0))
            Case &H38 : Return CLng(BitConverter.ToInt32(Bytes(4), 0))
            Case &H7F : Return BitConverter.ToInt64(Bytes(8), 0)
            Case &H3E : Return BitConverter.ToDouble(Bytes(8), 0)
            Case &H3B : Return CDbl(BitConverter.ToSingle(Bytes(4), 0))
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F
                [Byte]()
                Dim length = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim data = Bytes(length)
                Select Case type
                    Case &H24 : Return New Guid(data)
                    Case &H68 : Return data(0) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                    Case &H6E
                        Dim units = If(length = 4, CLng(BitConverter.ToInt32(data, 0)), (CLng(BitConverter.ToInt32(data, 0)) << 32) Or BitConverter.ToUInt32(data, 4))
                        Return CDec(units) / 10000D
                    Case &H6F
                        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddTicks(CLng(BitConverter.ToUInt32(data, 4) * (TimeSpan.TicksPerSecond / 300.0)))
                    Case Else
                        Dim padded(7) As Byte
                        Array.Copy(data, padded, length)
                        Return BitConverter.ToInt64(padded, 0) - If(length < 8 AndAlso (data(length - 1) And &H80) <> 0, 1L << (length * 8), 0L)
                End Select
            Case &H6A, &H6C
                [Byte]()
                [Byte]()
                Dim scale = [Byte]()
                Dim length = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim positive = [Byte]() = 1
                Dim data = Bytes(length - 1)
                Dim padded(15) As Byte
                Array.Copy(data, padded, data.Length)
                Dim result = New Decimal(BitConverter.ToInt32(padded, 0), BitConverter.ToInt32(padded, 4), BitConverter.ToInt32(padded, 8), Not positive, scale)
                Return result
            Case &H28
                Dim length = [Byte]()
                If length = 0 Then Return DBNull.Value
                Return DateFromBytes(Bytes(3))
            Case &H2A, &H2B, &H29
                Dim scale = [Byte]()
                Dim length = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim timeLength = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim timeData(7) As Byte
                Array.Copy(Bytes(timeLength), timeData, timeLength)
                Dim time = TimeSpan.FromTicks(BitConverter.ToInt64(timeData, 0) * CLng(Math.Pow(10, 7 - scale)))
                If type = &H29 Then Return time.ToString
                Dim result = DateFromBytes(Bytes(3)).Add(time)
                If type = &H2B Then Position += 2
                Return result
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF
                Dim maxLength = [UShort]()
                Dim isText = type = &HA7 OrElse type = &HAF OrElse type = &HE7 OrElse type = &HEF
                ' The five collation bytes are skipped, and varchar and text data are decoded
                ' below with the process's default code page. SQL Server decodes them by the code
                ' page of the collation that was sent.
                If isText Then Bytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = Plp()
                Else
                    Dim length = [UShort]()
                    data = If(length = &HFFFF, Nothing, Bytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                If Not isText Then Return data
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.Default.GetString(data))
            Case Else
                ' This throw happens while the parameters are read, outside Respond, so the
                ' session ends and the connection closes. SQL Server would answer the request
                ' instead.
                Throw New InvalidDataException("Parameter type 0x" & type.ToString("X2") & " is not supported by the stand-in.")
        End Select
    End Function

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(Bytes(8), 0)
        If total = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk = BitConverter.ToInt32(Bytes(4), 0)
            If chunk = 0 Then Exit Do
            data.Write(Bytes(chunk), 0, chunk)
        Loop
        Return data.ToArray
    End Function

    Private Shared Function DateFromBytes(data As Byte()) As DateTime
        Return DateTime.MinValue.AddDays(data(0) Or (CInt(data(1)) << 8) Or (CInt(data(2)) << 16))
    End Function
End Class
