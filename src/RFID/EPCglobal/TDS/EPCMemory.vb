Imports System.Text.RegularExpressions
Imports RenleTro.Utility

Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' Read-only representation of an instantiation of bytes read from EPC memory on a tag. 
    ''' </summary>
    ''' <remarks>
    ''' Protocol Control Bit values from 0x0000 to 0x7FFF are EPCglobal tags. All others, PC bits
    ''' from 0x8000 up are ISO 15961 or ISO 15962 tags [pg. 8].
    ''' </remarks>
    ''' <seealso cref="EPCBitSet">EPCBitSet</seealso>
    <CLSCompliant(False)>
    <System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
    Public Class EPCMemory
        Implements IComparable
        Implements IComparable(Of EPCMemory)
        Implements IEquatable(Of EPCMemory)

        Public Const NumBitsPerWord As Integer = 16
        Public Const NumBitsInPCWLength As Integer = 5
        Public Const MinEPCDataNumWords As Integer = 0
        ' 31 words (496/16) is 5 bits.
        Public Const MaxEPCDataNumWords As Integer = 31
        Public Const MinEPCDataBits As Integer = MinEPCDataNumWords * NumBitsPerWord
        Public Const MaxEPCDataBits As Integer = MaxEPCDataNumWords * NumBitsPerWord
        ''' <summary>
        ''' The upper limit is 31 × 16 = 496 bits. The hex patterns below allow 496 \ 4 = 124
        ''' digits.
        ''' </summary>
        Public Shared ReadOnly BinRegexPattern As String = "^[01]{1," & MaxEPCDataBits & "}$"
        Public Shared ReadOnly HexRegexPatternLong As String = "^[0-9A-Fa-f]{4}[\. \-][0-9A-Fa-f]{1," & (MaxEPCDataBits \ 4) & "}$"
        Public Shared ReadOnly HexRegexPatternShort As String = "^[0-9A-Fa-f]{1," & (MaxEPCDataBits \ 4) & "}$"

        ''' <summary> pg. 15. </summary>
        Public Const DefaultPCHex As String = "3000"


        ''' <remarks> Protocol Control bits (1 word)-- pg. 16, 26. </remarks>
        Protected mProtocolControl As UInt16
        ''' <remarks> EPC Data bits [pg. 16]. Construct as Big-Endian and write MSB first. </remarks>
        Protected mEPCData() As UInt16

#Region "Constructors"

        Public Sub New(Gen2PC As UInt16, EPCData As UInt16())
            InitEPCMemory(Gen2PC, EPCData)
        End Sub

        Public Sub New(EPCMem As EPCMemory)
            ' Copying goes through InitEPCMemory, so the copy is checked the same way as new
            ' input.
            InitEPCMemory(EPCMem.mProtocolControl, EPCMem.mEPCData)
        End Sub


        ''' <summary> PC [16 bits] is 2 bytes, minus the PCWL component; also including the AFI. </summary>
        Public ReadOnly Property ProtocolControl As UInt16
            Get
                Return mProtocolControl
            End Get
        End Property

#End Region

