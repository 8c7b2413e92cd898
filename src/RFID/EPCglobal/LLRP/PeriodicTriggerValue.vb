' Models the LLRP parameter PeriodicTriggerValue, type 180: a 32-bit Offset and a 32-bit Period,
' followed by nested parameters. Parsing reads the two integers, then passes the bytes left in
' this parameter's data to ParameterFactory.ParseAll. Encoding writes the same fields in the same
' order. DataSize counts 8 bytes of fixed fields plus the size of the nested parameters.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
	Public Class PeriodicTriggerValue : Inherits TLVParameter

		Protected Friend Const _Name As String = "PeriodicTriggerValue"
		Protected Friend Const _Type As UShort = 180

        Public Offset As UInteger
        Public Period As UInteger

        Public SubParameters As List(Of Parameter) = New List(Of Parameter)()


        ' convenience constructor and properties
        ' ##########################################################################
        Public Sub New()
        End Sub

        ''' <summary>
        ''' SubParameters stays empty; nested parameters are added through the public list
        ''' afterwards.
        ''' </summary>
        Public Sub New(ByVal Offset As UInteger, ByVal Period As UInteger)
            Me.New()
            Me.Offset = Offset
            Me.Period = Period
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
                ' Two 4-byte integers, then the nested parameters.
                Return 4 + 4 + Misc.SizeOf(SubParameters)
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            ' Marks where the data starts, so the remaining length can be worked out after the
            ' fixed fields.
            Dim StartingPosition As Long = br.Position

            Offset = br.ReadUInt32()
            Period = br.ReadUInt32()

            ' After the two 4-byte reads, DataSize 8 leaves 0 bytes for nested parameters and
            ' DataSize 20 leaves 12.
            Dim RemainingDataSize As UShort = DataSize - br.Position + StartingPosition
            SubParameters = ParameterFactory.ParseAll(br, RemainingDataSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            ' Offset must come before Period here and in ParseDataFrom, or the two values would be
            ' swapped on a round trip.
            bw.Write(Offset)
            bw.Write(Period)

            bw.Write(SubParameters)
        End Sub


        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Offset", Offset)
            Misc.WriteFieldTo(xw, "Period", Period)

            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace
