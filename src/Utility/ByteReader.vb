Option Strict On
Imports System.IO

Namespace Utility
''' <summary>
''' Reads big-endian values from a byte array; reading past the end throws EndOfStreamException.
''' </summary>
Public Class ByteReader

    Private ReadOnly mData As Byte()
    Private mPosition As Integer

    Public Sub New(ByVal Data As Byte())
        ' A null array becomes empty, so any read throws EndOfStreamException.
        mData = If(Data, New Byte() {})
    End Sub

    Public ReadOnly Property BytesRemaining As Integer
        Get
            Return mData.Length - mPosition
        End Get
    End Property

    Public ReadOnly Property EndOfData As Boolean
        Get
            Return BytesRemaining <= 0
        End Get
    End Property

    Public Function ReadBytes(ByVal Count As Integer) As Byte()
        ' Checked before copying, so a failed read leaves the position where it was.
        If Count > BytesRemaining Then Throw New EndOfStreamException()
        Dim Result As Byte() = ArrayEx.GetSubset(mData, mPosition, Count)
        mPosition += Count
        Return Result
    End Function

    Private Function ReadOrdered(ByVal Count As Integer) As Byte()
        Dim Bytes As Byte() = ReadBytes(Count)
        ' Puts the most significant byte last on little-endian machines so BitConverter reads
        ' big-endian; for example, bytes 12 34 give &H1234.
        If BitConverter.IsLittleEndian Then Array.Reverse(Bytes)
        Return Bytes
    End Function

    Public Function ReadByte() As Byte
        Return ReadBytes(1)(0)
    End Function

    Public Function ReadSByte() As SByte
        Dim Value As Integer = ReadByte()
        ' Two's complement, so byte 200 gives -56.
        Return CSByte(If(Value > 127, Value - 256, Value))
    End Function

    Public Function ReadBoolean() As Boolean
        Return ReadByte() <> 0
    End Function

    Public Function ReadUInt16() As UShort
        Return BitConverter.ToUInt16(ReadOrdered(2), 0)
    End Function

    Public Function ReadUInt32() As UInteger
        Return BitConverter.ToUInt32(ReadOrdered(4), 0)
    End Function

    Public Function ReadUInt16Array(ByVal Count As Integer) As UShort()
        ' A Count of 0 gives an empty array.
        Dim Result(Count - 1) As UShort
        ' Each element advances the position, so a failure partway leaves the earlier elements
        ' consumed.
        For i As Integer = 0 To Count - 1 : Result(i) = ReadUInt16() : Next
        Return Result
    End Function

    Public Function ReadUInt32Array(ByVal Count As Integer) As UInteger()
        Dim Result(Count - 1) As UInteger
        For i As Integer = 0 To Count - 1 : Result(i) = ReadUInt32() : Next
        Return Result
    End Function

End Class
End Namespace
