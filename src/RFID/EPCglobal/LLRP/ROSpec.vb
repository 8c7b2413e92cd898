' Models the LLRP parameter ROSpec, type 177: a 32-bit ROSpecID, a one-byte Priority, a one-byte
' CurrentState, then nested parameters. ParseDataFrom reads the three fixed fields and gives the
' rest of this parameter's data to ParameterFactory.ParseAll. EncodeDataInto writes everything
' back in the same order. DataSize counts 4 + 1 + 1 bytes of fixed fields plus the nested
' parameters.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
    Public Class ROSpec : Inherits TLVParameter

        Protected Friend Const _Name As String = "ROSpec"
        Protected Friend Const _Type As UShort = 177

        Public ROSpecID As UInteger
        Public Priority As Byte
        Public CurrentState As ROSpecState

        ''' <summary>
        ''' Holds the nested parameters in the order they were parsed or added, and they are encoded
        ''' in that order.
        ''' </summary>
        Public SubParameters As List(Of Parameter) = New List(Of Parameter)()


        ' convenience constructor and properties
        ' ##########################################################################
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets only the fixed fields; nested parameters are added through SubParameters
        ''' afterwards.
        ''' </summary>
        Public Sub New(ByVal ROSpecID As UInteger, ByVal Priority As Byte, ByVal CurrentState As ROSpecState)
            Me.New()
            Me.ROSpecID = ROSpecID
            Me.Priority = Priority
            Me.CurrentState = CurrentState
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
                ' CurrentState counts as one byte here, the same width that ParseDataFrom reads
                ' for it.
                Return 4 + 1 + 1 + Misc.SizeOf(SubParameters)
			End Get
		End Property


		' parameter-specific constructors, parsing and encoding
		' ##########################################################################
		Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

			' Position before the fixed fields, used to measure how much of DataSize they used.
			Dim StartingPosition As Long = br.Position

			ROSpecID = br.ReadUInt32()
            Priority = br.ReadByte()
            ' Any byte value is taken and stored as a ROSpecState, with no check against its
            ' members.
            CurrentState = br.ReadByte()

            ' Six fixed bytes come before the nested parameters, so e.g. DataSize 30 leaves 24 for
            ' ParameterFactory.ParseAll.
            Dim RemainingDataSize As UShort = DataSize - br.Position + StartingPosition
            SubParameters = ParameterFactory.ParseAll(br, RemainingDataSize)
        End Sub

		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

			bw.Write(ROSpecID)
            bw.Write(Priority)
            bw.Write(CurrentState)

            bw.Write(SubParameters)
        End Sub


        ' generic operations
        ' ##########################################################################
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
            Misc.WriteFieldTo(xw, "Priority", Priority)
            Misc.WriteFieldTo(xw, "CurrentState", CurrentState)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
		End Sub
	End Class
End Namespace
