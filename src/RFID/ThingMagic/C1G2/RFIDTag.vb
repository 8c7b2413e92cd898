' Holds the data from one tag read: the decoded EPC, CRC, signal and timing values, the antenna
' pair and any read tag memory. Callers fill the public fields directly. The EPC accessors all
' pass through to EPCData, and the tag-memory words are turned into a hex string or bytes on
' demand. The antenna values come only from SetLogicalAntenna.
Namespace RFID.ThingMagic.C1G2

#Region "C1G2TagData"
    Public Class RFIDTag

        Public EPCData As EPCglobal.TDS.EPCEncoding
        Public EPCCRC As UInt16
        Public ReadCount As Byte
        Public RSSI As SByte
        ''' <summary>
        ''' Private, and set only by SetLogicalAntenna from a packed byte.
        ''' </summary>
        Private LogicalAnt As LogicalAntenna
        Public Frequency As UInt32
        Public TimeStamp As UInt32

        Public Phase As UInt16
        Public ProtocolID As Byte
        Public TagDataLength As UInt16
        Public TagData() As UShort
        Public GPIO As Byte

        Public Gen2TagAccessStatus As AccessStatus
        Public Gen2AccessDataError As ErrorCodes
        Public Gen2WriteResult As WriteResult
        Public Gen2Handle As UInt16

#Region "Constructor for TMR TagReadData equivalence"

        Public Sub SetLogicalAntenna(ByVal PackedAntennas As Byte)
            Dim txAntenna As Byte
            Dim rxAntenna As Byte
            ' The high nibble gives the transmit antenna and the low nibble gives the receive
            ' antenna. For example, &H21 gives tx 2 and rx 1.
            txAntenna = (PackedAntennas >> 4) And &HF
            rxAntenna = PackedAntennas And &HF
            Me.LogicalAnt = New LogicalAntenna(txAntenna, rxAntenna)
        End Sub

        Public ReadOnly Property TxAntenna() As Byte
            Get
                Return LogicalAnt.TxAntenna
            End Get
        End Property

        Public ReadOnly Property RxAntenna() As Byte
            Get
                Return LogicalAnt.RxAntenna
            End Get
        End Property

        Public ReadOnly Property Antenna() As LogicalAntenna
            Get
                Return LogicalAnt
            End Get
        End Property

        ''' <summary>
        ''' This and the properties below it pass straight through to EPCData, so EPCData must be
        ''' assigned before any of them is read.
        ''' </summary>
        Public ReadOnly Property EPCBytes() As Byte()
            Get
                Return Me.EPCData.GetEPCDataAsBytes
            End Get
        End Property

        Public ReadOnly Property FullEPCBytes() As Byte()
            Get
                Return EPCData.GetFullDataAsBytes
            End Get
        End Property

        Public ReadOnly Property FullEPC() As UInt16()
            Get
                Return EPCData.GetFullData
            End Get
        End Property

        Public ReadOnly Property FullEPCHexString() As String
            Get
                Return EPCData.GetHexStringFull
            End Get
        End Property

        Public ReadOnly Property EPCHexString() As String
            Get
                Return EPCData.GetHexString
            End Get
        End Property

        Public ReadOnly Property TagDataHexString() As String
            Get
                Return Utility.ArrayEx.AsString(TagData, "0x", "")
            End Get
        End Property
        ''' <summary>
        ''' Get the data tag as Bytes,  NOTE: Null may be returned if Tag was not read, or an error occurred in the read.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TagDataBytes() As Byte()
            Get
                ' Memory that was never read leaves TagData as Nothing, and this property then
                ' returns Nothing rather than an empty array.
                If TagData Is Nothing Then
                    Return Nothing
                Else
                    Dim writer As Utility.ByteWriter
                    writer = New Utility.ByteWriter
                    writer.Write(TagData)
                    Return writer.Data
                End If
            End Get
        End Property

        Public ReadOnly Property IsEPCApplication() As Boolean
            Get
                Return EPCData.IsEPCglobal
            End Get
        End Property

        Public ReadOnly Property IsISO15961Application() As Boolean
            Get
                Return EPCData.IsISO15961
            End Get
        End Property

        Public ReadOnly Property NSIApplicationByte() As Byte
            Get
                Return EPCData.AFI
            End Get
        End Property


#End Region

#Region "Serialization"

        Public Overrides Function ToString() As String
            ' The CRC is printed as four uppercase hex digits, so 6699 (&H1A2B) shows as
            ' "CRC=0x1A2B". EPCData is rendered through its own ToString.
            Return String.Format("[EPC=<{0}>,CRC=0x{1:X4},RSSI={2},Data=<{3}>", Me.EPCData, Me.EPCCRC, Me.RSSI, Me.TagDataHexString)
        End Function

#End Region

    End Class
#End Region

End Namespace
