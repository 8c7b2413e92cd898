' Builds and decodes the message that disables the ROSpec with a given ID, plus the reply that
' carries the reader's status. The request encodes just one UInt32, so its size is the constant 4.
' The reply reads and writes one LLRPStatus. Both classes supply Message with a name, a type code,
' a size, and binary and XML conversions.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class DISABLE_ROSPEC
        Inherits Message

        Protected Friend Const _Name As String = "DISABLE_ROSPEC"
        ''' <summary>
        ''' Type code 25; its response uses 35.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 25

        Public ROSpecID As UInt32

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' ROSpecID defaults to 0 when the single-argument constructor is used instead.
        ''' </summary>
        Public Sub New(ByVal MessageID As UInt32, ByVal ROSpecID As UInt32)
            MyBase.New(MessageID)

            Me.ROSpecID = ROSpecID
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
        ''' Constant 4, the width of ROSpecID, which is the only field EncodeDataInto writes.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                Return 4
            End Get
        End Property

        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            ' One UInt32 is read, and the DataSize parameter plays no part.
            ROSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ROSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
        End Sub
    End Class

    Public Class DISABLE_ROSPEC_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "DISABLE_ROSPEC_RESPONSE"
        ''' <summary>
        ''' Type code 35, ten above the request's 25.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 35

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

        ''' <summary>
        ''' Decoding entry point; the base ParseFrom drives reading from here.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            ' The reply body is one LLRPStatus in both directions.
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
