Imports RenleTro.CabineTRACK.Alvinix
Imports RenleTro.RFID.EPCglobal.TDS

Public Class TdsTests

    <Fact>
    Public Sub DecodesSgtin96FromHex()
        Dim Tag = Assert.IsType(Of SGTIN96)(EPCEncodingFactory.ParseHex("3074257BF7194E4000001A85"))
        Assert.Equal({3UL, 5UL, 614141UL, 812345UL, 6789UL}, {Tag.FilterValue, Tag.PartitionValue, Tag.CompanyPrefix, Tag.ItemReference, Tag.SerialNumber})
        Assert.Equal("urn:epc:tag:sgtin-96:3.0614141.812345.6789", Tag.GetTagUriString())
        ' Both TryCreate overloads hand the tag back through their last argument.
        Dim ByPC As EPCTag = Nothing, ByBits As EPCTag = Nothing
        ' And, not AndAlso, runs both TryCreate calls even if the first fails, so both out
        ' arguments get filled. &H3000 carries 6 words in its top five bits, which is the 96 bits
        ' the second overload is given directly.
        Assert.True(EPCTagFactory.TryCreate(&H3000US, Tag.GetEPCData(), ByPC) And EPCTagFactory.TryCreate(96, &H3000US, Tag.GetEPCData(), ByBits))
        ' The ?. operators turn a tag left as Nothing into a value mismatch rather than a
        ' NullReferenceException.
        Assert.Equal({"3074257BF7194E4000001A85", "3074257BF7194E4000001A85"}, {ByPC?.GetHexString(), ByBits?.GetHexString()})
    End Sub

    <Fact>
    Public Sub EncodesSgtin96FromFields()
        Dim Tag As New SGTIN96(3, 5, 614141, 812345, 6789)
        Assert.Equal("3074257BF7194E4000001A85", Tag.GetHexString())
        Assert.Equal("urn:epc:tag:sgtin-96:3.0614141.812345.6789", Tag.GetTagUriString())
        Assert.Equal("urn:epc:id:sgtin:0614141.812345.6789", Tag.GetPureIdUriString())
    End Sub

    <Fact>
    Public Sub EachSchemeTagUriRoundTripsThroughHex()
        ' Each row holds a scheme's URI parser, its tag URI and the hex that URI must encode to.
        ' The two giai-202 rows differ in filter and in the split between company prefix and asset
        ' reference.
        Dim Table As (Parse As Func(Of String, EPCTag), Uri As String, Hex As String)() = {
            (AddressOf SGTIN96.ParseEPCTagUri, "urn:epc:tag:sgtin-96:3.0614141.812345.6789", "3074257BF7194E4000001A85"),
            (AddressOf SSCC96.ParseEPCTagUri, "urn:epc:tag:sscc-96:3.0614141.1234567890", "3174257BF4499602D2000000"),
            (AddressOf SGLN96.ParseEPCTagUri, "urn:epc:tag:sgln-96:3.0614141.12345.400", "3274257BF460720000000190"),
            (AddressOf GIAI96.ParseEPCTagUri, "urn:epc:tag:giai-96:3.0614141.5678", "3474257BF40000000000162E"),
            (AddressOf GID96.ParseEPCTagUri, "urn:epc:tag:gid-96:95100000.12345.400", "355AB1C60003039000000190"),
            (AddressOf GDTI96.ParseEPCTagUri, "urn:epc:tag:gdti-96:3.0614141.12345.400", "2C74257BF460720000000190"),
            (AddressOf DoD96.ParseEPCTagUri, "urn:epc:tag:usdod-96:3.1A2B3.5678", "2F320314132423300000162E"),
            (AddressOf SGTIN198.ParseEPCTagUri, "urn:epc:tag:sgtin-198:3.0614141.812345.32a/b.c:d", "3674257BF7194E59B2C2BF12EC6EB200000000000000000000"),
            (AddressOf GRAI170.ParseEPCTagUri, "urn:epc:tag:grai-170:3.0614141.12345.32a/b", "3774257BF40C0E59B2C2BF100000000000000000000"),
            (AddressOf GIAI202.ParseEPCTagUri, "urn:epc:tag:giai-202:3.0614141.32a/b.c:d", "3874257BF59B2C2BF12EC6EB200000000000000000000000000"),
            (AddressOf GIAI202.ParseEPCTagUri, "urn:epc:tag:giai-202:0.061414123456.32a/b", "38003932449F019B2C2BF100000000000000000000000000000"),
            (AddressOf SGLN195.ParseEPCTagUri, "urn:epc:tag:sgln-195:3.0614141.12345.32a/b.c:d", "3974257BF46072CD9615F8976375900000000000000000000"),
            (AddressOf GDTI113.ParseEPCTagUri, "urn:epc:tag:gdti-113:3.0614141.12345.0400", "3A74257BF46072000000000014500")}
        ' Each row is checked in both directions: the scheme's own URI parser gives the hex, and
        ' the generic hex factory gives the URI back.
        For Each Row In Table
            Assert.Equal(Row.Hex, Row.Parse(Row.Uri).GetHexString())
            Assert.Equal(Row.Uri, EPCEncodingFactory.ParseHex(Row.Hex).GetTagUriString())
        Next
    End Sub

    <Fact>
    Public Sub Alvinix128FromFieldsReadsBackFromHexFactoryAndUri()
        Dim Tag As New Alvinix128(Alvinix128.FilterValues.SingleItem, "@", "a", "417305", "01", "02")
        ' The full hex string puts the PC word &H4108 and a space in front of the EPC data. 8
        ' words in the top bits gives 128 bits.
        Assert.Equal("4108 40000000006134313733303530313032", Tag.GetHexStringFull())
        ' RG9Test reads back the reader's "PC EPC" hex text.
        Dim Back = Alvinix128.TryConvertTagHexToAlvinix128(Tag.GetHexStringFull())
        ' The six-digit reference number is also read back split into year, week and sequence:
        ' "417305" gives "4", "17" and "305".
        Assert.Equal({"@", "a", "417305", "4", "17", "305", "01", "02"}, {Back.TagType, Back.ItemType, Back.ReferenceNumber, Back.Year, Back.Week, Back.ReferenceSeqNbr, Back.LineNumber, Back.SequenceNbr})
        ' A filter of 0 and the tag type "!" also survive the trip through the hex text.
        Assert.Equal("!", Alvinix128.TryConvertTagHexToAlvinix128(New Alvinix128(0, "!", "a", "417305", "01", "02").GetHexStringFull()).TagType)
        ' Registration comes before the factory Create and Parse calls below, which are expected
        ' to hand back an Alvinix128.
        Alvinix128Factory.Register()
        Assert.Equal(Tag, Assert.IsType(Of Alvinix128)(EPCEncodingFactory.Create(128, &H4108US, Tag.GetEPCData())))
        ' AFI &H0B: the header check refuses what the constructor refuses.
        Assert.False(Alvinix128.IsValidGen2PC(&H410BUS))
        ' The SingleItem filter shows as 0 in the URI.
        Assert.Equal("urn:mellelio:tag:alvinix-128:0.@.a.417305.01.02", Tag.ToString())
        ' Parse accepts the scheme-and-fields part alone, without the urn:mellelio:tag: prefix.
        Assert.Equal(Tag, Assert.IsType(Of Alvinix128)(EPCEncodingFactory.Parse("alvinix-128:0.@.a.417305.01.02")))
        ' The URI of a one-character line number reads back to the same hex.
        Dim OneCharLine As New Alvinix128(Alvinix128.FilterValues.Grouping, "!", "z", "952999", "7", "Q9")
        Assert.Equal(OneCharLine.GetHexString(), Alvinix128.ParseTagEncodingURI(OneCharLine.GetTagUriString()).GetHexString())
    End Sub

    <Fact>
    Public Sub ParsesUserMemoryFromHexAndBinary()
        ' "DEADBEEF" has eight hex digits, so the tag reports 32 bits and prints back the same
        ' hex.
        Dim Tag = Assert.IsType(Of UserMemoryTag)(UserEncodingFactory.Parse("DEADBEEF"))
        Assert.Equal({"32", "DEADBEEF", "UserMemory"}, {Tag.NumBits.ToString(), Tag.ToString(), Tag.Name})
        ' "1010" is read as four binary digits, not as hex: NumBits is 4 and the hex form is "A".
        Dim Bits = UserEncodingFactory.Parse("1010")
        Assert.Equal({"4", "A"}, {Bits.NumBits.ToString(), Bits.ToString()})
    End Sub

    <Fact>
    Public Sub OutOfRangeFieldThrows()
        ' The filter is a 3-bit field, so 8 is one past its 0..7 range.
        Dim Ex = Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New SGTIN96(8, 5, 614141, 812345, 6789))
        Assert.EndsWith("= 8 is invalid (0..7).", Ex.Message)
        ' A DoD-96 identifier longer than the five-character CAGE code is refused, not cut.
        Assert.Throws(Of EPCFieldInvalidException)(Function() New DoD96(2, "2S1945", 1))
    End Sub

    <Fact>
    Public Sub UndecodableDataFallsBackToItsOwnTagType()
        ' A header of &H20 is not a known scheme, so the data is kept as raw 128 bits.
        Dim Tag = Assert.IsType(Of UndefinedEPCTag)(EPCEncodingFactory.ParseHex("20000000000000000000000000000000"))
        Assert.Equal("urn:epc:raw:128.x20000000000000000000000000000000", Tag.ToString())
        Assert.IsType(Of UnprogrammedEPCTag)(EPCEncodingFactory.ParseHex("000000000000000000000000"))
        ' The header &H30 is the one the SGTIN-96 tests use, here on 128 bits; decoding fails, and
        ' the failure text is kept on the tag.
        Assert.NotEmpty(Assert.IsType(Of InvalidEPCTag)(EPCEncodingFactory.ParseHex("30000000000000000000000000000000")).ExMsg)
        ' Bit 8 of the PC word &H4100 is set, so the data is treated as non-EPC. Its raw URI
        ' carries an extra segment before the data.
        Dim NonEPC = Assert.IsType(Of NonEPCTag)(EPCEncodingFactory.Create(&H4100US, New UShort() {&HE200, 0, 0, 0, 0, 0, 0, 0}))
        Assert.Equal("urn:epc:raw:128.x00.xE2000000000000000000000000000000", NonEPC.GetRawUriString())
    End Sub

    <Fact>
    Public Sub PcWordTidHelpersAndBitSetFields()
        ' 6 words shifted into bits 15..11 give &H3000, True sets bit 8 (&H100), and the AFI &HA2
        ' fills the low byte: &H31A2.
        Assert.Equal(&H31A2US, Functions.EncodeProtocolControl(6, True, &HA2))
        Assert.Equal({6, &HA2}, {Functions.GetNumWordsFromPC(&H31A2), CInt(Functions.GetAFIFromPC(&H31A2))})
        Assert.True(Functions.VerifySerializedTID(New UShort() {&HE280, &H1160, 1, 2, 3, 4}))
        Dim Bits = EPCBitSet.ParseHex("3074257BF7194E4000001A85")
        ' Bit indexes count down from 95 at the left. Bits 87..85 and 84..82 hold the same 3 and 5
        ' read as filter and partition in the decoding test.
        Assert.Equal({3UL, 5UL}, {Bits.GetBits(87, 85), Bits.GetBits(84, 82)})
        ' A size that is not a whole number of words keeps its padding out of the count.
        Assert.Equal(17, EPCBitSet.ParseBinary("11111111111111110001").Count)
        ' Set, Flip, a right shift and shrinking touch the 20 bits, not the padding after them.
        Dim Ones As New EPCBitSet(20), Flipped As New EPCBitSet(20)
        Ones.Set()
        Flipped.Flip()
        Assert.Equal({New String("1"c, 20), New String("1"c, 20)}, {Ones.GetBinString(), Flipped.GetBinString()})
        ' Shifting the lowest bit out leaves an empty set of the same 20-bit size.
        Assert.Equal(New EPCBitSet(20), EPCBitSet.ParseBinary("00000000000000000001") >> 1)
        Dim Shrunk = EPCBitSet.ParseHex("0000FFFF")
        ' Resize keeps the leftmost bits. The first five hex digits "0000F" give sixteen 0s then
        ' 1111.
        Shrunk.Resize(20)
        Assert.Equal(EPCBitSet.ParseBinary("00000000000000001111"), Shrunk)
    End Sub

End Class
