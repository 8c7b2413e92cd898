' Builds and decodes the message that asks a reader to remove an AccessSpec by its ID, and the
' status reply to it. The request body is one 32-bit ID, so its size is a constant and parse and
' encode each handle exactly that value. The reply carries one LLRPStatus. Both classes fit into
' Message by overriding its name, type, size, parse, encode and XML hooks.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class DELETE_ACCESSSPEC
        Inherits Message

        Protected Friend Const _Name As String = "DELETE_ACCESSSPEC"
        ''' <summary>
        ''' Type code 41; its reply uses 51.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 41

        Public AccessSpecID As UInt32

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' Without this overload AccessSpecID stays 0 until assigned.
        ''' </summary>
        Public Sub New(ByVal MessageID As UInt32, ByVal AccessSpecID As UInt32)
            MyBase.New(MessageID)

            Me.AccessSpecID = AccessSpecID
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
        ''' Four bytes, the width of the UInt32 AccessSpecID written by EncodeDataInto. It must
        ''' change if the body gains fields.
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
            ' Reads exactly one UInt32 whatever DataSize says.
            AccessSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(AccessSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' The plain number goes through the non-generic WriteFieldTo overload, unlike the
            ' LLRPStatus fields, which pass a type argument.
            Misc.WriteFieldTo(xw, "AccessSpecID", AccessSpecID)
        End Sub
    End Class

    Public Class DELETE_ACCESSSPEC_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "DELETE_ACCESSSPEC_RESPONSE"
        ''' <summary>
        ''' Type code 51, the reply to code 41.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 51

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
            ' The body is a single LLRPStatus, written back unchanged by EncodeDataInto.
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