#Region "Public Properties"

        ''' <summary> PC [5 bits] * 16. </summary>
        Public ReadOnly Property NumWords As Integer
            Get
                Return Functions.GetNumWordsFromPC(mProtocolControl)
            End Get
        End Property
        ''' <summary> PC [1 bit]. </summary>
        Public ReadOnly Property UMIBit As Boolean
            Get
                Return Functions.GetUMIBitFromPC(mProtocolControl)
            End Get
        End Property
        ''' <summary> PC [1 bit]. </summary>
        Public ReadOnly Property XPCW1IndBit As Boolean
            Get
                Return Functions.GetXPCW1IndBitFromPC(mProtocolControl)
            End Get
        End Property

        ''' <remarks> No PC bits, they return the value at bit index 15 -- if EPCData contains 1 or more bytes. </remarks>
        ''' <seealso cref="Functions.NSIToggleBit"></seealso>
        ''' <seealso cref="Functions.GetNSIToggleBitFromPC"></seealso>
        Public ReadOnly Property NSIToggleBit As Boolean
            Get
                Return Functions.GetNSIToggleBitFromPC(mProtocolControl)
            End Get
        End Property

        ''' <seealso cref="Functions.GetNSIToggleBitFromPC"></seealso>
        Public ReadOnly Property IsEPCglobal As Boolean
            Get
                ' Only the NSI bit decides between EPCglobal and ISO, so exactly one of
                ' IsEPCglobal and IsISO15961 is True.
                Return Not NSIToggleBit
            End Get
        End Property
        ''' <seealso cref="Functions.GetNSIToggleBitFromPC"></seealso>
        Public ReadOnly Property IsISO15961 As Boolean
            Get
                Return NSIToggleBit
            End Get
        End Property

        ''' <summary> AFI is always 8 bits long. </summary>
        Public ReadOnly Property AFI As Byte
            Get
                Return Functions.GetAFIFromPC(mProtocolControl)
            End Get
        End Property

        Default Public ReadOnly Property EPCData(Index As Integer) As UInt16
            Get
                Return mEPCData(Index)
            End Get
        End Property

        Public Function GetEPCDataAsBytes() As Byte()
            Dim writer As New Utility.ByteWriter
            writer.Write(GetEPCData)
            Return writer.Data
        End Function

        Public Function GetEPCData() As UInt16()
            ' Callers get this array rather than the field itself.
            Return Utility.ArrayEx.Clone(Of UInt16)(mEPCData)
        End Function

        Public Function GetFullDataAsBytes() As Byte()
            Dim writer As New Utility.ByteWriter
            writer.Write(mProtocolControl)
            writer.Write(mEPCData)
            Return writer.Data
        End Function

        Public Function GetFullData() As UInt16()
            Return Utility.ArrayEx.Concat(New UInt16() {mProtocolControl}, mEPCData)
        End Function

#End Region

#Region "Public Methods"

        Public Overridable Function GetBinString() As String
            Dim payloadBitSet As New EPCBitSet(mEPCData)
            Return payloadBitSet.GetBinString
        End Function

        Public Overridable Function GetHexString() As String
            Dim payloadBitSet As New EPCBitSet(mEPCData)
            Return payloadBitSet.GetHexString
        End Function

        ''' <summary> Includes the Protocol-Control word. </summary>
        Public Overridable Function GetHexStringFull() As String
            Return ProtocolControl.ToString("X4") & "." & GetHexString()
        End Function

        ''' <summary> Compares two EPC Memory sets. </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            ' TryCast turns any object that is not an EPCMemory into Nothing, and Compare ranks
            ' Nothing lowest, so such an object always sorts before this instance.
            Return Compare(Me, TryCast(obj, EPCMemory))
        End Function

        ''' <summary> Compares two EPC Memory sets. </summary>
        Public Function CompareTo(other As EPCMemory) As Integer Implements IComparable(Of EPCMemory).CompareTo
            Return Compare(Me, other)
        End Function

        ''' <summary> Compares two EPC Memory sets. </summary>
        Public Function Equals(other As EPCMemory) As Boolean Implements IEquatable(Of EPCMemory).Equals
            ' Equality uses the same masked comparison, so two readings that differ only in PC bit
            ' 0x0400 are equal.
            Return Compare(Me, other) = 0
        End Function

#End Region

#Region "Shared Methods"

        ''' <summary> Compares two EPC Memory sets. </summary>
        Public Shared Function Compare(v1 As EPCMemory, v2 As EPCMemory) As Integer
            ' Two Nothing arguments are the same reference and compare equal, while Nothing on
            ' either side sorts before any instance.
            If v1 Is v2 Then
                Return 0
            Else
                If v2 Is Nothing Then
                    Return 1
                ElseIf v1 Is Nothing Then
                    Return -1
                Else
                    ' No need to CLSCompat its values by CUInt()-ing it because it's still only 16 bits.
                    Dim protocolControl1 As UInt16 = v1.ProtocolControl And &HFBFF
                    Dim protocolControl2 As UInt16 = v2.ProtocolControl And &HFBFF
                    Dim comparison As Integer = protocolControl1.CompareTo(protocolControl2)
                    If comparison <> 0 Then
                        Return comparison
                    Else
                        ' The data words only decide the order when the masked PC words tie.
                        Return Utility.ArrayEx.Compare(v1.mEPCData, v2.mEPCData)
                    End If
                End If
            End If
        End Function

        Public Overrides Function ToString() As String
            Dim strEPCData As String = ArrayEx.AsString(mEPCData, "X4", " ")
            ' This applies past 16 words. The 80 characters are 16 × 5, that is four hex digits
            ' plus a one-character separator per word, and the string is longer than that because
            ' more than 16 words are present.
            If mEPCData.Length > NumBitsPerWord Then strEPCData = strEPCData.Substring(0, 5 * 16) & "…"

            ' {0} prints the PC in decimal, not hex.
            Return String.Format("{0} - ""{1}""", mProtocolControl, strEPCData)
        End Function

        Public Shared Function ParseBinary(Str As String) As EPCMemory
            If Regex.IsMatch(Str, BinRegexPattern) Then
                Dim bits As EPCBitSet = EPCBitSet.ParseBinary(Str)
                ' Parsed text carries no PC, so one is built from the bit set's word count with
                ' False and 0 as the other arguments.
                Dim gen2PC As UInt16 = Functions.EncodeProtocolControl(bits.NumWords, False, 0)
                Return New EPCMemory(gen2PC, bits.GetWords)
            Else
                Throw New ArgumentException("Invalid Binary String")
            End If
        End Function

        Public Shared Function TryParseBinary(Str As String, ByRef EPCMem As EPCMemory) As Boolean
            ' Every exception, including one from a Nothing string, is reported as False with
            ' EPCMem set to Nothing.
            Try
                EPCMem = ParseBinary(Str)
                Return True
            Catch
                EPCMem = Nothing
                Return False
            End Try
        End Function

        Public Shared Function ParseHex(HexString As String) As EPCMemory
            ' The short pattern has no separator, so it is tried first and any string with one
            ' falls through to the long form.
            If Regex.IsMatch(HexString, HexRegexPatternShort) Then
                Dim bits As EPCBitSet = EPCBitSet.ParseHex(HexString)
                Dim gen2PC As UInt16 = Functions.EncodeProtocolControl(bits.NumWords, False, 0)
                Return New EPCMemory(gen2PC, bits.GetWords)
            ElseIf Regex.IsMatch(HexString, HexRegexPatternLong) Then
                ' The long pattern allows exactly one separator (a dot, the space of GetHexStringFull
                ' or a dash), so the split always yields the PC part and the data part.
                Dim arrHexStr As String() = HexString.Split("."c, " "c, "-"c)
                ' NumBitsPerWord equals 16 and is passed here as the base, so the four PC
                ' characters are read as hex.
                Dim pc As UInt16 = Convert.ToUInt16(arrHexStr(0), NumBitsPerWord)
                Dim words As UInt16() = EPCBitSet.ParseHex(arrHexStr(1)).GetWords
                Return New EPCMemory(pc, words)
            Else
                Throw New ArgumentException("Invalid Hex String")
            End If
        End Function

        Public Shared Function TryParseHex(Str As String, ByRef EPCMem As EPCMemory) As Boolean
            Try
                EPCMem = ParseHex(Str)
                Return True
            Catch
                EPCMem = Nothing
                Return False
            End Try
        End Function

