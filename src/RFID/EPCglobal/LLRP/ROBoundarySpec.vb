' Models the LLRP parameter ROBoundarySpec, type 178. It holds exactly one start trigger followed
' by one stop trigger in typed fields, not a generic list. Parsing builds each trigger straight
' from the reader in that order, and each one reads its own encoded parameter. Encoding writes
' them back in the same order as Parameter values, and DataSize adds the encoded sizes of the two
' triggers.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
	Public Class ROBoundarySpec : Inherits TLVParameter

		Protected Friend Const _Name As String = "ROBoundarySpec"
		Protected Friend Const _Type As UShort = 178

        ''' <summary>
        ''' Typed field instead of an entry in a SubParameters list, because this parameter always
        ''' holds exactly these two children.
        ''' </summary>
        Public ROSpecStartTrigger As ROSpecStartTrigger
        Public ROSpecStopTrigger As ROSpecStopTrigger

		' convenience constructor and properties
		' ##########################################################################
		Public Sub New()
		End Sub

        Public Sub New(ByVal ROSpecStartTrigger As ROSpecStartTrigger, ByVal ROSpecStopTrigger As ROSpecStopTrigger)
            Me.New()
            Me.ROSpecStartTrigger = ROSpecStartTrigger
            Me.ROSpecStopTrigger = ROSpecStopTrigger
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
                ' The casts to Parameter pick the Misc.SizeOf overload that takes a Parameter, the
                ' same type EncodeDataInto writes.
                Return Misc.SizeOf(CType(ROSpecStartTrigger, Parameter)) +
                       Misc.SizeOf(CType(ROSpecStopTrigger, Parameter))
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

		Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
            ' DataSize is not read; the start trigger must come first in the stream, and each
            ' constructor reads just its own parameter from the shared reader.
            ROSpecStartTrigger = New ROSpecStartTrigger(br)
            ROSpecStopTrigger = New ROSpecStopTrigger(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            ' The order start then stop must match ParseDataFrom, which reads them back in that
            ' fixed order.
            bw.Write(CType(ROSpecStartTrigger, Parameter))
            bw.Write(CType(ROSpecStopTrigger, Parameter))
        End Sub


		' generic operations
		' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            ' The explicit type arguments fix which generic WriteFieldTo is used for each trigger
            ' field.
            Misc.WriteFieldTo(Of ROSpecStartTrigger)(xw, "ROSpecStartTrigger", ROSpecStartTrigger)
            Misc.WriteFieldTo(Of ROSpecStopTrigger)(xw, "ROSpecStopTrigger", ROSpecStopTrigger)
		End Sub
	End Class
End Namespace
