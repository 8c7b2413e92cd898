Imports System.Text.RegularExpressions

Imports RenleTro.RFID.EPCglobal.TDS.SGLN195
Imports RenleTro.RFID.EPCglobal.TDS.GID96
Namespace RFID.EPCglobal.TDS
#Region " EPCglobal TDS Functions "

	<HideModuleName()> _
	<System.CLSCompliant(False)> _
	Public Module Functions

		''' <summary>
		''' Each header is a TID's first 32 bits, read as its first two 16-bit words.
		''' </summary>
		Public Const MONZA_4D_TID_HEADER As UInt32 = &HE2801100UI
		Public Const MONZA_4E_TID_HEADER As UInt32 = &HE280110CUI
		''' <summary>E2801105</summary>
		Public Const MONZA_4QT_TID_HEADER As UInt32 = &HE2801105UI
		''' <summary>E2801114</summary>
		Public Const MONZA_4i_TID_HEADER As UInt32 = &HE2801114UI
		''' <summary>E2801130</summary>
		Public Const MONZA_5_TID_HEADER As UInt32 = &HE2801130UI
		''' <summary>E2801160</summary>
		Public Const MONZA_R6_TID_HEADER As UInt32 = &HE2801160UI
		''' <summary>E2801170</summary>
		Public Const MONZA_R6P_TID_HEADER As UInt32 = &HE2801170UI
		Public Const MONZA_S6C_TID_HEADER As UInt32 = &HE2801171UI
		''' <summary>E2003412</summary>
		Public Const HIGGS3_TID_HEADER As UInt32 = &HE2003412UI
		''' <summary>E2003414</summary>
		Public Const HIGGS4_TID_HEADER As UInt32 = &HE2003414UI
		Public Const NXP_G2XL_TID_HEADER As UInt32 = &HE2006003UI
		Public Const NXP_G2XM_TID_HEADER As UInt32 = &HE2006004UI
		''' <summary>E2006806</summary>
		Public Const NXP_G2iL_TID_HEADER As UInt32 = &HE2006806UI
		''' <summary>E2006807</summary>
		Public Const NXP_G2iLPLUS_TID_HEADER As UInt32 = &HE2006807UI
		''' <summary>E200680A</summary>
		Public Const NXP_G2iM_TID_HEADER As UInt32 = &HE200680AUI
		''' <summary>E200680B</summary>
		Public Const NXP_G2iMPLUS_TID_HEADER As UInt32 = &HE200680BUI
		Public Const NXP_UCODE7_TID_HEADER As UInt32 = &HE2806810UI

		''' <summary>Verifies a serialized TID to ensure that the length is correct, given its header (TID class).</summary>
		''' <param name="TID">The TID data to be tested, serialized in big-endian format.</param>
		''' <returns>True if the TID is valid; false otherwise.</returns>
		''' <remarks></remarks>
		Public Function VerifySerializedTID(ByVal TID As UInt16()) As Boolean
			' The array is copied into a list so the list overload applies the full check,
			' including its own four-word minimum.
			If (TID Is Nothing) OrElse (TID.Length < 2) Then
				Return False
			Else
				Dim lst As New List(Of UInt16)
				lst.AddRange(TID)
				Return VerifySerializedTID(lst)
			End If
		End Function

		''' <summary>Verifies a serialized TID to ensure that the length is correct, given its header (TID class).</summary>
		''' <param name="TID">The TID data to be tested, serialized in big-endian format.</param>
		''' <returns>True if the TID is valid; false otherwise.</returns>
		''' <remarks></remarks>
		Public Function VerifySerializedTID(ByVal TID As List(Of UInt16)) As Boolean

#If Not PocketPC OrElse Not DisableResourceIntensiveFeatures Then

			' E2806302ED764ABD14701C9031C1F729
			' E2806302
			' ED764ABD14701C9031C1F729

			' E280698000050001511F963C
			' E2806980
			'     00050001511F963C

			If (TID Is Nothing) OrElse (TID.Count < 4) Then
				' Fewer than 4 words cannot hold a header plus either supported length.
				Return False
			End If

			Dim TIDDataWordLength As Integer = 6
			' The first two words form the 32-bit header, high word first: &HE280 and &H1100 give
			' &HE2801100.
			Dim TIDType As UInt32 = (CUInt(TID(0)) << 16) + TID(1)
			Select Case TIDType
				Case HIGGS3_TID_HEADER, HIGGS4_TID_HEADER, _
					MONZA_4D_TID_HEADER, MONZA_4E_TID_HEADER, MONZA_4i_TID_HEADER, MONZA_4QT_TID_HEADER, _
					MONZA_5_TID_HEADER, MONZA_R6_TID_HEADER, MONZA_R6P_TID_HEADER, MONZA_S6C_TID_HEADER, _
					NXP_UCODE7_TID_HEADER, NXP_G2iM_TID_HEADER, NXP_G2iMPLUS_TID_HEADER
					TIDDataWordLength = 6
				Case NXP_G2iL_TID_HEADER, NXP_G2iLPLUS_TID_HEADER, NXP_G2XL_TID_HEADER, NXP_G2XM_TID_HEADER
					TIDDataWordLength = 4
				Case Else
					' Read error
					TIDDataWordLength = -1
			End Select

			' The count includes the two header words and must match exactly, so both longer and
			' shorter reads fail. The -1 for an unknown header never matches.
			Return (TID.Count = TIDDataWordLength)

#End If

		End Function

		Public Function WordsForNumBits(ByVal NumBits As Integer) As Integer
			' Rounds up to whole 16-bit words: 195 bits give 13 words, and 0 gives 0.
			Return (NumBits + 15) \ 16
		End Function

		''' <summary>Retrieve the allocation class identity from a TID.</summary>
		''' <param name="TID"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetAllocClassIdFromTID(ByVal TID As System.UInt32) As Byte
			' Takes the top 8 bits: &HE2801100 gives &HE2.
			Return CByte((TID >> 24) And &HFF)
		End Function

		''' <summary>Retrieve the allocation class identity from a TID.</summary>
		''' <param name="TID16"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetAllocClassIdFromTID(ByVal TID16() As UInt16) As Byte
			' TID16 needs at least two words, high word first. A shorter array throws
			' IndexOutOfRangeException.
			Return GetAllocClassIdFromTID(CType(TID16(0), UInt32) << 16 Or CType(TID16(1), UInt32))
		End Function

		''' <summary>Retrieve the tag mask designer identity from a TID.</summary>
		''' <param name="TID"></param>
		''' <returns></returns>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetTagMaskDesignerIdFromTID(ByVal TID As System.UInt32) As UInt16
			' Takes bits 23 to 12: &HE2801100 gives &H801.
			Return CType((TID >> 12) And &HFFF, UInt16)
		End Function

		''' <summary>Retrieve the tag mask designer identity from a TID.</summary>
		''' <param name="TID16"></param>
		''' <returns></returns>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetTagMaskDesignerIdFromTID(ByVal TID16() As UInt16) As UInt16
			Return GetTagMaskDesignerIdFromTID(CType(TID16(0), UInt32) << 16 Or CType(TID16(1), UInt32))
		End Function

		''' <summary>Retrieve the tag model number from a TID.</summary>
		''' <param name="TID"></param>
		''' <returns></returns>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetTagModelNumberTID(ByVal TID As System.UInt32) As UInt16
			' Takes the low 12 bits: &HE2801100 gives &H100.
			Return CType((TID >> 0) And &HFFF, UInt16)
		End Function

		''' <summary>Retrieve the tag model number from a TID.</summary>
		''' <param name="TID16"></param>
		''' <returns></returns>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetTagModelNumberTID(ByVal TID16() As UInt16) As UInt16
			Return GetTagModelNumberTID(CType(TID16(0), UInt32) << 16 Or CType(TID16(1), UInt32))
		End Function

		Public Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal NSIToggleBit As Boolean, ByVal AFI As Byte) As UInt16
			' Bits 15 to 11 hold the length in words, so NumWords must be 0 to 31. Higher bits are
			' shifted out of the 16-bit value, and a negative count makes CUShort throw
			' OverflowException.
			Dim epc As UInt16 = CUShort(NumWords) << 11

			' UMI and XPCW1 are always written as 0.
			Dim umi As UInt16 = 0		'bit 10 UMI
			Dim xpcw1 As UInt16 = 0		'bit 9 XPCW1 Indication

			Dim nsi As UInt16 = CUShort(IIf(NSIToggleBit, 1, 0)) << 8

			' AFI goes into bits 7 to 0 only when the NSI toggle bit is set; otherwise those bits
			' are 0. For example, 6 words with NSI set and AFI &HA2 give &H3000 Or &H100 Or &HA2 =
			' &H31A2.
			Dim afiBits As UInt16 = CUShort(IIf(NSIToggleBit, AFI, 0)) << 0

			Return epc Or umi Or xpcw1 Or nsi Or afiBits
		End Function

		Public Function GetNumWordsFromPC(ByVal PC As UInt16) As Integer
			' Yields 0 to 31: &H31A2 gives 6.
			Return PC >> 11
		End Function

		Public Function GetUMIBitFromPC(ByVal PC As UInt16) As Boolean
			Return ((PC >> 10) And &H1) <> 0
		End Function

		Public Function GetXPCW1IndBitFromPC(ByVal PC As UInt16) As Boolean
			Return ((PC >> 9) And &H1) <> 0
		End Function

		Public Function GetNSIToggleBitFromPC(ByVal PC As UInt16) As Boolean
			Return ((PC >> 8) And &H1) <> 0
		End Function

		Public Function GetAFIFromPC(ByVal PC As UInt16) As Byte
			' Reverses the AFI placement: &H31A2 gives &HA2.
			Return PC And &HFF
		End Function

	End Module

