' Models the LLRP parameter AISpec, type 183: a list of 16-bit antenna IDs followed by any number
' of nested parameters. Parsing reads the ID list first, then passes the bytes left in this
' parameter's data to ParameterFactory.ParseAll. Encoding writes the same two parts in the same
' order. DataSize adds up the sizes of those same two parts, so the declared length and the
' written bytes stay in step, and WriteFieldsTo emits both parts as XML fields.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
    Public Class AISpec : Inherits TLVParameter

        Protected Friend Const _Name As String = "AISpec"
        Protected Friend Const _Type As UShort = 183

        ''' <summary>
        ''' Starts as an empty list so the constructor that takes IDs can AddRange into it;
        ''' ParseDataFrom replaces the whole list instead of filling it.
        ''' </summary>
        Public AntennaIDs As List(Of UShort) = New List(Of UShort)

        Public SubParameters As List(Of Parameter) = New List(Of Parameter)()


        ' convenience constructor and properties
        ' ##########################################################################

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Constructor for specifying antenna reads
        ''' </summary>
        Public Sub New(ByVal AntennaIDs As List(Of UShort))
            Me.New()
            ' Copies the caller's IDs into this instance's own list, so later changes to the
            ' caller's list do not reach this parameter.
            Me.AntennaIDs.AddRange(AntennaIDs)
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
                ' Must agree with what EncodeDataInto writes, because it is the data length
                ' counted for this parameter; adding a field means changing both places.
                Return Misc.SizeOf(AntennaIDs) +
                       Misc.SizeOf(SubParameters)
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            ' Reader position before any field is read, kept so the bytes used by the
            ' variable-length ID list can be measured afterwards.
            Dim StartingPosition As Long = br.Position

            AntennaIDs = br.ReadListOfUInt16()

            ' Bytes left for nested parameters are DataSize minus what the ID list used; e.g.
            ' DataSize 20 with 8 bytes read for IDs leaves 12.
            Dim RemainingDataSize As UShort = DataSize - br.Position + StartingPosition
            SubParameters = ParameterFactory.ParseAll(br, RemainingDataSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(AntennaIDs)

            bw.Write(SubParameters)
        End Sub


        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "AntennaIDs", AntennaIDs, Nothing)

            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace
