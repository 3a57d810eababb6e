' A plain stand-in for SQL Server, for running this project's code without one: speaks enough TDS
' on loopback for System.Data.SqlClient under Mono, keeps no data, answers a command from the rows
' file it is given or else as done with no rows, and logs what it receives. This file: reading a
' request, and RPC parameter values as text.

''' <summary>Reads little-endian TDS fields from one request; decodes a parameter's TYPE_INFO and value.</summary>
Friend Class TdsReader
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly Ansi As Encoding = GetAnsi()
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), pos As Integer)
        Me.Data = data
        Me.Pos = pos
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property

    Public Function U8() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    ''' <summary>UCS-2 string of the given number of characters.</summary>
    Public Function Str(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(2 * chars))
    End Function

    ''' <summary>The bytes read since <paramref name="start"/>.</summary>
    Public Function Since(start As Integer) As Byte()
        Dim b(Pos - start - 1) As Byte
        Buffer.BlockCopy(Data, start, b, 0, b.Length)
        Return b
    End Function

    ''' <summary>Reads a TYPE_INFO and its value as sent for an RPC parameter; returns the value as a SQL-like literal.</summary>
    Public Function Value() As String
        Dim t = U8()
        Select Case t
            Case &H1F ' NULLTYPE
                Return "NULL"
            Case &H30, &H32, &H34, &H38, &H3A, &H3B, &H3C, &H3D, &H3E, &H7A, &H7F ' fixed-length types
                Return Fixed(t, Bytes(If(t = &H30 OrElse t = &H32, 1, If(t = &H34, 2, If(t = &H38 OrElse t = &H3A OrElse t = &H3B OrElse t = &H7A, 4, 8)))))
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F ' GUID, INTN, BITN, FLTN, MONEYN, DATETIMN
                U8()
                Dim n = U8()
                Return If(n = 0, "NULL", Fixed(t, Bytes(n)))
            Case &H37, &H3F, &H6A, &H6C ' DECIMAL, NUMERIC, DECIMALN, NUMERICN
                U8()
                Dim precision = U8(), scale = U8(), n = U8()
                If n = 0 Then Return "NULL"
                Dim positive = U8() = 1
                Dim m(15) As Byte
                Buffer.BlockCopy(Bytes(n - 1), 0, m, 0, n - 1)
                Return New SqlDecimal(precision, scale, positive, BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), BitConverter.ToInt32(m, 12)).ToString()
            Case &H28 ' DATEN
                If U8() = 0 Then Return "NULL"
                Return "'" & DateOf(Bytes(3), 0).ToString("yyyy-MM-dd", Inv) & "'"
            Case &H29, &H2A, &H2B ' TIMEN, DATETIME2N, DATETIMEOFFSETN: time of day, then date, then offset
                Dim scale = U8(), n = U8()
                If n = 0 Then Return "NULL"
                Dim b = Bytes(n), timeLength = n - If(t = &H29, 0, If(t = &H2A, 3, 5))
                Dim ticks As Long = 0
                For i = timeLength - 1 To 0 Step -1
                    ticks = ticks * 256 + b(i)
                Next
                ticks *= CLng(Math.Pow(10, 7 - scale))
                If t = &H29 Then Return "'" & New TimeSpan(ticks).ToString("hh\:mm\:ss\.fffffff", Inv) & "'"
                Dim d = DateOf(b, timeLength).AddTicks(ticks)
                If t = &H2A Then Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss.fffffff", Inv) & "'"
                Dim offset = BitConverter.ToInt16(b, timeLength + 3)
                Return "'" & New DateTimeOffset(d.AddMinutes(offset), TimeSpan.FromMinutes(offset)).ToString("yyyy-MM-dd HH:mm:ss.fffffff zzz", Inv) & "'"
            Case &H25, &H27, &H2D, &H2F ' old VARBINARY, VARCHAR, BINARY, CHAR
                U8()
                Dim n = U8()
                Return If(n = 0, "NULL", Text(t, Bytes(n)))
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF ' BIGVARBINARY, BIGVARCHAR, BIGBINARY, BIGCHAR, NVARCHAR, NCHAR
                Dim max = U16()
                If t <> &HA5 AndAlso t <> &HAD Then Bytes(5) ' collation
                If max = &HFFFF Then Return Text(t, Plp())
                Dim n = U16()
                Return If(n = &HFFFF, "NULL", Text(t, Bytes(n)))
            Case &H22, &H23, &H63 ' IMAGE, TEXT, NTEXT
                I32()
                If t <> &H22 Then Bytes(5) ' collation
                Dim n = I32()
                Return If(n = -1, "NULL", Text(t, Bytes(n)))
            Case &HF1 ' XML, with an optional schema collection
                If U8() = 1 Then Str(U8()) : Str(U8()) : Str(U16())
                Return Text(&HE7, Plp())
            Case Else ' SQL_VARIANT, UDT, table-valued parameters: not decoded
                Throw New NotSupportedException("type 0x" & t.ToString("X2") & " not decoded")
        End Select
    End Function

    ''' <summary>A partially length-prefixed (MAX) value: total length, then chunks; Nothing for NULL.</summary>
    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(Data, Pos)
        Pos += 8
        If total = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(Data, Pos, n)
            Pos += n
        Loop
    End Function

    Private Shared Function Fixed(t As Byte, b As Byte()) As String
        Dim n = b.Length
        Select Case t
            Case &H32, &H68 ' BIT
                Return If(b(0) = 0, "0", "1")
            Case &H3B, &H3E, &H6D ' REAL, FLOAT
                Return If(n = 4, BitConverter.ToSingle(b, 0).ToString("R", Inv), BitConverter.ToDouble(b, 0).ToString("R", Inv))
            Case &H3C, &H7A, &H6E ' MONEY, SMALLMONEY: ten-thousandths, an 8-byte one as high then low half
                Dim v As Long = If(n = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4))
                Return (v / 10000D).ToString(Inv)
            Case &H3A, &H3D, &H6F ' SMALLDATETIME (days, minutes), DATETIME (days, 1/300 s) since 1900
                Dim d = New DateTime(1900, 1, 1)
                d = If(n = 4, d.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                       d.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0)))
                Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv) & "'"
            Case &H24 ' UNIQUEIDENTIFIER
                Return "'" & New Guid(b).ToString() & "'"
            Case Else ' TINYINT (unsigned), SMALLINT, INT, BIGINT
                Return If(n = 1, b(0).ToString(Inv), If(n = 2, BitConverter.ToInt16(b, 0).ToString(Inv),
                       If(n = 4, BitConverter.ToInt32(b, 0).ToString(Inv), BitConverter.ToInt64(b, 0).ToString(Inv))))
        End Select
    End Function

    ''' <summary>Binary as 0x hex, character data as a quoted literal on one line.</summary>
    Private Shared Function Text(t As Byte, b As Byte()) As String
        If b Is Nothing Then Return "NULL"
        Select Case t
            Case &H22, &H25, &H2D, &HA5, &HAD
                Return "0x" & BitConverter.ToString(b).Replace("-", "")
            Case &H63, &HE7, &HEF
                Return Quote(Encoding.Unicode.GetString(b).TrimStart(ChrW(&HFEFF)))
            Case Else
                Return Quote(Ansi.GetString(b))
        End Select
    End Function

    Friend Shared Function Quote(s As String) As String
        Return "'" & StandInServer.OneLine(s).Replace("'", "''") & "'"
    End Function

    Private Shared Function DateOf(b As Byte(), at As Integer) As DateTime
        Return New DateTime(1, 1, 1).AddDays(b(at) Or (CInt(b(at + 1)) << 8) Or (CInt(b(at + 2)) << 16))
    End Function

    Private Shared Function GetAnsi() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch
            Return Encoding.GetEncoding(28591)
        End Try
    End Function
End Class
