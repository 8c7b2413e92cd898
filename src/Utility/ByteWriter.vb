Option Strict On

Namespace Utility
''' <summary>
''' Builds a byte array from values; big-endian (network order) unless LittleEndian is set.
''' </summary>
Public Class ByteWriter

    ''' <summary>
    ''' Grows with each Write; nothing is ever removed.
    ''' </summary>
    Private ReadOnly mData As New List(Of Byte)
    Private ReadOnly mLittleEndian As Boolean

    Public Sub New(Optional ByVal LittleEndian As Boolean = False)
        mLittleEndian = LittleEndian
    End Sub

    Public ReadOnly Property Data As Byte()
        Get
            ' Returns a new array on each call, so changing it does not change the writer.
            Return mData.ToArray()
        End Get
    End Property

    Private Sub WriteOrdered(ByVal Bytes As Byte())
        ' BitConverter gives the machine's order, which is little-endian here.
        If BitConverter.IsLittleEndian <> mLittleEndian Then Array.Reverse(Bytes)
        mData.AddRange(Bytes)
    End Sub

    Public Sub Write(ByVal Value As Byte)
        mData.Add(Value)
    End Sub

    Public Sub Write(ByVal Value As Boolean)
        mData.Add(If(Value, CByte(1), CByte(0)))
    End Sub

    Public Sub Write(ByVal Value As UShort)
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub

    Public Sub Write(ByVal Value As UInteger)
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub

    Public Sub Write(ByVal Value As Integer)
        ' Writes four bytes in two's complement, so -1 gives FF FF FF FF.
        WriteOrdered(BitConverter.GetBytes(Value))
    End Sub

    Public Sub Write(ByVal Values As Byte())
        ' Copied as-is, with no byte reordering; a null array writes nothing.
        If Values IsNot Nothing Then mData.AddRange(Values)
    End Sub

    Public Sub Write(ByVal Values As UShort())
        If Values Is Nothing Then Return
        ' Each element goes through WriteOrdered, so every value takes the writer's byte order.
        For Each Value As UShort In Values : Write(Value) : Next
    End Sub

    Public Sub Write(ByVal Values As UInteger())
        If Values Is Nothing Then Return
        For Each Value As UInteger In Values : Write(Value) : Next
    End Sub

End Class
End Namespace
