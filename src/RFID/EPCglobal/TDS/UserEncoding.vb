Namespace RFID.EPCglobal.TDS
    <System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
    <CLSCompliant(False)>
    Public Class UserEncoding
        Inherits UserMemory

#Region "Variable Declarations"

        Protected Delegate Function NumericDecoderDelegate(ByVal EncodedValue As ULong) As String
        Protected Delegate Function NumericEncoderDelegate(ByVal Value As String) As ULong
        Protected Delegate Function DateDecoderDelegate(ByVal EncodedValue As UShort) As Date
        Protected Delegate Function DateEncoderDelegate(ByVal Value As Date) As UShort
        Protected Delegate Function TimeDecoderDelegate(ByVal Encodedvalue As UShort) As TimeSpan
        Protected Delegate Function TimeEncoderDelegate(ByVal Value As TimeSpan) As UShort

        Protected Delegate Function MultiCharacterDecoderDelegate(ByVal EncodedValue() As Byte) As String
        Protected Delegate Function MultiCharacterEncoderDelegate(ByVal Value As String) As Byte()

        ''' <summary>
        ''' The bit view over mUserData. Only InitUserEncoding sets it, so after the protected
        ''' parameterless constructor it stays Nothing until a subclass calls that method.
        ''' </summary>
        Private mEPCBits As EPCBitSet   ' All EPC Tag Data is held here.

#End Region

#Region "Public Properties/ Methods"

        ''' <summary>
        ''' number of bits in this encoding
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property NumBits() As Integer
            Get
                Return mEPCBits.Size
            End Get
        End Property


        ''' <summary>
        ''' Name of this Encoding
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Name() As String
            Get
                ' _EncodingScheme returns Nothing here and is overridden by subclasses. The same
                ' name is passed to EPCFieldOutOfRangeException when a field check fails.
                Return Me._EncodingScheme
            End Get
        End Property

        ''' <summary>
        ''' Prefix to this encoding when used in a URL
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property UriTagPrefix() As String
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides Function GetBinString() As String
            Return mEPCBits.GetBinString()
        End Function

        Public Overrides Function GetHexString() As String
            Return mEPCBits.GetHexString()
        End Function

        Public Overrides Function ToString() As String
            Return GetHexString()
        End Function

#End Region

#Region "Initialization"

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Init from Array of UserData
        ''' </summary>
        ''' <param name="UserData"></param>
        ''' <remarks></remarks>
        Protected Sub New(ByVal UserData() As UShort)
            Dim NumBits As Integer
            ' One word holds 16 bits, so 4 words give 64 bits. A Nothing array fails here, before
            ' anything is stored.
            NumBits = UserData.Length * 16
            InitUserEncoding(NumBits, UserData)
        End Sub

        ''' <summary>
        ''' Allows a bit count other than the array length times 16.
        ''' </summary>
        Protected Sub New(ByVal NumBits As Integer, ByVal UserData() As UShort)
            InitUserEncoding(NumBits, UserData)
        End Sub

        Protected Sub InitUserEncoding(ByVal NumBits As Integer, ByVal UserData() As UShort)
            ' Order matters: the bit set is built from mUserData, so the words must be stored
            ' first.
            Me.InitUserMemory(UserData)
            mEPCBits = New EPCBitSet(NumBits, mUserData, False)
        End Sub

#End Region

