' Defines the Gen2 (C1G2) parameter classes and the fallback classes for unrecognized parameters,
' each mapping public fields to and from a binary body. Every concrete class pairs a constant name
' and type number with a DataSize, a ParseDataFrom that reads fields from a BinaryReader, an
' EncodeDataInto that writes them back in the same order, and a WriteFieldsTo that emits them as
' XML. Reader constructors hand the stream to the base-class ParseFrom, and ParseDataFrom receives
' the body length as DataSize. The read order, the write order and DataSize must agree field for
' field. Four abstract bases group the classes by role and by TLV or TV encoding.
Imports RenleTro.Utility

Namespace RFID.EPCglobal.LLRP

#Region "Abstract Class Declarations"
''' <summary>
''' Abstract base for EPC memory selectors, encoded as a TLV parameter. The concrete selector below
''' calls ParseFrom from its own reader constructor rather than chaining to this one.
''' </summary>
Public MustInherit Class AirProtocolSpecificEPCMemorySelector
  Inherits TLVParameter
  Protected Sub New()
  End Sub
  ''' <summary>
  ''' Parses at construction so that a subclass can be built straight from a stream; the
  ''' parameterless constructor leaves every field at its default.
  ''' </summary>
  Protected Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
End Class
''' <summary>
''' Abstract base for per-tag data parameters, which use the TV encoding. Their bodies have a fixed
''' size, so each subclass returns a constant DataSize.
''' </summary>
Public MustInherit Class AirProtocolTagData
  Inherits TVParameter
  Protected Sub New()
  End Sub
  Protected Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
End Class
''' <summary>
''' Abstract base for singulation statistics. Like AirProtocolTagData it uses the fixed-size TV
''' encoding.
''' </summary>
Public MustInherit Class AirProtocolSingulationDetails
  Inherits TVParameter
  Protected Sub New()
  End Sub
  Protected Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
End Class
''' <summary>
''' Abstract base for the per-operation result parameters further down, all of which are TLV-encoded
''' and begin their body with a result byte and an OpSpecID.
''' </summary>
Public MustInherit Class OpSpecResult
  Inherits TLVParameter
  Protected Sub New()
  End Sub
  Protected Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
End Class
#End Region

#Region "Classes"

