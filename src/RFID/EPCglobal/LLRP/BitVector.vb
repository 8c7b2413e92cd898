Option Strict On : Option Explicit On : Option Infer Off

Namespace RFID.EPCglobal.LLRP
''' <summary>
''' The LLRP u1v field: a number of bits, held left-aligned in whole bytes. For example, 12 bits
''' take 2 bytes, and the last 4 bits of the second byte are padding.
''' </summary>
Public Class BitVector

    Protected mBitCount As UInt16
    Protected mData As Byte()

    ''' <summary>
    ''' An empty vector: no bits, no bytes.
    ''' </summary>
    Public Sub New()
        Me.New(0, New Byte() {})
    End Sub

    Public Sub New(ByVal BitCount As UInt16, ByVal Data As Byte())
        mBitCount = BitCount
        mData = If(Data, New Byte() {})
    End Sub

    Public ReadOnly Property BitCount As UInt16
        Get
            Return mBitCount
        End Get
    End Property

    ''' <summary>
    ''' The whole bytes the bits take on the wire.
    ''' </summary>
    Public ReadOnly Property ByteCount As UInt16
        Get
            Return CUShort((mBitCount + 7) \ 8)
        End Get
    End Property

    Public ReadOnly Property Data As Byte()
        Get
            Return mData
        End Get
    End Property

End Class
End Namespace
