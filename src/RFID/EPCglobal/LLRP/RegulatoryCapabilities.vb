' Models the LLRP parameter RegulatoryCapabilities, type 143: a 16-bit CountryCode, a 16-bit
' CommunicationsStandard value, then nested parameters. Parsing reads the two fixed fields and
' gives the remaining data length to ParameterFactory.ParseAll. Encoding writes the same fields
' back in the same order. DataSize counts 2 + 2 fixed bytes plus the nested parameters.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
    Public Class RegulatoryCapabilities : Inherits TLVParameter

        Protected Friend Const _Name As String = "RegulatoryCapabilities"
        Protected Friend Const _Type As UShort = 143

        Public CountryCode As UShort
        Public CommunicationsStandard As CommunicationsStandard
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
                ' The CommunicationsStandard field counts as two bytes, matching the 16-bit read
                ' in ParseDataFrom.
                Return 2 + 2 + Misc.SizeOf(SubParameters)
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            ' Position before the fixed fields, so the bytes they used can be taken away from
            ' DataSize.
            Dim StartingPosition As Long = br.Position

            CountryCode = br.ReadUInt16()
            ' The 16-bit value read here is stored as the CommunicationsStandard enumeration, with
            ' no check against its members.
            CommunicationsStandard = br.ReadUInt16()

            ' Four fixed bytes have been read, so DataSize 4 leaves 0 and DataSize 16 leaves 12
            ' for nested parameters.
            Dim RemainingDataSize As UShort = DataSize - br.Position + StartingPosition
            SubParameters = ParameterFactory.ParseAll(br, RemainingDataSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(CountryCode)
            bw.Write(CommunicationsStandard)
            bw.Write(SubParameters)
        End Sub

        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "CountryCode", CountryCode)
            Misc.WriteFieldTo(xw, "CommunicationsStandard", CommunicationsStandard)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace
