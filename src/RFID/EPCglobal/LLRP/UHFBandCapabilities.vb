' Models the LLRP parameter UHFBandCapabilities, type 144, whose data is made up only of nested
' parameters. With no fixed fields before them, parsing passes the whole DataSize to
' ParameterFactory.ParseAll, and DataSize for encoding is just the size of the nested parameters.
Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
    Public Class UHFBandCapabilities : Inherits TLVParameter

        Protected Friend Const _Name As String = "UHFBandCapabilities"
        Protected Friend Const _Type As UShort = 144

        ''' <summary>
        ''' ParseDataFrom replaces this with the list that ParameterFactory.ParseAll returns.
        ''' </summary>
        Public SubParameters As List(Of Parameter) = New List(Of Parameter)()

        ' convenience constructor and properties
        ' ##########################################################################
        Public Sub New()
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
                ' No fixed fields, so the nested parameters' size is the whole data length.
                Return Misc.SizeOf(SubParameters)
            End Get
        End Property


        ' parameter-specific constructors, parsing and encoding
        ' ##########################################################################
        Protected Friend Sub New(ByVal br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UShort)
            ' No fixed fields come before the children, so no position arithmetic is needed and
            ' the full DataSize is given to the factory.
            SubParameters = ParameterFactory.ParseAll(br, DataSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
            bw.Write(SubParameters)
        End Sub


        ' generic operations
        ' ##########################################################################
        Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
            ' The nested parameters are the only field written to XML.
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub
    End Class
End Namespace
