' Models the LLRP parameter ROSpecStartTrigger, type 179: one byte for the trigger type, then
' nested parameters. Parsing reads the type byte and lets ParameterFactory.ParseAll read the rest
' of this parameter's data. Encoding writes the type and then the nested parameters, matching the
' 1 + nested size that DataSize reports. ROBoundarySpec builds this class from the reader as its
' first child.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
	Public Class ROSpecStartTrigger : Inherits TLVParameter

		Protected Friend Const _Name As String = "ROSpecStartTrigger"
		Protected Friend Const _Type As UShort = 179

        Public ROSpecStartTriggerType As ROSpecStartTriggerType

        Public SubParameters As List(Of Parameter) = New List(Of Parameter)()


        ' convenience constructor and properties
        ' ##########################################################################
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Only the trigger type is set; any nested parameters go into SubParameters afterwards.
        ''' </summary>
        Public Sub New(ByVal ROSpecStartTriggerType As ROSpecStartTriggerType)
            Me.New()
            Me.ROSpecStartTriggerType = ROSpecStartTriggerType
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
                ' The trigger type is counted as a single byte, the width ParseDataFrom reads.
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

            ' Any byte value is stored as a ROSpecStartTriggerType, with no check against its
            ' members.
            ROSpecStartTriggerType = br.ReadByte()

            ' One byte has been read so far, so DataSize 1 leaves nothing for nested parameters
            ' and DataSize 9 leaves 8.
            Dim RemainingDataSize As UShort = DataSize - br.Position + StartingPosition
            SubParameters = ParameterFactory.ParseAll(br, RemainingDataSize)
        End Sub

		Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(ROSpecStartTriggerType)

            bw.Write(SubParameters)
        End Sub


        ' generic operations
        ' ##########################################################################
		Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecStartTriggerType", ROSpecStartTriggerType)

            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
		End Sub
	End Class
End Namespace
