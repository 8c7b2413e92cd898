' Builds and decodes the message that asks a reader to add one AccessSpec, and the message that
' answers it with a status. Each class reports a fixed name and type code and sizes its body from
' its one field. Each moves that field between a binary reader, a binary writer and an XML writer
' by overriding Message. Objects decoded from a stream are built by the reader constructor, which
' hands the reader to the base ParseFrom.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class ADD_ACCESSSPEC
        Inherits Message

        Protected Friend Const _Name As String = "ADD_ACCESSSPEC"
        ''' <summary>
        ''' Type code 40. The response below uses 50, and in every request and response pair in
        ''' these classes the response code is the request code plus ten.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 40

        Public AccessSpec As AccessSpec

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary>
        ''' Keeps the given AccessSpec reference. The one-argument constructor leaves the field
        ''' Nothing until a caller sets it.
        ''' </summary>
        Public Sub New(ByVal MessageID As UInt32, ByVal AccessSpec As AccessSpec)
            MyBase.New(MessageID)

            Me.AccessSpec = AccessSpec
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
        ''' The body holds only the AccessSpec, so its size is whatever Misc.SizeOf reports for it.
        ''' That is the same single field EncodeDataInto writes.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                Dim Size As UInt32 = 0

                Size += Misc.SizeOf(AccessSpec)

                Return Size
            End Get
        End Property


        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        ''' <summary>
        ''' DataSize is not used here, because the AccessSpec constructor alone decides how many
        ''' bytes to consume.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            AccessSpec = New AccessSpec(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(AccessSpec)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(Of AccessSpec)(xw, "AccessSpec", AccessSpec)
        End Sub
    End Class

    Public Class ADD_ACCESSSPEC_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "ADD_ACCESSSPEC_RESPONSE"
        ''' <summary>
        ''' Type code 50, the reply to code 40.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 50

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
            ' The reply body is one LLRPStatus, read here and written back in the same form by
            ' EncodeDataInto.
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
