Option Strict On : Option Explicit On : Option Infer Off

Namespace RFID.EPCglobal.LLRP
''' <summary>
''' Writes LLRP fields into a growing buffer in network byte order (most significant byte first).
''' What each Write puts out matches the Misc.SizeOf overload for the same value, Nothing included.
''' </summary>
Public Class BinaryWriter

    Private ReadOnly mData As New System.IO.MemoryStream()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Every byte written so far.
    ''' </summary>
    Public Function GetData() As Byte()
        Return mData.ToArray()
    End Function

    Private Sub WriteNumber(ByVal Value As UInt64, ByVal Count As Integer)
        For i As Integer = Count - 1 To 0 Step -1
            mData.WriteByte(CByte((Value >> (8 * i)) And &HFFUL))
        Next
    End Sub

    Public Sub Write(ByVal Value As Byte)
        mData.WriteByte(Value)
    End Sub

    Public Sub Write(ByVal Value As SByte)
        mData.WriteByte(CByte(Value And &HFF))
    End Sub

    Public Sub Write(ByVal Value As UInt16)
        WriteNumber(Value, 2)
    End Sub

    Public Sub Write(ByVal Value As UInt32)
        WriteNumber(Value, 4)
    End Sub

    Public Sub Write(ByVal Value As UInt64)
        WriteNumber(Value, 8)
    End Sub

    ''' <summary>
    ''' Raw bytes with no length prefix; Nothing writes nothing.
    ''' </summary>
    Public Sub Write(ByVal Value As Byte())
        If Value IsNot Nothing Then mData.Write(Value, 0, Value.Length)
    End Sub

    ''' <summary>
    ''' LLRP utf8v: the UTF-8 byte count, then the bytes; Nothing is written as an empty string.
    ''' </summary>
    Public Sub Write(ByVal Value As String)
        Dim Bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(If(Value, ""))
        Write(CUShort(Bytes.Length))
        Write(Bytes)
    End Sub

    ''' <summary>
    ''' LLRP u1v: the bit count, then ByteCount bytes of the data, padded with zeros or cut.
    ''' </summary>
    Public Sub Write(ByVal Value As BitVector)
        If Value Is Nothing Then Value = New BitVector()
        Write(Value.BitCount)
        Dim Bytes(Value.ByteCount - 1) As Byte
        Array.Copy(Value.Data, Bytes, Math.Min(Bytes.Length, Value.Data.Length))
        Write(Bytes)
    End Sub

    ''' <summary>
    ''' The parameter's header and data; Nothing (an absent optional parameter) writes nothing.
    ''' </summary>
    Public Sub Write(ByVal Value As Parameter)
        If Value IsNot Nothing Then Value.EncodeInto(Me)
    End Sub

    ''' <summary>
    ''' Each parameter in turn, with no count before them; Nothing writes nothing.
    ''' </summary>
    Public Sub Write(Of T As Parameter)(ByVal Values As List(Of T))
        If Values Is Nothing Then Return
        For Each Value As T In Values
            Write(Value)
        Next
    End Sub

    ''' <summary>
    ''' LLRP u8v: the item count, then the bytes; Nothing is written as an empty list.
    ''' </summary>
    Public Sub Write(ByVal Values As List(Of Byte))
        Write(Misc.GetCountOf(Values))
        If Values IsNot Nothing Then Write(Values.ToArray())
    End Sub

    ''' <summary>
    ''' LLRP u16v: the item count, then the words; Nothing is written as an empty list.
    ''' </summary>
    Public Sub Write(ByVal Values As List(Of UInt16))
        Write(Misc.GetCountOf(Values))
        If Values Is Nothing Then Return
        For Each Value As UInt16 In Values
            Write(Value)
        Next
    End Sub

    ''' <summary>
    ''' LLRP u32v: the item count, then the values; Nothing is written as an empty list.
    ''' </summary>
    Public Sub Write(ByVal Values As List(Of UInt32))
        Write(Misc.GetCountOf(Values))
        If Values Is Nothing Then Return
        For Each Value As UInt32 In Values
            Write(Value)
        Next
    End Sub

End Class
End Namespace
