' Builds and decodes the request for all ROSpecs, which has an empty body, and its response, which
' holds a status followed by any number of parameters. The request adds nothing beyond what
' Message handles. The response parses its status first, then passes whatever remains of the body
' length to ParameterFactory.ParseAll. It writes the two parts back in that same order.
Imports System.IO

Namespace RFID.EPCglobal.LLRP
    Public Class GET_ROSPECS
        Inherits Message

        Protected Friend Const _Name As String = "GET_ROSPECS"
        ''' <summary>
        ''' Type code 26; its response uses 36.
        ''' </summary>
        Protected Friend Const _Type As UInt16 = 26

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

        ''' <summary>
        ''' The request has no fields, so its body size is always zero.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UInt32
            Get
                Dim Size As UInt32 = 0

                Return Size
            End Get
        End Property

        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        ''' <summary>
        ''' The request has no fields, so there is nothing to read; encode and XML output below are
        ''' empty for the same reason.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)

        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)

        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)

        End Sub
    End Class

    Public Class GET_ROSPECS_RESPONSE
        Inherits Message

        Protected Friend Const _Name As String = "GET_ROSPECS_RESPONSE"
        Protected Friend Const _Type As UInt16 = 36

        Public LLRPStatus As LLRPStatus
        ''' <summary>
        ''' The parameters that follow the status. When parsing, ParameterFactory decides what each
        ''' one becomes.
        ''' </summary>
        Public SubParameters As List(Of Parameter)

        Public Sub New(ByVal MessageID As UInt32)
            MyBase.New(MessageID)
            ' Starts as an empty list so callers can add parameters. The reader constructor gets
            ' its list from ParseAll instead.
            SubParameters = New List(Of Parameter)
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
                ' Adds the status size to the size of the whole parameter list. For example, a
                ' status of 8 bytes and parameters of 12 and 20 bytes give 40.
                Return CUShort(Misc.SizeOf(LLRPStatus) + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Friend Sub New(ByVal br As BinaryReader)
            MyBase.New()
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
            ' Notes where the body starts so the bytes the status used can be measured afterwards.
            Dim StartPos As Int64 = br.Position

            LLRPStatus = New LLRPStatus(br)

            ' What is left of the body: with DataSize 40 and a status that used 8 bytes, 32 bytes
            ' remain for the parameters.
            Dim SubDataSize As UInt32 = DataSize - CUInt(br.Position - StartPos)

            ' ParseAll reads parameters from those remaining bytes and returns them as the new
            ' list.
            SubParameters = ParameterFactory.ParseAll(br, SubDataSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(LLRPStatus)
            ' Written after the status, the order ParseDataFrom expects.
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(ByVal xw As System.Xml.XmlWriter)
            Misc.WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
            ' Goes through the generic overload with Parameter so the whole list is emitted under
            ' one field name.
            Misc.WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace
