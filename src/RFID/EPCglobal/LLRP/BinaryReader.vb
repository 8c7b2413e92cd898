Option Strict On : Option Explicit On : Option Infer Off

Namespace RFID.EPCglobal.LLRP
''' <summary>
''' Reads LLRP fields from a byte array in network byte order (most significant byte first). Every
''' read past the end throws, so a partial frame is never taken for a whole one.
''' </summary>
Public Class BinaryReader

    Private ReadOnly mData As Byte()

    ''' <summary>
    ''' Wraps the array without copying it; Position starts at 0.
    ''' </summary>
    Public Sub New(ByVal Data As Byte())
        mData = If(Data, New Byte() {})
    End Sub

    ''' <summary>
    ''' Byte offset of the next read. Setting it rewinds or skips.
    ''' </summary>
    Public Property Position As Long

    Public ReadOnly Property Length As Long
        Get
            Return mData.Length
        End Get
    End Property

    Public ReadOnly Property BytesRemaining As Long
        Get
            Return Length - Position
        End Get
    End Property

    Public ReadOnly Property EndOfData As Boolean
        Get
            Return Position >= Length
        End Get
    End Property

    ''' <summary>
    ''' Throws unless Count bytes can be read from Position.
    ''' </summary>
    Private Sub CheckRemaining(ByVal Count As Long)
        If Position < 0 OrElse BytesRemaining < Count Then
            Throw New System.IO.EndOfStreamException(String.Format("{0} bytes needed, {1} remaining", Count, BytesRemaining))
        End If
    End Sub

    ''' <summary>
    ''' Reads Count bytes as one big-endian number without moving Position.
    ''' </summary>
    Private Function PeekNumber(ByVal Count As Integer) As UInt64
        CheckRemaining(Count)
        Dim Value As UInt64 = 0
        For i As Integer = 0 To Count - 1
            Value = (Value << 8) Or mData(CInt(Position) + i)
        Next
        Return Value
    End Function

    Private Function ReadNumber(ByVal Count As Integer) As UInt64
        Dim Value As UInt64 = PeekNumber(Count)
        Position += Count
        Return Value
    End Function

    Public Function PeekByte() As Byte
        Return CByte(PeekNumber(1))
    End Function

    Public Function PeekUInt16() As UInt16
        Return CUShort(PeekNumber(2))
    End Function

    Public Function ReadByte() As Byte
        Return CByte(ReadNumber(1))
    End Function

    Public Function ReadSByte() As SByte
        Dim Value As Integer = ReadByte()
        Return CSByte(If(Value > 127, Value - 256, Value))
    End Function

    Public Function ReadUInt16() As UInt16
        Return CUShort(ReadNumber(2))
    End Function

    Public Function ReadUInt32() As UInt32
        Return CUInt(ReadNumber(4))
    End Function

    Public Function ReadUInt64() As UInt64
        Return ReadNumber(8)
    End Function

    ''' <summary>
    ''' Count raw bytes, with no length prefix. A Count of 0 gives an empty array.
    ''' </summary>
    Public Function ReadByteArray(ByVal Count As UInt32) As Byte()
        CheckRemaining(Count)
        Dim Result(CInt(Count) - 1) As Byte
        Array.Copy(mData, Position, Result, 0, Count)
        Position += Count
        Return Result
    End Function

    ''' <summary>
    ''' Count raw 16-bit words, with no length prefix.
    ''' </summary>
    Public Function ReadUInt16Array(ByVal Count As UInt32) As UInt16()
        Dim Result(CInt(Count) - 1) As UInt16
        For i As Integer = 0 To CInt(Count) - 1
            Result(i) = ReadUInt16()
        Next
        Return Result
    End Function

    ''' <summary>
    ''' LLRP u8v: a 16-bit item count, then the bytes.
    ''' </summary>
    Public Function ReadListOfByte() As List(Of Byte)
        Return New List(Of Byte)(ReadByteArray(ReadUInt16()))
    End Function

    ''' <summary>
    ''' LLRP u16v: a 16-bit item count, then the words.
    ''' </summary>
    Public Function ReadListOfUInt16() As List(Of UInt16)
        Return New List(Of UInt16)(ReadUInt16Array(ReadUInt16()))
    End Function

    ''' <summary>
    ''' LLRP u32v: a 16-bit item count, then the 32-bit values.
    ''' </summary>
    Public Function ReadListOfUInt32() As List(Of UInt32)
        Dim Count As UInt16 = ReadUInt16()
        Dim Result As New List(Of UInt32)(Count)
        For i As Integer = 1 To Count
            Result.Add(ReadUInt32())
        Next
        Return Result
    End Function

    ''' <summary>
    ''' LLRP u1v: a 16-bit bit count, then the bits padded to whole bytes.
    ''' </summary>
    Public Function ReadBitVector() As BitVector
        Dim BitCount As UInt16 = ReadUInt16()
        Return New BitVector(BitCount, ReadByteArray(CUInt((BitCount + 7) \ 8)))
    End Function

    ''' <summary>
    ''' LLRP utf8v: a 16-bit byte count, then the UTF-8 bytes.
    ''' </summary>
    Public Function ReadString() As String
        Return System.Text.Encoding.UTF8.GetString(ReadByteArray(ReadUInt16()))
    End Function

End Class
End Namespace
