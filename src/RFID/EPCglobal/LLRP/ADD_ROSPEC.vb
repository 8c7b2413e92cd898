' Builds and decodes the message that hands a reader one ROSpec to add, and the reply that reports
' the outcome. Each class exposes a constant name and type code, derives its body size from its
' single field, and maps that field to binary and XML through Message overrides. Decoding always
' starts at the reader constructor, which leaves the work to the base ParseFrom.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class ADD_ROSPEC
        Inherits Message

        Protected Friend Const _Name As String = "ADD_ROSPEC"
        ''' <summary>
        ''' Type code 20, answered by ADD_ROSPEC_RESPONSE with 30.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 20

        Public ROSpec As ROSpec

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' Stores the ROSpec as given. With the one-argument constructor ROSpec stays Nothing until
        ''' it is assigned.
        ''' </summary>
        Public Sub New(ByVal MessageID As UInt32, ByVal ROSpec As ROSpec)
            MyBase.New(MessageID)

            Me.ROSpec = ROSpec
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>
        ''' The ROSpec is the whole body, so this size must follow any change to what EncodeDataInto
        ''' writes.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                Dim Size As UInt32 = 0

                Size += Misc.SizeOf(ROSpec)

                Return Size
            End Get
        End Property


        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            ' The incoming DataSize is ignored; the extent of the ROSpec is left to its own reader
            ' constructor.
            ROSpec = New ROSpec(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ROSpec)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(Of ROSpec)(xw, "ROSpec", ROSpec)
        End Sub
    End Class

    Public Class ADD_ROSPEC_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "ADD_ROSPEC_RESPONSE"
        ''' <summary>
        ''' Type code 30, ten above the request's 20.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 30

        Public LLRPStatus As LLRPStatus

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type() As UInt16
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                Dim Size As UInt32 = 0

                Size += Misc.SizeOf(LLRPStatus)

                Return Size
            End Get
        End Property

        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            ' Parsing and encoding mirror each other, both handling a single LLRPStatus.
            LLRPStatus = New LLRPStatus(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(LLRPStatus)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
        End Sub
    End Class
End Namespace