#End Region

	<System.CLSCompliant(False)> _
	Public Class NonEPCTag
		Inherits EPCEncoding
		Implements IComparable(Of UndefinedEPCTag)
		Implements IEquatable(Of UndefinedEPCTag)

		Public Const TagEncodingName As String = "Non-EPC"

		Public Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
			MyBase.New(Gen2PC, EPCData)
		End Sub

		Public Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
			MyBase.New(NumBits, Gen2PC, EPCData)
		End Sub

		Public Overrides ReadOnly Property UriTagPrefix() As String
			Get
				Return Nothing
			End Get
		End Property

		Public Overrides Function GetEncodingString() As String
			Return Nothing
		End Function

		Public Overrides Function GetGS1IdString() As String
			Return Nothing
		End Function

		Public Overloads Function CompareTo(ByVal obj As Object) As Integer
			Return Compare(Me, TryCast(obj, EPCTag))
		End Function

		Public Overloads Function CompareTo(ByVal other As UndefinedEPCTag) As Integer Implements System.IComparable(Of UndefinedEPCTag).CompareTo
			Return Compare(Me, other)
		End Function

		Public Overloads Function Equals(ByVal other As UndefinedEPCTag) As Boolean Implements System.IEquatable(Of UndefinedEPCTag).Equals
			Return (Compare(Me, other) = 0)
		End Function

		Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
			Return EPCMemory.Compare(v1, v2)
		End Function

		Protected Sub New()
		End Sub

		Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)

			' Only PCs with the NSI toggle bit set are accepted here. The public constructors call
			' the base directly and do not run this check.
			If Functions.GetNSIToggleBitFromPC(Gen2PC) = False Then
				Throw New ArgumentException(String.Format("NSI bit is not set in provided Gen2 PC of {0}", Gen2PC), "Gen2PC")
			End If

			MyBase.InitEPCEncoding(NumBits, Gen2PC, EPCData)

		End Sub

		Protected Overrides ReadOnly Property _EncodingScheme() As String
			Get
				Return TagEncodingName
			End Get
		End Property

	End Class

	Public Class NonEPCTagFactory

		''' <summary>
		''' This list is shared by every caller in the process. Create and TryParseUri enumerate it
		''' directly, so it must not change while one of them is looping.
		''' </summary>
		Protected Shared mNonEPCTagFactories As New List(Of NonEPCTagSubFactory)

		Public Shared Sub Register(ByVal Factory As NonEPCTagSubFactory)
			' A factory already in the list, judged by its Equals, is not added again, so each is
			' tried only once.
			If Not mNonEPCTagFactories.Contains(Factory) Then
				mNonEPCTagFactories.Add(Factory)
			End If
		End Sub

		Public Shared Sub UnregisterNonEPCTagFactory(ByVal Factory As NonEPCTagSubFactory)
			mNonEPCTagFactories.Remove(Factory)
		End Sub

		Public Shared Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
			Return Create(-1, Gen2PC, EPCData)
		End Function

		Public Shared Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
			' A negative NumBits means the length is taken from the PC: a PC of &H3100 gives 6
			' words, 96 bits.
			If NumBits < 0 Then NumBits = Functions.GetNumWordsFromPC(Gen2PC) * 16

			' Throws when the NSI toggle bit is clear, so only PCs with that bit set reach the
			' factories.
			If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then Throw New ArgumentException("The NSI Toggle bit in the Gen2 PC is set to 1 -- this is an EPC tag.")

			Dim Tag As NonEPCTag = Nothing
			' Factories are tried in registration order and the first that builds a tag wins. If
			' none does, a plain NonEPCTag is returned.
			For Each Factory As NonEPCTagSubFactory In mNonEPCTagFactories
				If Factory.TryCreate(NumBits, Gen2PC, EPCData, Tag) Then Return Tag
			Next
			Return New NonEPCTag(NumBits, Gen2PC, EPCData)
		End Function

		Public Shared Function TryParseUri(ByVal Uri As String, ByRef Tag As NonEPCTag) As Boolean
			' Returns False when no factory parses the URI. Each failing factory resets Tag to
			' Nothing; with no factories registered, Tag is left as passed in.
			For Each Factory As NonEPCTagSubFactory In mNonEPCTagFactories
				If Factory.TryParseTagEncodingUri(Uri, Tag) Then Return True
			Next
			Return False
		End Function

	End Class

	Public MustInherit Class NonEPCTagSubFactory

		Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean
		Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean
		Public MustOverride Overloads Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
		Public MustOverride Overloads Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
		Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag

		Protected Sub New()
		End Sub

		''' <summary>
		''' Any exception from Create is swallowed and reported as False, as is a Nothing result. In
		''' both cases Tag ends as Nothing.
		''' </summary>
		Public Function TryCreate(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByRef Tag As NonEPCTag) As Boolean
			Try
				Tag = Create(Gen2PC, EPCData)
				Return (Tag IsNot Nothing)
			Catch
				Tag = Nothing
				Return False
			End Try
		End Function

		Public Function TryCreate(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByRef Tag As NonEPCTag) As Boolean
			Try
				Tag = Create(NumBits, Gen2PC, EPCData)
				Return (Tag IsNot Nothing)
			Catch
				Tag = Nothing
				Return False
			End Try
		End Function

		Public Function TryParseTagEncodingUri(ByVal Uri As String, ByRef Tag As NonEPCTag) As Boolean
			Try
				Tag = ParseTagEncodingUri(Uri)
				Return (Tag IsNot Nothing)
			Catch
				Tag = Nothing
				Return False
			End Try
		End Function

	End Class

