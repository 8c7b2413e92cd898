' Builds and decodes the message that asks a reader to delete the ROSpec with a given ID, together
' with its status reply. The request body is only the 32-bit ID, so its size is fixed. The reply
' holds one LLRPStatus. Each class overrides the same Message hooks for name, type code, size,
' binary parse and encode, and XML output.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class DELETE_ROSPEC
        Inherits Message

        Protected Friend Const _Name As String = "DELETE_ROSPEC"
        ''' <summary>
        ''' Type code 21, answered by DELETE_ROSPEC_RESPONSE with 31.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 21

        Public ROSpecID As UInt32

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' The one-argument constructor leaves ROSpecID at 0.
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
        ''' Always 4 bytes: the single UInt32 that EncodeDataInto writes and ParseDataFrom reads
        ''' back.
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
            ' DataSize is not checked. One UInt32 is consumed regardless.
            ROSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ROSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' Scalar field, so the non-generic WriteFieldTo overload is used.
            Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
        End Sub
    End Class

    Public Class DELETE_ROSPEC_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "DELETE_ROSPEC_RESPONSE"
        ''' <summary>
        ''' Type code 31, the reply to code 21.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 31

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
        ''' Empty base constructor first; ParseFrom then fills the object from the reader.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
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
