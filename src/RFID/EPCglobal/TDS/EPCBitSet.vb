' Stores a fixed-length bit string in an array of 16-bit words, left-aligned: the highest-numbered
' bit is the top bit of word 0, and bit 0 sits just above the unused padding at the low end of the
' last word. Initialize and Resize record the padding count and a mask of the live bits in the
' last word. Each single-bit method uses these to turn a bit number into a word index and a
' position, and the whole-set methods use the mask to keep padding bits zero. GetBits and SetBits
' build on Test and SetState to move bit fields to and from integers and byte arrays. The parse
' and string methods read and write binary or hex text with the most significant bit first.
Imports System.Text.RegularExpressions
Imports RenleTro.Utility


Namespace RFID.EPCglobal.TDS
  ''' <summary>
  ''' Marked not CLS-compliant because public members take and return unsigned types such as UInt16
  ''' and ULong.
  ''' </summary>
  <CLSCompliant(False)>
  Public Class EPCBitSet
    Implements IComparable, IComparable(Of EPCBitSet), IEquatable(Of EPCBitSet)

#Region "--- Constructors ---"

    ''' <summary>
    ''' Initialize grows the empty array to the needed word count, so every bit starts cleared.
    ''' </summary>
    Public Sub New(NumBits As Integer)
      Initialize(NumBits, New UInt16() {})
    End Sub


    ''' <summary>
    ''' Size is the word count times 16, so there is no padding, and the caller's array is copied.
    ''' </summary>
    Public Sub New(WordArray As UInt16())
      Initialize(WordArray.Length * 16, ArrayEx.Clone(WordArray))
    End Sub


    Public Sub New(NumBits As Integer, WordArray As UInt16())
      Initialize(NumBits, ArrayEx.Clone(WordArray))
    End Sub


    ''' <summary>
    ''' GetWords returns a copy, so the new set shares no storage with the source.
    ''' </summary>
    Public Sub New(WordBitSet As EPCBitSet)
      Initialize(WordBitSet.Size, WordBitSet.GetWords())
    End Sub


    ''' <summary>
    ''' When CloneArray is False the set keeps the caller's array, and changes through either are
    ''' seen by the other. This sharing ends if Initialize has to grow the array, because that makes
    ''' a new one.
    ''' </summary>
    Public Sub New(NumBits As Integer, WordArray As UInt16(), CloneArray As Boolean)
      If CloneArray Then
        WordArray = ArrayEx.Clone(WordArray)
      End If
      Initialize(NumBits, WordArray)
    End Sub

#End Region


#Region "--- Properties ---"

    ''' <summary>
    ''' Raw storage word: index 0 holds the highest-numbered bits, and the last word carries padding
    ''' in its low bits.
    ''' </summary>
    Default Public ReadOnly Property Word(Index As Integer) As UInt16
      Get
        Return mBitData(Index)
      End Get
    End Property


    Public ReadOnly Property Size() As Integer
      Get
        Return mNumBits
      End Get
    End Property


    Public ReadOnly Property NumWords() As Integer
      Get
        Return mBitData.Length
      End Get
    End Property


    Public ReadOnly Property Any() As Boolean
      Get
        ' Scans every word including the padding, so the result relies on padding bits being zero.
        For I = mBitData.Length - 1 To 0 Step -1
          If mBitData(I) <> 0 Then
            Return True
          End If
        Next
        Return False
      End Get
    End Property


    Public ReadOnly Property None() As Boolean
      Get
        Return Not Any
      End Get
    End Property


    Public ReadOnly Property Count As Integer
      Get
        Dim Result As Integer = 0
        For I = mBitData.Length - 2 To 0 Step -1
          Result += CountBits(mBitData(I))
        Next
        ' Earlier words are counted in full, but the last word is masked so padding bits are never
        ' counted.
        Return Result + CountBits(mBitData(mBitData.Length - 1) And mLastWordMask)
      End Get
    End Property


#End Region


