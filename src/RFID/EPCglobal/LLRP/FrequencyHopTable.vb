' Models the LLRP parameter FrequencyHopTable, type 147: a one-byte hop table ID, one reserved
' byte, then a list of 32-bit frequencies. ParseDataFrom and EncodeDataInto handle these three
' fields in the same order. DataSize counts 1 + 1 bytes plus the list size to match what is
' written.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
    Public Class FrequencyHopTable : Inherits TLVParameter

        Protected Friend Const _Name As String = "FrequencyHopTable"
        Protected Friend Const _Type As UShort = 147

        Public HopTableID As Byte
        ''' <summary>
        ''' Kept so that a parsed table encodes back to the same bytes; WriteFieldsTo does not write
        ''' it to XML.
        ''' </summary>
        Public Reserved As Byte
        Public Frequencies As List(Of UInteger) = New List(Of UInteger)()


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
                ' Two single-byte fields come before the list, so a list taking N bytes gives a
                ' data length of N + 2.
                Return 1 + 1 + Misc.SizeOf(Frequencies)
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
            ' The field order here must match EncodeDataInto. DataSize is not used, because the
            ' list helper decides the length of the list.
            HopTableID = br.ReadByte()
            Reserved = br.ReadByte()
            Frequencies = br.ReadListOfUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(HopTableID)
            bw.Write(Reserved)
            bw.Write(Frequencies)
        End Sub


        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "HopTableID", HopTableID)
            ' Reserved is left out, so the XML shows only the hop table ID and the frequencies.
            Misc.WriteFieldTo(xw, "Frequencies", Frequencies, Nothing)
        End Sub
    End Class
End Namespace