#End Region

#Region "Construction Helper Methods"

        Protected Sub New()
            ' This builds an empty reading with zero data words, which passes the 0..31 range
            ' check.
            InitEPCMemory(Functions.EncodeProtocolControl(0, False, 0), New UInt16() {})
        End Sub


        Protected Sub InitEPCMemory(Gen2PC As UInt16, EPCData As UInt16())
            ' The PC's NumWords field must match the data length, and this is checked before the
            ' 0..31 range.
            If Functions.GetNumWordsFromPC(Gen2PC) <> EPCData.Length Then Throw New ArgumentException("Specified " &
                                                                                                      "NumWords field with given data size.")
            ' Valid lengths are 0 to 31 words, which is at most 496 bits.
            If EPCData.Length < MinEPCDataNumWords Or MaxEPCDataNumWords < EPCData.Length Then
                Dim message As String = $"Invalid EPC Data Length; {NameOf(EPCData) & "." & NameOf(EPCData.Length)} is {EPCData.Length}, which is not {MinEPCDataNumWords} .. {MaxEPCDataNumWords}"
                Throw New ArgumentOutOfRangeException("", message)
            End If

            Me.mProtocolControl = Gen2PC
            Me.mEPCData = Utility.ArrayEx.Clone(Of UInt16)(EPCData)
        End Sub