#Region "Gen2 Class and Mfg. Specific"
''' <summary>
''' Block-write operation. The body is OpSpecID, AccessPassword, one packed byte holding the memory
''' bank and six reserved bits, WordPointer, and then the word list.
''' </summary>
Public Class C1G2BlockWrite
  Inherits OpSpec
  Protected Friend Const _Name As String = "C1G2BlockWrite"
  Protected Friend Const _Type As UInt16 = 347
  Public OpSpecID As UInt16
  Public AccessPassword As UInt32
  Public MemoryBank As C1G2MemoryBank
  ''' <summary>
  ''' Only the low six bits are kept. Both parsing and encoding mask this field with &amp;H3F.
  ''' </summary>
  Public Reserved As Byte ' 6 bits
  Public WordPointer As UInt16
  ''' <summary>
  ''' Created empty by the parameterless constructor, so DataSize and encoding work before any words
  ''' are added.
  ''' </summary>
  Public WriteData As List(Of UInt16)
  Public Sub New()
    WriteData = New List(Of UInt16)
  End Sub
  Public Sub New(ByVal OpSpecID As UInt16,
                  AccessPassword As UInt32,
                  MemoryBank As C1G2MemoryBank,
                  WordPointer As UInt16,
                  WordCount As UInt16,
                  WriteData As List(Of UInt16))
    ' Runs the parameterless constructor first. WriteData is then replaced by the caller's list,
    ' which is stored as the same reference, not copied.
    Me.New
    Me.OpSpecID = OpSpecID
    Me.AccessPassword = AccessPassword
    Me.MemoryBank = MemoryBank
    Me.WordPointer = WordPointer
    Me.WriteData = WriteData
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      ' The 9 fixed bytes are 2 for OpSpecID, 4 for AccessPassword, 1 for the packed bank byte and
      ' 2 for WordPointer. Misc.SizeOf supplies the encoded size of the word list on top of that.
      Return CType(9 + Misc.SizeOf(WriteData), UInt16)
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    OpSpecID = br.ReadUInt16()
    AccessPassword = br.ReadUInt32()
    ' One byte carries two fields. The top two bits hold the memory bank and the low six bits hold
    ' Reserved.
    Dim b As Byte = br.ReadByte()
    ' Example: a byte of &HC5 (11000101) yields MemoryBank 3 here and Reserved 5 on the next line.
    MemoryBank = CType((b >> 6) And &H3, C1G2MemoryBank)
    Reserved = CType((b >> 0) And &H3F, Byte)
    WordPointer = br.ReadUInt16()
    WriteData = br.ReadListOfUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(OpSpecID)
    bw.Write(AccessPassword)
    Dim b As Byte = &H0
    ' The bank is masked to two bits before the shift, so an out-of-range enum value cannot spill
    ' into other bits. Example: MemoryBank 2 becomes &H80.
    b = b Or CType((MemoryBank And &H3) << 6, Byte)
    b = b Or CType((Reserved And &H3F) << 0, Byte)
    bw.Write(b)
    bw.Write(WordPointer)
    ' Must stay the list overload that matches ReadListOfUInt16 in ParseDataFrom, or a parsed
    ' message will not re-encode to the same bytes.
    bw.Write(WriteData)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "OpSpecID", CObj(OpSpecID))
    Misc.WriteFieldTo(xw, "AccessPassword", CObj(AccessPassword))
    ' The bank is converted to a byte, so the XML shows its number rather than the enum name.
    Misc.WriteFieldTo(xw, "MemoryBank", CObj(CByte(MemoryBank)))
    Misc.WriteFieldTo(xw, "WordPointer", CObj(WordPointer))
    Misc.WriteFieldTo(xw, "WriteData", WriteData, "")
  End Sub
End Class

''' <summary>
''' Selects which extra Gen2 memory is reported. The whole body is one byte: bit 7 enables the CRC,
''' bit 6 enables the PC bits, and the low six bits are reserved.
''' </summary>
Public Class C1G2EPCMemorySelector
  Inherits AirProtocolSpecificEPCMemorySelector
  Protected Friend Const _Name As String = "C1G2EPCMemorySelector"
  Protected Friend Const _Type As UInt16 = 348
  Public EnableCRC As Boolean
  Public EnablePCBits As Boolean
  Public Reserved As Byte ' 6 bits
  Public Sub New()
  End Sub
  Public Sub New(EnableCRC As Boolean, EnablePCBits As Boolean)
    Me.New
    Me.EnableCRC = EnableCRC
    Me.EnablePCBits = EnablePCBits
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      ' The fixed single flags byte.
      Return 1
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    Dim b As Byte = br.ReadByte()
    ' Bits 7 and 6 are the two positions left free by the &H3F reserved mask used on the line
    ' after next.
    EnableCRC = Misc.TestBit(b, 7)
    EnablePCBits = Misc.TestBit(b, 6)
    Reserved = CType((b >> 0) And &H3F, Byte)
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    ' Starts from zero so that every bit not set by the calls below, or by Reserved, encodes as 0.
    Dim b As Byte = &H0
    Misc.SetBit(b, 7, EnableCRC)
    Misc.SetBit(b, 6, EnablePCBits)
    b = b Or CType((Reserved And &H3F) << 0, Byte)
    bw.Write(b)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "EnableCRC", EnableCRC)
    Misc.WriteFieldTo(xw, "EnablePCBits", EnablePCBits)
  End Sub
End Class

''' <summary>
''' Holds a tag's 16-bit PC word as a TV parameter whose body is exactly those two bytes.
''' </summary>
Public Class C1G2PC
  Inherits AirProtocolTagData
  Protected Friend Const _Name As String = "C1G2PC"
  Protected Friend Const _Type As UInt16 = 12
  Public PCBits As UInt16
  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      Return 2
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    PCBits = br.ReadUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(PCBits)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "PCBits", CObj(PCBits))
  End Sub
End Class

''' <summary>
''' Holds a tag's 16-bit CRC as a TV parameter whose body is exactly those two bytes.
''' </summary>
Public Class C1G2CRC
  Inherits AirProtocolTagData
  Protected Friend Const _Name As String = "C1G2CRC"
  Protected Friend Const _Type As UInt16 = 11
  Public CRC As UInt16
  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      Return 2
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    CRC = br.ReadUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(CRC)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "CRC", CObj(CRC))
  End Sub
End Class

''' <summary>
''' Counts of collision and empty slots. The body is two 16-bit values in that order, 4 bytes in
''' all.
''' </summary>
Public Class C1G2SingulationDetails
  Inherits AirProtocolSingulationDetails
  Protected Friend Const _Name As String = "C1G2SingulationDetails"
  Protected Friend Const _Type As UInt16 = 18
  Public NumCollisionSlots As UInt16
  Public NumEmptySlots As UInt16
  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      Return 4
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    NumCollisionSlots = br.ReadUInt16()
    NumEmptySlots = br.ReadUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(NumCollisionSlots)
    bw.Write(NumEmptySlots)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "NumCollisionSlots", CObj(NumCollisionSlots))
    Misc.WriteFieldTo(xw, "NumEmptySlots", CObj(NumEmptySlots))
  End Sub
End Class

''' <summary>
''' Result of a Gen2 read. The body is a result byte, the OpSpecID and the words read.
''' </summary>
Public Class C1G2ReadOpSpecResult
  Inherits OpSpecResult
  Protected Friend Const _Name As String = "C1G2ReadOpSpecResult"
  Protected Friend Const _Type As UInt16 = 349
  Public Result As C1G2ReadResultType
  Public OpSpecID As UInt16
  Public ReadData As List(Of UInt16)
  Public Sub New()
    ' Starts empty so that DataSize and ReadDataHexString never dereference a null list on a fresh
    ' instance.
    ReadData = New List(Of UInt16)
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      ' The 3 fixed bytes are 1 for the result code and 2 for OpSpecID. The encoded size of the
      ' word list is added on top.
      Return CType(3 + Misc.SizeOf(ReadData), UInt16)
    End Get
  End Property
  Public ReadOnly Property ReadDataHexString As String
    Get
      ' Copies the words to an array and passes it to ArrayEx.AsString with both extra arguments
      ' as empty strings. It fails if ReadData has been set to Nothing.
      Return RenleTro.Utility.ArrayEx.AsString(Of UInt16)(ReadData.ToArray(), "", "")
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    ' The raw byte is cast to the enum unchecked, so a code with no named member is kept as its
    ' number.
    Result = CType(br.ReadByte(), C1G2ReadResultType)
    OpSpecID = br.ReadUInt16()
    ReadData = br.ReadListOfUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    ' Written as one byte to mirror the single ReadByte used when parsing.
    bw.Write(CByte(Result))
    bw.Write(OpSpecID)
    bw.Write(ReadData)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    ' Passed as [Enum] rather than a number, so the XML writer receives the enum value itself.
    Misc.WriteFieldTo(xw, "Result", CType(Result, [Enum]))
    Misc.WriteFieldTo(xw, "OpSpecID", CObj(OpSpecID))
    Misc.WriteFieldTo(xw, "ReadData", ReadData, "")
  End Sub
End Class

''' <summary>
''' Result of a Gen2 write: a result byte, the OpSpecID and how many words were written, 5 bytes in
''' all.
''' </summary>
Public Class C1G2WriteOpSpecResult
  Inherits OpSpecResult
  Protected Friend Const _Name As String = "C1G2WriteOpSpecResult"
  Protected Friend Const _Type As UInt16 = 350
  Public Result As C1G2WriteResultType
  Public OpSpecID As UInt16
  Public NumWordsWritten As UInt16
  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      ' 1 result byte + 2 OpSpecID + 2 NumWordsWritten = 5.
      Return 5
    End Get
  End Property
  Public Overrides Function ToString() As String
    ' Appends the three body fields to the base text for logging.
    Return MyBase.ToString() & String.Format(", Result={0}, OpSpecID={1}, NumWordsWritten={2}", Result, OpSpecID, NumWordsWritten)
  End Function
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    ' The byte order here must match EncodeDataInto: result, then OpSpecID, then word count.
    Result = CType(br.ReadByte(), C1G2WriteResultType)
    OpSpecID = br.ReadUInt16()
    NumWordsWritten = br.ReadUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(CByte(Result))
    bw.Write(OpSpecID)
    bw.Write(NumWordsWritten)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", CType(Result, [Enum]))
    Misc.WriteFieldTo(xw, "OpSpecID", CObj(OpSpecID))
    Misc.WriteFieldTo(xw, "NumWordsWritten", CObj(NumWordsWritten))
  End Sub