#Region "EPC Field Data Decoding"

        Protected Overridable ReadOnly Property _EncodingScheme() As String
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Gets the value of a bit field as an unsigned integer. The bit fields can be up to 64 bit in length. The most significant bit of the field value will be the most significant bit.
        ''' </summary>
        ''' <param name="StartBit">field starting bit index</param>
        ''' <param name="EndBit">field ending bit index</param>
        ''' <returns>unsigned integer field value</returns>
        Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer) As ULong
            ' This overload does no range check. StartBit and EndBit follow EPCBitSet.GetBits.
            Return mEPCBits.GetBits(StartBit, EndBit)
        End Function

        Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Value As ULong)
            mEPCBits.SetBits(StartBit, EndBit, Value)
        End Sub

        ''' <summary>
        ''' Gets the value of a bit field as an unsigned integer. The bit fields can be up to 64 bit in length. The most significant bit of the field value will be the most significant bit.
        ''' </summary>
        ''' <param name="StartBit">field starting bit index <see cref="EPCBitSet.GetBits"/></param>
        ''' <param name="EndBit">field ending bit index</param>
        ''' <param name="MinValue">minimum allowed field value</param>
        ''' <param name="MaxValue">maximum allowed field value</param>
        ''' <returns>unsigned integer field value</returns>
        Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong) As ULong
            Dim FieldValue As ULong

            ' The value is read first and then validated, so an out-of-range stored value throws
            ' instead of being returned.
            FieldValue = GetEPCField(FieldName, StartBit, EndBit)
            Me.CheckFieldValueOutOfRange(FieldName, FieldValue, MinValue, MaxValue)
            Return FieldValue
        End Function

        Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong, ByVal Value As ULong)
            ' The value is validated before it is written, so a rejected value leaves the bits
            ' unchanged.
            Me.CheckFieldValueOutOfRange(FieldName, Value, MinValue, MaxValue)
            SetEPCField(FieldName, StartBit, EndBit, Value)
        End Sub

        ''' <summary>
        ''' Check if the specified field is in range
        ''' </summary>
        ''' <param name="FieldName">Name of field being checked</param>
        ''' <param name="StartBit">Starting bit of field being checked</param>
        ''' <param name="EndBit">Ending bit of field being checked</param>
        ''' <param name="MinValue">minimum allowable value for the field</param>
        ''' <param name="MaxValue">maximum allowable value for the field</param>
        ''' <returns>true if the field is within range, false otherwise</returns>
        Protected Function IsEPCFieldInRange(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong) As Boolean
            Dim FieldValue As ULong

            FieldValue = GetEPCField(FieldName, StartBit, EndBit)
            ' Unlike the GetEPCField overload that takes bounds, this returns False instead of
            ' throwing.
            Return Not IsFieldValueOutOfRange(FieldName, FieldValue, MinValue, MaxValue)
        End Function

        Protected Function IsFieldValueOutOfRange(ByVal Fieldname As String, ByVal Value As ULong, ByVal MinValue As ULong, ByVal MaxValue As ULong) As Boolean
            ' Both bounds are inclusive. With MinValue 1 and MaxValue 12, the values 0 and 13 are
            ' out of range, while 1 and 12 are not.
            If Value < MinValue Or MaxValue < Value Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Check to see if an internal calculated value is out of range.  Used when decoding a tag.
        ''' </summary>
        ''' <param name="FieldName">Name of the field being checked</param>
        ''' <param name="Value">value</param>
        ''' <param name="MinValue">minimum allowable value</param>
        ''' <param name="MaxValue">maximum allowable value</param>
        ''' <exception cref="EPCFieldOutOfRangeException">EPC field value not within range</exception>
        Protected Sub CheckFieldValueOutOfRange(ByVal FieldName As String, ByVal Value As ULong, ByVal MinValue As ULong, ByVal MaxValue As ULong)
            If IsFieldValueOutOfRange(FieldName, Value, MinValue, MaxValue) Then
                Throw New EPCFieldOutOfRangeException(Me.Name, FieldName, Value, MinValue, MaxValue)
            End If
        End Sub


        Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Decoder As NumericDecoderDelegate) As String
            Dim Value As ULong
            Value = GetEPCField(FieldName, StartBit, EndBit)
            ' The decoder gets the raw field value. Any exception it raises passes to the caller.
            Return Decoder(Value)
        End Function

        Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Encoder As NumericEncoderDelegate, ByVal Value As String)
            Dim EncodedValue As ULong
            ' The encoded value is written without a range check.
            EncodedValue = Encoder(Value)
            SetEPCField(FieldName, StartBit, EndBit, EncodedValue)
        End Sub

        ' Because this is just UInt16
        Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Decoder As DateDecoderDelegate) As Date
            Dim Value As UShort
            ' The ULong field value is narrowed to UShort, so fields read through the date and
            ' time overloads should be at most 16 bits wide.
            Value = GetEPCField(FieldName, StartBit, EndBit)
            Return Decoder(Value)
        End Function

        Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Encoder As DateEncoderDelegate, ByVal Value As Date)
            Dim EncodedValue As UShort
            EncodedValue = Encoder(Value)
            SetEPCField(FieldName, StartBit, EndBit, EncodedValue)
        End Sub

        Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Decoder As TimeDecoderDelegate) As TimeSpan
            Dim Value As UShort
            Value = GetEPCField(FieldName, StartBit, EndBit)
            Return Decoder(Value)
        End Function

        Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal Encoder As TimeEncoderDelegate, ByVal Value As TimeSpan)
            Dim EncodedValue As UShort
            EncodedValue = Encoder(Value)
            SetEPCField(FieldName, StartBit, EndBit, EncodedValue)
        End Sub

        ''' <summary>
        ''' Gets the value of a bit field as an array of characters.
        ''' </summary>
        ''' <param name="FieldName">field name</param>
        ''' <param name="StartBit">field starting bit index</param>
        ''' <param name="EndBit">field ending bit index</param>
        ''' <param name="BitsPerChar">Bits per character</param>
        ''' <returns>field value as bytes</returns>
        Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal BitsPerChar As Integer) As Byte()
            Return mEPCBits.GetBits(StartBit, EndBit, BitsPerChar)
        End Function

        Protected Function GetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal BitsPerChar As Integer, ByVal Decoder As MultiCharacterDecoderDelegate) As String
            ' NOTE: Decode Scheme is specified with an array of Bytes being passed in... EPCBitSet does NOT care

            Dim Value() As Byte
            ' EPCBitSet splits the field into BitsPerChar-bit pieces. The decoder alone decides
            ' how those bytes become text.
            Value = mEPCBits.GetBits(StartBit, EndBit, BitsPerChar)
            Return Decoder(Value)
        End Function

        Protected Sub SetEPCField(ByVal FieldName As String, ByVal StartBit As Integer, ByVal EndBit As Integer, ByVal BitsPerChar As Integer, ByVal Encoder As MultiCharacterEncoderDelegate, ByVal Value As String)
            Dim EncodedValue() As Byte
            EncodedValue = Encoder(Value)
            ' The encoded bytes go straight to the bit set, with no range check like the one the
            ' numeric overloads offer.
            mEPCBits.SetBits(StartBit, EndBit, BitsPerChar, EncodedValue)
        End Sub

#End Region

#Region "User Data Creation"

        Protected Shared Function CreateUserDataArray(ByVal NumWords As Integer) As UShort()
            ' VB takes the upper index, so NumWords 8 gives UShort(7), which is eight words.
            ' NumWords 0 gives an empty array.
            Return New UShort(NumWords - 1) {}
        End Function

#End Region

    End Class

#Region "User Memory Factories"

    Public Class UserEncodingFactory

        Public Shared Function Create(ByVal UserMem As UserMemory) As UserEncoding
            ' Only the user data words are passed on, so the registered sub-factories pick the
            ' result type, not the runtime type of UserMem.
            Return Create(UserMem.GetUserData)
        End Function

        Public Shared Function Create(ByVal UserEnc As UserEncoding) As UserEncoding
            Return UserMemoryTagFactory.Create(UserEnc.GetUserData())
        End Function

        ''' <summary>
        ''' Attempts to create a tag from the given user data.  If the tag cannot be decoded then 
        ''' UserMemoryTag will be returned.
        ''' </summary>
        ''' <param name="UserData">user data</param>
        ''' <returns>tag instance</returns>
        ''' <remarks></remarks>
        Public Shared Function Create(ByVal UserData() As UShort) As UserEncoding
            Return UserMemoryTagFactory.Create(UserData)
        End Function

        Public Shared Function Create(ByVal NumBits As Integer, ByVal UserData() As UShort) As UserEncoding
            Return UserMemoryTagFactory.Create(NumBits, UserData)
        End Function

        ''' <summary>
        ''' Attempts to parse a user memory from the given string.   Expecting the string to be in one of the following formats:
        ''' <list type="bullet">
        ''' <item>Binary: '^[01]+$'</item>
        ''' <item>Hex: '^[0-9A-Fa-f]+$'</item>
        ''' </list>
        ''' </summary>
        ''' <param name="Str">string to parse</param>
        ''' <returns>UserEncoding</returns>
        ''' <remarks></remarks>
        Public Shared Function Parse(ByVal Str As String) As UserEncoding
            Dim Tag As UserEncoding

            Tag = Nothing
            ' Binary is tried first. A string such as "1010" also matches the hex pattern, but
            ' here it yields 4 bits rather than 16.
            If TryParseBinary(Str, Tag) Then
                Return Tag
            ElseIf TryParseHex(Str, Tag) Then
                Return Tag
            Else
                Throw New System.ArgumentException(String.Format("String [{0}] is neither a binary or hex format.", Str))
            End If
        End Function

        Public Shared Function TryParse(ByVal Str As String, ByRef Tag As UserEncoding) As Boolean
            Try
                Tag = Parse(Str)
                ' Any exception from Parse, including one for a Nothing string, becomes False with
                ' Tag set to Nothing.
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

        Public Shared Function ParseBinary(ByVal Str As String) As UserEncoding
            Dim Tag As UserEncoding
            Dim UserMem As UserMemory

            UserMem = Nothing
            ' Parsing and factory selection are separate steps, so a valid binary string can still
            ' come back as a plain UserMemoryTag. The string's length is its bit count.
            If (UserMemory.TryParseBinary(Str, UserMem)) Then
                Tag = Create(Str.Length, UserMem.GetUserData())
                Return Tag
            Else
                Throw New System.ArgumentException(String.Format("String [{0}] is not a valid binary string.", Str))
            End If
        End Function

        Public Shared Function TryParseBinary(ByVal Str As String, ByRef Tag As UserEncoding) As Boolean
            Try
                Tag = ParseBinary(Str)
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

        Public Shared Function ParseHex(ByVal Str As String) As UserEncoding
            Dim Tag As UserEncoding
            Dim UserMem As UserMemory

            UserMem = Nothing
            If (UserMemory.TryParseHex(Str, UserMem)) Then
                Tag = Create(UserMem)
                Return Tag
            Else
                Throw New System.ArgumentException(String.Format("String [{0}] is not a valid hexidecimal string.", Str))
            End If
        End Function


        Public Shared Function TryParseHex(ByVal Str As String, ByRef Tag As UserEncoding) As Boolean
            Try
                Tag = ParseHex(Str)
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

    End Class

#End Region

End Namespace
