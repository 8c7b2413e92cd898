' Models the LLRP parameter TransmitPowerLevelTableEntry, type 145, a fixed four-byte record of a
' 16-bit Index and a 16-bit TransmitPowerValue with no nested parameters. Both values are read and
' written in that order, and ToString adds both to the base text.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
	Public Class TransmitPowerLevelTableEntry : Inherits TLVParameter

		Protected Friend Const _Name As String = "TransmitPowerLevelTableEntry"
		Protected Friend Const _Type As UShort = 145

		Public Index As UShort
		Public TransmitPowerValue As UShort

		' convenience constructor and properties
		' ##########################################################################
		Public Sub New()
			' Default that applies only when an entry is built with the public constructor;
			' ParseDataFrom overwrites it with the value read.
			TransmitPowerValue = &H3E6FUS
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
                ' Two 16-bit fields make 4 bytes, so the size never changes.
                Return 2 + 2
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
            ' DataSize is not read; exactly four bytes are taken, Index first.
            Index = br.ReadUInt16()
            TransmitPowerValue = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Index)
            bw.Write(TransmitPowerValue)
        End Sub


        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Index", Index)
            Misc.WriteFieldTo(xw, "TransmitPowerValue", TransmitPowerValue)
        End Sub

		Public Overrides Function ToString() As String
			Return String.Format("{0} Index={1} TransmitPowerValue={2}", MyBase.ToString(), Index, TransmitPowerValue)
		End Function
	End Class
End Namespace
