' Models the LLRP parameter FixedFrequencyTable, type 148, whose data is a single list of 32-bit
' frequencies. The reader and writer list helpers read and write that list, and DataSize reports
' Misc.SizeOf of the same list, so the declared length matches what EncodeDataInto writes.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
	Public Class FixedFrequencyTable : Inherits TLVParameter

		Protected Friend Const _Name As String = "FixedFrequencyTable"
        Protected Friend Const _Type As UShort = 148

        ''' <summary>
        ''' ParseDataFrom replaces this list as a whole instead of filling it in place.
        ''' </summary>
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
                ' The whole data is the frequency list, so its size alone is the data length.
                Return Misc.SizeOf(Frequencies)
			End Get
		End Property


		' parameter-specific constructors, parsing and encoding
		' ##########################################################################
		Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
            ' DataSize is not read here: the list helper decides how many values to read, so the
            ' data must hold exactly the list.
            Frequencies = br.ReadListOfUInt32()
        End Sub

		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(Frequencies)
        End Sub


        ' generic operations
        ' ##########################################################################
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            ' The XML output holds only the frequency list.
            Misc.WriteFieldTo(xw, "Frequencies", Frequencies, Nothing)
		End Sub
	End Class
End Namespace
