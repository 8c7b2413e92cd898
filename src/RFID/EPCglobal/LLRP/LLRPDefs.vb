' Models binary parameters of a reader protocol as classes that can be parsed from a byte reader,
' encoded back to bytes and written out as XML. Parameter holds the shared flow: ParseFrom reads a
' header through the subclass, derives the body length and then reads the body, while EncodeInto
' writes the header and then the body. Because of this, the header and body methods of each
' subclass must agree on sizes. TVParameter and TLVParameter supply the two header formats: a
' one-byte flag-and-type header with a fixed body size, and a four-byte header carrying the type
' and the total length. The concrete classes below each fix a name, a type number and a body
' layout, and the one with nested parameters hands its leftover body bytes to
' ParameterFactory.ParseAll.
Option Explicit On
Option Strict On

Imports System.Xml

Imports RenleTro.Utility

Namespace RFID.EPCglobal.LLRP

#Region "Parameters"

   ''' <summary>
   ''' Base of every parameter class here; subclasses supply the name, type number, header and body
   ''' sizes and the header/body read and write steps, and this class puts them in order. The
   ''' debugger shows the ToString form, for example "UTCTimestamp [128]".
   ''' </summary>
   <Global.System.CLSCompliant(False)> _
   <DebuggerDisplay("{ToString(),nq}")> _
   Public MustInherit Class Parameter

#Region "Internals"
      Protected Shared mTraceEnabled As Boolean
#End Region
#Region "Class Properties"
      Public MustOverride ReadOnly Property Name() As String
      Public MustOverride ReadOnly Property Type() As UInt16
      Public MustOverride ReadOnly Property HeaderSize() As UInt16
      Public MustOverride ReadOnly Property DataSize() As UInt16
#End Region

       ''' <summary>
       ''' Reads and checks the header and returns through ParamLength the total length, header
       ''' included, that the body must fit in.
       ''' </summary>
       Protected MustOverride Sub ParseHeaderFrom(ByVal br As BinaryReader, ByRef ParamLength As UInt16)
       ''' <summary>
       ''' Receives the body byte count already derived by ParseFrom; fixed-layout bodies can ignore
       ''' it, while nested ones use it to bound the sub-parameter read.
       ''' </summary>
       Protected MustOverride Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
       Protected MustOverride Sub EncodeHeaderInto(ByVal bw As BinaryWriter)
       Protected MustOverride Sub EncodeDataInto(ByVal bw As BinaryWriter)
       ''' <summary>
       ''' Writes only the child elements; WriteTo wraps them in the element named after Name.
       ''' </summary>
       Protected MustOverride Sub WriteFieldsTo(ByVal xw As XmlWriter)

#Region "Length"

      ''' <summary>
      ''' Total encoded size. The TLV header writes this value, and the TV header check compares the
      ''' available bytes against it, so DataSize must equal the bytes EncodeDataInto actually
      ''' emits.
      ''' </summary>
      Public ReadOnly Property Length() As UInt16
         Get
            Length = HeaderSize + DataSize
         End Get
      End Property

#End Region

#Region "Class Methods"

       ''' <summary>
       ''' The header must be read first because, for TLV parameters, the body length comes from the
       ''' header. The body size is the total minus HeaderSize: a TLV total of 12 gives 12 - 4 = 8
       ''' body bytes. A TV header returns Length, so for TV parameters the result comes out as the
       ''' fixed DataSize.
       ''' </summary>
       Public Sub ParseFrom(ByVal br As BinaryReader)
          Dim ParamLength As UInt16
          ParseHeaderFrom(br, ParamLength)
          Dim ActualDataSize As UInt16 = ParamLength - HeaderSize
          ParseDataFrom(br, ActualDataSize)
       End Sub

      ''' <summary>
      ''' Encodes into a fresh writer and returns its bytes; EncodeInto can instead append to a
      ''' writer that already holds other parameters.
      ''' </summary>
      Public Function Encode() As Byte()
         Dim bw As New BinaryWriter
         EncodeInto(bw)
         Return bw.GetData()
      End Function

      Public Sub EncodeInto(ByVal bw As BinaryWriter)
          EncodeHeaderInto(bw)
          EncodeDataInto(bw)
       End Sub

      ''' <summary>
      ''' The custom StringWriter reports UTF-8, so the XML declaration written by XmlWriter names
      ''' utf-8 instead of the UTF-16 a plain StringWriter reports. Close flushes the writer, and
      ''' the builder is read only after that.
      ''' </summary>
      Public Function GetXml() As String
         Dim sb As New System.Text.StringBuilder
         Dim settings As New XmlWriterSettings
         settings.Encoding = System.Text.Encoding.UTF8
         settings.Indent = True
         Dim xw As XmlWriter = XmlWriter.Create(New StringWriterWithEncoding(sb, System.Text.Encoding.UTF8), settings)
         WriteTo(xw)
         xw.Close()
         Return sb.ToString()
      End Function

      Public Sub WriteTo(ByVal xw As XmlWriter)
         xw.WriteStartElement(Name)
         WriteFieldsTo(xw)
         xw.WriteEndElement()
      End Sub

       Public Overrides Function ToString() As String
          Return String.Format("{0} [{1}]", Name, Type)
       End Function