#End Region

    End Class


    ''' <summary>
    ''' For serializing tag data.
    ''' </summary>
    ''' <remarks>
    ''' NSI is the first bit after PCWL [1 bit] in the PC part of the EPC memory bank.
    ''' The only data that changes is the presence and value of BitLength, EPCType, and Payload.
    ''' 
    ''' CLSCompliant disabled.
    ''' </remarks>
    <CLSCompliant(False)>
    Partial Public Class EPCTag
        Inherits EPCEncoding

        Public Const UriEPCTagTypePrefix As String = "urn:epc:tag:"
        Public Const UriPureIdTypePrefix As String = "urn:epc:id:"
        Public Const UriEPCTagTypeRegexPattern As String = "[a-z]+-[0-9]+"
        Public Const UriEPCTagBodyRegexPattern As String = ".+"
        Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:[a-z]+-[0-9]+:.+$"
        Public Const UriEPCTagEncodingRegexPatternTagShort As String = "^[a-z]+-[0-9]+:.+$"
        Protected Const RegexPattern_GS1AlphanumChar As String = "[!""%-/0-9:-?A-Z_a-z]"

        Public ReadOnly Property IsValid As Boolean
            Get
                ' Any exception thrown by validation counts as invalid. No exception escapes this
                ' property.
                Try
                    ValidateAllFields()
                    Return True
                Catch
                    Return False
                End Try
            End Get
        End Property

        ''' <summary> Coding scheme corresponding to the beginning of the filtering application. </summary>
        Public ReadOnly Property Header As Byte
            Get
                ' The header is the high byte of the first data word. For example, a first word of
                ' 0x3074 gives a header of 0x30. Empty data has no header, so it throws.
                If mEPCData.Length < 1 Then Throw New Exception("EPC Data has no 8-bit header.")
                Return mEPCData(0) >> 8
            End Get
        End Property

        ''' <summary> Coding scheme corresponding to the beginning of the filtering application. </summary>
        Public Overrides ReadOnly Property UriTagPrefix As String
            Get
                Dim uriTxt As String = _UriEPCTagType
                ' A subclass that does not override _UriEPCTagType yields Nothing instead of a
                ' partial prefix.
                If uriTxt Is Nothing Then Return Nothing
                Return UriEPCTagTypePrefix & uriTxt & UriSegDelimiter
            End Get
        End Property

        Public Overridable ReadOnly Property UriPureIdPrefix As String
            Get
                Dim uriTxt As String = _UriPureIdType
                If uriTxt Is Nothing Then Return Nothing
                Return UriPureIdTypePrefix & uriTxt & UriSegDelimiter
            End Get
        End Property

        ''' <summary> The pure-identity URI, e.g. urn:epc:id:sgtin:0614141.812345.6789; Nothing when either part is. </summary>
        Public Overrides Function GetPureIdUriString() As String
            Dim prefix As String = UriPureIdPrefix
            If prefix Is Nothing Then Return Nothing
            Dim id As String = GetGS1IdString()
            If id Is Nothing Then Return Nothing
            Return prefix & id
        End Function

        ''' <summary> Creates an EPC Tag from EPC data/memory bank [DataEPCMemory]. </summary>
        Public Shared Function Create(EPCMem As EPCMemory) As EPCTag
            Return EPCTag.Create(EPCMem.ProtocolControl, EPCMem.GetEPCData())
        End Function

        ''' <summary> Creates an EPC Tag from EPC data/memory bank [DataEPCMemory]. </summary>
        Public Shared Function Create(Gen2PC As UInt16, EPCData As UInt16()) As EPCTag
            Return EPCTagFactory.Create(Gen2PC, EPCData)
        End Function

        ''' <summary> Tries to create an EPC Tag from EPC data/memory bank [DataEPCMemory]. </summary>
        Public Shared Function TryCreate(Gen2PC As UInt16, EPCData As UInt16(), ByRef Tag As EPCTag) As Boolean
            Try
                Tag = Create(Gen2PC, EPCData)
                Return True
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary> Creates an EPC Tag from EPC data/memory bank [DataEPCMemory]. </summary>
        Public Shared Function Create(NumBits As Integer, Gen2PC As UInt16, EPCData As UInt16()) As EPCTag
            Return EPCTagFactory.Create(NumBits, Gen2PC, EPCData)
        End Function

        ''' <summary> Tries to create an EPC Tag from EPC data/memory bank [DataEPCMemory]. </summary>
        Public Shared Function TryCreate(NumBits As Integer, Gen2PC As UInt16, EPCData As UInt16(), ByRef Tag As EPCTag
                                        ) As Boolean
            Try
                Tag = Create(NumBits, Gen2PC, EPCData)
                Return True
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Alphanumeric characters are semi-permitted, including [!"%&amp;'()*+,-./0-9:;&lt;=&gt;?A-Z_a-z]
        ''' and from decimal 128 up.
        ''' </summary>
        ''' <remarks>
        ''' http://www.gs1.org/barcodes/support/ai_data_formats [GS1AI].
        ''' </remarks>
        Public Shared Function IsValidGS1Alphanum(GS1Alphanum As String) As Boolean

            ' The class accepts !, ", the run % through /, 0-9, the run : through ?, A-Z, _ and
            ' a-z. The + makes an empty string invalid.
            Return Regex.IsMatch(GS1Alphanum, "^" & RegexPattern_GS1AlphanumChar & "+$")
        End Function

        Public Shared Function EncodeGS1Alphanum(GS1Alphanum As String) As Byte()
            ' Leading and trailing whitespace is trimmed away rather than rejected, but interior
            ' spaces still fail validation.
            GS1Alphanum = GS1Alphanum.Trim
            If Not IsValidGS1Alphanum(GS1Alphanum) Then Throw New Exception("Invalid GS1 Alphanumeric character.")
            ' Every accepted character is 7-bit ASCII, so each character becomes exactly one byte.
            Return Text.Encoding.ASCII.GetBytes(GS1Alphanum)
        End Function

        Public Shared Function DecodeGS1Alphanum(EncodedGS1Alpha As Byte()) As String
            If EncodedGS1Alpha Is Nothing Then Return ""

            Dim lastIndex As Integer = EncodedGS1Alpha.Length
            ' Trailing zero bytes are dropped as padding. Input that is empty or all zeros decodes
            ' to "". Zero bytes inside the text are kept, so they fail validation.
            Do While 0 < lastIndex AndAlso EncodedGS1Alpha(lastIndex - 1) = 0
                lastIndex -= 1
            Loop
            If lastIndex = 0 Then Return ""
            ' ReDim Preserve builds a new, shorter array and assigns it to the ByVal parameter, so
            ' the caller's array is unchanged.
            ReDim Preserve EncodedGS1Alpha(lastIndex - 1)

            Dim decodedGS1Alpha As String = Text.Encoding.ASCII.GetString(EncodedGS1Alpha, 0, EncodedGS1Alpha.Length)
            If Not IsValidGS1Alphanum(decodedGS1Alpha) Then Throw New Exception("Invalid decoded GS1 Alphanumeric")

            Return decodedGS1Alpha
        End Function

#Region "Construction Helper Methods"

        Protected Sub New()
        End Sub

        Protected Sub New(NumBits As Integer, Gen2PC As UInt16, EPCData As UInt16())
            InitEPCTag(NumBits, Gen2PC, EPCData)
        End Sub

        ''' <summary> Extension of InitEPCMemory(Gen2PC... but without Mandatory Field Validation </summary>
        Protected Sub New(NumBits As Integer, EPCData As UInt16())
            ' The PC is derived from the bit count, so the caller supplies no NumWords field of
            ' its own.
            Dim pc As UInt16 = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), False, 0)
            InitEPCTag(NumBits, pc, EPCData)
        End Sub

        Protected Sub New(NumBits As Integer, Header As Byte)
            Dim pc As UInt16 = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), False, 0)
            Dim words As UInt16() = CreateEPCDataArray(Functions.WordsForNumBits(NumBits), Header)
            InitEPCTag(NumBits, pc, words)
        End Sub

        Protected Sub InitEPCTag(NumBits As Integer, Gen2PC As UInt16, EPCData As UInt16())
            'Validate Gen2PC value
            If Functions.GetNSIToggleBitFromPC(Gen2PC) Then Throw New ArgumentException(
                $"Gen2PC ({Gen2PC}) cannot take an NSI bit value of 1.", NameOf(Gen2PC))
            Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
            If AFI <> 0 Then Throw New ArgumentException(
                $"AFI of Gen2PC ({Gen2PC}) {AFI} is not {CByte(0)}.", NameOf(Gen2PC))
            InitEPCEncoding(NumBits, Gen2PC, EPCData)
            Dim pcNumWords As Integer = Functions.GetNumWordsFromPC(Gen2PC)
            ' A tag needs at least one data word so that Header can be read from it.
            If pcNumWords < 1 Then Throw New ArgumentException(
                $"NumWords field for Gen2PC ({Gen2PC}) cannot be less than {1}, but was {pcNumWords}.", NameOf(Gen2PC))
        End Sub

        Protected Sub InitEPCTag(NumBits As Integer, Gen2PC As UInt16, EPCData As UInt16(), ExpectedHeaderByte As Byte)
            InitEPCTag(NumBits, Gen2PC, EPCData)

            ' Validate header.
            If Header <> ExpectedHeaderByte Then Throw New ArgumentException(
                $"Actual header ({Header}) doesn't match expected value ({ExpectedHeaderByte})", NameOf(Header))
            ' Full field validation runs last, once the header is known to match.
            ValidateAllFields()
        End Sub

        ''' <remarks> Subclasses need only overrides this property, or the ValidateAllFields method. </remarks>
        Protected Overridable ReadOnly Property _UriEPCTagType As String
            Get
                Return Nothing
            End Get
        End Property

        Protected Overridable ReadOnly Property _UriPureIdType As String
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' By default a tag is valid exactly when its encoding string can be built. Subclasses may
        ''' override this to add field checks.
        ''' </summary>
        Protected Overridable Sub ValidateAllFields()
            GetEncodingString()
        End Sub

        Protected Shared Function CreateEPCDataArray(NumWords As Integer, Header As Byte) As UInt16()
            Dim dataArray(0 To NumWords - 1) As UInt16
            ' The header goes in the high byte of the first word, and all other bits start at
            ' zero. With NumWords of 0 the array is empty and the header is not stored.
            If 0 < NumWords Then dataArray(0) = CUShort(Header) << 8
            Return dataArray
        End Function

#End Region

    End Class

End Namespace
