' Models the LLRP parameter FrequencyInformation, type 146: one byte that holds a Hopping flag in
' bit 7 and seven reserved bits, followed by nested parameters. Parsing unpacks that byte and
' passes the remaining data length to ParameterFactory.ParseAll. Encoding rebuilds the byte from
' Hopping and Reserved, then appends the nested parameters. DataSize counts the packed byte as 1
' plus the size of the nested parameters.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
	Public Class FrequencyInformation : Inherits TLVParameter

		Protected Friend Const _Name As String = "FrequencyInformation"
		Protected Friend Const _Type As UShort = 146

        Public Hopping As Boolean
        ''' <summary>
        ''' Holds only the low seven bits of the packed byte; the top bit belongs to Hopping.
        ''' </summary>
        Public Reserved As Byte

		Public SubParameters As List(Of Parameter) = New List(Of Parameter)()

		' convenience constructor and properties
		' ##########################################################################
		Public Sub New()
		End Sub


		' parameter-specific values
		' ##########################################################################
		Public Overrides ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property

		Public Overrides ReadOnly Property Type() As UShort
			Get
				Return _Type
			End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' One packed byte for Hopping and Reserved, then the nested parameters.
                Return 1 + Misc.SizeOf(SubParameters)
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Dim StartingPosition As Long = br.Position

            Dim ByteContainingHopping As Byte = br.ReadByte()
            Hopping = Misc.TestBit(ByteContainingHopping, 7)
            ' Masking with &H7F drops the Hopping bit; e.g. a packed byte &H85 gives Hopping True
            ' and Reserved 5.
            Reserved = (ByteContainingHopping >> 0) And &H7FUS

            ' One byte has been read, so e.g. DataSize 10 leaves 9 bytes for nested parameters.
            Dim RemainingDataSize As UShort = DataSize - br.Position + StartingPosition
            SubParameters = ParameterFactory.ParseAll(br, RemainingDataSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            Dim ByteContainingHopping As Byte = 0
            Misc.SetBit(ByteContainingHopping, 7, Hopping)
            ' Reserved is masked before the OR, so a value above &H7F cannot overwrite the Hopping
            ' bit set just above.
            ByteContainingHopping = ByteContainingHopping Or ((Reserved And &H7FUS) << 0)
            bw.Write(ByteContainingHopping)

            bw.Write(SubParameters)
        End Sub


        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            ' Reserved is not written to XML, although it survives a binary parse and re-encode.
            Misc.WriteFieldTo(xw, "Hopping", Hopping)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub

        Public Overrides Function ToString() As String
            ' Adds only the Hopping flag to the base text; nested parameters are not listed.
            Return String.Format("{0} Hopping={1}", MyBase.ToString(), Hopping)
        End Function
    End Class
End Namespace
