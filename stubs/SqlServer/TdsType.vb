' SQL Server stand-in: the TDS data types that SqlClient sends as parameters and that results go
' back in: TYPE_INFO, and values on the wire to and from .NET values.
Imports System.Globalization
Imports System.Numerics
Imports System.Text

''' <summary>
''' Describes one TDS column or parameter type by its code, length, precision, scale and collation,
''' and converts values between wire bytes and .NET values. Read parses a TYPE_INFO from the reader,
''' or ForColumn picks one from a result column's .NET type. WriteTypeInfo writes that TYPE_INFO
''' back. ReadValue and WriteValue then frame each value by the type: PLP chunks for MAX types, a
''' 4-byte length for TEXT, a 2-byte length for character types and a 1-byte length otherwise, each
''' with its own NULL marker.
''' </summary>
Public Class TdsType
    Public Const IntN As Byte = &H26
    Public Const DecimalN As Byte = &H6A
    Public Const NumericN As Byte = &H6C
    Public Const FltN As Byte = &H6D
    Public Const DateTimeN As Byte = &H6F
    Public Const BigVarChar As Byte = &HA7
    Public Const BigChar As Byte = &HAF
    Public Const NVarChar As Byte = &HE7
    Public Const NChar As Byte = &HEF
    Public Const Text As Byte = &H23

    ''' <summary>SQL_Latin1_General_CP1_CI_AS: LCID 1033, case-insensitive, sort order 52 (code page 1252).</summary>
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Private Shared ReadOnly MinimumDate As New DateTime(1753, 1, 1)

    Public Code As Byte
    Public MaxLength As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte()

    Private Shared ReadOnly Property AnsiEncoding As Encoding
        Get
            Return Encoding.GetEncoding(1252)
        End Get
    End Property

    Private ReadOnly Property HasShortLength As Boolean
        Get
            Return Code = BigVarChar OrElse Code = BigChar OrElse Code = NVarChar OrElse Code = NChar
        End Get
    End Property

    Private ReadOnly Property IsPlp As Boolean
        Get
            Return MaxLength = &HFFFF AndAlso (Code = BigVarChar OrElse Code = NVarChar)
        End Get
    End Property

    Private ReadOnly Property IsUnicode As Boolean
        Get
            Return Code = NVarChar OrElse Code = NChar
        End Get
    End Property

    Public Shared Function Read(ByVal reader As TdsReader) As TdsType
        Dim dataType As New TdsType With {.Code = reader.ReadByte()}
        With dataType
            Select Case .Code
                Case IntN, FltN, DateTimeN
                    .MaxLength = reader.ReadByte()
                Case DecimalN, NumericN
                    .MaxLength = reader.ReadByte()
                    .Precision = reader.ReadByte()
                    .Scale = reader.ReadByte()
                Case BigVarChar, BigChar, NVarChar, NChar
                    .MaxLength = reader.ReadUInt16()
                    .Collation = reader.ReadBytes(5)
                Case Text
                    .MaxLength = reader.ReadInt32()
                    .Collation = reader.ReadBytes(5)
                Case Else
                    ' Only these ten type codes are handled, and any other code throws. SQL Server
                    ' itself also accepts other types, such as BITN, MONEYN, DATETIME2N and the
                    ' binary types.
                    Throw New NotSupportedException(String.Format("The stand-in does not support TDS data type 0x{0:X2}.", .Code))
            End Select
        End With
        Return dataType
    End Function

    ''' <summary>The type a result column goes back in, chosen from the .NET type MariaDB's reader gives.</summary>
    Public Shared Function ForColumn(ByVal fieldType As Type, ByVal size As Integer, ByVal precision As Integer, ByVal scale As Integer) As TdsType
        Select Case Type.GetTypeCode(fieldType)
            ' A Boolean goes back here as a 4-byte INTN, whereas SQL Server sends a bit column as
            ' BITN.
            Case TypeCode.Int32, TypeCode.Int16, TypeCode.UInt16, TypeCode.SByte, TypeCode.Byte, TypeCode.Boolean
                Return New TdsType With {.Code = IntN, .MaxLength = 4}
            Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64
                Return New TdsType With {.Code = IntN, .MaxLength = 8}
            Case TypeCode.Decimal
                Dim columnPrecision As Integer = Math.Min(Math.Max(precision, 1), 38)
                Dim columnScale As Integer = Math.Min(Math.Max(scale, 0), Math.Min(columnPrecision, 28))
                Return New TdsType With {.Code = DecimalN, .Precision = columnPrecision, .Scale = columnScale, .MaxLength = DecimalLength(columnPrecision)}
            Case TypeCode.Double, TypeCode.Single
                Return New TdsType With {.Code = FltN, .MaxLength = 8}
            Case TypeCode.DateTime
                Return New TdsType With {.Code = DateTimeN, .MaxLength = 8}
            Case Else
                Return New TdsType With {.Code = NVarChar, .MaxLength = If(size > 0 AndAlso size <= 4000, 8000, &HFFFF), .Collation = DefaultCollation}
        End Select
    End Function

    Private Shared Function DecimalLength(ByVal precision As Integer) As Integer
        If precision <= 9 Then Return 5
        If precision <= 19 Then Return 9
        If precision <= 28 Then Return 13
        Return 17
    End Function

    Public Sub WriteTypeInfo(ByVal output As TdsBuffer)
        output.WriteByte(Code)
        Select Case Code
            Case DecimalN, NumericN
                output.WriteByte(MaxLength)
                output.WriteByte(Precision)
                output.WriteByte(Scale)
            Case Text
                output.WriteInt32(MaxLength)
                output.WriteBytes(Collation)
            Case Else
                If HasShortLength Then
                    output.WriteUInt16(MaxLength)
                    output.WriteBytes(Collation)
                Else
                    output.WriteByte(MaxLength)
                End If
        End Select
    End Sub

    ''' <summary>Reads one value as SqlClient writes it for this type; NULL comes back as DBNull. In an
    ''' RPC a TEXT value is a 4-byte length (-1 for NULL) and the bytes, with no text pointer.</summary>
    Public Function ReadValue(ByVal reader As TdsReader) As Object
        Dim raw As Byte() = Nothing
        If IsPlp Then
            Dim totalLength As ULong = reader.ReadUInt64()
            If totalLength <> &HFFFFFFFFFFFFFFFFUL Then
                Dim chunks As New List(Of Byte)
                Do
                    Dim chunkLength As Integer = reader.ReadInt32()
                    If chunkLength = 0 Then Exit Do
                    chunks.AddRange(reader.ReadBytes(chunkLength))
                Loop
                raw = chunks.ToArray()
            End If
        ElseIf Code = Text Then
            Dim length As Integer = reader.ReadInt32()
            If length <> -1 Then raw = reader.ReadBytes(length)
        ElseIf HasShortLength Then
            Dim length As Integer = reader.ReadUInt16()
            If length <> &HFFFF Then raw = reader.ReadBytes(length)
        Else
            Dim length As Integer = reader.ReadByte()
            If length > 0 Then raw = reader.ReadBytes(length)
        End If
        If raw Is Nothing Then Return DBNull.Value
        Return Decode(raw)
    End Function

    Private Function Decode(ByVal raw As Byte()) As Object
        Select Case Code
            Case IntN
                If raw.Length = 4 Then Return BitConverter.ToInt32(raw, 0)
                Return BitConverter.ToInt64(raw, 0)
            Case FltN
                Return BitConverter.ToDouble(raw, 0)
            Case DateTimeN
                Return BaseDate.AddDays(BitConverter.ToInt32(raw, 0)).AddTicks(BitConverter.ToUInt32(raw, 4) * 100000L \ 3)
            Case DecimalN, NumericN
                Return DecodeDecimal(raw)
            Case Else
                If IsUnicode Then Return Encoding.Unicode.GetString(raw)
                Return AnsiEncoding.GetString(raw)
        End Select
    End Function

    ''' <summary>The magnitude gets a zero top byte so that it reads as positive. A decimal wider
    ''' than .NET's goes on as its text, which MariaDB reads exactly.</summary>
    Private Function DecodeDecimal(ByVal raw As Byte()) As Object
        Dim magnitudeBytes(raw.Length - 1) As Byte
        Array.Copy(raw, 1, magnitudeBytes, 0, raw.Length - 1)
        Dim digits As String = New BigInteger(magnitudeBytes).ToString().PadLeft(Scale + 1, "0"c)
        If Scale > 0 Then digits = digits.Insert(digits.Length - Scale, ".")
        If raw(0) = 0 Then digits = "-" & digits
        Dim result As Decimal
        If Decimal.TryParse(digits, NumberStyles.Number, CultureInfo.InvariantCulture, result) Then Return result
        Return digits
    End Function

    ''' <summary>Writes one value in this type, converting what MariaDB gave; Nothing or DBNull is NULL.</summary>
    Public Sub WriteValue(ByVal output As TdsBuffer, ByVal value As Object)
        If TypeOf value Is Byte() Then value = Encoding.UTF8.GetString(CType(value, Byte()))
        Dim raw As Byte() = Nothing
        If value IsNot Nothing AndAlso Not IsDBNull(value) Then raw = Encode(value)
        If IsPlp Then
            If raw Is Nothing Then
                output.WriteUInt64(&HFFFFFFFFFFFFFFFFUL)
            Else
                output.WriteUInt64(CULng(raw.Length))
                If raw.Length > 0 Then
                    output.WriteInt32(raw.Length)
                    output.WriteBytes(raw)
                End If
                output.WriteInt32(0)
            End If
        ElseIf Code = Text Then
            output.WriteInt32(If(raw Is Nothing, -1, raw.Length))
            If raw IsNot Nothing Then output.WriteBytes(raw)
        ElseIf HasShortLength Then
            If raw Is Nothing Then
                output.WriteUInt16(&HFFFF)
            Else
                If raw.Length > MaxLength Then Array.Resize(raw, MaxLength)
                output.WriteUInt16(raw.Length)
                output.WriteBytes(raw)
            End If
        ElseIf raw Is Nothing Then
            output.WriteByte(0)
        Else
            output.WriteByte(raw.Length)
            output.WriteBytes(raw)
        End If
    End Sub

    Private Function Encode(ByVal value As Object) As Byte()
        Select Case Code
            Case IntN
                If MaxLength = 4 Then Return BitConverter.GetBytes(Convert.ToInt32(value))
                Return BitConverter.GetBytes(Convert.ToInt64(value))
            Case FltN
                Return BitConverter.GetBytes(Convert.ToDouble(value, CultureInfo.InvariantCulture))
            Case DateTimeN
                Return EncodeDateTime(Convert.ToDateTime(value, CultureInfo.InvariantCulture))
            Case DecimalN, NumericN
                Return EncodeDecimal(Convert.ToDecimal(value, CultureInfo.InvariantCulture))
            Case Else
                Dim textValue As String = Convert.ToString(value, CultureInfo.InvariantCulture)
                If IsUnicode Then
                    If Code = NChar Then textValue = textValue.PadRight(MaxLength \ 2)
                    Return Encoding.Unicode.GetBytes(textValue)
                End If
                If Code = BigChar Then textValue = textValue.PadRight(MaxLength)
                Return AnsiEncoding.GetBytes(textValue)
        End Select
    End Function

    ''' <summary>DATETIME: days since 1900-01-01, then three-hundredths of a second since midnight.
    ''' A date before 1753 (MariaDB's zero date among them) cannot be held and goes back as NULL.</summary>
    Private Function EncodeDateTime(ByVal value As DateTime) As Byte()
        If value < MinimumDate Then Return Nothing
        Dim days As Integer = (value.Date - BaseDate).Days
        Dim ticks As Long = CLng(Math.Round(value.TimeOfDay.Ticks * 3 / 100000.0))
        If ticks >= 25920000 Then
            days += 1
            ticks = 0
        End If
        Dim result As New List(Of Byte)(BitConverter.GetBytes(days))
        result.AddRange(BitConverter.GetBytes(CUInt(ticks)))
        Return result.ToArray()
    End Function

    ''' <summary>DECIMALN: a sign byte (1 positive), then the value times 10^Scale as a little-endian integer.</summary>
    Private Function EncodeDecimal(ByVal value As Decimal) As Byte()
        Dim bits As Integer() = Decimal.GetBits(Decimal.Round(value, Math.Min(CInt(Scale), 28)))
        Dim mantissaBytes As New List(Of Byte)
        For part As Integer = 0 To 2
            mantissaBytes.AddRange(BitConverter.GetBytes(bits(part)))
        Next
        mantissaBytes.Add(0)
        Dim valueScale As Integer = (bits(3) >> 16) And &HFF
        Dim mantissa As BigInteger = New BigInteger(mantissaBytes.ToArray()) * BigInteger.Pow(10, Scale - valueScale)
        Dim magnitude As Byte() = mantissa.ToByteArray(True, False)
        If magnitude.Length > MaxLength - 1 Then Throw New OverflowException(String.Format("The value {0} does not fit DECIMAL({1},{2}).", value, Precision, Scale))
        Dim result(MaxLength - 1) As Byte
        result(0) = If(bits(3) < 0, 0, 1)
        Array.Copy(magnitude, 0, result, 1, magnitude.Length)
        Return result
    End Function
End Class
