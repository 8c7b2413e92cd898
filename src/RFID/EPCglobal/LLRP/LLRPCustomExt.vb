' Reads, writes and XML-dumps LLRP TLV parameters: an abstract base for vendor-specific custom
' parameters, plus the C1G2 parameters for capabilities, RF mode table, inventory command, filter,
' tag mask, filter actions and RF control. Each concrete class pairs a ParseDataFrom that reads
' its fields from a BinaryReader in wire order with an EncodeDataInto that writes the same fields
' in the same order. A WriteFieldsTo emits those fields as XML, and DataSize has to equal the byte
' count EncodeDataInto produces. Fields narrower than a byte share one packed byte, split with
' shifts and masks on parse and rebuilt the same way on encode. Parameters holding nested lists
' pass the remaining data bytes to ParameterFactory.ParseAll and write the list back whole.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    ''' <summary>
    ''' Vendor-specific parameter. Every instance shares type 1023, and its data is a 4-byte vendor
    ''' identifier, then a 4-byte subtype, then whatever the subclass encodes. Subclasses supply the
    ''' identifiers, the custom-data codec and the extra XML fields; the base wraps them in that
    ''' fixed prefix.
    ''' </summary>
    Public MustInherit Class CustomParameter
        Inherits TLVParameter
        ''' <summary>
        ''' 1023 is the largest value a 10-bit type field can hold. Because all custom parameters
        ''' share it, only VendorIdentifier and ParameterSubtype tell them apart.
        ''' </summary>
        Protected Friend Const _Type As UShort = 1023 ' 10 bits
        Public MustOverride ReadOnly Property VendorIdentifier() As UInt32
        Public MustOverride ReadOnly Property ParameterSubtype() As UInt32
        Public MustOverride ReadOnly Property CustomDataSize() As UInt16
        Public MustOverride ReadOnly Property VendorName() As String
        Public MustOverride ReadOnly Property [Namespace]() As String
        ''' <summary>
        ''' Counterpart of EncodeCustomDataInto: it must read the custom fields in exactly the order
        ''' that method writes them, or later fields shift.
        ''' </summary>
        Protected MustOverride Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt16)
        Protected MustOverride Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        Protected MustOverride Sub WriteCustomFieldsTo(ByVal xw As System.Xml.XmlWriter)
        Public Sub New()
        End Sub
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property
        ''' <summary>
        ''' 8 covers the VendorIdentifier and ParameterSubtype UInt32s that EncodeDataInto writes
        ''' before the custom data. For example, a subclass with CustomDataSize 6 reports 14.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 8 + CustomDataSize
            End Get
        End Property
        ''' <summary>
        ''' Reads the identifiers without consuming them. It skips the two 16-bit header words,
        ''' reads vendor and subtype, then seeks back to StartPosition. A caller can therefore pick
        ''' a matching subclass first and still parse the parameter from its header.
        ''' </summary>
        Public Shared Sub PeekParameterInfo(ByVal br As BinaryReader, ByRef VendorIdentifier As UInt32, ByRef ParameterSubtype As UInt32)
            ' 12 is 2 + 2 bytes of header words plus the 4-byte vendor identifier and the 4-byte
            ' subtype.
            If br.BytesRemaining < 12 Then
                Throw New Exception("Need at least 12 bytes to parse custom parameter TV identifier and subtype")
            End If
            Dim StartPosition As Int64 = br.Position
            br.ReadUInt16()
            br.ReadUInt16()
            VendorIdentifier = br.ReadUInt32()
            ParameterSubtype = br.ReadUInt32()
            ' Without this rewind, a parse that starts here would begin 12 bytes into the
            ' parameter and misread every field.
            br.Position = StartPosition
        End Sub
        Public Overrides Function ToString() As String
            Return MyBase.ToString() + String.Format(" [VendorIdentifier={0} ParameterSubtype={1}]", VendorIdentifier, ParameterSubtype)
        End Function
        ''' <summary>
        ''' Shared helper so subclasses can read an embedded EPCData from the same reader, advancing
        ''' it past that data.
        ''' </summary>
        Protected Shared Function ParseEPCData(ByVal br As BinaryReader) As EPCData
            Return New EPCData(br)
        End Function

        ''' <summary>
        ''' Vendor, subtype, then custom data is the byte order PeekParameterInfo relies on when it
        ''' reads the identifiers just after the header.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(VendorIdentifier)
            bw.Write(ParameterSubtype)
            EncodeCustomDataInto(bw)
        End Sub
        ''' <summary>
        ''' The base fields come first so every custom parameter's XML starts with its identifying
        ''' pair before the subclass fields.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "VendorIdentifier", VendorIdentifier)
            Misc.WriteFieldTo(xw, "ParameterSubtype", ParameterSubtype)
            WriteCustomFieldsTo(xw)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public MustInherit Class AirProtocolLLRPCapabilities
        Inherits TLVParameter
        ''' <summary>
        ''' Protected constructors: only subclasses can create these. The reader overload fills the
        ''' object by calling the inherited ParseFrom.
        ''' </summary>
        Protected Sub New()
        End Sub
        Protected Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public MustInherit Class UHFRFModeTable
        Inherits TLVParameter
        Protected Sub New()
        End Sub
        Protected Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public MustInherit Class AirProtocolInventoryCommandSettings
        Inherits TLVParameter
        Protected Sub New()
        End Sub
        Protected Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2LLRPCapabilities
        Inherits AirProtocolLLRPCapabilities
        Protected Friend Const _Name As String = "C1G2LLRPCapabilities"
        Protected Friend Const _Type As UShort = 327 ' 10 bits
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        ''' <summary>
        ''' The value has to fit the 10-bit type field.
        ''' </summary>
        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property
        ''' <summary>
        ''' 3 bytes: one packed flag byte plus the 2-byte MaxNumSelectFiltersPerQuery.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 3
            End Get
        End Property
        Public CanSupportBlockErase As Boolean ' bool, 1 bit
        Public CanSupportBlockWrite As Boolean ' bool, 1 bit
        ''' <summary>
        ''' Kept so the low 6 bits of the flag byte go back out unchanged on encode; WriteFieldsTo
        ''' leaves it out of the XML.
        ''' </summary>
        Public Reserved As Byte ' 6 bits, reserved
        Public MaxNumSelectFiltersPerQuery As UInt16 ' unsignedShort
        Public Sub New()
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Bit 7 is block erase, bit 6 block write, and bits 0–5 are reserved. For example,
            ' 0xC3 gives erase True, write True and Reserved 3.
            Dim b As Byte = br.ReadByte()
            CanSupportBlockErase = Misc.TestBit(b, 7)
            CanSupportBlockWrite = Misc.TestBit(b, 6)
            Reserved = b >> 0 And 63
            MaxNumSelectFiltersPerQuery = br.ReadUInt16()
        End Sub
        ''' <summary>Encode the parameter content into the byte array.</summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            Dim b As Byte = 0
            Misc.SetBit(b, 7, CanSupportBlockErase)
            Misc.SetBit(b, 6, CanSupportBlockWrite)
            ' The mask with 63 keeps Reserved out of the two flag bits set above. For example,
            ' Reserved 0x45 contributes only 0x05.
            b = b Or ((Reserved And 63) << 0)
            bw.Write(b)
            bw.Write(MaxNumSelectFiltersPerQuery)
        End Sub
        ''' <summary>Write fields specific to this parameter to the XML.</summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "CanSupportBlockErase", CanSupportBlockErase)
            Misc.WriteFieldTo(xw, "CanSupportBlockWrite", CanSupportBlockWrite)
            Misc.WriteFieldTo(xw, "MaxNumSelectFiltersPerQuery", MaxNumSelectFiltersPerQuery)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2UHFRFModeTable
        Inherits UHFRFModeTable
        Protected Friend Const _Name As String = "C1G2UHFRFModeTable"
        Protected Friend Const _Type As UShort = 328 ' 10 bits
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
                ' There are no fixed fields; the data length is just the summed encoded size of
                ' the sub-parameter list.
                Return Misc.SizeOf(Of Parameter)(SubParameters)
            End Get
        End Property
        ''' <summary>
        ''' Typed as the Parameter base, so the list holds whatever ParameterFactory produced.
        ''' </summary>
        Public SubParameters As List(Of Parameter) ' Zero or more parameters
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub
        ''' <summary>
        ''' The list is not created here; ParseDataFrom assigns the one ParseAll returns.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim StartPosition As Int64 = br.Position
            ' Nothing has been read since StartPosition, so the subtraction is zero and all
            ' DataSize bytes go to the sub-parameters.
            Dim SubParametersSize As UInt16 = (DataSize - CType((br.Position - StartPosition), UInt16))
            SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)
        End Sub
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2UHFRFModeTableEntry
        Inherits TLVParameter
        Protected Friend Const _Name As String = "C1G2UHFRFModeTableEntry"
        Protected Friend Const _Type As UShort = 329 ' 10 bits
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
                ' 28 = 4 (ModeIdentifier) + 1 (flag byte) + 3 single-byte enums (M, forward-link
                ' modulation, spectral mask) + 5 × 4 (the UInt32 values).
                Return 28
            End Get
        End Property
        Public ModeIdentifier As UInt32 ' unsignedInt
        ''' <summary>
        ''' DRValue and EPCHAGTCConformance share one byte, at bits 7 and 6, with Reserved in bits
        ''' 0–5.
        ''' </summary>
        Public DRValue As C1G2DRValue ' 1 bit
        Public EPCHAGTCConformance As Byte ' 1 bit
        Public Reserved As Byte ' 6 bits, reserved
        Public MValue As C1G2MValue ' unsignedByte
        Public ForwardLinkModulation As C1G2ForwardLinkModulation ' unsignedByte
        Public SpectralMaskIndicator As C1G2SpectralMaskIndicator ' unsignedByte
        Public BDRValue As UInt32 ' unsignedInt
        Public PIEValue As UInt32 ' unsignedInt
        Public MinTariValue As UInt32 ' unsignedInt
        Public MaxTariValue As UInt32 ' unsignedInt
        Public StepTariValue As UInt32 ' unsignedInt
        Public Sub New()
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ModeIdentifier = br.ReadUInt32()
            ' For example, 0x80 gives DRValue 1, conformance 0, Reserved 0; 0x41 gives DRValue 0,
            ' conformance 1, Reserved 1.
            Dim b As Byte = br.ReadByte()
            ' Assigning an Integer result to an enum field here relies on implicit narrowing,
            ' which compiles only with Option Strict Off.
            DRValue = b >> 7 And 1
            EPCHAGTCConformance = b >> 6 And 1
            Reserved = b >> 0 And 63
            MValue = br.ReadByte()
            ForwardLinkModulation = br.ReadByte()
            SpectralMaskIndicator = br.ReadByte()
            BDRValue = br.ReadUInt32()
            PIEValue = br.ReadUInt32()
            MinTariValue = br.ReadUInt32()
            MaxTariValue = br.ReadUInt32()
            StepTariValue = br.ReadUInt32()
        End Sub
        ''' <summary>Encode the parameter content into the byte array.</summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' The write order must match ParseDataFrom field for field; together the writes total
            ' the 28 bytes DataSize reports.
            bw.Write(ModeIdentifier)
            Dim b As Byte = 0
            ' The And 1 keeps any larger enum value from reaching bits below 7.
            b = b Or ((CByte(DRValue) And 1) << 7)
            b = b Or ((EPCHAGTCConformance And 1) << 6)
            b = b Or ((Reserved And 63) << 0)
            bw.Write(b)
            ' CByte selects the Write(Byte) overload, so each enum takes one byte on the wire
            ' whatever its underlying type.
            bw.Write(CByte(MValue))
            bw.Write(CByte(ForwardLinkModulation))
            bw.Write(CByte(SpectralMaskIndicator))
            bw.Write(BDRValue)
            bw.Write(PIEValue)
            bw.Write(MinTariValue)
            bw.Write(MaxTariValue)
            bw.Write(StepTariValue)
        End Sub
        ''' <summary>Write fields specific to this parameter to the XML.</summary>
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "ModeIdentifier", ModeIdentifier)
            Misc.WriteFieldTo(xw, "DRValue", DRValue)
            Misc.WriteFieldTo(xw, "EPCHAGTCConformance", EPCHAGTCConformance)
            Misc.WriteFieldTo(xw, "MValue", MValue)
            Misc.WriteFieldTo(xw, "ForwardLinkModulation", ForwardLinkModulation)
            Misc.WriteFieldTo(xw, "SpectralMaskIndicator", SpectralMaskIndicator)
            Misc.WriteFieldTo(xw, "BDRValue", BDRValue)
            Misc.WriteFieldTo(xw, "PIEValue", PIEValue)
            Misc.WriteFieldTo(xw, "MinTariValue", MinTariValue)
            Misc.WriteFieldTo(xw, "MaxTariValue", MaxTariValue)
            Misc.WriteFieldTo(xw, "StepTariValue", StepTariValue)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2InventoryCommand
        Inherits AirProtocolInventoryCommandSettings
        Protected Friend Const _Name As String = "C1G2InventoryCommand"
        Protected Friend Const _Type As UShort = 330 ' 10 bits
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
        ''' <summary>
        ''' One packed flag byte, then the encoded sub-parameters.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 1 + Misc.SizeOf(Of Parameter)(SubParameters)
            End Get
        End Property
        Public TagInventoryStateAware As Boolean ' bool, 1 bit
        ''' <summary>
        ''' The low 7 bits of the flag byte, stored only so they can be re-encoded as read.
        ''' </summary>
        Public Reserved As Byte ' 7 bits, reserved
        Public SubParameters As List(Of Parameter) ' Zero or more parameters
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub
        ''' <summary>
        ''' Chaining to Me.New() creates the SubParameters list before the flag is set, so callers
        ''' can add to it right away.
        ''' </summary>
        Public Sub New(ByVal TagInventoryStateAware As Boolean)
            Me.New()
            Me.TagInventoryStateAware = TagInventoryStateAware
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Marks the start of the data so the bytes used by the flag byte can be measured
            ' below.
            Dim StartPosition As Int64 = br.Position
            Dim b As Byte = br.ReadByte()
            TagInventoryStateAware = Misc.TestBit(b, 7)
            Reserved = b >> 0 And 127
            ' The flag byte used 1 byte, so the sub-parameters get the rest. For example, DataSize
            ' 25 leaves 24 bytes for ParseAll.
            Dim SubParametersSize As UInt16 = (DataSize - CType((br.Position - StartPosition), UInt16))
            SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)
        End Sub
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            Dim b As Byte = 0
            ' TagInventoryStateAware goes in bit 7, matching the TestBit(b, 7) read in
            ' ParseDataFrom.
            Misc.SetBit(b, 7, TagInventoryStateAware)
            b = b Or ((Reserved And 127) << 0)
            bw.Write(b)
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "TagInventoryStateAware", TagInventoryStateAware)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2Filter
        Inherits TLVParameter
        Protected Friend Const _Name As String = "C1G2Filter"
        Protected Friend Const _Type As UShort = 331 ' 10 bits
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
                ' One byte for the packed truncate action, plus the encoded sub-parameters.
                Return 1 + Misc.SizeOf(Of Parameter)(SubParameters)
            End Get
        End Property
        ''' <summary>The truncate action.</summary>
        Public TruncateAction As C1G2TruncateAction ' 2 bits
        ''' <summary>Reserved.</summary>
        Public Reserved As Byte ' 6 bits, reserved
        Public SubParameters As List(Of Parameter) ' One or more parameters
        ''' <summary>
        ''' The parameterless form sets Do_Not_Truncate and an empty list, so an unset filter
        ''' encodes with that action.
        ''' </summary>
        Public Sub New()
            TruncateAction = C1G2TruncateAction.Do_Not_Truncate
            SubParameters = New List(Of Parameter)
        End Sub
        Public Sub New(ByVal TruncateAction As C1G2TruncateAction)
            ' Reuses the defaults above, including the new list, then replaces only the action.
            Me.New()
            Me.TruncateAction = TruncateAction
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim StartPosition As Int64 = br.Position
            Dim b As Byte = br.ReadByte()
            ' TruncateAction comes from the top two bits. For example, 0x80 shifted right 6 gives
            ' 2, and 0xC0 gives 3.
            TruncateAction = b >> 6 And 3
            Reserved = b >> 0 And 63
            ' The subtraction removes the one flag byte, as in C1G2InventoryCommand.
            Dim SubParametersSize As UInt16 = (DataSize - CType((br.Position - StartPosition), UInt16))
            SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)
        End Sub
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            Dim b As Byte = 0
            ' Mirrors the parse: action value 2 becomes 0x80 and value 3 becomes 0xC0; the And 3
            ' drops higher bits.
            b = b Or ((CType(TruncateAction, Byte) And 3) << 6)
            b = b Or ((Reserved And 63) << 0)
            bw.Write(b)
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "TruncateAction", TruncateAction)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2TagInventoryMask
        Inherits TLVParameter
        Protected Friend Const _Name As String = "C1G2TagInventoryMask"
        Protected Friend Const _Type As UShort = 332 ' 10 bits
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
                ' 3 bytes for the packed memory-bank byte and the 2-byte Pointer, plus the bit
                ' vector's own encoded size.
                Return 3 + Misc.SizeOf(TagMask)
            End Get
        End Property
        Public MemoryBank As C1G2MemoryBank ' 2 bits
        Public Reserved As Byte ' 6 bits, reserved
        Public Pointer As UInt16 ' unsignedShort
        Public TagMask As BitVector ' bit vector
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The bit count is passed apart from the byte array, so a mask can end inside a byte, for
        ''' example 12 bits carried in 2 bytes.
        ''' </summary>
        Public Sub New(ByVal MemoryBank As C1G2MemoryBank, ByVal Pointer As UInt16, ByVal MaskBitCount As UInt16, ByVal TagMask() As Byte)
            Me.New()
            Me.MemoryBank = MemoryBank
            Me.Pointer = Pointer
            Me.TagMask = New BitVector(MaskBitCount, TagMask)
        End Sub
        Public Sub New(ByVal MemoryBank As C1G2MemoryBank, ByVal Pointer As UInt16, ByVal TagMask As BitVector)
            Me.New()
            Me.MemoryBank = MemoryBank
            Me.Pointer = Pointer
            Me.TagMask = TagMask
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            Dim b As Byte = br.ReadByte()
            ' MemoryBank takes the top two bits of the first byte, and bits 0–5 are reserved.
            MemoryBank = b >> 6 And 3
            Reserved = b >> 0 And 63
            Pointer = br.ReadUInt16()
            ' The mask's length comes from the bit-vector encoding itself; the DataSize argument
            ' is not used to bound it.
            TagMask = br.ReadBitVector()
        End Sub
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            Dim b As Byte = 0
            b = b Or ((CType(MemoryBank, Byte) And 3) << 6)
            b = b Or ((Reserved And 63) << 0)
            bw.Write(b)
            bw.Write(Pointer)
            bw.Write(TagMask)
        End Sub
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' MemoryBank is written as its numeric byte value, whereas C1G2Filter passes its enum
            ' field straight through.
            Misc.WriteFieldTo(xw, "MemoryBank", CByte(MemoryBank))
            Misc.WriteFieldTo(xw, "Pointer", Pointer)
            Misc.WriteFieldTo(xw, "TagMask", TagMask)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2TagInventoryStateAwareFilterAction
        Inherits TLVParameter
        Protected Friend Const _Name As String = "C1G2TagInventoryStateAwareFilterAction"
        Protected Friend Const _Type As UShort = 333 ' 10 bits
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
        ''' <summary>
        ''' One byte each for Target and Action, in that order.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt16
            Get
                Return 2
            End Get
        End Property
        Public Target As C1G2StateAwareTarget ' unsignedByte
        Public Action As C1G2StateAwareAction ' unsignedByte
        Public Sub New()
        End Sub
        Public Sub New(ByVal Target As C1G2StateAwareTarget, ByVal Action As C1G2StateAwareAction)
            Me.New()
            Me.Target = Target
            Me.Action = Action
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Each enum is filled from a single byte through implicit conversion, and
            ' EncodeDataInto writes each back as one byte with CByte.
            Target = br.ReadByte()
            Action = br.ReadByte()
        End Sub
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(CByte(Target))
            bw.Write(CByte(Action))
        End Sub
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "Target", Target)
            Misc.WriteFieldTo(xw, "Action", Action)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2TagInventoryStateUnawareFilterAction
        Inherits TLVParameter
        Protected Friend Const _Name As String = "C1G2TagInventoryStateUnawareFilterAction"
        Protected Friend Const _Type As UShort = 334 ' 10 bits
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
                ' The whole data is the single action byte.
                Return 1
            End Get
        End Property
        Public Action As C1G2StateUnawareAction ' unsignedByte
        Public Sub New()
        End Sub
        Public Sub New(ByVal Action As C1G2StateUnawareAction)
            Me.New()
            Me.Action = Action
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ' Reads exactly the one byte DataSize promises; the DataSize argument is not checked.
            Action = br.ReadByte()
        End Sub
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(CByte(Action))
        End Sub
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "Action", Action)
        End Sub
    End Class
End Namespace


Namespace RFID.EPCglobal.LLRP
    Partial Public Class C1G2RFControl
        Inherits TLVParameter
        Protected Friend Const _Name As String = "C1G2RFControl"
        Protected Friend Const _Type As UShort = 335 ' 10 bits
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
                ' 4 bytes: ModeIndex and Tari, two UInt16 values.
                Return 4
            End Get
        End Property
        Public ModeIndex As UInt16 ' unsignedShort
        Public Tari As UInt16 ' unsignedShort
        Public Sub New()
        End Sub
        Public Sub New(ByVal ModeIndex As UInt16, ByVal Tari As UInt16)
            Me.New()
            Me.ModeIndex = ModeIndex
            Me.Tari = Tari
        End Sub
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt16)
            ModeIndex = br.ReadUInt16()
            Tari = br.ReadUInt16()
        End Sub
        ''' <summary>
        ''' ModeIndex is written before Tari, the same order ParseDataFrom reads them.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ModeIndex)
            bw.Write(Tari)
        End Sub
        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "ModeIndex", ModeIndex)
            Misc.WriteFieldTo(xw, "Tari", Tari)
        End Sub
    End Class
End Namespace
