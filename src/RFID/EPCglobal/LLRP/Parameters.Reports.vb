' Defines the LLRP report parameters: tag report and RF survey containers, EPC holders, and the
' small fixed-width fields such as antenna, RSSI, channel, timestamps and spec IDs. Each class
' pairs a wire type number with a DataSize, a ParseDataFrom, an EncodeDataInto and a
' WriteFieldsTo, and these must agree on field order and byte widths for a decoded value to
' re-encode identically. TV classes read and write one fixed-width value, so their DataSize is a
' constant. TLV classes hold nested parameters decoded through ParameterFactory, and their
' DataSize is summed from those children with Misc.SizeOf. Each class has a public parameterless
' constructor for building values and a reader constructor used when decoding.
Imports System.Xml

Namespace RFID.EPCglobal.LLRP

    ' ---------------------------------------------------------------------------
    Partial Public Class TagReportData
        Inherits TLVParameter

        Protected Friend Const _Name As String = "TagReportData"
        ''' <summary>
        ''' TLV type numbers in this file are 240 to 244, while the TV classes below use small
        ''' numbers from 1 to 16, because the two kinds are distinguished by type number on the
        ''' wire.
        ''' </summary>
        Protected Friend Const _Type As UShort = 240

        ''' <summary>
        ''' Holds whatever parameters ParameterFactory decodes inside the report, in wire order, so
        ''' one report can carry EPC, antenna, RSSI, timestamp and other children in any mix.
        ''' </summary>
        Public SubParameters As List(Of Parameter)

        ''' <summary>
        ''' Starting with an empty list lets a freshly built report report a DataSize and encode
        ''' without a null check.
        ''' </summary>
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>
        ''' Computed on demand from the current children, so adding or removing entries in
        ''' SubParameters changes the encoded length with no other bookkeeping.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize As UShort
            Get
                Return Misc.SizeOf(SubParameters)
            End Get
        End Property

        ''' <summary>
        ''' Decoding constructor: it hands the reader to the inherited ParseFrom, whose per-type
        ''' work for this class is in ParseDataFrom below.
        ''' </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim PositionAtStart As Long = br.Position
            ' Nothing is read between the two Position reads, so the subtraction is zero and
            ' SubParametersSize equals DataSize; for example, a DataSize of 30 hands all 30 bytes
            ' to ParseAll.
            Dim SubParametersSize As UShort = DataSize - CUShort(br.Position - PositionAtStart)
            ' ParseAll consumes exactly the byte budget it is given, so the reader ends at the end
            ' of this parameter rather than running into the next one.
            SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Writes the children back in list order, which keeps a parsed report's byte order
            ' unchanged when it is re-encoded.
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' The XML output nests the children under one "SubParameters" field, not one field per
            ' child type.
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class EPCData
        Inherits TLVParameter

        Protected Friend Const _Name As String = "EPCData"
        ''' <summary>
        ''' The EPC here has variable length, so this is a TLV parameter, unlike the fixed-size
        ''' EPC96 below.
        ''' </summary>
        Protected Friend Const _Type As UShort = 241

        ''' <summary>
        ''' A bit vector keeps the exact EPC bit length, which need not be a multiple of 8 or 16.
        ''' </summary>
        Public EPC As BitVector

        ''' <summary>
        ''' EPC is left unassigned, so callers must set it before DataSize, encoding or the
        ''' convenience properties are used, because those dereference it.
        ''' </summary>
        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' The size follows the bit vector's encoded form as Misc.SizeOf computes it, so it
                ' changes whenever EPC is replaced.
                Return Misc.SizeOf(EPC)
            End Get
        End Property


        ' Remember 1st priority is to parse LLRP parameters correctly. The convenience
        ' functions to express the EPC differently are less important but nice to have.
        ' If no data, return empty array.
        Public ReadOnly Property EPCAsWords As UShort()
            Get
                Dim WordCount = (EPC.Data.Length + 1) \ 2            ' round up to make sure we get all the bits even if not a multiple of 16
                Dim buffer As Byte() = New Byte((WordCount * 2) - 1) {}   ' words, not bytes
                ' Copying into the larger buffer leaves any padding byte at zero; for example, 5
                ' data bytes give WordCount 3 and a 6-byte buffer whose last byte is 0, which then
                ' reads as three words.
                Array.Copy(EPC.Data, buffer, EPC.Data.Length)
                Dim br As New BinaryReader(buffer)
                ' Reading through BinaryReader makes the word byte order match the reader's, the
                ' same reader used to decode parameters; an empty Data gives WordCount 0, a
                ' zero-length buffer and a zero-word read.
                Return br.ReadUInt16Array(CUInt(WordCount))
            End Get
        End Property

        Public ReadOnly Property EPCAsHexString As String
            Get
                ' Each byte is formatted with "X2", which gives two uppercase hex digits, and the
                ' bytes are joined with an empty separator, so bytes 0x30 and 0x0A become "300A".
                Return Utility.ArrayEx.AsString(EPC.Data, "X2", "")
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' The DataSize argument is not used; the bit vector's own encoding decides how many
            ' bytes are consumed.
            EPC = br.ReadBitVector()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Writes the same bit vector form that ReadBitVector reads, so parse and encode
            ' round-trip.
            bw.Write(EPC)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "EPC", EPC)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class EPC96
        Inherits TVParameter

        Protected Friend Const _Name As String = "EPC96"
        ''' <summary>
        ''' A TV parameter with no length field on the wire, so its size must always be exactly
        ''' FixedEPC96ByteCount.
        ''' </summary>
        Protected Friend Const _Type As UShort = 13

        Public Const FixedEPC96BitCount As UShort = 96
        ''' <summary>
        ''' 96 bits divided by 8 gives 12 bytes, the size used by the constructor, DataSize, parsing
        ''' and padding below.
        ''' </summary>
        Public Const FixedEPC96ByteCount As UShort = FixedEPC96BitCount \ 8

        Public EPC As Byte()      ' fixed 12 bytes / 96 bits

        Public Sub New()
            ' A new instance holds 12 zero bytes, so it encodes as a well-formed all-zero EPC
            ' without further setup.
            EPC = New Byte(FixedEPC96ByteCount - 1) {}
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Constant because a TV parameter has no length field; it must match the 12 bytes
                ' that EncodeDataInto writes.
                Return FixedEPC96ByteCount
            End Get
        End Property

        ''' <summary>
        ''' With the normal 12-byte EPC this returns six words; the rounding in WordCount only
        ''' matters if EPC has been replaced by an odd-length array.
        ''' </summary>
        Public ReadOnly Property EPCAsWords As UShort()
            Get
                Dim WordCount = (EPC.Length + 1) \ 2            ' round up to make sure we get all the bits even if not a multiple of 16
                Dim buffer As Byte() = New Byte((WordCount * 2) - 1) {}   ' words, not bytes
                Array.Copy(EPC, buffer, EPC.Length)
                Dim br As New BinaryReader(buffer)
                Return br.ReadUInt16Array(CUInt(WordCount))
            End Get
        End Property

        Public ReadOnly Property EPCAsHexString As String
            Get
                Return Utility.ArrayEx.AsString(EPC, "X2", "")
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' Always reads exactly 12 bytes whatever DataSize says, since a TV parameter's width
            ' comes from its type alone.
            EPC = br.ReadByteArray(FixedEPC96ByteCount)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Forces EPC to exactly 12 bytes before writing, cutting longer arrays and
            ' zero-padding shorter ones, so the bytes written match DataSize; this resizes the
            ' field itself, not a copy.
            ReDim Preserve EPC(FixedEPC96ByteCount - 1)
            bw.Write(EPC)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' The same resize runs before XML output, so writing XML can also change the stored
            ' EPC array to 12 bytes.
            ReDim Preserve EPC(FixedEPC96ByteCount - 1)
            Misc.WriteFieldTo(xw, "EPC", EPC)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class ROSpecID
        Inherits TVParameter
        Protected Friend Const _Name As String = "ROSpecID"
        ''' <summary>
        ''' TV type 9, carrying a 32-bit spec ID.
        ''' </summary>
        Protected Friend Const _Type As UShort = 9
        Public ID As UInteger

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Four bytes, matching the UInteger read by ReadUInt32 and written by Write(ID).
                Return 4
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' The DataSize argument is ignored here and in the other TV parsers below, because the
            ' field type alone fixes how many bytes are consumed.
            ID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(ID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' The XML field takes the parameter's own name rather than the member name ID.
            Misc.WriteFieldTo(xw, "ROSpecID", ID)
        End Sub
    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class SpecIndex
        Inherits TVParameter

        Protected Friend Const _Name As String = "SpecIndex"
        Protected Friend Const _Type As UShort = 14

        ''' <summary>
        ''' A 16-bit value, so the data is always two bytes.
        ''' </summary>
        Public Index As UShort

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes, matching the UShort Index.
                Return 2
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Index = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Index)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "SpecIndex", Index)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class InventoryParameterSpecID
        Inherits TVParameter

        Protected Friend Const _Name As String = "InventoryParameterSpecID"
        Protected Friend Const _Type As UShort = 10

        ''' <summary>
        ''' A 16-bit ID, unlike ROSpecID and AccessSpecID, which are 32-bit.
        ''' </summary>
        Public ID As UShort

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes, matching the UShort ID read by ReadUInt16.
                Return 2
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ID = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(ID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "InventoryParameterSpecID", ID)
        End Sub

    End Class


    ' ---------------------------------------------------------------------------
    Partial Public Class AntennaID
        Inherits TVParameter

        Protected Friend Const _Name As String = "AntennaID"
        Protected Friend Const _Type As UShort = 1

        ''' <summary>
        ''' A 16-bit antenna number read and written as two bytes.
        ''' </summary>
        Public ID As UShort

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes, matching the UShort ID.
                Return 2
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ID = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(ID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "AntennaID", ID)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class PeakRSSI
        Inherits TVParameter

        Protected Friend Const _Name As String = "PeakRSSI"
        Protected Friend Const _Type As UShort = 6

        ''' <summary>
        ''' Signed byte range is -128 to 127, so a reading such as -60 dBm is stored directly as
        ''' -60.
        ''' </summary>
        Public RSSI As SByte    ' unit is dBm, and dBm is so low it goes negative. don't confuse the issue.

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' One byte, matching the SByte field.
                Return 1
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' Reads the byte as signed, so a wire byte of 0xC4 decodes as -60, not 196.
            RSSI = br.ReadSByte()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(RSSI)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "PeakRSSI", RSSI)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class ChannelIndex
        Inherits TVParameter

        Protected Friend Const _Name As String = "ChannelIndex"
        Protected Friend Const _Type As UShort = 7

        ''' <summary>
        ''' A 16-bit channel index, encoded as two bytes.
        ''' </summary>
        Public Index As UShort

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes, matching the UShort Index.
                Return 2
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Index = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Index)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ChannelIndex", Index)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class FirstSeenTimestampUTC
        Inherits TVParameter

        Protected Friend Const _Name As String = "FirstSeenTimestampUTC"
        Protected Friend Const _Type As UShort = 2

        ''' <summary>
        ''' A raw 64-bit microsecond count; the Timestamp property converts it to a DateTime.
        ''' </summary>
        Public Microseconds As ULong

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Eight bytes, matching the ULong read by ReadUInt64.
                Return 8
            End Get
        End Property

        ''' <summary>
        ''' Converted on every read through Misc.MicrosecondsToTimestamp, so the DateTime always
        ''' reflects the current Microseconds value.
        ''' </summary>
        Public ReadOnly Property Timestamp As DateTime
            Get
                Return Misc.MicrosecondsToTimestamp(Microseconds)
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Microseconds = br.ReadUInt64()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Microseconds)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' The UTC variants write the converted DateTime to XML, while the Uptime variants
            ' below write the raw microsecond count under the same field name.
            Misc.WriteFieldTo(xw, "Timestamp", Timestamp)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class FirstSeenTimestampUptime
        Inherits TVParameter

        Protected Friend Const _Name As String = "FirstSeenTimestampUptime"
        Protected Friend Const _Type As UShort = 3

        ''' <summary>
        ''' Microseconds counted from reader uptime; this class has no DateTime conversion.
        ''' </summary>
        Public Microseconds As ULong

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Eight bytes for the 64-bit counter.
                Return 8
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Microseconds = br.ReadUInt64()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Microseconds)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' Writes the raw number under "Timestamp", since this class has no DateTime property
            ' to convert through.
            Misc.WriteFieldTo(xw, "Timestamp", Microseconds)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class LastSeenTimestampUTC
        Inherits TVParameter

        Protected Friend Const _Name As String = "LastSeenTimestampUTC"
        Protected Friend Const _Type As UShort = 4

        ''' <summary>
        ''' Same 64-bit microsecond layout as FirstSeenTimestampUTC, under a different type number.
        ''' </summary>
        Public Microseconds As ULong

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                Return 8
            End Get
        End Property

        ''' <summary>
        ''' Uses the same conversion as FirstSeenTimestampUTC, so both UTC timestamps render the
        ''' same way.
        ''' </summary>
        Public ReadOnly Property Timestamp As DateTime
            Get
                Return Misc.MicrosecondsToTimestamp(Microseconds)
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Microseconds = br.ReadUInt64()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Microseconds)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' Writes the converted DateTime, matching the FirstSeen UTC form.
            Misc.WriteFieldTo(xw, "Timestamp", Timestamp)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class LastSeenTimestampUptime
        Inherits TVParameter

        Protected Friend Const _Name As String = "LastSeenTimestampUptime"
        Protected Friend Const _Type As UShort = 5

        ''' <summary>
        ''' Raw microsecond count, handled like FirstSeenTimestampUptime.
        ''' </summary>
        Public Microseconds As ULong

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                Return 8
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Microseconds = br.ReadUInt64()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Microseconds)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' Raw microseconds under "Timestamp", like the other Uptime variant.
            Misc.WriteFieldTo(xw, "Timestamp", Microseconds)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class TagSeenCount
        Inherits TVParameter

        Protected Friend Const _Name As String = "TagSeenCount"
        Protected Friend Const _Type As UShort = 8

        ''' <summary>
        ''' A 16-bit count, so it can hold values up to 65535.
        ''' </summary>
        Public TagCount As UShort

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes, matching the UShort TagCount.
                Return 2
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            TagCount = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(TagCount)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' The XML field is named "Count", not the parameter or member name.
            Misc.WriteFieldTo(xw, "Count", TagCount)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class ClientRequestOpSpecResult
        Inherits TVParameter

        Protected Friend Const _Name As String = "ClientRequestOpSpecResult"
        Protected Friend Const _Type As UShort = 15

        ''' <summary>
        ''' A 16-bit ID written as two bytes.
        ''' </summary>
        Public OpSpecID As UShort

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes, matching the UShort OpSpecID.
                Return 2
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            OpSpecID = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(OpSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "OpSpecID", OpSpecID)
        End Sub
    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class AccessSpecID
        Inherits TVParameter

        Protected Friend Const _Name As String = "AccessSpecID"
        Protected Friend Const _Type As UShort = 16

        ''' <summary>
        ''' A 32-bit ID, so its TV data is four bytes.
        ''' </summary>
        Public ID As UInteger

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Four bytes, matching the UInteger ID.
                Return 4
            End Get
        End Property


        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(ID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "AccessSpecID", ID)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class RFSurveyReportData
        Inherits TLVParameter

        Protected Friend Const _Name As String = "RFSurveyReportData"
        ''' <summary>
        ''' TLV type 242; it uses the same generic container pattern as TagReportData.
        ''' </summary>
        Protected Friend Const _Type As UShort = 242

        ''' <summary>
        ''' Holds any decoded child parameters in wire order, starting empty so a new instance can
        ''' be sized and encoded at once.
        ''' </summary>
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Summed from the current children, so the list can be edited freely before
                ' encoding.
                Return Misc.SizeOf(SubParameters)
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim PositionAtStart As Long = br.Position
            ' Nothing is read between the two Position reads, so this evaluates to DataSize, and
            ' the full payload goes to the children.
            Dim SubParametersSize As UShort = DataSize - CUShort(br.Position - PositionAtStart)
            ' ParseAll stays within the given byte count, leaving the reader at the end of this
            ' parameter.
            SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class FrequencyRSSILevelEntry
        Inherits TLVParameter

        Protected Friend Const _Name As String = "FrequencyRSSILevelEntry"
        ''' <summary>
        ''' A TLV whose payload mixes fixed fields with one nested parameter.
        ''' </summary>
        Protected Friend Const _Type As UShort = 243

        Public Frequency As UInteger
        Public Bandwidth As UInteger
        Public AverageRSSI As Byte
        Public PeakRSSI As Byte
        ''' <summary>
        ''' Typed as the general Parameter because it is filled by ParameterFactory.ParseOne, so
        ''' whatever parameter type appears at that position is accepted.
        ''' </summary>
        Public Timestamp As Parameter

        Public Sub New()
        End Sub


        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Ten bytes of fixed fields (4 for Frequency, 4 for Bandwidth, 1 each for the two
                ' RSSI bytes) plus the nested Timestamp's size; if the total exceeds 65535, the
                ' CUShort conversion throws an overflow exception.
                Return CUShort(4 + 4 + 1 + 1 + Misc.SizeOf(Timestamp))
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        ''' <summary>
        ''' The read order here (two UInt32s, two bytes, then one nested parameter) must match
        ''' EncodeDataInto exactly, or the fields would be misaligned.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Frequency = br.ReadUInt32()
            Bandwidth = br.ReadUInt32()
            AverageRSSI = br.ReadByte()
            PeakRSSI = br.ReadByte()
            ' Consumes exactly one nested parameter after the 10 fixed bytes, so the DataSize
            ' argument is not needed.
            Timestamp = ParameterFactory.ParseOne(br)
        End Sub

        ''' <summary>
        ''' Writes the fields in the same order ParseDataFrom reads them, so a decoded entry
        ''' re-encodes to the same bytes.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Frequency)
            bw.Write(Bandwidth)
            bw.Write(AverageRSSI)
            bw.Write(PeakRSSI)
            ' The nested Timestamp is written whole as a parameter, and its size is what DataSize
            ' added after the 10 fixed bytes.
            bw.Write(Timestamp)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Frequency", Frequency)
            Misc.WriteFieldTo(xw, "Bandwidth", Bandwidth)
            Misc.WriteFieldTo(xw, "AverageRSSI", AverageRSSI)
            Misc.WriteFieldTo(xw, "PeakRSSI", PeakRSSI)
            Misc.WriteFieldTo(xw, "Timestamp", Timestamp)
        End Sub

    End Class

    ' ---------------------------------------------------------------------------
    Partial Public Class ReaderEventNotificationSpec
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ReaderEventNotificationSpec"
        Protected Friend Const _Type As UShort = 244

        ''' <summary>
        ''' A typed list, unlike the generic SubParameters of the report containers; it starts empty
        ''' so DataSize and encoding work on a new instance.
        ''' </summary>
        Public EventNotificationState As List(Of EventNotificationState)

        Public Sub New()
            EventNotificationState = New List(Of EventNotificationState)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Summed from the typed entries, so it must use the same encoding as the Write of
                ' this list in EncodeDataInto.
                Return Misc.SizeOf(EventNotificationState)
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim PositionAtStart As Long = br.Position
            ' The Position difference is zero here, so the whole DataSize goes to ParseAll.
            Dim SubParametersSize As UShort = DataSize - CUShort(br.Position - PositionAtStart)
            ' Children are first decoded generically, because ParameterFactory returns a plain
            ' Parameter list.
            Dim ParsedSubParams As List(Of Parameter) = ParameterFactory.ParseAll(br, SubParametersSize)
            ' Builds the typed EventNotificationState list from the generic parse result, with the
            ' bounds arguments 0, 1 and Integer.MaxValue passed to Misc.AddParameters.
            EventNotificationState = Misc.AddParameters(Of EventNotificationState)(ParsedSubParams, 0, 1, Integer.MaxValue)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Writes the entries in list order, mirroring the order they were parsed in.
            bw.Write(EventNotificationState)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            ' The XML field is labelled "SubParameters" even though the member is the typed
            ' EventNotificationState list.
            Misc.WriteFieldTo(xw, "SubParameters", EventNotificationState)
        End Sub

    End Class

End Namespace
