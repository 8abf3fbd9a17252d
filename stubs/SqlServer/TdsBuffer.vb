' SQL Server stand-in: byte buffers that build and read TDS token streams (little-endian unless
' the name says otherwise).
Imports System.Text

Public Class TdsBuffer
    Private ReadOnly bytes As New List(Of Byte)

    Public ReadOnly Property Length As Integer
        Get
            Return bytes.Count
        End Get
    End Property

    Public Sub WriteByte(ByVal value As Byte)
        bytes.Add(value)
    End Sub

    Public Sub WriteBytes(ByVal values As Byte())
        bytes.AddRange(values)
    End Sub

    Public Sub WriteUInt16(ByVal value As Integer)
        bytes.Add(CByte(value And &HFF))
        bytes.Add(CByte((value >> 8) And &HFF))
    End Sub

    Public Sub WriteUInt16BigEndian(ByVal value As Integer)
        bytes.Add(CByte((value >> 8) And &HFF))
        bytes.Add(CByte(value And &HFF))
    End Sub

    Public Sub WriteInt32(ByVal value As Integer)
        bytes.AddRange(BitConverter.GetBytes(value))
    End Sub

    Public Sub WriteUInt64(ByVal value As ULong)
        bytes.AddRange(BitConverter.GetBytes(value))
    End Sub

    ''' <summary>B_VARCHAR: a count of UTF-16 characters in one byte, then the characters.</summary>
    Public Sub WriteBVarChar(ByVal text As String)
        If text.Length > 255 Then text = text.Substring(0, 255)
        bytes.Add(CByte(text.Length))
        bytes.AddRange(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>US_VARCHAR: a count of UTF-16 characters in two bytes, then the characters.</summary>
    Public Sub WriteUsVarChar(ByVal text As String)
        If text.Length > 65535 Then text = text.Substring(0, 65535)
        WriteUInt16(text.Length)
        bytes.AddRange(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>Removes the first count bytes and returns them.</summary>
    Public Function Take(ByVal count As Integer) As Byte()
        Dim taken As Byte() = bytes.GetRange(0, count).ToArray()
        bytes.RemoveRange(0, count)
        Return taken
    End Function

    Public Function ToArray() As Byte()
        Return bytes.ToArray()
    End Function
End Class

Public Class TdsReader
    Private ReadOnly data As Byte()
    Public Position As Integer

    Public Sub New(ByVal data As Byte())
        Me.data = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= data.Length
        End Get
    End Property

    Public Function Peek() As Byte
        Return data(Position)
    End Function

    Public Function ReadByte() As Byte
        Position += 1
        Return data(Position - 1)
    End Function

    Public Function ReadUInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(data, Position - 2)
    End Function

    Public Function ReadInt32() As Integer
        Position += 4
        Return BitConverter.ToInt32(data, Position - 4)
    End Function

    Public Function ReadUInt64() As ULong
        Position += 8
        Return BitConverter.ToUInt64(data, Position - 8)
    End Function

    Public Function ReadBytes(ByVal count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Function ReadUnicode(ByVal characters As Integer) As String
        Position += characters * 2
        Return Encoding.Unicode.GetString(data, Position - characters * 2, characters * 2)
    End Function
End Class