#End Region

#Region "Validity Check"

       ''' <summary>
       ''' Any exception thrown by CheckFields turns into False; with the base CheckFields, which
       ''' does nothing, every instance reports True.
       ''' </summary>
       Public ReadOnly Property IsValid As Boolean
          Get
             Try
                CheckFields()
                Return True
             Catch ex As Exception
                Return False
             End Try
          End Get
       End Property

       ''' <summary>
       ''' Override to throw when field values are out of range; IsValid drops the exception
       ''' message, but callers who call CheckFields directly receive it.
       ''' </summary>
       Public Overridable Sub CheckFields()
       End Sub

#End Region

#Region "ParseParameters"

       ''' <summary>
       ''' Decides the header format from the top bit of the next byte (1 means TV) and then reads
       ''' the type without advancing the reader, so the caller can pick a class before parsing.
       ''' </summary>
       Protected Friend Shared Function PeekParameterType(ByVal br As BinaryReader) As UInt16
          If TVParameter.IsTVParameter(br) Then
             Return TVParameter.PeekParameterType(br)
          Else
             Return TLVParameter.PeekParameterType(br)
          End If
       End Function

       ''' <summary>
       ''' Passes the reader and Count unchanged to ParameterFactory.ParseAll for use by subclasses.
       ''' </summary>
       Protected Shared Function ParseParameters(ByVal br As BinaryReader, ByVal Count As Long) As List(Of Parameter)
         Return ParameterFactory.ParseAll(br, Count)
       End Function

#End Region


      ''' <summary>
      ''' StringWriter whose Encoding property returns the encoding given at construction instead of
      ''' its default; it only changes what the writer reports, and the text still goes into the
      ''' StringBuilder.
      ''' </summary>
      Private Class StringWriterWithEncoding
         Inherits System.IO.StringWriter
         Private mEncoding As System.Text.Encoding

         Public Sub New(ByVal sb As System.Text.StringBuilder, ByVal e As System.Text.Encoding)
            MyBase.New(sb)
            mEncoding = e
         End Sub

         Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
            Get
               Return mEncoding
            End Get
         End Property

      End Class

   End Class

   ''' <summary>
   ''' Base for parameters whose single header byte holds a flag in bit 7, which must be 1, and the
   ''' type in bits 0 to 6. TV types therefore range over 0 to 127, and the body has a fixed size
   ''' known from the type alone.
   ''' </summary>
   Public MustInherit Class TVParameter
      Inherits Parameter
      Protected Const mTVBit As Byte = 1
      Protected Const _HeaderSize As UInt16 = 1

      Public Overrides ReadOnly Property HeaderSize() As UInt16
         Get
            Return _HeaderSize
         End Get
      End Property

      ''' <summary>
      ''' The type must match this subclass's Type, so the reader must already be positioned at a
      ''' parameter of that type. The length check uses avail taken before the header byte was
      ''' consumed, so it compares the whole parameter, header included, against what was available.
      ''' </summary>
      Protected Overrides Sub ParseHeaderFrom(ByVal br As BinaryReader, ByRef ParamLength As UInt16)
         Dim avail As Long = br.BytesRemaining
         ' At least the header byte itself must be present before it is read.
         If avail < 1 Then Throw New Exception("Insufficient available data")

         Dim HeaderByte As Byte = br.ReadByte()

         ' Shifting right by 7 moves bit 7 into bit 0; for example 0x81 gives 1, marking a TV
         ' parameter of type 1.
         Dim TVBit As Byte = (HeaderByte >> 7) And CType(1, Byte)
         If TVBit <> mTVBit Then Throw New Exception(String.Format("Parameter has incorrect tv bit of {0} (expecting {1})", TVBit, mTVBit))

         Dim HeaderType As Byte = (HeaderByte >> 0) And CType(127, Byte)
         If HeaderType <> Type Then Throw New Exception(String.Format("Parameter has incorrect type of {0} (expecting {1})", HeaderType, Type))

         If avail < Length Then Throw New Exception(String.Format("Insufficient available data {0} (expecting {1})", avail, Length))
         ' TV parameters store no length on the wire, so the class's own Length is passed back and
         ' ParseFrom derives the fixed DataSize from it.
         ParamLength = Length

      End Sub

      ''' <summary>
      ''' Builds the byte as flag Or type; for type 1 this is 128 Or 1 = 129. Type is masked to 7
      ''' bits, so larger values lose their high bits.
      ''' </summary>
      Protected Overrides Sub EncodeHeaderInto(ByVal bw As BinaryWriter)

         Dim HeaderByte As Byte = 0
         HeaderByte = HeaderByte Or mTVBit << 7
         HeaderByte = CType(HeaderByte Or (Type And 127US) << 0, Byte)
         bw.Write(HeaderByte)

      End Sub

      ''' <summary>
      ''' Looks at the byte without consuming it, and throws rather than returning False when no
      ''' byte remains.
      ''' </summary>
      Protected Friend Shared Function IsTVParameter(ByVal br As BinaryReader) As Boolean
         If br.BytesRemaining < 1 Then Throw New Exception("Insufficient available data")
         Return (((br.PeekByte() >> 7) And CType(1, Byte)) = mTVBit)
      End Function

      Protected Friend Shared Function PeekParameterType(ByVal br As BinaryReader) As Byte
         If br.BytesRemaining < 1 Then Throw New Exception("Insufficient available data")
         ' 2 ^ 7 - 1 is 127, which keeps the low seven bits that hold the type.
         Return ((br.PeekByte() >> 0) And CType(2 ^ 7 - 1, Byte))
      End Function

   End Class

   ''' <summary>
   ''' Base for parameters with a four-byte header: a 16-bit word with six reserved bits (10 to 15,
   ''' required to be 0) and a 10-bit type, then a 16-bit total length that counts the header. This
   ''' lets bodies vary in size.
   ''' </summary>
   Public MustInherit Class TLVParameter
      Inherits Parameter
      Protected Const mReserved As Byte = 0
      Protected Const _HeaderSize As UInt16 = 4

      Public Overrides ReadOnly Property HeaderSize() As UInt16
         Get
            Return _HeaderSize
         End Get
      End Property

      Protected Overrides Sub ParseHeaderFrom(ByVal br As BinaryReader, ByRef ParamLength As UInt16)
         Dim avail As Long = br.BytesRemaining
         ' The whole four-byte header must be present before either word is read.
         If avail < 4 Then Throw New Exception("Insufficient available data")

         Dim HeaderWord As UInt16 = br.ReadUInt16()

         ' Takes bits 10 to 15 of the word; any nonzero value rejects the parameter.
         Dim ReservedBits As Byte = CType(HeaderWord >> 10, Byte) And CType(63, Byte)
         If ReservedBits <> mReserved Then Throw New Exception(String.Format("Parameter has non-zero reserved bits of {0} (expecting {1})", ReservedBits, mReserved))

         ' 1023 keeps bits 0 to 9, so types range over 0 to 1023.
         Dim HeaderType As UInt16 = (HeaderWord >> 0) And CType(1023, UInt16)
         If HeaderType <> Type Then Throw New Exception(String.Format("Parameter has incorrect type of {0} (expecting {1})", HeaderType, Type))

         Dim HeaderLength As UInt16 = br.ReadUInt16()
         ' avail was taken before the header was read, and HeaderLength includes the header, so both
         ' sides measure from the same point.
         If avail < HeaderLength Then Throw New Exception(String.Format("Insufficient available data {0} (expecting {1})", avail, HeaderLength))
         ' The length taken from the header, not this class's own Length, bounds the body, so
         ' variable-size bodies are parsed with the size the sender declared.
         ParamLength = HeaderLength
      End Sub

      ''' <summary>
      ''' Length is computed from the current fields through DataSize; for example, a UTCTimestamp
      ''' writes the type word 128 and then the length 4 + 8 = 12.
      ''' </summary>
      Protected Overrides Sub EncodeHeaderInto(ByVal bw As BinaryWriter)

         Dim HeaderWord As UInt16 = 0
         HeaderWord = HeaderWord Or mReserved << 10
         HeaderWord = HeaderWord Or (Type And 1023US) << 0
         ' The type word goes first and the length word second, the order in which ParseHeaderFrom
         ' reads them.
         bw.Write(HeaderWord)
         bw.Write(Length)
      End Sub

      ''' <summary>
      ''' Peeks the word without consuming it and reports whether the reserved bits are zero; throws
      ''' when fewer than four bytes remain.
      ''' </summary>
      Protected Friend Function IsTLVParameter(ByVal br As BinaryReader) As Boolean
         If br.BytesRemaining < 4 Then Throw New Exception("Insufficient available data")
         Return (((br.PeekUInt16() >> 10) And CType(63, UInt16)) = mReserved)
      End Function

      Protected Friend Shared Function PeekParameterType(ByVal br As BinaryReader) As UInt16
         If br.BytesRemaining < 4 Then Throw New Exception("Insufficient available data")
         ' 2 ^ 10 - 1 is 1023, the ten type bits of the peeked header word.
         Return ((br.PeekUInt16() >> 0) And CType(2 ^ 10 - 1, UInt16))
      End Function

   End Class

   ''' <summary>
   ''' TLV parameter of type 128 whose body is a single 64-bit count of microseconds.
   ''' </summary>
   Public Class UTCTimestamp
      Inherits TLVParameter
      Protected Friend Const _Name As String = NameOf(UTCTimestamp)
      Protected Friend Const _Type As UInt16 = 128
      Public Microseconds As UInt64

      Public Sub New()
      End Sub

#Region "Class Properties"
      Public Overrides ReadOnly Property Name() As String
         Get
            Return _Name
         End Get
      End Property

      Public Overrides ReadOnly Property Type() As UInt16
         Get
            Return _Type
         End Get
      End Property

      Public Overrides ReadOnly Property DataSize() As UInt16
         Get
            Return 8
         End Get
      End Property

      ''' <summary>
      ''' Converted on each read from Microseconds through Misc.MicrosecondsToTimestamp, so changing
      ''' Microseconds changes this value too.
      ''' </summary>
      Public ReadOnly Property Timestamp As DateTime
         Get
            Return Misc.MicrosecondsToTimestamp(Me.Microseconds)
         End Get
      End Property

#End Region

#Region "Parameter Specific"
      ''' <summary>
      ''' Parses immediately, so the reader must sit at the start of a parameter of type 128; the
      ''' parameterless constructor instead builds an empty instance to fill in and encode.
      ''' </summary>
      Protected Friend Sub New(ByVal br As BinaryReader)
         ParseFrom(br)
      End Sub

      Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
         ' DataSize is not consulted; the body is exactly the eight bytes of one UInt64.
         Microseconds = br.ReadUInt64()
      End Sub

      Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
         bw.Write(Me.Microseconds)
      End Sub

      Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
         ' The XML element keeps the name Microseconds but carries the converted DateTime, not the
         ' raw count.
         Misc.WriteFieldTo(xw, "Microseconds", Me.Timestamp)
      End Sub

#End Region

   End Class

   ''' <summary>
   ''' TLV parameter of type 129 with the same eight-byte body as UTCTimestamp; its XML output
   ''' carries the raw microsecond count rather than a converted time.
   ''' </summary>
   Public Class Uptime
      Inherits TLVParameter
      Protected Friend Const _Name As String = NameOf(Uptime)
      Protected Friend Const _Type As UInt16 = 129
      Public Microseconds As UInt64

      Public Sub New()
      End Sub

#Region "Class Properties"
      Public Overrides ReadOnly Property Name() As String
         Get
            Return _Name
         End Get
      End Property

      Public Overrides ReadOnly Property Type() As UInt16
         Get
            Return _Type
         End Get
      End Property

      Public Overrides ReadOnly Property DataSize() As UInt16
         Get
            Return 8
         End Get
      End Property

#End Region

#Region "Parameter Specific"
      Protected Friend Sub New(ByVal br As BinaryReader)
         ParseFrom(br)
      End Sub

      Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
         Microseconds = br.ReadUInt64()
      End Sub

      Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
         bw.Write(Me.Microseconds)
      End Sub

      Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
         Misc.WriteFieldTo(xw, "Microseconds", CObj(Me.Microseconds))
      End Sub

#End Region

   End Class

   ''' <summary>
   ''' TLV parameter of type 137 whose body is twelve fixed bytes, then a firmware version string,
   ''' then a list of nested parameters.
   ''' </summary>
   Public Class GeneralDeviceCapabilities
      Inherits TLVParameter
      Protected Friend Const _Name As String = NameOf(GeneralDeviceCapabilities)
      Protected Friend Const _Type As UInt16 = 137
      Public MaxNumberOfAntennaSupported As UInt16
      Public CanSetAntennaProperties As Boolean
      Public HasUTCClockCapability As Boolean
      Public Reserved As UInt16
      Public DeviceManufacturerName As UInt32
      Public ModelName As UInt32
      Public ReaderFirmwareVersion As String
      ''' <summary>
      ''' Starts empty from the parameterless constructor; parsing replaces the list with whatever
      ''' ParseAll returns.
      ''' </summary>
      Public SubParameters As List(Of Parameter)

      Public Sub New()
         SubParameters = New List(Of Parameter)
      End Sub

#Region "Class Properties"
      Public Overrides ReadOnly Property Name() As String
         Get
            Return _Name
         End Get
      End Property

      Public Overrides ReadOnly Property Type() As UInt16
         Get
            Return _Type
         End Get
      End Property

      Public Overrides ReadOnly Property DataSize() As UInt16
         Get
            ' 12 counts the fixed fields: 2 for the antenna count, 2 for the flags word, and 4
            ' each for the two UInt32 fields. The sizes of the string and the nested parameters
            ' come from Misc.SizeOf.
            Return CType(12 + Misc.SizeOf(ReaderFirmwareVersion), UInt16) + Misc.SizeOf(SubParameters)
         End Get
      End Property

#End Region

#Region "Parameter Specific"
      Protected Friend Sub New(ByVal br As BinaryReader)
         ParseFrom(br)
      End Sub

      Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
         ' Records where the body started, so the bytes consumed by the fixed fields and the
         ' variable-length string can be measured afterwards.
         Dim StartPosition As Long = br.Position

         MaxNumberOfAntennaSupported = br.ReadUInt16()
         Dim Flags As UInt16 = br.ReadUInt16()
         CanSetAntennaProperties = Misc.TestBit(Flags, 15)
         HasUTCClockCapability = Misc.TestBit(Flags, 14)
         ' The two flags occupy bits 15 and 14; the remaining 14 bits (mask 2 ^ 14 - 1 = 16383)
         ' are kept in Reserved so they survive a round trip.
         Reserved = (Flags >> 0) And CType(2 ^ 14 - 1, UInt16)
         DeviceManufacturerName = br.ReadUInt32()
         ModelName = br.ReadUInt32()
         ReaderFirmwareVersion = br.ReadString()

         ' Whatever remains of the declared body after the fields belongs to nested parameters;
         ' for example, with DataSize 40 and 20 bytes consumed so far, 20 bytes are handed to
         ' ParseAll.
         Dim SubParamLen As UInt16 = CType(DataSize - CType(br.Position - StartPosition, UInt16), UInt16)
         SubParameters = ParameterFactory.ParseAll(br, SubParamLen)

      End Sub

      Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
         bw.Write(MaxNumberOfAntennaSupported)
         Dim Flags As UInt16 = 0
         Misc.SetBit(Flags, 15, CanSetAntennaProperties)
         Misc.SetBit(Flags, 14, HasUTCClockCapability)
         ' Reserved is masked to 14 bits, so it cannot overwrite the two flag bits set just above.
         Flags = Flags Or (Reserved And 16383US) << 0
         bw.Write(Flags)
         bw.Write(DeviceManufacturerName)
         bw.Write(ModelName)
         bw.Write(ReaderFirmwareVersion)
         ' This write order must mirror ParseDataFrom field by field, since the parser reads by
         ' position.
         bw.Write(SubParameters)
      End Sub

      Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
         Misc.WriteFieldTo(xw, "MaxNumberOfAntennaSupported", CObj(MaxNumberOfAntennaSupported))
         Misc.WriteFieldTo(xw, "CanSetAntennaProperties", CanSetAntennaProperties)
         Misc.WriteFieldTo(xw, "HasUTCClockCapability", HasUTCClockCapability)
         Misc.WriteFieldTo(xw, "DeviceManufacturerName", CObj(DeviceManufacturerName))
         Misc.WriteFieldTo(xw, "ModelName", CObj(ModelName))
         Misc.WriteFieldTo(xw, "ReaderFirmwareVersion", ReaderFirmwareVersion)
         Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
      End Sub

#End Region

   End Class

   ''' <summary>
   ''' TLV parameter of type 139 pairing a table index with a sensitivity value, four bytes in all.
   ''' </summary>
   Public Class ReceiveSensitivityTableEntry
      Inherits TLVParameter
      Protected Friend Const _Name As String = NameOf(ReceiveSensitivityTableEntry)
      Protected Friend Const _Type As UInt16 = 139
      Public Index As UInt16
      Public ReceiveSensitivityValue As UInt16

      Public Sub New()
      End Sub

#Region "Class Properties"
      Public Overrides ReadOnly Property Name() As String
         Get
            Return _Name
         End Get
      End Property

      Public Overrides ReadOnly Property Type() As UInt16
         Get
            Return _Type
         End Get
      End Property

      Public Overrides ReadOnly Property DataSize() As UInt16
         Get
            Return 4
         End Get
      End Property

#End Region

#Region "Parameter Specific"
      ''' <summary>
      ''' Parses at once, so the reader must be at the start of a type 139 parameter; the fixed
      ''' 4-byte body ignores the DataSize argument.
      ''' </summary>
      Protected Friend Sub New(ByVal br As BinaryReader)
         ParseFrom(br)
      End Sub

      Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
         Index = br.ReadUInt16()
         ReceiveSensitivityValue = br.ReadUInt16()
      End Sub

      Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
         bw.Write(Index)
         bw.Write(ReceiveSensitivityValue)
      End Sub

      Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
         Misc.WriteFieldTo(xw, "Index", CObj(Index))
         Misc.WriteFieldTo(xw, "ReceiveSensitivityValue", CObj(ReceiveSensitivityValue))
      End Sub

#End Region

   End Class

   ''' <summary>
   ''' TLV parameter of type 149 holding an antenna ID and the minimum and maximum sensitivity
   ''' indexes, six bytes in all.
   ''' </summary>
   Public Class PerAntennaReceiveSensitivityRange
      Inherits TLVParameter
      Protected Friend Const _Name As String = NameOf(PerAntennaReceiveSensitivityRange)
      Protected Friend Const _Type As UInt16 = 149
      Public AntennaID As UInt16
      Public ReceiveSensitivityIndexMin As UInt16
      Public ReceiveSensitivityIndexMax As UInt16

      Public Sub New()
      End Sub

#Region "Class Properties"
      Public Overrides ReadOnly Property Name() As String
         Get
            Return _Name
         End Get
      End Property

      Public Overrides ReadOnly Property Type() As UInt16
         Get
            Return _Type
         End Get
      End Property

      Public Overrides ReadOnly Property DataSize() As UInt16
         Get
            Return 6
         End Get
      End Property

#End Region

#Region "Parameter Specific"
      Protected Friend Sub New(ByVal br As BinaryReader)
         ParseFrom(br)
      End Sub

      Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
         AntennaID = br.ReadUInt16()
         ReceiveSensitivityIndexMin = br.ReadUInt16()
         ReceiveSensitivityIndexMax = br.ReadUInt16()
      End Sub

      Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
         bw.Write(AntennaID)
         bw.Write(ReceiveSensitivityIndexMin)
         bw.Write(ReceiveSensitivityIndexMax)
      End Sub

      Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
         Misc.WriteFieldTo(xw, "AntennaID", CObj(AntennaID))
         Misc.WriteFieldTo(xw, "ReceiveSensitivityIndexMin", CObj(ReceiveSensitivityIndexMin))
         Misc.WriteFieldTo(xw, "ReceiveSensitivityIndexMax", CObj(ReceiveSensitivityIndexMax))
      End Sub

#End Region

   End Class

   ''' <summary>
   ''' TLV parameter of type 140 listing the air protocols for one antenna, one byte each.
   ''' </summary>
   Public Class PerAntennaAirProtocol
      Inherits TLVParameter
      Protected Friend Const _Name As String = NameOf(PerAntennaAirProtocol)
      Protected Friend Const _Type As UInt16 = 140
      Public AntennaID As UInt16
      Public Protocols As List(Of AirProtocols)

      Public Sub New()
         Protocols = New List(Of AirProtocols)
      End Sub

#Region "Class Properties"
      Public Overrides ReadOnly Property Name() As String
         Get
            Return _Name
         End Get
      End Property

      Public Overrides ReadOnly Property Type() As UInt16
         Get
            Return _Type
         End Get
      End Property

      Public Overrides ReadOnly Property DataSize() As UInt16
         Get
            ' Counts 2 bytes for AntennaID, 2 for the list's count and one byte per protocol;
            ' three protocols give 2 + 2 + 3 = 7.
            Return CType(2 + CType(2 + Misc.GetCountOf(Protocols), UInt16), UInt16)
         End Get
      End Property

#End Region

#Region "Parameter Specific"
      Protected Friend Sub New(ByVal br As BinaryReader)
         ParseFrom(br)
      End Sub

      Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
         AntennaID = br.ReadUInt16()
         ' Reads the byte list as a whole, then casts each byte to the AirProtocols enumeration;
         ' bytes with no named member are kept as their numeric value.
         Dim lst As List(Of Byte) = br.ReadListOfByte()
         Protocols = New List(Of AirProtocols)
         For Each item As Byte In lst
            Protocols.Add(CType(item, AirProtocols))
         Next
      End Sub

      Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
         bw.Write(AntennaID)
         Dim lst As New List(Of Byte)
         For Each item As AirProtocols In Protocols
            ' Each enumeration value is converted to a single byte, matching the one byte per
            ' entry that DataSize counts.
            lst.Add(CType(item, Byte))
         Next
         bw.Write(lst)
      End Sub

      Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
         Misc.WriteFieldTo(xw, "AntennaID", CObj(AntennaID))
         ' The protocols are written as a single text field built by ArrayEx.AsString, not as one
         ' element per entry.
         Misc.WriteFieldTo(xw, "Protocols", ArrayEx.AsString(Protocols.ToArray))
      End Sub

#End Region

   End Class

   ''' <summary>
   ''' TLV parameter of type 141 holding the counts of general-purpose inputs and outputs, four
   ''' bytes in all.
   ''' </summary>
   Public Class GPIOCapabilities
      Inherits TLVParameter
      Protected Friend Const _Name As String = NameOf(GPIOCapabilities)
      Protected Friend Const _Type As UInt16 = 141
      Public NumGPIs As UInt16
      Public NumGPOs As UInt16

      Public Sub New()
      End Sub

#Region "Class Properties"
      Public Overrides ReadOnly Property Name() As String
         Get
            Return _Name
         End Get
      End Property

      Public Overrides ReadOnly Property Type() As UInt16
         Get
            Return _Type
         End Get
      End Property

      Public Overrides ReadOnly Property DataSize() As UInt16
         Get
            Return 4
         End Get
      End Property

#End Region

#Region "Parameter Specific"
      Protected Friend Sub New(ByVal br As BinaryReader)
         ParseFrom(br)
      End Sub

      Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
         NumGPIs = br.ReadUInt16()
         NumGPOs = br.ReadUInt16()
      End Sub

      Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
         bw.Write(NumGPIs)
         bw.Write(NumGPOs)
      End Sub

      Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
         Misc.WriteFieldTo(xw, "NumGPIs", CObj(NumGPIs))
         Misc.WriteFieldTo(xw, "NumGPOs", CObj(NumGPOs))
      End Sub

#End Region

   End Class

   ''' <summary>
   ''' TLV parameter of type 142 describing protocol-level limits: a flags byte, a priority count, a
   ''' timeout and five 32-bit maxima.
   ''' </summary>
   Public Class LLRPCapabilities
      Inherits TLVParameter
      Protected Friend Const _Name As String = NameOf(LLRPCapabilities)
      Protected Friend Const _Type As UInt16 = 142
      Public CanDoRFSurvey As Boolean
      Public CanReportBufferFillWarning As Boolean
      Public SupportsClientRequestOpSpec As Boolean
      Public CanDoTagInventoryStateAwareSingulation As Boolean
      Public SupportsEventAndReportHolding As Boolean
      Public Reserved As Byte
      Public MaxNumPriority As Byte
      Public ClientRequestOpSpecTimeout As UInt16
      Public MaxNumROSpecs As UInt32
      Public MaxNumSpecsPerROSpec As UInt32
      Public MaxNumInventoryParameterSpecsPerAISpec As UInt32
      Public MaxNumAccessSpecs As UInt32
      Public MaxNumOpSpecsPerAccessSpec As UInt32

      Public Sub New()
      End Sub

#Region "Class Properties"
      Public Overrides ReadOnly Property Name() As String
         Get
            Return _Name
         End Get
      End Property

      Public Overrides ReadOnly Property Type() As UInt16
         Get
            Return _Type
         End Get
      End Property

      Public Overrides ReadOnly Property DataSize() As UInt16
         Get
            ' 1 byte of flags, 1 for MaxNumPriority, 2 for the timeout, then five UInt32 fields at
            ' 4 each: 24 bytes.
            Return CType(1 + 1 + 2 + 4 + 4 + 4 + 4 + 4, UInt16)
         End Get
      End Property

#End Region

#Region "Parameter Specific"
      Protected Friend Sub New(ByVal br As BinaryReader)
         ParseFrom(br)
      End Sub

      Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
         ' Five flags sit in bits 7 down to 3; the low three bits (mask 2 ^ 3 - 1 = 7) go into
         ' Reserved.
         Dim Flags As Byte = br.ReadByte()
         CanDoRFSurvey = Misc.TestBit(Flags, 7)
         CanReportBufferFillWarning = Misc.TestBit(Flags, 6)
         SupportsClientRequestOpSpec = Misc.TestBit(Flags, 5)
         CanDoTagInventoryStateAwareSingulation = Misc.TestBit(Flags, 4)
         SupportsEventAndReportHolding = Misc.TestBit(Flags, 3)
         Reserved = (Flags >> 0) And CType(2 ^ 3 - 1, Byte)
         MaxNumPriority = br.ReadByte()
         ClientRequestOpSpecTimeout = br.ReadUInt16()
         MaxNumROSpecs = br.ReadUInt32()
         MaxNumSpecsPerROSpec = br.ReadUInt32()
         MaxNumInventoryParameterSpecsPerAISpec = br.ReadUInt32()
         MaxNumAccessSpecs = br.ReadUInt32()
         MaxNumOpSpecsPerAccessSpec = br.ReadUInt32()
      End Sub

      Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
         Dim Flags As Byte = 0
         Misc.SetBit(Flags, 7, CanDoRFSurvey)
         Misc.SetBit(Flags, 6, CanReportBufferFillWarning)
         Misc.SetBit(Flags, 5, SupportsClientRequestOpSpec)
         Misc.SetBit(Flags, 4, CanDoTagInventoryStateAwareSingulation)
         Misc.SetBit(Flags, 3, SupportsEventAndReportHolding)
         ' Reserved is masked to three bits, so it cannot disturb the five flag bits.
         Flags = Flags Or (Reserved And CType(7, Byte)) << 0
         bw.Write(Flags)
         bw.Write(MaxNumPriority)
         bw.Write(ClientRequestOpSpecTimeout)
         bw.Write(MaxNumROSpecs)
         bw.Write(MaxNumSpecsPerROSpec)
         bw.Write(MaxNumInventoryParameterSpecsPerAISpec)
         bw.Write(MaxNumAccessSpecs)
         bw.Write(MaxNumOpSpecsPerAccessSpec)
      End Sub

      ''' <summary>
      ''' Reserved is parsed and encoded but left out of the XML, as in GeneralDeviceCapabilities.
      ''' </summary>
      Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
         Misc.WriteFieldTo(xw, "CanDoRFSurvey", CanDoRFSurvey)
         Misc.WriteFieldTo(xw, "CanReportBufferFillWarning", CanReportBufferFillWarning)
         Misc.WriteFieldTo(xw, "SupportsClientRequestOpSpec", SupportsClientRequestOpSpec)
         Misc.WriteFieldTo(xw, "CanDoTagInventoryStateAwareSingulation", CanDoTagInventoryStateAwareSingulation)
         Misc.WriteFieldTo(xw, "SupportsEventAndReportHolding", SupportsEventAndReportHolding)
         Misc.WriteFieldTo(xw, "MaxNumPriority", CObj(MaxNumPriority))
         Misc.WriteFieldTo(xw, "ClientRequestOpSpecTimeout", CObj(ClientRequestOpSpecTimeout))
         Misc.WriteFieldTo(xw, "MaxNumROSpecs", CObj(MaxNumROSpecs))
         Misc.WriteFieldTo(xw, "MaxNumSpecsPerROSpec", CObj(MaxNumSpecsPerROSpec))
         Misc.WriteFieldTo(xw, "MaxNumInventoryParameterSpecsPerAISpec", CObj(MaxNumInventoryParameterSpecsPerAISpec))
         Misc.WriteFieldTo(xw, "MaxNumAccessSpecs", CObj(MaxNumAccessSpecs))
         Misc.WriteFieldTo(xw, "MaxNumOpSpecsPerAccessSpec", CObj(MaxNumOpSpecsPerAccessSpec))
      End Sub

#End Region

   End Class

#End Region

End Namespace
