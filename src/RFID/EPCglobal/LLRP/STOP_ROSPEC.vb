' Builds and decodes the message that stops the ROSpec with a given ID, and its status reply. The
' request encodes one UInt32 ID and so always reports a 4-byte body. The reply holds a single
' LLRPStatus. Both classes give Message their name, type code, size, and binary and XML handling
' through overrides.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class STOP_ROSPEC
        Inherits Message

        Protected Friend Const _Name As String = "STOP_ROSPEC"
        ''' <summary>
        ''' Type code 23; its response is 33.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 23

        Public ROSpecID As UInt32

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' Otherwise ROSpecID remains 0 until a caller sets it.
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
        ''' 4 bytes, the size of the one UInt32 field that EncodeDataInto writes.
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
            ' One UInt32 is read whatever DataSize holds.
            ROSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(ROSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            ' Numeric field, so the non-generic WriteFieldTo overload is used.
            Misc.WriteFieldTo(xw, "ROSpecID", ROSpecID)
        End Sub
    End Class

    Public Class STOP_ROSPEC_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "STOP_ROSPEC_RESPONSE"
        ''' <summary>
        ''' Type code 33, the reply to code 23.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 33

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
        ''' The base constructor runs first, and then ParseFrom reads the reply from the stream.
        ''' </summary>
        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            ' The reply body is one LLRPStatus, written back unchanged by EncodeDataInto.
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
