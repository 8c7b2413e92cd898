Option Strict On

#Region " Namespace Imports "
Imports System.Xml.Serialization
Imports System.Xml
Imports System.IO
Imports System.Text
#End Region

Namespace Utility
''' <summary>
''' <para>Provides assistance with serializing/deserializing XML data.</para>
''' </summary>
Public Module XmlHelper

#Region " Public Methods "


    ''' <summary>
    ''' Returns the name of the <paramref name="Obj"/> datatype without the namespace.
    ''' </summary>
    ''' <param name="Obj">
    ''' The object instance.
    ''' </param>
    ''' <returns>
    ''' Returns the name of the <paramref name="Obj"/> datatype without the namespace.
    ''' </returns>
    Public Function GetClassName(ByVal Obj As Object) As String
        ' Type.ToString uses "+" for nested types, so "A.B+C" yields "B+C"; type arguments, from
        ' "[" on, are dropped, so a List(Of String) yields "List`1". Obj must not be Nothing, or
        ' GetType throws.
        Dim nameParts As String() = Obj.GetType.ToString.Split(CChar("["))(0).Split(CChar("."))
        Return nameParts(nameParts.Length - 1)
    End Function
    ''' <summary>
    ''' Returns the name of the <paramref name="T"/> datatype without the namespace.
    ''' </summary>
    ''' <param name="T">
    ''' The type object instance.
    ''' </param>
    ''' <returns>
    ''' Returns the name of the <paramref name="T"/> datatype without the namespace.
    ''' </returns>
    Public Function GetClassName(ByVal T As Type) As String
        Dim nameParts As String() = T.ToString.Split(CChar("["))(0).Split(CChar("."))
        Return nameParts(nameParts.Length - 1)
    End Function

    ''' <summary>
    ''' Serializes the given object graph into text using the XML Framework dll.
    ''' </summary>
    ''' <typeparam name="TObj">The object type.</typeparam>
    ''' <param name="TextWriter">A TextWriter to output the Xml data.</param>
    ''' <param name="Obj">
    ''' A TObj instance representing a serializable instance of TObj to serialize.
    ''' </param>
    Public Sub XmlSerialize(Of TObj)(ByVal TextWriter As TextWriter, ByVal Obj As TObj)
        ' Uses the runtime type rather than TObj, so a derived instance is written with its own
        ' root element. Obj must not be Nothing.
        Dim xmlSerializer As New XmlSerializer(Obj.GetType)
        Dim xsNamespaces As New XmlSerializerNamespaces()
        ' A single empty prefix and namespace pair stops the xmlns:xsi and xmlns:xsd declarations
        ' from being written on the root element.
        xsNamespaces.Add("", "")
        xmlSerializer.Serialize(TextWriter, Obj, xsNamespaces)
    End Sub
    ''' <summary>
    ''' Serializes the given object graph into a String using the XML Framework dll.
    ''' </summary>
    ''' <typeparam name="TObj">The object type.</typeparam>
    ''' <param name="Obj">
    ''' A TObj instance representing a serializable instance of TObj to serialize.
    ''' </param>
    Public Function XmlSerialize(Of TObj)(ByVal Obj As TObj) As String
        ' ToString reads the writer's own buffer, so the parameterless constructor is enough here.
        Dim stringWriter As New StringWriterWithEncoding()
        XmlSerialize(stringWriter, Obj)
        Return stringWriter.ToString()
    End Function

    ''' <summary>
    ''' Deserializes an object graph from a TextReader object using the XML Framework Dll.
    ''' </summary>
    ''' <param name="TextReader">A TextReader object containing the data to deserialize.</param>
    ''' <param name="Type">A Type object instance representing a serializable type to deserialize.</param>
    Public Function XmlDeserialize(ByVal TextReader As TextReader, ByVal Type As Type) As Object
        Dim xmlSerializer As New XmlSerializer(Type)
        ' Malformed XML, or a root element that does not match Type, raises
        ' InvalidOperationException.
        Return xmlSerializer.Deserialize(TextReader)
    End Function
    ''' <summary>
    ''' Deserializes an object graph from a String using the XML Framework Dll.
    ''' </summary>
    ''' <param name="XmlString">The String containing the data to deserialize.</param>
    ''' <param name="Type">A Type object instance representing a serializable type to deserialize.</param>
    Public Function XmlDeserialize(ByVal XmlString As String, ByVal Type As Type) As Object
        ' XmlString must not be Nothing, or the StringReader constructor throws.
        Return XmlDeserialize(New StringReader(XmlString), Type)
    End Function
    ''' <summary>
    ''' Deserializes an object graph, of the given type of object, from a TextReader object using the XML Framework Dll.
    ''' </summary>
    ''' <typeparam name="TObj">The object type.</typeparam>
    ''' <param name="TextReader">A TextReader object containing the data to deserialize.</param>
    Public Function XmlDeserialize(Of TObj As New)(ByVal TextReader As TextReader) As TObj
        Dim xmlSerializer As New XmlSerializer(GetType(TObj))
        Return DirectCast(xmlSerializer.Deserialize(TextReader), TObj)
    End Function
    ''' <summary>
    ''' Deserializes an object graph, of the given type of object, from a String using the XML Framework Dll.
    ''' </summary>
    ''' <typeparam name="TObj">The object type.</typeparam>
    ''' <param name="XmlString">The String containing the data to deserialize.</param>
    Public Function XmlDeserialize(Of TObj As New)(ByVal XmlString As String) As TObj
        Return XmlDeserialize(Of TObj)(New StringReader(XmlString))
    End Function

#End Region

#Region " Helper Classes "

    ''' <summary>
    ''' Overrides Encoding so that an XmlWriter on top of it declares this encoding instead of the
    ''' UTF-16 that StringWriter reports.
    ''' </summary>
    Public Class StringWriterWithEncoding
        Inherits StringWriter


        Protected mStringBuilder As StringBuilder
        Protected mEncoding As Encoding

#Region " Constructors "

        ''' <summary>
        ''' Leaves mStringBuilder and mEncoding as Nothing, so Encoding returns Nothing.
        ''' StringBuilder and Text need the second constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New()

        End Sub

        Public Sub New(ByVal StringBuilder As StringBuilder, ByVal Encoding As Encoding)
            ' The base writer appends into the same builder that the StringBuilder property
            ' returns.
            MyBase.new(StringBuilder)
            Me.mStringBuilder = StringBuilder
            Me.mEncoding = Encoding
        End Sub

#End Region

#Region " Public Properties "

        Public ReadOnly Property StringBuilder() As StringBuilder
            Get
                Return Me.mStringBuilder
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return Me.mStringBuilder.ToString()
            End Get
        End Property

#End Region

#Region " Public Overridable Properties "

        Public Overrides ReadOnly Property Encoding() As Encoding
            Get
                Return Me.mEncoding
            End Get
        End Property

#End Region

    End Class

#End Region

End Module
End Namespace
