' Wraps a Gen2 protocol-control (PC) word and its EPC data words in a bit set, after checking that
' the two agree. Subclasses then read and write fixed bit ranges through the protected
' GetEPCField/SetEPCField overloads, as plain numbers, range-checked numbers, dates, times or
' character strings. ToString prefers the tag URI, built from UriTagPrefix plus GetEncodingString,
' and falls back to the raw URI when the encoding string is Nothing. Here both hooks return
' Nothing, so a plain instance always prints its raw URI. ParseRawUri turns a raw URI back into an
' instance, building the PC word from the hex word count and, for non-EPC URIs, from the AFI byte.
' Every field accessor and string method uses the bit set that InitEPCEncoding creates, so
' InitEPCEncoding must run first.
#Region "Imports"
Imports System
Imports System.Text.RegularExpressions
Imports RenleTro.Utility
#End Region


Namespace RFID.EPCglobal.TDS
    ''' <summary>
    ''' A full representation of an EPC Tag.  Inherits from EPCMemory but also includes methods for encoding the
    ''' raw EPC bits into a specific encoding standard. 
    ''' </summary>
    ''' <remarks>
    ''' This class should be inherited for each of the EPC tag encodings that are 
    ''' identified in the EPCglobal "EPC Tag Data Standard"
    ''' </remarks>
    <CLSCompliant(False)>
    <DebuggerDisplay("{ToString(),nq}")>
    Public Class EPCEncoding
        Inherits EPCMemory



#Region "Nested Types"
        ''' <summary>
        ''' Converter pairs that subclasses pass to the typed GetEPCField/SetEPCField overloads to
        ''' map between a field's stored bits and its meaning. Date and time codes travel as UInt16,
        ''' so the read side narrows the field's ULong with CUShort before calling the decoder.
        ''' </summary>
        Protected Delegate Function NumericDecoderDelegate(EncodedValue As ULong) As String
        Protected Delegate Function NumericEncoderDelegate(Value As String) As ULong
        Protected Delegate Function TimeDecoderDelegate(Encodedvalue As UInt16) As TimeSpan
        Protected Delegate Function TimeEncoderDelegate(Value As TimeSpan) As UInt16
        Protected Delegate Function DateDecoderDelegate(EncodedValue As UInt16) As Date
        Protected Delegate Function DateEncoderDelegate(Value As Date) As UInt16
        Protected Delegate Function MultiCharacterDecoderDelegate(EncodedValue() As Byte) As String
        Protected Delegate Function MultiCharacterEncoderDelegate(Value As String) As Byte()
#End Region


#Region "File Scope Variables"
        Public Const UrnPrefix As String = "urn"
        Public Const UrnEPCNamespaceId As String = "epc"
        Public Const UriEPCNamespacePrefix As String = "urn:epc:"
        Public Const UrnRawId As String = "raw"
        Public Const UriRawPrefix As String = "urn:epc:raw:"
        ''' <summary>
        ''' Accepts decimal bit counts 1 to 496 with no leading zero. For example, "96" matches the
        ''' second branch and "496" the last, while "0", "097" and "497" match nothing.
        ''' </summary>
        Public Const UriRawRegexPatternBitSize As String = "([1-9]|[1-9][0-9]|[1-3][0-9][0-9]|4[0-8][0-9]|49[0-6])" ' 1-496
        Public Const UriRawRegexPatternAFI As String = "x[0-9A-Fa-f]{2}"  '8 bits hex
        ''' <summary>
        ''' Needs a lowercase "x" followed by 1 to 124 hex digits. The pattern does not tie the
        ''' digit count to the bit size; InitEPCEncoding enforces that agreement through word
        ''' counts.
        ''' </summary>
        Public Const UriRawRegexPatternData As String = "x[0-9A-Fa-f]{1,124}" '4-496 bits hex
        ''' <summary>
        ''' An EPC body is "size.xHEX" and a non-EPC body is "size.xAF.xHEX". In the full patterns,
        ''' ^ and $ anchor the whole string, and the match is case-sensitive, so "URN:EPC:RAW:" does
        ''' not match.
        ''' </summary>
        Public Const UriRawRegexPatternEPCBody As String = UriRawRegexPatternBitSize + "\." + UriRawRegexPatternData
        Public Const UriRawRegexPatternNonEPCBody As String = UriRawRegexPatternBitSize + "\." + UriRawRegexPatternAFI + "\." + UriRawRegexPatternData
        Public Const UriRawRegexPatternEPC As String = "^" + UriRawPrefix + UriRawRegexPatternEPCBody + "$"
        Public Const UriRawRegexPatternNonEPC As String = "^" + UriRawPrefix + UriRawRegexPatternNonEPCBody + "$"
        ''' <summary>
        ''' Short forms start at "raw:". ParseRawUri recognises them and prepends
        ''' UriEPCNamespacePrefix, so "raw:16.xABCD" is handled as "urn:epc:raw:16.xABCD".
        ''' </summary>
        Public Const UriRawRegexPatternEPCShort As String = "^" + "raw:" + UriRawRegexPatternEPCBody + "$"
        Public Const UriRawRegexPatternNonEPCShort As String = "^" + "raw:" + UriRawRegexPatternNonEPCBody + "$"


        ''' <summary>
        ''' Built by InitEPCEncoding over the inherited mEPCData, with NumBits as its size. It stays
        ''' Nothing after the parameterless constructor until a subclass calls InitEPCEncoding.
        ''' </summary>
        Private mEPCBitSet As EPCBitSet

#End Region ' "Module Scope Variables"


#Region "Properties"

        ''' <summary>
        ''' Expose the NumBits in this encoding
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' This is important for encodings such as SSCC-36 where the most significant
        ''' bits are zero filled and dropped off the tag.  We need a method to 
        ''' record how many bits were entered in the last elemnt of the byte array
        ''' </remarks>
        Public ReadOnly Property NumBits As Integer
            Get
                ' This can be smaller than 16 times the word count, because the constructors
                ' accept any NumBits whose WordsForNumBits matches the PC word count.
                Return mEPCBitSet.Size
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                ' Supplies the scheme name that CheckFieldValueOutOfRange puts into
                ' EPCFieldOutOfRangeException. It is Nothing unless a subclass overrides
                ' _EncodingScheme.
                Return Me._EncodingScheme
            End Get
        End Property

        ''' <summary>
        ''' GetTagUriString puts this prefix in front of GetEncodingString. If a subclass returns
        ''' Nothing here but a non-Nothing encoding string, VB string concatenation treats Nothing
        ''' as empty, and the bare encoding string is returned.
        ''' </summary>
        Public Overridable ReadOnly Property UriTagPrefix As String
            Get
                Return Nothing
            End Get
        End Property
#End Region ' "Properties"


#Region "Public Methods"

        Public Overrides Function GetBinString() As String
            Return mEPCBitSet.GetBinString
        End Function

        Public Overrides Function GetHexString() As String
            Return mEPCBitSet.GetHexString
        End Function

        Public Overrides Function GetHexStringFull() As String
            ' Puts the PC word first, as four uppercase hex digits, then a space, then the data
            ' hex. For example, a PC of 0x3000 gives "3000 " followed by the body.
            Return ProtocolControl.ToString("X4") + " " + mEPCBitSet.GetHexString
        End Function

        ''' <summary>
        ''' Produces the form that ParseRawUri reads back. If GetHexString returns "ABCD" and
        ''' NumBits is 16, an EPCglobal tag gives "urn:epc:raw:16.xABCD". A non-EPC tag with AFI
        ''' 0xA2 gives "urn:epc:raw:16.xA2.xABCD".
        ''' </summary>
        Public Function GetRawUriString() As String
            Dim AFIstr As String = ""
            If Not IsEPCglobal Then
                AFIstr = "x" + AFI.ToString("X2") + "."
            End If
            Dim bodystr As String = "x" + mEPCBitSet.GetHexString
            Return "urn:epc:raw:" + NumBits.ToString() + "." + AFIstr + bodystr
        End Function

        ''' <summary>
        ''' GetGS1IdString, GetPureIdUriString and GetEncodingString are override points. A Nothing
        ''' from GetEncodingString makes GetTagUriString, and therefore ToString, fall back to the
        ''' raw URI.
        ''' </summary>
        Public Overridable Function GetGS1IdString() As String
            'Get optional GS1 ID (for Decoded Tags)
            Return Nothing
        End Function
        Public Overridable Function GetPureIdUriString() As String
            'Get optional Pure URI  (for Decoded Tags)
            Return Nothing
        End Function

        Public Overridable Function GetEncodingString() As String
            'Get the tag URI, missing the tag Prefix
            Return Nothing
        End Function

        Public Overridable Function GetTagUriString() As String
            Dim EncStr As String = Me.GetEncodingString()
            ' Returning Nothing here, rather than the prefix alone, is what lets ToString detect
            ' that no decoded form exists.
            If EncStr Is Nothing Then
                Return Nothing
            Else
                Return Me.UriTagPrefix + EncStr
            End If
        End Function

        ''' <summary>
        ''' DebuggerDisplay on the class also shows this value, so subclass overrides of the URI
        ''' hooks change what the debugger shows.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim Str As String = GetTagUriString()
            If Str Is Nothing Then
                Str = GetRawUriString()
            End If
            Return Str
        End Function
#End Region ' "Public Methods"


#Region "Static Methods"
        ''' <summary>
        ''' Example: "raw:16.xABCD" matches the short EPC pattern and becomes
        ''' "urn:epc:raw:16.xABCD". Splitting on ":" gives "16.xABCD" at index 3, and splitting that
        ''' on "." gives "16" and "xABCD". Substring(1) then removes the "x". The regex guarantees
        ''' that Integer.Parse sees 1 to 496. If the bit count and hex length disagree in word
        ''' count, the constructor throws ArgumentException, which this method does not catch.
        ''' </summary>
        Public Shared Function ParseRawUri(Uri As String) As EPCEncoding
            If Regex.IsMatch(Uri, EPCEncoding.UriRawRegexPatternEPCShort) OrElse
                    Regex.IsMatch(Uri, EPCEncoding.UriRawRegexPatternNonEPCShort) Then
                Uri = EPCEncoding.UriEPCNamespacePrefix + Uri
            End If
            If Regex.IsMatch(Uri, EPCEncoding.UriRawRegexPatternEPC) Then
                Dim UriParts() As String = Uri.Split(":"c)
                Dim RawFields() As String = UriParts(3).Split("."c)
                Dim EPCBits As Integer = Integer.Parse(RawFields(0))
                Dim DataBits As EPCBitSet = EPCBitSet.ParseHex(RawFields(1).Substring(1))
                ' For the EPC form, the NSI toggle is False and the AFI is 0. The non-EPC branch
                ' sets the toggle to True with the parsed AFI, so EPCEncodingFactory later routes
                ' each form to a different factory.
                Dim PControl As UInt16 = Functions.EncodeProtocolControl(DataBits.NumWords, False, 0)
                Dim EPCData() As UInt16 = DataBits.GetWords()
                Return New EPCEncoding(EPCBits, PControl, EPCData)
            ElseIf Regex.IsMatch(Uri, EPCEncoding.UriRawRegexPatternNonEPC) Then
                Dim UriParts() As String = Uri.Split(":"c)
                Dim RawFields() As String = UriParts(3).Split("."c)
                Dim EPCBits As Integer = Integer.Parse(RawFields(0))
                ' The two hex digits after the "x" are read in base 16, so "A2" gives 162.
                Dim AFI As Byte = Convert.ToByte(RawFields(1).Substring(1), 16)
                Dim DataBits As EPCBitSet = EPCBitSet.ParseHex(RawFields(2).Substring(1))
                Dim PControl As UInt16 = Functions.EncodeProtocolControl(DataBits.NumWords, True, AFI)
                Dim EPCData() As UInt16 = DataBits.GetWords()
                Return New EPCEncoding(EPCBits, PControl, EPCData)
            Else
                ' A string that matches neither full pattern ends here, with an empty encoding
                ' scheme.
                Throw New EPCUriInvalidException("", Uri)
            End If
        End Function

        ''' <summary>
        ''' Catches every exception, so a bit-count mismatch from the constructor also yields False
        ''' with Tag set to Nothing.
        ''' </summary>
        Public Shared Function TryParseRawUri(Uri As String, ByRef Tag As EPCEncoding) As Boolean
            Try
                Tag = ParseRawUri(Uri)
                Return True
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

#End Region ' "Static Methods"


#Region "ShieldsUp! Methods"

        ''' <summary>
        ''' Leaves mEPCBitSet unset. A subclass that uses this constructor must call InitEPCEncoding
        ''' before touching any field or string method.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(Gen2PC As UInt16, EPCData() As UInt16)
            MyBase.New()
            ' The bit count is the PC word count times 16. For example, a PC declaring 6 words
            ' gives 96 bits, so the whole data area becomes the bit set.
            Dim NumBits As Integer = Functions.GetNumWordsFromPC(Gen2PC) * 16
            Me.InitEPCEncoding(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub New(NumBits As Integer, Gen2PC As UInt16, EPCData() As UInt16)
            MyBase.New()
            Me.InitEPCEncoding(NumBits, Gen2PC, EPCData)
        End Sub

        ''' <summary>
        ''' Three rules are checked in order: NumBits lies in 0..MaxEPCDataBits;
        ''' WordsForNumBits(NumBits) equals the PC's word count; and EPCData.Length equals that same
        ''' count. A Nothing EPCData fails at EPCData.Length with NullReferenceException.
        ''' InitEPCMemory must run before the bit set is created, because the bit set is built over
        ''' the mEPCData it stores.
        ''' </summary>
        Protected Sub InitEPCEncoding(NumBits As Integer, Gen2PC As UInt16, EPCData() As UInt16)
            If NumBits < 0 Or MaxEPCDataBits < NumBits Then
                Dim ErMsg As String = String.Format("EPCEncoding.EPCEncoding: Requested minimum data that includes from {1} to {2} bits, but {0} is invalid.", "NumBits", NumBits, 0, MaxEPCDataBits)
                Throw New ArgumentOutOfRangeException("NumBits", ErMsg)
            Else
                Dim ExpectedWords As Integer = Functions.GetNumWordsFromPC(Gen2PC)
                If Functions.WordsForNumBits(NumBits) <> ExpectedWords Then
                    Throw New ArgumentException(String.Format( _
                        "The actual size of {0} bits (in 16-bit words) does not match the value encoded in the Gen2 Protocol Control (PC) word '0x{1}'.", _
                        NumBits, Gen2PC), "NumBits")
                End If
                If ExpectedWords <> EPCData.Length Then
                    Throw New ArgumentException(String.Format( _
                        "The length of the EPCData array, {0} words, does not equal the value encoded in the Gen2 Protocol Control (PC) word '0x{1}'.", _
                        EPCData.Length, Gen2PC), "Gen2PC")
                End If
                Me.InitEPCMemory(Gen2PC, EPCData)
                Me.mEPCBitSet = New EPCBitSet(NumBits, Me.mEPCData, False)
            End If

        End Sub

        ''' <summary>
        ''' Override point for Name. Returns Nothing here.
        ''' </summary>
        Protected Overridable ReadOnly Property _EncodingScheme As String
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Base reader over the bit set. Every numeric, date and time overload below reads through
        ''' it, and the Set counterpart writes the given ULong into the same range.
        ''' </summary>
        Protected Function GetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer) As ULong
            Return mEPCBitSet.GetBits(StartBit, EndBit)
        End Function

        Protected Sub SetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, Value As ULong)
            mEPCBitSet.SetBits(StartBit, EndBit, Value)
        End Sub

        ''' <summary>
        ''' The bits are read before the check, so the exception carries the value actually stored
        ''' on the tag.
        ''' </summary>
        Protected Function GetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, MinValue As ULong, MaxValue As ULong) As ULong
            Dim Value As ULong = Me.GetEPCField(FieldName, StartBit, EndBit)
            Me.CheckFieldValueOutOfRange(FieldName, Value, MinValue, MaxValue)
            Return Value
        End Function

        ''' <summary>
        ''' Checking before writing means an out-of-range value throws and leaves the stored bits
        ''' unchanged.
        ''' </summary>
        Protected Sub SetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, MinValue As ULong, MaxValue As ULong, Value As ULong)
            Me.CheckFieldValueOutOfRange(FieldName, Value, MinValue, MaxValue)
            Me.SetEPCField(FieldName, StartBit, EndBit, Value)
        End Sub

        ''' <summary>
        ''' Returns False rather than throwing, for callers that validate a stored field without
        ''' risking an exception.
        ''' </summary>
        Protected Function IsEPCFieldInRange(FieldName As String, StartBit As Integer, EndBit As Integer, MinValue As ULong, MaxValue As ULong) As Boolean
            Dim value As ULong = Me.GetEPCField(FieldName, StartBit, EndBit)
            Return Not Me.IsFieldValueOutOfRange(FieldName, value, MinValue, MaxValue)
        End Function

        Protected Function IsFieldValueOutOfRange(Fieldname As String, Value As ULong, MinValue As ULong, MaxValue As ULong) As Boolean
            ' Both bounds are inclusive. With Min 1 and Max 999, the values 1 and 999 pass, while
            ' 0 and 1000 are out of range.
            If Value < MinValue Or MaxValue < Value Then
                Return True
            End If
            Return False
        End Function

        Protected Sub CheckFieldValueOutOfRange(FieldName As String, Value As ULong, MinValue As ULong, MaxValue As ULong)
            If Me.IsFieldValueOutOfRange(FieldName, Value, MinValue, MaxValue) Then
                Throw New EPCFieldOutOfRangeException(Me.Name, FieldName, Value, MinValue, MaxValue)
            End If
        End Sub

        Protected Function GetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, Decoder As NumericDecoderDelegate) As String
            Dim Value As ULong = Me.GetEPCField(FieldName, StartBit, EndBit)
            Return Decoder(Value)
        End Function

        ''' <summary>
        ''' The encoder's result goes straight to the bits with no range check. Callers needing
        ''' bounds must validate the string themselves.
        ''' </summary>
        Protected Sub SetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, Encoder As NumericEncoderDelegate, Value As String)
            Dim EncodedValue As ULong = Encoder.Invoke(Value)
            Me.SetEPCField(FieldName, StartBit, EndBit, EncodedValue)
        End Sub

        Protected Function GetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, Decoder As DateDecoderDelegate) As Date
            Dim Value As UInt16 = CUShort(Me.GetEPCField(FieldName, StartBit, EndBit))
            Return Decoder(Value)
        End Function

        Protected Sub SetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, Encoder As DateEncoderDelegate, Value As Date)
            Dim Enc As UInt16 = Encoder(Value)
            Me.SetEPCField(FieldName, StartBit, EndBit, Enc)
        End Sub

        Protected Function GetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, Decoder As TimeDecoderDelegate) As TimeSpan
            Dim Value As UInt16 = CUShort(Me.GetEPCField(FieldName, StartBit, EndBit))
            Return Decoder(Value)
        End Function

        Protected Sub SetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, Encoder As TimeEncoderDelegate, Value As TimeSpan)
            Dim EncodedValue As UInt16 = Encoder(Value)
            Me.SetEPCField(FieldName, StartBit, EndBit, EncodedValue)
        End Sub

        ''' <summary>
        ''' Returns the raw bytes that EPCBitSet.GetBits produces for the range split by
        ''' BitsPerChar, with no decoding. The next overload adds a decoder on top of the same call.
        ''' </summary>
        Protected Function GetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, BitsPerChar As Integer) As Byte()
            Return mEPCBitSet.GetBits(StartBit, EndBit, BitsPerChar)
        End Function

        Protected Function GetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, BitsPerChar As Integer, Decoder As MultiCharacterDecoderDelegate) As String
            Dim EncodedValue As Byte() = mEPCBitSet.GetBits(StartBit, EndBit, BitsPerChar)
            Return Decoder(EncodedValue)
        End Function

        ''' <summary>
        ''' The encoder's byte array is written through the bit set's character overload, with the
        ''' same BitsPerChar split that the matching reader uses.
        ''' </summary>
        Protected Sub SetEPCField(FieldName As String, StartBit As Integer, EndBit As Integer, BitsPerChar As Integer, Encoder As MultiCharacterEncoderDelegate, Value As String)
            Dim EncodedValue As Byte() = Encoder(Value)
            mEPCBitSet.SetBits(StartBit, EndBit, BitsPerChar, EncodedValue)
        End Sub

        Protected Shared Function CreateEPCDataArray(NumWords As Integer) As UInt16()
            ' A VB array bound is the upper index, so NumWords 6 gives indices 0..5. NumWords 0
            ' gives Arr(-1), an empty array, and all elements start at zero.
            Dim Arr(NumWords - 1) As UInt16
            Return Arr
        End Function

#End Region
    End Class




End Namespace
