' Models C1G2 singulation, tag-matching and tag-access settings as TLV parameter classes; each
' concrete class has a fixed type number and name. Every concrete class keeps the same contract:
' DataSize reports the payload length, EncodeDataInto writes the payload fields in a fixed order,
' ParseDataFrom reads them back in that same order, and WriteFieldsTo emits them as XML fields.
' Several fields share one byte, packed by masking and shifting on write and unpacked by shifting
' and remainder on read. Classes with nested parameters size them with SizeOf and parse them with
' ParameterFactory.ParseAll over the payload bytes left after the fixed fields.
Imports System.IO
Namespace RFID.EPCglobal.LLRP
	''' <summary>
	''' Seven fixed payload bytes (the packed Session/Reserved byte, TagPopulation, TagTransitTime),
	''' followed by any number of nested parameters.
	''' </summary>
	Public Class C1G2SingulationControl
		Inherits TLVParameter
		Protected Friend Const _Name As String = "C1G2SingulationControl"
		Protected Friend Const _Type As UShort = 336
		''' <summary>
		''' Only the low two bits survive encoding; they become bits 7-6 of the packed byte.
		''' </summary>
		Public Session As Byte
		''' <summary>
		''' Low six bits of the packed byte; kept so a decoded value is re-encoded unchanged, but
		''' not emitted by WriteFieldsTo.
		''' </summary>
		Public Reserved As Byte
		Public TagPopulation As UShort
		Public TagTransitTime As UInteger
		Public SubParameters As List(Of Parameter)
		''' <summary>
		''' Starts with an empty nested list, so a freshly built instance never has SubParameters as
		''' Nothing.
		''' </summary>
		Public Sub New()
			Me.SubParameters = New List(Of Parameter)
		End Sub
		Public Sub New(ByVal Session As Byte, ByVal TagPopulation As UShort, ByVal TagTransitTime As UInteger)
			' Chains to the parameterless constructor first so SubParameters exists before the
			' fields are set; Reserved stays 0.
			Call Me.New
			Me.Session = Session
			Me.TagPopulation = TagPopulation
			Me.TagTransitTime = TagTransitTime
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
				' Fixed part is 1 + 2 + 4 = 7 bytes; nested parameters add their own sizes, e.g.
				' one sub-parameter that SizeOf measures at 10 bytes gives 17.
				Const ByteLen As UShort =
	1	+	' Session/Reserved
	2	+	' TagPopulation
	4		' TagTransitTime
				Return CType(ByteLen + SizeOf(SubParameters), UShort)
			End Get
		End Property
		''' <summary>
		''' Decoding path: ParseFrom drives the read, and the nested list comes from ParseDataFrom
		''' rather than from the parameterless constructor.
		''' </summary>
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			' startPos lets the method measure how many payload bytes the fixed fields consumed.
			Dim startPos As Long = br.Position, PackedByte As Byte
			PackedByte = br.ReadByte
			' Mod 256 leaves a byte unchanged, so the shift alone yields bits 7-6; for a byte of
			' 131 (binary 10000011) Session is 2 and Reserved (131 Mod 64) is 3.
			Me.Session = CType((PackedByte Mod 256US) >> 6, Byte)
			Me.Reserved = CType((PackedByte Mod 64US) >> 0, Byte)
			Me.TagPopulation = br.ReadUInt16
			Me.TagTransitTime = br.ReadUInt32
			' Whatever DataSize remains after the seven fixed bytes belongs to nested parameters;
			' e.g. a DataSize of 7 leaves zero bytes for ParseAll, and 17 leaves 10.
			Dim dataLen As UShort = DataSize - CType(br.Position - startPos, UShort)
			Me.SubParameters = ParameterFactory.ParseAll(br, dataLen)
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			Dim PackedByte As Byte = 0
			' Masking with 3 before shifting keeps Session inside bits 7-6; a Session of 5 is
			' written as 1, so it decodes as 1.
			PackedByte = CType(PackedByte Or CType((CType(Me.Session, UShort) And 3US) << 6, Byte), Byte)
			PackedByte = CType(PackedByte Or CType((CType(Me.Reserved, UShort) And 63US) << 0, Byte), Byte)
			' Write order here must mirror the read order in ParseDataFrom, or decoding would
			' misplace every later field.
			bw.Write(PackedByte)
			bw.Write(Me.TagPopulation)
			bw.Write(Me.TagTransitTime)
			bw.Write(Me.SubParameters)
		End Sub
		''' <summary>
		''' Reserved is left out of the XML output.
		''' </summary>
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "Session", Me.Session)
			Call Misc.WriteFieldTo(xw, "TagPopulation", Me.TagPopulation)
			Call Misc.WriteFieldTo(xw, "TagTransitTime", Me.TagTransitTime)
			Call Misc.WriteFieldTo(xw, "SubParameters", Me.SubParameters)
		End Sub
	End Class
	Public Class C1G2TagInventoryStateAwareSingulationAction
		Inherits TLVParameter
		Protected Friend Const _Name As String = "C1G2TagInventoryStateAwareSingulationAction"
		Protected Friend Const _Type As UShort = 337
		Public I As C1G2TagInventoryStateAwareI
		Public S As C1G2TagInventoryStateAwareS
		Public Sub New(ByVal I As C1G2TagInventoryStateAwareI, ByVal S As C1G2TagInventoryStateAwareS)
			Me.I = I
			Me.S = S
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
				Const ByteLen As UShort =
	1	' I/S
				Return ByteLen
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		''' <summary>
		''' DataSize is not consulted; exactly one byte is read.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			Dim PackedByte As Byte
			PackedByte = br.ReadByte
			' Mod 128 strips bit 7 before the shift so only bit 6 reaches S; a byte of 192 gives I
			' = 1 and S = 1, and 64 gives I = 0 and S = 1.
			Me.I = CType((PackedByte Mod 256US) >> 7, C1G2TagInventoryStateAwareI)
			Me.S = CType((PackedByte Mod 128US) >> 6, C1G2TagInventoryStateAwareS)
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			Dim PackedByte As Byte = 0
			' And 1 limits each value to one bit, so an enum value of 2 would encode as 0.
			PackedByte = CType(PackedByte Or CType((CType(Me.I, UShort) And 1US) << 7, Byte), Byte)
			PackedByte = CType(PackedByte Or CType((CType(Me.S, UShort) And 1US) << 6, Byte), Byte)
			bw.Write(PackedByte)
		End Sub
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "I", Me.I)
			Call Misc.WriteFieldTo(xw, "S", Me.S)
		End Sub
	End Class
	''' <summary>
	''' Abstract base grouping tag-spec parameters; its protected reader constructor hands decoding
	''' to ParseFrom for derived types.
	''' </summary>
	Public MustInherit Class TagSpec
		Inherits TLVParameter
		Protected Sub New()
		End Sub
		Protected Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
	End Class
	''' <summary>
	''' Abstract base for the operation parameters below; it adds no fields, so each derived class
	''' defines its whole payload.
	''' </summary>
	Public MustInherit Class OpSpec
		Inherits TLVParameter
		Protected Sub New()
		End Sub
		Protected Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
	End Class
	''' <summary>
	''' Payload consists solely of nested parameters, so DataSize equals their combined size.
	''' </summary>
	Public Class C1G2TagSpec
		Inherits TagSpec
		Protected Friend Const _Name As String = "C1G2TagSpec"
		Protected Friend Const _Type As UShort = 338
		Public SubParameters As List(Of Parameter)
		Public Sub New()
			Me.SubParameters = New List(Of Parameter)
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
				Return SizeOf(SubParameters)
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			Dim startPos As Long = br.Position
			' Nothing is read before this, so the difference is zero and dataLen equals DataSize:
			' the whole payload goes to ParseAll.
			Dim dataLen As UShort = DataSize - CType(br.Position - startPos, UShort)
			Me.SubParameters = ParameterFactory.ParseAll(br, dataLen)
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(Me.SubParameters)
		End Sub
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "SubParameters", Me.SubParameters)
		End Sub
	End Class
	''' <summary>
	''' Packs MemoryBank (bits 7-6), Match (bit 5) and Reserved (bits 4-0) into one byte, then a
	''' 16-bit Pointer, then the mask and data bit vectors.
	''' </summary>
	Public Class C1G2TargetTag
		Inherits TLVParameter
		Protected Friend Const _Name As String = "C1G2TargetTag"
		Protected Friend Const _Type As UShort = 339
		Public MemoryBank As C1G2MemoryBank
		Public Match As Boolean
		Public Reserved As Byte
		Public Pointer As UShort
		Public TagMask As BitVector
		Public TagData As BitVector
		''' <summary>
		''' Leaves TagMask and TagData as Nothing until they are assigned.
		''' </summary>
		Public Sub New()
		End Sub
		''' <summary>
		''' Wraps each bit count and byte array in a new BitVector; the overload below takes
		''' ready-made vectors instead.
		''' </summary>
		Public Sub New(ByVal MemoryBank As C1G2MemoryBank, ByVal Match As Boolean, ByVal Pointer As UShort, ByVal MaskBitCount As UShort, ByVal TagMask() As Byte, ByVal DataBitCount As UShort, ByVal TagData() As Byte)
			Call Me.New
			Me.MemoryBank = MemoryBank
			Me.Match = Match
			Me.Pointer = Pointer
			Me.TagMask = New BitVector(MaskBitCount, TagMask)
			Me.TagData = New BitVector(DataBitCount, TagData)
		End Sub
		Public Sub New(ByVal MemoryBank As C1G2MemoryBank, ByVal Match As Boolean, ByVal Pointer As UShort, ByVal TagMask As BitVector, ByVal TagData As BitVector)
			Call Me.New
			Me.MemoryBank = MemoryBank
			Me.Match = Match
			Me.Pointer = Pointer
			Me.TagMask = TagMask
			Me.TagData = TagData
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
				Const ByteLen As UShort =
	1	+	' Reserved/MemoryBank/Match
	2		' Pointer
				' Three fixed bytes plus whatever SizeOf reports for each vector.
				Return CType(ByteLen + SizeOf(Me.TagMask) + SizeOf(Me.TagData), UShort)
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			Dim PackedByte As Byte = br.ReadByte
			' For a byte of 180 (binary 10110100): MemoryBank is 2, bit 5 is set so Match is True,
			' and Reserved is 180 Mod 32 = 20.
			Me.MemoryBank = CType((PackedByte Mod 256US) >> 6, C1G2MemoryBank)
			Me.Match = Misc.TestBit(PackedByte, 5)
			Me.Reserved = CType((PackedByte Mod 32US) >> 0, Byte)
			Me.Pointer = br.ReadUInt16
			' The mask is read before the data, matching EncodeDataInto; DataSize is not
			' consulted, so each ReadBitVector call determines how much it reads.
			Me.TagMask = br.ReadBitVector
			Me.TagData = br.ReadBitVector
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			Dim PackedByte As Byte = 0
			PackedByte = CType(PackedByte Or CType((CType(Me.MemoryBank, UShort) And 3US) << 6, Byte), Byte)
			' Match sits in bit 5, between the two-bit MemoryBank and the five-bit Reserved, and
			' the masks 3 and 31 keep the three fields from overlapping.
			Misc.SetBit(PackedByte, 5, Me.Match)
			PackedByte = CType(PackedByte Or CType((CType(Me.Reserved, UShort) And 31US) << 0, Byte), Byte)
			bw.Write(PackedByte)
			bw.Write(Me.Pointer)
			bw.Write(Me.TagMask)
			bw.Write(Me.TagData)
		End Sub
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			' MemoryBank is cast to Byte so the XML carries its numeric value; Reserved is not
			' written.
			Call Misc.WriteFieldTo(xw, "MemoryBank", CType(Me.MemoryBank, Byte))
			Call Misc.WriteFieldTo(xw, "Match", Me.Match)
			Call Misc.WriteFieldTo(xw, "Pointer", Me.Pointer)
			Call Misc.WriteFieldTo(xw, "TagMask", Me.TagMask)
			Call Misc.WriteFieldTo(xw, "TagData", Me.TagData)
		End Sub
	End Class
	''' <summary>
	''' Fixed 11-byte payload with no nested parameters: OpSpecID, AccessPassword, packed
	''' MemoryBank/Reserved byte, WordPointer, WordCount.
	''' </summary>
	Public Class C1G2Read
		Inherits OpSpec
		Protected Friend Const _Name As String = "C1G2Read"
		Protected Friend Const _Type As UShort = 341
		Public OpSpecID As UShort
		Public AccessPassword As UInteger
		Public MemoryBank As C1G2MemoryBank
		Public Reserved As Byte
		Public WordPointer As UShort
		Public WordCount As UShort
		Public Sub New()
		End Sub
		Public Sub New(ByVal OpSpecID As UShort, ByVal AccessPassword As UInteger, ByVal MemoryBank As C1G2MemoryBank, ByVal WordPointer As UShort, ByVal WordCount As UShort)
			Call Me.New
			Me.OpSpecID = OpSpecID
			Me.AccessPassword = AccessPassword
			Me.MemoryBank = MemoryBank
			Me.WordPointer = WordPointer
			Me.WordCount = WordCount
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
				' 2 + 4 + 1 + 2 + 2 = 11 bytes, independent of any field value.
				Const ByteLen As UShort =
	2	+	' OpSpecID
	4	+	' AccessPassword
	1	+	' Reserved/MemoryBank
	2	+	' WordPoitner
	2		' WordCount
				Return ByteLen
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		''' <summary>
		''' Reads in the same order EncodeDataInto writes; DataSize is not used because the layout
		''' is fixed.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			Me.OpSpecID = br.ReadUInt16
			Me.AccessPassword = br.ReadUInt32
			Dim PackedByte As Byte = br.ReadByte
			' MemoryBank takes bits 7-6 and Reserved the low six bits, the same split as in
			' C1G2SingulationControl's packed byte.
			Me.MemoryBank = CType((PackedByte Mod 256US) >> 6, C1G2MemoryBank)
			Me.Reserved = CType((PackedByte Mod 64US) >> 0, Byte)
			Me.WordPointer = br.ReadUInt16
			Me.WordCount = br.ReadUInt16
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(Me.OpSpecID)
			bw.Write(Me.AccessPassword)
			Dim PackedByte As Byte = 0
			' A MemoryBank value above 3 is masked to its low two bits, e.g. 6 encodes as 2.
			PackedByte = CType(PackedByte Or CType((CType(Me.MemoryBank, UShort) And 3US) << 6, Byte), Byte)
			PackedByte = CType(PackedByte Or CType((CType(Me.Reserved, UShort) And 63US) << 0, Byte), Byte)
			bw.Write(PackedByte)
			bw.Write(Me.WordPointer)
			bw.Write(Me.WordCount)
		End Sub
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
			Call Misc.WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
			Call Misc.WriteFieldTo(xw, "MemoryBank", CType(Me.MemoryBank, Byte))
			Call Misc.WriteFieldTo(xw, "WordPointer", Me.WordPointer)
			Call Misc.WriteFieldTo(xw, "WordCount", Me.WordCount)
		End Sub
	End Class
	''' <summary>
	''' Same leading fields as C1G2Read but without WordCount; the words to write follow as a UShort
	''' list.
	''' </summary>
	Public Class C1G2Write
		Inherits OpSpec
		Protected Friend Const _Name As String = "C1G2Write"
		Protected Friend Const _Type As UShort = 342
		Public OpSpecID As UShort
		Public AccessPassword As UInteger
		Public MemoryBank As C1G2MemoryBank
		Public Reserved As Byte
		Public WordPointer As UShort
		Public WriteData As List(Of UShort)
		Public Sub New()
			' Default list keeps WriteData from being Nothing for instances built without data.
			Me.WriteData = New List(Of UShort)
		End Sub
		Public Sub New(ByVal OpSpecID As UShort, ByVal AccessPassword As UInteger, ByVal MemoryBank As C1G2MemoryBank, ByVal WordPointer As UShort, ByVal WriteData As List(Of UShort))
			Call Me.New
			Me.OpSpecID = OpSpecID
			Me.AccessPassword = AccessPassword
			Me.MemoryBank = MemoryBank
			Me.WordPointer = WordPointer
			' Stores the caller's list itself, so later changes to that list alter what this
			' parameter encodes.
			Me.WriteData = WriteData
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
				' 2 + 4 + 1 + 2 = 9 fixed bytes, to which SizeOf adds the encoded size of the word
				' list.
				Const ByteLen As UShort =
	2	+	' OpSpecID
	4	+	' AccessPassword
	1	+	' Reserved/MemoryBank
	2		' WordPoitner
				Return CType(ByteLen + SizeOf(Me.WriteData), UShort)
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			Me.OpSpecID = br.ReadUInt16
			Me.AccessPassword = br.ReadUInt32
			Dim PackedByte As Byte = br.ReadByte
			Me.MemoryBank = CType((PackedByte Mod 256US) >> 6, C1G2MemoryBank)
			Me.Reserved = CType((PackedByte Mod 64US) >> 0, Byte)
			Me.WordPointer = br.ReadUInt16
			' ReadListOfUInt16 is called without DataSize, so that helper determines the word
			' count from the stream itself.
			Me.WriteData = br.ReadListOfUInt16()
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(Me.OpSpecID)
			bw.Write(Me.AccessPassword)
			Dim PackedByte As Byte = 0
			PackedByte = CType(PackedByte Or CType((CType(Me.MemoryBank, UShort) And 3US) << 6, Byte), Byte)
			PackedByte = CType(PackedByte Or CType((CType(Me.Reserved, UShort) And 63US) << 0, Byte), Byte)
			bw.Write(PackedByte)
			bw.Write(Me.WordPointer)
			bw.Write(Me.WriteData)
		End Sub
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
			Call Misc.WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
			Call Misc.WriteFieldTo(xw, "MemoryBank", CType(Me.MemoryBank, Byte))
			Call Misc.WriteFieldTo(xw, "WordPointer", Me.WordPointer)
			Call Misc.WriteFieldTo(xw, "WriteData", Me.WriteData, "")
		End Sub
	End Class
	''' <summary>
	''' Six-byte payload: OpSpecID then KillPassword, in that order on both read and write.
	''' </summary>
	Public Class C1G2Kill
		Inherits OpSpec
		Protected Friend Const _Name As String = "C1G2Kill"
		Protected Friend Const _Type As UShort = 343
		Public OpSpecID As UShort
		Public KillPassword As UInteger
		Public Sub New()
		End Sub
		Public Sub New(ByVal OpSpecID As UShort, ByVal KillPassword As UInteger)
			Call Me.New
			Me.OpSpecID = OpSpecID
			Me.KillPassword = KillPassword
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
				Const ByteLen As UShort =
	2	+	' OpSpecID
	4		' KillPassword
				Return ByteLen
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			Me.OpSpecID = br.ReadUInt16
			Me.KillPassword = br.ReadUInt32
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(Me.OpSpecID)
			bw.Write(Me.KillPassword)
		End Sub
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
			Call Misc.WriteFieldTo(xw, "KillPassword", Me.KillPassword)
		End Sub
	End Class
	''' <summary>
	''' Six fixed bytes (OpSpecID, AccessPassword) followed by the nested parameters in
	''' SubParameters.
	''' </summary>
	Public Class C1G2Lock
		Inherits OpSpec
		Protected Friend Const _Name As String = "C1G2Lock"
		Protected Friend Const _Type As UShort = 344
		Public OpSpecID As UShort
		Public AccessPassword As UInteger
		Public SubParameters As List(Of Parameter)
		Public Sub New()
			Me.SubParameters = New List(Of Parameter)
		End Sub
		''' <summary>
		''' Chaining to New creates the empty nested list; nested parameters are added to it
		''' afterwards.
		''' </summary>
		Public Sub New(ByVal OpSpecID As UShort, ByVal AccessPassword As UInteger)
			Call Me.New
			Me.OpSpecID = OpSpecID
			Me.AccessPassword = AccessPassword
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
				Const ByteLen As UShort =
	2	+	' OpSpecID
	4		' AccessPassword
				Return CType(ByteLen + SizeOf(SubParameters), UShort)
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			Dim startPos As Long = br.Position
			Me.OpSpecID = br.ReadUInt16
			Me.AccessPassword = br.ReadUInt32
			' The six fixed bytes are subtracted and the rest goes to ParseAll; e.g. a DataSize of
			' 16 leaves 10 bytes of nested parameters.
			Dim dataLen As UShort = DataSize - CType(br.Position - startPos, UShort)
			Me.SubParameters = ParameterFactory.ParseAll(br, dataLen)
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(Me.OpSpecID)
			bw.Write(Me.AccessPassword)
			bw.Write(Me.SubParameters)
		End Sub
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
			Call Misc.WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
			Call Misc.WriteFieldTo(xw, "SubParameters", Me.SubParameters)
		End Sub
	End Class
	''' <summary>
	''' Two-byte payload with one whole byte each for Privilege and DataField, with no bit packing.
	''' </summary>
	Public Class C1G2LockPayload
		Inherits OpSpec
		Protected Friend Const _Name As String = "C1G2LockPayload"
		Protected Friend Const _Type As UShort = 345
		Public Privilege As C1G2LockPrivilege
		Public DataField As C1G2LockDataField
		Public Sub New()
		End Sub
		Public Sub New(ByVal Privilege As C1G2LockPrivilege, ByVal DataField As C1G2LockDataField)
			Call Me.New
			Me.Privilege = Privilege
			Me.DataField = DataField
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
				Const ByteLen As UShort =
	1	+	' Privilege
	1		' DataField
				Return ByteLen
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			' Each byte is cast straight to its enum, so values with no named member pass through
			' unchanged.
			Me.Privilege = CType(br.ReadByte, C1G2LockPrivilege)
			Me.DataField = CType(br.ReadByte, C1G2LockDataField)
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(CType(Me.Privilege, Byte))
			bw.Write(CType(Me.DataField, Byte))
		End Sub
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "Privilege", Me.Privilege)
			Call Misc.WriteFieldTo(xw, "DataField", Me.DataField)
		End Sub
	End Class
	''' <summary>
	''' Same 11-byte layout and field order as C1G2Read; only the type number and name differ.
	''' </summary>
	Public Class C1G2BlockErase
		Inherits OpSpec
		Protected Friend Const _Name As String = "C1G2BlockErase"
		Protected Friend Const _Type As UShort = 346
		Public OpSpecID As UShort
		Public AccessPassword As UInteger
		Public MemoryBank As C1G2MemoryBank
		Public Reserved As Byte
		Public WordPointer As UShort
		Public WordCount As UShort
		Public Sub New()
		End Sub
		Public Sub New(ByVal OpSpecID As UShort, ByVal AccessPassword As UInteger, ByVal MemoryBank As C1G2MemoryBank, ByVal WordPointer As UShort, ByVal WordCount As UShort)
			Call Me.New
			Me.OpSpecID = OpSpecID
			Me.AccessPassword = AccessPassword
			Me.MemoryBank = MemoryBank
			Me.WordPointer = WordPointer
			Me.WordCount = WordCount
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
				Const ByteLen As UShort =
	2	+	' OpSpecID
	4	+	' AccessPassword
	1	+	' Reserved/MemoryBank
	2	+	' WordPoitner
	2		' WordCount
				Return ByteLen
			End Get
		End Property
		Protected Friend Sub New(ByVal br As BinaryReader)
			Call Me.ParseFrom(br)
		End Sub
		''' <summary>
		''' Reads fields in exactly the order EncodeDataInto writes them; DataSize is not consulted.
		''' </summary>
		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
			Me.OpSpecID = br.ReadUInt16
			Me.AccessPassword = br.ReadUInt32
			Dim PackedByte As Byte = br.ReadByte
			Me.MemoryBank = CType((PackedByte Mod 256US) >> 6, C1G2MemoryBank)
			Me.Reserved = CType((PackedByte Mod 64US) >> 0, Byte)
			Me.WordPointer = br.ReadUInt16
			Me.WordCount = br.ReadUInt16
		End Sub
		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
			bw.Write(Me.OpSpecID)
			bw.Write(Me.AccessPassword)
			Dim PackedByte As Byte = 0
			PackedByte = CType(PackedByte Or CType((CType(Me.MemoryBank, UShort) And 3US) << 6, Byte), Byte)
			PackedByte = CType(PackedByte Or CType((CType(Me.Reserved, UShort) And 63US) << 0, Byte), Byte)
			bw.Write(PackedByte)
			bw.Write(Me.WordPointer)
			bw.Write(Me.WordCount)
		End Sub
		''' <summary>
		''' Reserved is omitted from the XML, as in C1G2Read.
		''' </summary>
		Protected Overrides Sub WriteFieldsTo(ByVal xw As Xml.XmlWriter)
			Call Misc.WriteFieldTo(xw, "OpSpecID", Me.OpSpecID)
			Call Misc.WriteFieldTo(xw, "AccessPassword", Me.AccessPassword)
			Call Misc.WriteFieldTo(xw, "MemoryBank", CType(Me.MemoryBank, Byte))
			Call Misc.WriteFieldTo(xw, "WordPointer", Me.WordPointer)
			Call Misc.WriteFieldTo(xw, "WordCount", Me.WordCount)
		End Sub
	End Class
End Namespace
