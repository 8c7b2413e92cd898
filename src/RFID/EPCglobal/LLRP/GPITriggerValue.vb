' Models the LLRP parameter GPITriggerValue, type 181, a fixed seven-byte record. It holds a
' 16-bit GPI port number, one byte with the GPIEvent flag in bit 7 and seven reserved bits, and a
' 32-bit timeout. ParseDataFrom and EncodeDataInto handle the fields in that order and pack the
' flag byte the same way, so a parsed value encodes back unchanged. There are no nested
' parameters, so DataSize is a constant.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
	Public Class GPITriggerValue : Inherits TLVParameter

		Protected Friend Const _Name As String = "GPITriggerValue"
		Protected Friend Const _Type As UShort = 181

        Public GPIPortNum As UShort
        Public GPIEvent As Boolean
        ''' <summary>
        ''' Low seven bits of the flag byte, kept for re-encoding but left out of the XML output.
        ''' </summary>
        Public Reserved As Byte
        Public Timeout As UInteger

		' convenience constructor and properties
		' ##########################################################################
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reserved stays at zero when this constructor is used.
        ''' </summary>
        Public Sub New(ByVal GPIPortNum As UShort, ByVal GPIEvent As Boolean, ByVal Timeout As UInteger)
            Me.New()
            Me.GPIPortNum = GPIPortNum
            Me.GPIEvent = GPIEvent
            Me.Timeout = Timeout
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
                ' 2 bytes for the port, 1 flag byte and 4 bytes for the timeout: 7 in all,
                ' whatever the field values.
                Return 2 + 1 + 4
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)

            ' DataSize is not read; exactly seven bytes are taken in this fixed order.
            GPIPortNum = br.ReadUInt16()

            Dim ByteContainingGpiEvent As Byte = br.ReadByte()
            GPIEvent = Misc.TestBit(ByteContainingGpiEvent, 7)
            ' The mask drops bit 7, which belongs to GPIEvent; e.g. &H80 gives GPIEvent True and
            ' Reserved 0, and &H03 gives False and 3.
            Reserved = (ByteContainingGpiEvent >> 0) And &H7FUS

            Timeout = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

            bw.Write(GPIPortNum)

            Dim ByteContainingGpiEvent As Byte = 0
            Misc.SetBit(ByteContainingGpiEvent, 7, GPIEvent)
            ' Reserved is masked so it cannot change bit 7, which SetBit just set from GPIEvent.
            ByteContainingGpiEvent = ByteContainingGpiEvent Or ((Reserved And &H7FUS) << 0)
            bw.Write(ByteContainingGpiEvent)

            bw.Write(Timeout)
        End Sub


        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            Misc.WriteFieldTo(xw, "GPIPortNum", GPIPortNum)
            Misc.WriteFieldTo(xw, "GPIEvent", GPIEvent)
            Misc.WriteFieldTo(xw, "Timeout", Timeout)
        End Sub
    End Class
End Namespace
