' Builds and decodes the message that enables the ROSpec with a given ID, along with its status
' reply. The request's body is a fixed four-byte ID. The reply's body is a single LLRPStatus. Each
' class overrides Message for its name, type code, body size, binary parse and encode, and XML
' output.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class ENABLE_ROSPEC
        Inherits Message

        Protected Friend Const _Name As String = "ENABLE_ROSPEC"
        ''' <summary>
        ''' Type code 24, paired with response code 34.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 24

        Public ROSpecID As UInt32

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' If this overload is not used, ROSpecID is 0 until set.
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
        ''' 4 bytes for the UInt32 ROSpecID; ParseDataFrom reads back exactly that many.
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
            ' Reads one UInt32 without consulting DataSize.
            ROSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ROSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
        End Sub
    End Class

    Public Class ENABLE_ROSPEC_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "ENABLE_ROSPEC_RESPONSE"
        ''' <summary>
        ''' Type code 34, the reply to code 24.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 34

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
        ''' The base constructor runs first, then ParseFrom populates the object from the reader.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            ' LLRPStatus is the whole reply body, and EncodeDataInto writes it back the same way.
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