End Class

''' <summary>
''' Result of a Gen2 kill: just the result byte and the OpSpecID.
''' </summary>
Public Class C1G2KillOpSpecResult
  Inherits OpSpecResult
  Protected Friend Const _Name As String = "C1G2KillOpSpecResult"
  Protected Friend Const _Type As UInt16 = 351
  Public Result As C1G2KillResultType
  Public OpSpecID As UInt16
  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      ' 1 result byte + 2 OpSpecID = 3.
      Return 3
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    Result = CType(br.ReadByte(), C1G2KillResultType)
    OpSpecID = br.ReadUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(CByte(Result))
    bw.Write(OpSpecID)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", CType(Result, [Enum]))
    Misc.WriteFieldTo(xw, "OpSpecID", CObj(OpSpecID))
  End Sub
End Class

''' <summary>
''' Result of a Gen2 lock, with the same three-byte layout as the kill result.
''' </summary>
Public Class C1G2LockOpSpecResult
  Inherits OpSpecResult
  Protected Friend Const _Name As String = "C1G2LockOpSpecResult"
  Protected Friend Const _Type As UInt16 = 352
  Public Result As C1G2LockResultType
  Public OpSpecID As UInt16
  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      Return 3
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    Result = CType(br.ReadByte(), C1G2LockResultType)
    OpSpecID = br.ReadUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(CByte(Result))
    bw.Write(OpSpecID)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", CType(Result, [Enum]))
    Misc.WriteFieldTo(xw, "OpSpecID", CObj(OpSpecID))
  End Sub
End Class

''' <summary>
''' Result of a Gen2 block erase, with the same three-byte layout as the kill result.
''' </summary>
Public Class C1G2BlockEraseOpSpecResult
  Inherits OpSpecResult
  Protected Friend Const _Name As String = "C1G2BlockEraseOpSpecResult"
  Protected Friend Const _Type As UInt16 = 353
  Public Result As C1G2BlockEraseResultType
  Public OpSpecID As UInt16
  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      Return 3
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    Result = CType(br.ReadByte(), C1G2BlockEraseResultType)
    OpSpecID = br.ReadUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(CByte(Result))
    bw.Write(OpSpecID)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", CType(Result, [Enum]))
    Misc.WriteFieldTo(xw, "OpSpecID", CObj(OpSpecID))
  End Sub
End Class

''' <summary>
''' Result of a Gen2 block write, with the same five-byte layout as the plain write result.
''' </summary>
Public Class C1G2BlockWriteOpSpecResult
  Inherits OpSpecResult
  Protected Friend Const _Name As String = "C1G2BlockWriteOpSpecResult"
  Protected Friend Const _Type As UInt16 = 354
  Public Result As C1G2BlockWriteResultType
  Public OpSpecID As UInt16
  Public NumWordsWritten As UInt16
  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return _Type
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      Return 5
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    Result = CType(br.ReadByte(), C1G2BlockWriteResultType)
    OpSpecID = br.ReadUInt16()
    NumWordsWritten = br.ReadUInt16()
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(CByte(Result))
    bw.Write(OpSpecID)
    bw.Write(NumWordsWritten)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Result", CType(Result, [Enum]))
    Misc.WriteFieldTo(xw, "OpSpecID", CObj(OpSpecID))
    Misc.WriteFieldTo(xw, "NumWordsWritten", CObj(NumWordsWritten))
  End Sub
End Class
#End Region

#Region "Unknown Parameters"
''' <summary>
''' Holds any TLV parameter with no dedicated class. It keeps the original type number and the raw
''' body bytes so that the parameter can be written out again unchanged.
''' </summary>
Public Class UnknownTLVParameter
  Inherits TLVParameter
  Protected Friend Const _Name As String = "UnknownTLV"
  ''' <summary>
  ''' Comes from the message rather than a constant, so Type reports whatever number was on the
  ''' wire.
  ''' </summary>
  Protected ReadOnly EncodedType As UInt16
  Public Data As Byte()
  Public Sub New()
    ' An empty array gives a zero-length body, so DataSize is 0 until Data is set.
    Me.Data = New Byte() {}
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property Type As UInt16
    Get
      Return EncodedType
    End Get
  End Property
  Public Overrides ReadOnly Property DataSize As UInt16
    Get
      Return Misc.SizeOf(Me.Data)
    End Get
  End Property
  Public Overrides Function ToString() As String
    ' Adds the base Length to the text so that the size of the unparsed body shows up in logs.
    Return MyBase.ToString() & String.Format(", Length={0}", Length)
  End Function
  ''' <summary>
  ''' Lets a subclass fix the type number without parsing anything.
  ''' </summary>
  Protected Sub New(EncodedType As UInt16)
    Me.EncodedType = EncodedType
  End Sub
  Protected Friend Sub New(br As BinaryReader)
    ' Peeks at the type before ParseFrom consumes the header, because the header is not read again
    ' afterwards.
    EncodedType = TLVParameter.PeekParameterType(br)
    ParseFrom(br)
  End Sub
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    ' Reads exactly DataSize bytes, so the reader ends at the end of this parameter whatever its
    ' contents.
    Me.Data = br.ReadByteArray(DataSize)
  End Sub
  Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
    bw.Write(Me.Data)
  End Sub
  Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Data", Me.Data)
  End Sub
End Class

''' <summary>
''' Fallback for vendor custom parameters with no dedicated class. It keeps the encoded vendor
''' identifier, the subtype and the raw payload so that the parameter can be re-encoded.
''' </summary>
Public Class UnknownCustomParameter
  Inherits CustomParameter
  Protected Const _Name As String = "Unknown"
  Protected Const _VendorName As String = "Unknown"
  Protected Const _Namespace As String = "Unknown"
  Public EncodedVendorIdentifier As UInt32
  Public EncodedParameterSubtype As UInt32
  Public Payload As Byte()
  Public Sub New()
    ' Starts as an empty payload, so CustomDataSize is 0 until Payload is set.
    Payload = New Byte() {}
  End Sub
  Public Overrides ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property
  Public Overrides ReadOnly Property VendorIdentifier As UInt32
    Get
      ' Echoes the parsed value rather than a constant, so re-encoding keeps the original vendor.
      Return EncodedVendorIdentifier
    End Get
  End Property
  Public Overrides ReadOnly Property ParameterSubtype As UInt32
    Get
      Return EncodedParameterSubtype
    End Get
  End Property
  Public Overrides ReadOnly Property CustomDataSize As UInt16
    Get
      Return Misc.SizeOf(Payload)
    End Get
  End Property
  Public Overrides ReadOnly Property VendorName As String
    Get
      Return _VendorName
    End Get
  End Property
  Public Overrides ReadOnly Property [Namespace] As String
    Get
      Return _Namespace
    End Get
  End Property
  Protected Friend Sub New(br As BinaryReader)
    ParseFrom(br)
  End Sub
  ''' <summary>
  ''' Overrides the base parse so that the vendor identifier and subtype go into the Encoded fields.
  ''' What remains of the body is then treated as the payload.
  ''' </summary>
  Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
    ' Records where the body starts so that the bytes consumed by the two header reads can be
    ' measured rather than hard-coded.
    Dim StartPosition As Long = br.Position
    EncodedVendorIdentifier = br.ReadUInt32()
    EncodedParameterSubtype = br.ReadUInt32()
    ' The payload is whatever the body has left after the two 4-byte fields. Example: a DataSize
    ' of 20 minus 8 consumed leaves 12 payload bytes.
    Dim PayloadSize As UInt16 = CType(DataSize - CType(br.Position - StartPosition, UInt16), UInt16)
    ParseCustomDataFrom(br, PayloadSize)
  End Sub
  Protected Overrides Sub ParseCustomDataFrom(br As BinaryReader, CustomDataSize As UInt16)
    ' Takes the payload as opaque bytes. CustomDataSize then reports the same count back when the
    ' parameter is re-encoded.
    Payload = br.ReadByteArray(CustomDataSize)
  End Sub
  Protected Overrides Sub EncodeCustomDataInto(bw As BinaryWriter)
    bw.Write(Payload)
  End Sub
  Protected Overrides Sub WriteCustomFieldsTo(xw As Xml.XmlWriter)
    Misc.WriteFieldTo(xw, "Payload", Payload)
  End Sub
End Class
#End Region

#End Region

End Namespace