#Region " Serialized Global Location Number (SGLN-195) "

#If Not PocketPC OrElse Not DisableResourceIntensiveFeatures Then

	<System.CLSCompliant(False)> _
	Public Class SGLN195
		Inherits EPCTag
		Implements IComparable(Of SGLN195)
		Implements IEquatable(Of SGLN195)


		''' <summary>
		''' Filter values fit the 3-bit field at bits 186 to 184.
		''' </summary>
		Public Enum FilterValues As Byte
			AllOthers = &H0
			PhysicalLocation = &H1
			_Reserved_2 = &H2
			_Reserved_3 = &H3
			_Reserved_4 = &H4
			_Reserved_5 = &H5
			_Reserved_6 = &H6
			_Reserved_7 = &H7
		End Enum

		Public Const HeaderValue As Byte = &H39

		Public Const EncodingLength As Integer = 195
		Public Const EncodingScheme As String = "SGLN-195"
		Public Const UriEPCTagType As String = "sgln-195"
		Public Const UriPureIdType As String = "sgln"

		Protected Const RegexPattern_FilterValue As String = "[0-7]"  ' max filter = 7
		''' <summary>
		''' In each alternative the prefix and reference add up to 12 digits. The prefix takes 6 to
		''' 12 of them and the reference the rest, so a 12-digit prefix leaves the reference empty.
		''' </summary>
		Protected Const RegexPattern_CompanyPrefix_AND_LocationReference As String = _
												"([0-9]{12}\.|" & _
												"[0-9]{11}\.[0-9]{1}|" & _
												"[0-9]{10}\.[0-9]{2}|" & _
												"[0-9]{9}\.[0-9]{3}|" & _
												"[0-9]{8}\.[0-9]{4}|" & _
												"[0-9]{7}\.[0-9]{5}|" & _
												"[0-9]{6}\.[0-9]{6})"
		''' <summary>
		''' One to 20 characters from the listed ranges, matching the extension length limits.
		''' </summary>
		Protected Const RegexPattern_ExtensionComponent As String = "([!""%-/0-9:-?A-Z_a-z]{1,20})"

		Public Const UriEPCTagBodyRegexPattern As String = _
			RegexPattern_FilterValue & "\." & _
			RegexPattern_CompanyPrefix_AND_LocationReference & "\." & _
			RegexPattern_ExtensionComponent

		Public Const UriEPCTagEncodingRegexPattern As String = _
			"^urn:epc:tag:" & _
			UriEPCTagType & ":" & _
			UriEPCTagBodyRegexPattern & "$"

		Public Const MinFilterValue As Byte = 0
		Public Const MaxFilterValue As Byte = 7
		Public Const MinPartitionValue As Byte = 0
		Public Const MaxPartitionValue As Byte = 6
		Public Const MinCompanyPrefix As ULong = 0
		Public Const MinLocationReference As ULong = 0
		Public Const MinExtensionComponentLength As Integer = 1
		Public Const MaxExtensionComponentLength As Integer = 20

		''' <summary>
		''' The partition decides how these 41 bits and 12 digits are split between prefix and
		''' reference.
		''' </summary>
		Protected Const TotalDataBits As Integer = 41
		Protected Const TotalDataDigits As Integer = 12

		Shared Sub New()
		End Sub

		Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal LocationReference As ULong)
			MyBase.New(EncodingLength, HeaderValue)
			Me.FilterValue = FilterValue
			' The partition must be set before the prefix and reference, because changing it
			' clears both of them.
			Me.PartitionValue = PartitionValue
			Me.CompanyPrefix = CompanyPrefix
			Me.LocationReference = LocationReference
			Me.ExtensionComponent = "0"
		End Sub

		Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal LocationReference As ULong, ByVal ExtensionComponent As String)
			MyBase.New(EncodingLength, HeaderValue)
			Me.FilterValue = FilterValue
			Me.PartitionValue = PartitionValue
			Me.CompanyPrefix = CompanyPrefix
			Me.LocationReference = LocationReference
			Me.ExtensionComponent = ExtensionComponent
		End Sub

		Public Property FilterValue() As Byte
			Get
				Return GetEPCField("Filter", 186, 184, MinFilterValue, MaxFilterValue)
			End Get
			Set(ByVal value As Byte)
				SetEPCField("Filter", 186, 184, MinFilterValue, MaxFilterValue, value)
			End Set
		End Property

		Public Property PartitionValue() As Byte
			Get
				' The partition occupies bits 183 to 181 and must be 0 to 6, the range of the size
				' tables.
				Return GetEPCField("Partition", 183, 181, MinPartitionValue, MaxPartitionValue)
			End Get
			Protected Set(ByVal value As Byte)
				' Changing the partition moves the boundary between the prefix and reference
				' fields. Both are cleared while the old layout is still in force, so no bits of
				' the old prefix are read back under the new split. Setting the same value does
				' nothing and keeps both fields.
				If value = PartitionValue Then Return
				Me.CompanyPrefix = 0
				Me.LocationReference = 0
				SetEPCField("Partition", 183, 181, MinPartitionValue, MaxPartitionValue, value)
			End Set
		End Property

		Public Property CompanyPrefix() As ULong
			Get
				' The prefix starts at bit 180 and runs down CompanyPrefixNumBits bits. For
				' partition 5 that is 24 bits, 180 to 157, enough for its maximum of 9,999,999.
				Return GetEPCField("Company Prefix", 180, 181 - CompanyPrefixNumBits(), MinCompanyPrefix, MaxCompanyPrefix)
			End Get
			Set(ByVal value As ULong)
				SetEPCField("Company Prefix", 180, 181 - CompanyPrefixNumBits(), MinCompanyPrefix, MaxCompanyPrefix, value)
			End Set
		End Property

		Public Property LocationReference() As ULong
			Get
				' The reference fills the rest of the 41 data bits down to bit 140. For partition
				' 5 it is bits 156 to 140, 17 bits; for partition 0 it is the single bit 140.
				Return GetEPCField("Location Reference", 180 - CompanyPrefixNumBits(), 140, MinLocationReference, MaxLocationReference)
			End Get
			Set(ByVal value As ULong)
				SetEPCField("Location Reference", 180 - CompanyPrefixNumBits(), 140, MinLocationReference, MaxLocationReference, value)
			End Set
		End Property

		Public Property ExtensionComponent() As String
			Get
				' Bits 139 down to 0 are 140 bits, holding 20 characters of 7 bits each, to match
				' MaxExtensionComponentLength.
				Return GetEPCField("Extension Component", 139, 0, 7, AddressOf DecodeExtensionComponent)
			End Get
			Set(ByVal value As String)
				SetEPCField("Extension Component", 139, 0, 7, AddressOf EncodeExtensionComponent, value)
			End Set
		End Property

		Public ReadOnly Property MaxCompanyPrefix() As ULong
			Get
				Return GetMaxCompanyPrefix(PartitionValue)
			End Get
		End Property

		Public ReadOnly Property CompanyPrefixNumBits() As Integer
			Get
				Return GetCompanyPrefixNumBits(Me.PartitionValue)
			End Get
		End Property

		Public ReadOnly Property CompanyPrefixLength() As Integer
			Get
				Return GetCompanyPrefixLength(Me.PartitionValue)
			End Get
		End Property

		Public ReadOnly Property MaxLocationReference() As ULong
			Get
				Return GetMaxLocationReference(Me.PartitionValue)
			End Get
		End Property

		Public ReadOnly Property LocationReferenceNumBits() As Integer
			Get
				Return GetLocationReferenceNumBits(PartitionValue)
			End Get
		End Property

		Public ReadOnly Property LocationReferenceLength() As Integer
			Get
				Return GetLocationReferenceLength(PartitionValue)
			End Get
		End Property

		Public Overrides Function GetEncodingString() As String
			' Putting the filter first gives the body form matched by UriEPCTagBodyRegexPattern,
			' for example "3.0614141.12345.ABC".
			Return Me.FilterValue.ToString & "." & GetGS1IdString()
		End Function

		Public Overrides Function GetGS1IdString() As String
			Dim cpLen As Integer = CompanyPrefixLength()
			' Prefix and reference share 12 digits, and each is zero-padded to its own width. For
			' example, partition 5 with prefix 614141, reference 12345 and extension ABC gives
			' "0614141.12345.ABC". For partition 0 the reference is left out, leaving two adjacent
			' dots.
			Dim lrLen As Integer = TotalDataDigits - CompanyPrefixLength()

			Dim str As String = Me.CompanyPrefix.ToString("D" & cpLen.ToString()) & "."

			If (lrLen > 0) Then
				str &= Me.LocationReference.ToString("D" & lrLen.ToString())
			End If

			str &= "." & Me.ExtensionComponent
			Return str
		End Function

		''' <summary>
		''' Performs a comparison of two EPCEncodings and returns an integer
		''' indicating whether they are equal (zero), the first tag is less
		''' than the second (-1), or the first is greater than the second (1).
		''' </summary>
		''' <param name="obj">An object derived from EPCEncoding to be compared.</param>
		''' <returns>An integer indicating whether they are equal (zero), the first tag is less
		''' than the second (-1), or the first is greater than the second (1).</returns>
		''' <remarks></remarks>
		Public Overloads Function CompareTo(ByVal obj As Object) As Integer
			Return Compare(Me, TryCast(obj, EPCEncoding))
		End Function

		Public Overloads Function CompareTo(ByVal other As SGLN195) As Integer Implements System.IComparable(Of SGLN195).CompareTo
			Return Compare(Me, other)
		End Function

		Public Overloads Function Equals(ByVal other As SGLN195) As Boolean Implements System.IEquatable(Of SGLN195).Equals
			Return (Compare(Me, other) = 0)
		End Function

		''' <summary>
		''' Performs a comparison of two EPCEncodings and returns an integer
		''' indicating whether they are equal (zero), the first tag is less
		''' than the second (-1), or the first is greater than the second (1).
		''' </summary>
		''' <param name="v1">An instance of a class derived from EPCEncoding to be compared.</param>
		''' <param name="v2">Another instance of a class derived from EPCEncoding to be compared.</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
			Return EPCMemory.Compare(v1, v2)
		End Function

		Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag

			Dim UriValues As String()
			' Regex.Match throws ArgumentNullException when Uri is Nothing.
			Dim Match As Match = Regex.Match(Uri, UriEPCTagEncodingRegexPattern)


			If Match.Success Then
				' In urn:epc:tag:sgln-195:body the body is element 4 after splitting on colons.
				' Splitting it on dots gives filter, prefix, reference and extension.
				' Both are capped because the extension may hold ':' and '.'.
				UriValues = Uri.Split(New Char() {":"c}, 5)(4).Split(New Char() {"."c}, 4)
			Else
				Throw New EPCUriInvalidException(EncodingScheme, Uri)
			End If

			Dim FilterValue As Byte = CByte(UriValues(0))
			' The prefix's digit count fixes the partition: 12 digits give 0, 7 give 5, 6 give 6.
			' The regex allows only 6 to 12 digits, so the result stays within 0 to 6.
			Dim PartitionValue As Byte = LookupPartitionValue(UriValues(1).Length)
			Dim CompanyPrefix As ULong = CType(UriValues(1), ULong)
			Dim LocationReference As ULong
			' With a 12-digit prefix (partition 0) the reference part is empty and is taken as 0.
			If UriValues(2) = "" Then
				LocationReference = 0
			Else
				LocationReference = CType(UriValues(2), ULong)
			End If
			Dim ExtensionComponent As String = UriValues(3)

			Return New SGLN195(FilterValue, PartitionValue, CompanyPrefix, LocationReference, ExtensionComponent)

		End Function

		''' <summary>
		''' Returns the maximum Company Prefix allowed given the Partition Value.
		''' </summary>
		''' <param name="PartitionValue">The Partition Value for which to calculate the maximum Company Prefix.</param>
		''' <returns>An unsigned long of the maximum Company Prefix supported by the partition, in the range [999999999999, 99999999999, 9999999999, 999999999, 99999999, 9999999, 999999].</returns>
		''' <remarks></remarks>
		Public Overloads Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
			' This is 10 raised to the prefix length, minus one: partition 5 gives 10^7 - 1 =
			' 9,999,999. The power is computed as a Double, which is exact up to 10^12.
			Return CType(10 ^ (GetCompanyPrefixLength(PartitionValue)), ULong) - 1UL
		End Function

		''' <summary>
		''' Returns the number of bits required to encode a Company Prefix given a Partition Value.
		''' </summary>
		''' <param name="PartitionValue">The valid Partition Value.</param>
		''' <returns>An integer for the number of bits of the Company Prefix, in the range [40, 37, 34, 30, 27, 24, 20].</returns>
		''' <remarks></remarks>
		Public Overloads Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
			VerifyPartitionValueIsInRange(PartitionValue)
			Return CompanyPrefixNumBitsTable(PartitionValue)
		End Function
		Protected Shared ReadOnly CompanyPrefixNumBitsTable As Integer() = {40, 37, 34, 30, 27, 24, 20}

		''' <summary>
		''' Returns the number of digits of the Company Prefix given a Partition Value.
		''' </summary>
		''' <param name="PartitionValue">The partition value.</param>
		''' <returns>An integer for the number of digits of the Company Prefix, in the range [12, 11, 10, 9, 8, 7, 6].</returns>
		''' <remarks></remarks>
		Public Overloads Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
			VerifyPartitionValueIsInRange(PartitionValue)
			Return CompanyPrefixLengthTable(PartitionValue)
		End Function
		Protected Shared ReadOnly CompanyPrefixLengthTable As Integer() = {12, 11, 10, 9, 8, 7, 6}

		''' <summary>
		''' Returns the maximum Location Reference allowed given the Partition Value.
		''' </summary>
		''' <param name="PartitionValue">The Partition Value for which to calculate the maximum Location Reference.</param>
		''' <returns>An unsigned long of the maximum Location Reference supported by the partition, in the range [0, 9, 99, 999, 9999, 99999, 999999].</returns>
		''' <remarks></remarks>
		Public Shared Function GetMaxLocationReference(ByVal PartitionValue As Integer) As ULong
			' Partition 0 gives 10^0 - 1 = 0, so its one-bit reference can only be 0.
			Return CType(10 ^ (GetLocationReferenceLength(PartitionValue)), ULong) - 1UL
		End Function

		''' <summary>
		''' Returns the number of bits required to encode a Location Reference given a Partition Value.
		''' </summary>
		''' <param name="PartitionValue">The valid Partition Value.</param>
		''' <returns>An integer for the number of bits of the Location Reference, in the range [1, 4, 7, 11, 14, 17, 21].</returns>
		''' <remarks></remarks>
		Public Shared Function GetLocationReferenceNumBits(ByVal PartitionValue As Integer) As Integer
			VerifyPartitionValueIsInRange(PartitionValue)
			' Prefix and reference bits always sum to 41: partition 5 gives 41 - 24 = 17 bits,
			' which holds its maximum of 99,999.
			Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
		End Function

		''' <summary>
		''' Returns the number of digits available to encode the Location Reference given a Paritition Value.
		''' </summary>
		''' <param name="PartitionValue">The partition value.</param>
		''' <returns>An integer for the number of digits of the Location Reference, in the range [0, 1, 2, 3, 4, 5, 6].</returns>
		''' <remarks></remarks>
		Public Shared Function GetLocationReferenceLength(ByVal PartitionValue As Integer) As Integer
			VerifyPartitionValueIsInRange(PartitionValue)
			Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
		End Function

		''' <summary>
		''' Determines if a string could be a valid Extension Component.
		''' </summary>
		''' <param name="ExtensionComponent">The string to be tested.</param>
		''' <returns>A boolean for whether the string could be a valid Extension Component.</returns>
		''' <remarks></remarks>
		Public Shared Function IsValidExtensionComponent(ByVal ExtensionComponent As String) As Boolean
			Return IsValidGS1Alphanum(ExtensionComponent) AndAlso _
				   (MinExtensionComponentLength <= ExtensionComponent.Length() And ExtensionComponent.Length() <= MaxExtensionComponentLength)
		End Function

		''' <summary>
		''' Returns an encoded byte array for the Extension Component field.
		''' </summary>
		''' <param name="ExtensionComponent">The string to be encoded.</param>
		''' <returns>A byte array of the encoded string, padded with 7-bit zeros and Null ASCII characters.</returns>
		''' <remarks></remarks>
		Public Shared Function EncodeExtensionComponent(ByVal ExtensionComponent As String) As Byte()
			' Surrounding whitespace is dropped before validation. A Nothing argument throws
			' NullReferenceException here.
			ExtensionComponent = ExtensionComponent.Trim
			If Not IsValidExtensionComponent(ExtensionComponent) Then Throw New EPCFieldInvalidException(EncodingScheme, "Extension Component", ExtensionComponent)
			Dim encoded As Byte() = EncodeGS1Alphanum(ExtensionComponent)
			' Pads the encoding to exactly 20 bytes with zeros so it always spans the whole
			' 140-bit field.
			ReDim Preserve encoded(MaxExtensionComponentLength - 1)
			Return encoded
		End Function

		''' <summary>
		''' Returns a decoded String of the encoded byte array for the Extension Component field.
		''' </summary>
		''' <param name="EncodedExtensionComponent">The encoded byte array.</param>
		''' <returns>The decoded string.</returns>
		''' <remarks></remarks>
		Public Shared Function DecodeExtensionComponent(ByVal EncodedExtensionComponent() As Byte) As String
			Dim str As String

			Try
				str = DecodeGS1Alphanum(EncodedExtensionComponent)
			Catch ex As Exception
				' Any decoding failure is reported as an invalid field carrying the raw bytes.
				Throw New EPCFieldInvalidException(EncodingScheme, "Extension Component (encoded)", EncodedExtensionComponent)
			End Try

			' Re-validating rejects a decoded value that is empty or longer than 20 characters.
			If Not IsValidExtensionComponent(str) Then Throw New EPCFieldInvalidException(EncodingScheme, "Extension Component", str)
			Return str
		End Function

		Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
			MyBase.New()
			' Builds the tag from raw Gen2 PC and EPC words rather than from field values.
			MyBase.InitEPCTag(EncodingLength, Gen2PC, EPCData, HeaderValue)
		End Sub

		Protected Overrides ReadOnly Property _EncodingScheme() As String
			Get
				Return EncodingScheme
			End Get
		End Property

		Protected Overrides ReadOnly Property _UriEPCTagType() As String
			Get
				Return UriEPCTagType
			End Get
		End Property

		Protected Overrides ReadOnly Property _UriPureIdType() As String
			Get
				Return UriPureIdType
			End Get
		End Property

		Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
			Return TotalDataDigits - CompanyPrefixLength
		End Function

		Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
			' This guards the 7-entry tables, which are indexed directly by partition.
			If PartitionValue < MinPartitionValue Or MaxPartitionValue < PartitionValue Then
				Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, MinPartitionValue, MaxPartitionValue)
			End If
		End Sub

	End Class

#End If

#End Region


End Namespace
