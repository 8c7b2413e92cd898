' Models the LLRP parameter ROSpecStopTrigger, type 182: a one-byte trigger type, a 32-bit
' DurationTriggerValue, then nested parameters. ParseDataFrom reads the two fixed fields and
' passes the remaining data length to ParameterFactory.ParseAll. EncodeDataInto writes the same
' fields in the same order. DataSize counts 5 fixed bytes plus the nested parameters, and
' ROBoundarySpec parses this class right after the start trigger.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
    Public Class ROSpecStopTrigger : Inherits TLVParameter

        Protected Friend Const _Name As String = "ROSpecStopTrigger"
        Protected Friend Const _Type As UShort = 182

        Public ROSpecStopTriggerType As ROSpecStopTriggerType
        ''' <summary>
        ''' Always read and written, whatever the trigger type; nothing here ties it to a particular
        ''' ROSpecStopTriggerType.
        ''' </summary>
        Public DurationTriggerValue As UInteger

        Public SubParameters As List(Of Parameter) = New List(Of Parameter)()


        ' convenience constructor and properties
        ' ##########################################################################
        Public Sub New()
        End Sub

        Public Sub New(ByVal ROSpecStopTriggerType As ROSpecStopTriggerType, ByVal DurationTriggerValue As UInteger)
            Me.New()
            Me.ROSpecStopTriggerType = ROSpecStopTriggerType
            Me.DurationTriggerValue = DurationTriggerValue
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
                ' One byte for the trigger type plus four for the duration, then the nested
                ' parameters.
                Return 1 + 4 + Misc.SizeOf(SubParameters)
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            Dim StartingPosition As Long = br.Position

            ' Any byte value is stored as a ROSpecStopTriggerType, with no check against its
            ' members.
            ROSpecStopTriggerType = br.ReadByte()
            ' Read after the type byte and before the nested parameters; changing this order here
            ' but not in EncodeDataInto would shift every later field.
            DurationTriggerValue = br.ReadUInt32()

            ' Five fixed bytes come before the nested data, so DataSize 5 leaves 0 and DataSize 13
            ' leaves 8.
            Dim RemainingDataSize As UShort = DataSize - br.Position + StartingPosition
            SubParameters = ParameterFactory.ParseAll(br, RemainingDataSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(ROSpecStopTriggerType)
            bw.Write(DurationTriggerValue)

            bw.Write(SubParameters)
        End Sub


        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecStopTriggerType", ROSpecStopTriggerType)
            Misc.WriteFieldTo(xw, "DurationTriggerValue", DurationTriggerValue)

            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace
