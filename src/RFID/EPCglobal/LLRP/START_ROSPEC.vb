' Builds and decodes the message that starts the ROSpec with a given ID, and the reply that
' returns the reader's status. The request body is a single UInt32, so it has a fixed size of 4.
' The reply body is one LLRPStatus. Each class fills in Message's hooks for name, type code, size,
' binary parse and encode, and XML.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class START_ROSPEC
        Inherits Message

        Protected Friend Const _Name As String = "START_ROSPEC"
        ''' <summary>
        ''' Type code 22, answered with 32.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 22

        Public ROSpecID As UInt32

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' The one-argument form leaves ROSpecID at its default 0.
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
        ''' Fixed 4 bytes, one UInt32; this must stay in step with EncodeDataInto.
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
            ' Consumes one UInt32; DataSize is ignored.
            ROSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ROSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
        End Sub
    End Class

    Public Class START_ROSPEC_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "START_ROSPEC_RESPONSE"
        ''' <summary>
        ''' Type code 32, the reply to code 22.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 32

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
        ''' Decoding constructor: the empty base constructor runs, then ParseFrom reads the message.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            ' The body is only the LLRPStatus, mirrored by EncodeDataInto.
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