#Region "--- Methods ---"

    ''' <summary>
    ''' Leading words are kept, so content stays left-aligned. Growing moves each old bit to a
    ''' higher number and adds zero bits at the low end, and shrinking drops the lowest bits. For
    ''' example, resizing 16 bits to 20 turns old bit 0 into bit 4, with new bits 0-3 zero.
    ''' </summary>
    Public Sub Resize(NumBits As Integer)
      mNumBits = NumBits
      Dim NumWords As Integer = (NumBits + 15) \ 16
      ReDim Preserve mBitData(NumWords - 1)
      mShiftBits = mBitData.Length * 16 - mNumBits
      If mShiftBits = 0 Then
        mLastWordMask = &HFFFFUS
      Else
        mLastWordMask = Not CUShort((CUShort(1) << (mShiftBits And 15)) - 1)
        ' Shrinking leaves old bits in the new padding, which is cleared.
        mBitData(mBitData.Length - 1) = mBitData(mBitData.Length - 1) And mLastWordMask
      End If
    End Sub


    ''' <summary>
    ''' Bit-Shifts the bitset this number of bits to the right.
    ''' </summary>
    Public Overloads Shared Operator >>(Value As EPCBitSet, Amount As Integer) As EPCBitSet
      ' Shifts a copy, leaving the operand unchanged; the << operator works the same way.
      Dim Result As New EPCBitSet(Value)
      Result.RightShift(Amount)
      Return Result
    End Operator


    ''' <summary>
    ''' Bit-Shifts the bitset this number of bits to the left.
    ''' </summary>
    Public Overloads Shared Operator <<(Value As EPCBitSet, Amount As Integer) As EPCBitSet
      Dim Result As New EPCBitSet(Value)
      Result.LeftShift(Amount)
      Return Result
    End Operator


    ''' <summary>
    ''' Bit-Shifts the bitset this number of bits to the left.
    ''' </summary>
    Public Sub LeftShift(ShiftBits As Integer)
      ' Moves bits toward word 0, that is, toward higher bit numbers. Bits leaving the top of word
      ' 0 are lost and zeros enter at the low end, so the padding stays zero without masking.
      If ShiftBits > 0 Then
        ' Whole words move first, then the remaining 0-15 bits. For example, shifting two words by
        ' 20 copies word 1 into word 0, clears word 1, then shifts by 4.
        Dim SkipWords = ShiftBits \ 16
        If SkipWords > 0 Then
          For I = 0 To (mBitData.Length - 1 - SkipWords)
            mBitData(I) = mBitData(I + SkipWords)
          Next
          For I = mBitData.Length - 1 - SkipWords + 1 To mBitData.Length - 1
            mBitData(I) = 0
          Next
        End If
        ShiftBits = ShiftBits Mod 16
        If ShiftBits > 0 Then
          ' Ascending order reads word I+1 before that word is itself shifted, so its top bits
          ' carry correctly into the low end of word I.
          For I = 0 To mBitData.Length - 1
            mBitData(I) = mBitData(I) << (ShiftBits And 15)
            If I < mBitData.Length - 1 Then
              mBitData(I) = mBitData(I) Or (mBitData(I + 1) >> (16 - ShiftBits))
            End If
          Next
        End If
      ElseIf ShiftBits < 0 Then
        RightShift(-ShiftBits)
      End If
    End Sub


    ''' <summary>
    ''' Bit-Shifts the bitset this number of bits to the right.
    ''' </summary>
    Public Sub RightShift(ShiftBits As Integer)
      ' Mirror of LeftShift: bits move toward the last word and lower bit numbers, and bits
      ' leaving bit 0 are lost.
      If ShiftBits > 0 Then
        Dim SkipWords = ShiftBits \ 16
        If SkipWords > 0 Then
          For I = mBitData.Length - 1 To SkipWords Step -1
            mBitData(I) = mBitData(I - SkipWords)
          Next
          For I = SkipWords - 1 To 0 Step -1
            mBitData(I) = 0
          Next
        End If
        ShiftBits = ShiftBits Mod 16
        If ShiftBits > 0 Then
          ' Descending order keeps word I-1 unshifted while its low bits carry into the top of
          ' word I.
          For I = mBitData.Length - 1 To 0 Step -1
            mBitData(I) = mBitData(I) >> (ShiftBits And 15)
            If I > 0 Then
              mBitData(I) = mBitData(I) Or (mBitData(I - 1) << (16 - ShiftBits))
            End If
          Next
        End If
        ' Bits shifted out past bit 0 land in the padding, which is cleared again.
        mBitData(mBitData.Length - 1) = mBitData(mBitData.Length - 1) And mLastWordMask
      ElseIf ShiftBits < 0 Then
        LeftShift(-ShiftBits)
      End If
    End Sub


    Public Sub Flip()
      For I = mBitData.Length - 2 To 0 Step -1
        mBitData(I) = mBitData(I) Xor &HFFFFUS
      Next
      ' The last word is XORed with the mask only, so padding bits stay zero.
      mBitData(mBitData.Length - 1) = mBitData(mBitData.Length - 1) Xor mLastWordMask
    End Sub


    Public Sub Flip(BitNum As Integer)
      If BitNum >= mNumBits Then
        Throw New IndexOutOfRangeException
      End If
      ' Same mapping in Reset, Set and Test. For example, with 20 bits (12 padding), bit 0 maps to
      ' word 19\16=1 at position (0+12) mod 16=12, bit 4 to word 0 at position 0, and bit 19 to
      ' word 0 at position 15.
      Dim WordNum As Integer = (mNumBits - 1 - BitNum) \ 16
      Dim BitInWord As Integer = (BitNum + mShiftBits) Mod 16
      Dim BitMask As UInt16 = CUShort(1 << (BitInWord And 15))
      mBitData(WordNum) = mBitData(WordNum) Xor BitMask
    End Sub


    ''' <summary>
    ''' Reset fills the bitset with false bits.
    ''' </summary>
    Public Sub Reset()
      ' Clears the padding along with the live bits.
      For I = mBitData.Length - 1 To 0 Step -1
        mBitData(I) = 0
      Next
    End Sub


    ''' <summary>
    ''' Resets a single bit to false.
    ''' </summary>
    Public Sub Reset(BitNum As Integer)
      If BitNum >= mNumBits Then
        Throw New IndexOutOfRangeException
      End If
      Dim WordNum As Integer = (mNumBits - 1 - BitNum) \ 16
      Dim BitInWord As Integer = (BitNum + mShiftBits) Mod 16
      Dim BitMask As UInt16 = CUShort(1 << (BitInWord And 15))
      mBitData(WordNum) = mBitData(WordNum) And Not BitMask
    End Sub


    ''' <summary>
    ''' Set fills the bitset with true bits.
    ''' </summary>
    Public Sub [Set]()
      For I = mBitData.Length - 2 To 0 Step -1
        mBitData(I) = &HFFFFUS
      Next
      ' The last word gets the mask, so only live bits become 1.
      mBitData(mBitData.Length - 1) = mLastWordMask
    End Sub


    ''' <summary>
    ''' Sets a single bit to true.
    ''' </summary>
    Public Sub [Set](BitNum As Integer)
      If BitNum >= mNumBits Then
        Throw New IndexOutOfRangeException
      End If
      Dim WordNum As Integer = (mNumBits - 1 - BitNum) \ 16
      Dim BitInWord As Integer = (BitNum + mShiftBits) Mod 16
      Dim BitMask As UInt16 = CUShort(1 << (BitInWord And 15))
      mBitData(WordNum) = mBitData(WordNum) Or BitMask
    End Sub


    Public Sub SetState(BitNum As Integer, State As Boolean)
      If (State) Then
        [Set](BitNum)
      Else
        Reset(BitNum)
      End If
    End Sub


    ''' <summary>
    ''' A BitNum at or above Size throws IndexOutOfRangeException, as in Flip, Reset and Set.
    ''' </summary>
    Public Function Test(BitNum As Integer) As Boolean
      If BitNum >= mNumBits Then
        Throw New IndexOutOfRangeException
      End If
      Dim WordNum As Integer = (mNumBits - 1 - BitNum) \ 16
      Dim BitInWord As Integer = (BitNum + mShiftBits) Mod 16
      Dim BitMask As UInt16 = CUShort(1 << (BitInWord And 15))
      Return ((mBitData(WordNum) And BitMask) <> 0)
    End Function


    '  This function returns ulong instead of ushort.  This allows getting more than 16 bits at
    '  at time without overflow.  The extra leading bits will simply be erased or written as
    '  zeroes and will not be usable.
    '  Actual bits read is based on LastBit minus FirstBit.
    ' The bit order in which we get the bits is from bit #LastBit to bit #FirstBit.
    Public Function GetBits(LastBit As Integer, FirstBit As Integer) As ULong
      ' Each step shifts the result left, so LastBit lands in the most significant position. For
      ' example, if bits 7..4 are 1,0,1,1, then GetBits(7, 4) returns 1011b = 11. If LastBit is
      ' below FirstBit, the loop never runs and 0 is returned.
      Dim Value As ULong = 0
      For I = LastBit To FirstBit Step -1
        Value <<= 1
        If [Test](I) Then
          Value = Value Or CULng(1)
        End If
      Next
      Return Value
    End Function


    '  This version of GetBits allows grabbing bit data that is evenly divisible into
    '  bytes, but grabbing multiple bytes at a time.
    Public Function GetBits(LastBit As Integer, FirstBit As Integer, BitsPerByte As Integer) As Byte()
      ' NumBytes rounds down, so leftover bits next to FirstBit are not returned. For example,
      ' with LastBit 19, FirstBit 0 and 8 bits per byte, byte 0 holds bits 19-12, byte 1 holds
      ' bits 11-4, and bits 3-0 are skipped.
      Dim NumBytes As Integer = (LastBit - FirstBit + 1) \ BitsPerByte
      Dim ByteArray(NumBytes - 1) As Byte
      For ByteNum = 0 To NumBytes - 1
        Dim HighBit As Integer = LastBit - ByteNum * BitsPerByte
        Dim LowBit As Integer = HighBit - BitsPerByte + 1
        ' CByte throws OverflowException when a group's value exceeds 255, which can happen when
        ' BitsPerByte is above 8.
        ByteArray(ByteNum) = CByte(GetBits(HighBit, LowBit))
      Next
      Return ByteArray
    End Function


    Public Sub SetBits(LastBit As Integer, FirstBit As Integer, BitData As ULong)
      ' Walks upward from FirstBit, taking the low bit of BitData each step. The least significant
      ' bit of BitData therefore lands on FirstBit, mirroring GetBits, and higher bits of BitData
      ' beyond the span are ignored. For example, SetBits(7, 4, 11) writes 1, 1, 0, 1 to bits 4,
      ' 5, 6, 7.
      For I = FirstBit To LastBit
        SetState(I, Convert.ToBoolean(BitData Mod 2))
        BitData >>= 1
      Next
    End Sub


    ''' <summary>
    ''' SetBits overloads are the same as GetBits, but setting data.
    ''' </summary>
    Public Sub SetBits(LastBit As Integer, FirstBit As Integer, BitData As Byte)
      SetBits(LastBit, FirstBit, CULng(BitData))
    End Sub


    Public Sub SetBits(LastBit As Integer, FirstBit As Integer, BitData As Integer)
      SetBits(LastBit, FirstBit, CULng(BitData))
    End Sub


    Public Sub SetBits(LastBit As Integer, FirstBit As Integer, BitData As UInt32)
      SetBits(LastBit, FirstBit, CULng(BitData))
    End Sub


    Public Sub SetBits(LastBit As Integer, FirstBit As Integer, BitsPerByte As Integer, ByteArray() As Byte)
      Dim NumBits As Integer = LastBit - FirstBit + 1
      ' Fits the array to the whole groups in the span, dropping extra bytes or adding zero bytes.
      ' ReDim makes a new array for the local parameter, so the caller's array keeps its length.
      ReDim Preserve ByteArray(NumBits \ BitsPerByte - 1)
      Dim NumBytes As Integer = ByteArray.Length
      For ByteNum = 0 To NumBytes - 1
        Dim HighBit As Integer = LastBit - ByteNum * BitsPerByte
        Dim LowBit As Integer = HighBit - BitsPerByte + 1
        ' Byte 0 goes to the highest group, as in the byte-array GetBits.
        SetBits(HighBit, LowBit, ByteArray(ByteNum))
      Next
      ' Bits left below the last whole group, next to FirstBit, are zeroed. For example, with
      ' LastBit 11, FirstBit 0 and 8 bits per byte, bits 11-4 come from byte 0 and bits 3-0 are
      ' cleared.
      Dim NumZeroes As Integer = NumBits - NumBytes * BitsPerByte
      If NumZeroes > 0 Then
        SetBits((FirstBit + NumZeroes - 1), FirstBit, 0)
      End If
    End Sub


    Public Function GetWords() As UInt16()
      ' Returns a copy, so callers cannot change the stored words through it.
      Return ArrayEx.Clone(mBitData)
    End Function


    Public Function GetBinString() As String
      Dim Result As String
      Result = ""
      For I = 0 To mBitData.Length - 1
        For J = 15 To 0 Step -1
          Dim BitMask As UInt16 = CUShort(1 << (J And 15))
          If (mBitData(I) And BitMask) <> 0 Then
            Result += "1"
          Else
            Result += "0"
          End If
        Next
      Next
      ' Every word is written most significant bit first, so the first character is the highest
      ' bit, and the trailing padding characters are cut. For example, 20 bits give 32 characters,
      ' of which 12 are cut.
      Result = Result.Substring(0, Result.Length - mShiftBits)
      Return Result
    End Function


    Public Function GetHexString() As String
      Dim Result As String = ""
      For I = 0 To mBitData.Length - 1
        Result += mBitData(I).ToString("X4")
      Next
      ' Only whole padding digits are removed. For example, 18 bits give 8 digits, and 14\4=3 are
      ' dropped, leaving 5 digits whose last digit's low 2 bits are padding.
      Result = Result.Substring(0, Result.Length - (mShiftBits \ 4))
      Return Result
    End Function


    Public Shared Function ParseBinary(BinaryString As String) As EPCBitSet
      ' An empty string passes the check and yields a set of 0 bits.
      If Not Regex.IsMatch(BinaryString, "^[01]*$") Then
        Throw New ArgumentException("Binary values should only include '0' or '1': " & BinaryString)
      End If
      Dim NumBits As Integer = BinaryString.Length
      Dim NumWords As Integer = (NumBits + 15) \ 16
      ' Padding on the right keeps the text left-aligned, so the first character becomes the
      ' highest bit. For example, "101" gives Size 3 and the word 1010000000000000b = &HA000, with
      ' 13 padding bits.
      BinaryString = BinaryString.PadRight(NumWords * 16, "0"c)
      Dim WordSet(NumWords - 1) As UInt16
      For I = 0 To NumWords - 1
        WordSet(I) = Convert.ToUInt16(BinaryString.Substring(I * 16, 16), 2)
      Next
      Return New EPCBitSet(NumBits, WordSet)
    End Function


    Public Shared Function ParseHex(HexString As String) As EPCBitSet
      If Not Regex.IsMatch(HexString, "^[0-9a-fA-F]*$") Then
        Throw New ArgumentException("Hex values should only include '0-9' or 'a-fA-F': " & HexString)
      End If
      ' Each hex digit supplies 4 bits, so parsed sizes are always multiples of 4.
      Dim NumBits As Integer = HexString.Length * 4
      Dim NumWords As Integer = (NumBits + 15) \ 16
      HexString = HexString.PadRight(NumWords * 4, "0"c)
      Dim WordSet As UInt16() = New UInt16(NumWords - 1) {}
      For I = 0 To NumWords - 1
        WordSet(I) = Convert.ToUInt16(HexString.Substring(I * 4, 4), 16)
      Next
      Return New EPCBitSet(NumBits, WordSet)
    End Function


    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
      ' TryCast yields Nothing for any object that is not an EPCBitSet, and Compare ranks Nothing
      ' below Me, giving 1.
      Return Compare(Me, TryCast(obj, EPCBitSet))
    End Function


    Public Function CompareTo(other As EPCBitSet) As Integer Implements IComparable(Of EPCBitSet).CompareTo
      Return Compare(Me, other)
    End Function


    Public Overloads Function Equals(other As EPCBitSet) As Boolean Implements IEquatable(Of EPCBitSet).Equals
      Return (Compare(Me, other) = 0)
    End Function


    Public Overloads Shared Function Equals(v1 As EPCBitSet, v2 As EPCBitSet) As Boolean
      Return (Compare(v1, v2) = 0)
    End Function


    ''' <summary>
    ''' Ordering rules: the same reference gives 0, Nothing sorts lowest, and more bits is larger
    ''' whatever the contents. Equal sizes are compared word by word starting from the last word,
    ''' which holds the lowest bit numbers, so the first difference found from that end decides.
    ''' </summary>
    Public Shared Function Compare(v1 As EPCBitSet, v2 As EPCBitSet) As Integer
      If v1 Is v2 Then
        Return 0
      End If
      If v2 Is Nothing Then
        Return 1
      End If
      If v1 Is Nothing Then
        Return -1
      End If
      If v1.mNumBits > v2.mNumBits Then
        Return 1
      End If
      If v1.mNumBits < v2.mNumBits Then
        Return -1
      End If
      For I = v1.mBitData.Length - 1 To 0 Step -1
        If v1.mBitData(I) > v2.mBitData(I) Then
          Return 1
        End If
        If v1.mBitData(I) < v2.mBitData(I) Then
          Return -1
        End If
      Next
      Return 0
    End Function

#End Region


#Region "--- Protected Methods/Variables/Constructors ---"

    ''' <summary>
    ''' mShiftBits must equal the word count times 16 minus mNumBits, and mLastWordMask must cover
    ''' only the live bits of the last word. In this class, only Initialize and Resize recompute
    ''' them.
    ''' </summary>
    Protected mNumBits As Integer
    Protected mBitData As UInt16()
    Protected mShiftBits As Integer
    Protected mLastWordMask As UInt16

    Protected Sub Initialize(NumBits As Integer, WordArray As UInt16())
      ' A short array is grown to cover NumBits, and a long one is kept as is. The array is stored
      ' by reference, so copying is left to the constructors.
      Dim NumWords As Integer = (NumBits + 15) \ 16
      If WordArray.Length < NumWords Then
        ReDim Preserve WordArray(NumWords - 1)
      End If
      mNumBits = NumBits
      mBitData = WordArray
      mShiftBits = mBitData.Length * 16 - mNumBits
      If mShiftBits = 0 Then
        mLastWordMask = &HFFFFUS
      Else
        ' The mask clears the low mShiftBits bits. For example, 20 bits give 12 padding bits,
        ' (1<<12)-1 = &H0FFF, and Not gives &HF000.
        mLastWordMask = Not CUShort((CUShort(1) << (mShiftBits And 15)) - 1)
      End If
    End Sub


    ''' <summary>
    ''' Hamming Weight(The number of nonzero digits within a numeral)
    ''' </summary>
    Private Shared Function CountBits(Value As UInt16) As Integer
      Dim Result As Integer = 0
      ' Tests each of the 16 positions in turn and counts the set ones.
      For J = 0 To 16 - 1
        Dim BitMask As UInt16 = CUShort(1 << (J And 15))
        If (Value And BitMask) <> 0 Then
          Result += 1
        End If
      Next
      Return Result
    End Function
#End Region

  End Class

End Namespace
