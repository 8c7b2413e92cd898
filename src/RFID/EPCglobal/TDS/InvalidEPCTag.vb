Imports StringProtection.EncryptedStrings

Namespace RFID.EPCglobal.TDS
    <CLSCompliant(False)>
    Partial Public Class InvalidEPCTag
        Inherits EPCTag
        Implements IComparable(Of InvalidEPCTag)
        Implements IEquatable(Of InvalidEPCTag)

        ''' <summary>
        ''' The EPC tag's encoding name.
        ''' </summary>
        Public Const TagEncodingName As String = "Invalid"

        ''' <summary>
        ''' This holds the exception that made the tag invalid. It stays Nothing when no exception
        ''' was given.
        ''' </summary>
        Private mException As Exception

        Public Sub New(NumBits As Integer, Header As Byte)
            MyBase.New(NumBits, Header)

            Me.mException = Nothing
        End Sub

        ''' <summary>
        ''' This returns Nothing, not an empty string, when no exception was stored.
        ''' </summary>
        Public ReadOnly Property ExMsg As String
            Get
                Return If(Me.mException IsNot Nothing, Me.mException.Message, Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Returns tag encoding as numbers in text format.
        ''' </summary>
        ''' <returns>Tag encoding in number text format.</returns>
        Public Overrides Overloads Function GetEncodingString() As String
            ' An invalid tag has no decoded fields, so there is no text to return. Callers receive
            ' Nothing, not an empty string.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns tag data as numeric values in text format.
        ''' </summary>
        ''' <returns>Tag data as numeric values in text format.</returns>
        Public Overrides Overloads Function GetGS1IdString() As String
            ' No decoded fields are available, so this also returns Nothing.
            Return Nothing
        End Function

        ''' <summary>
        ''' Compares this instance to a another instance and returns an integer indicating
        '''  whether the tag values are less than, equal to, or greater than the other.
        ''' </summary>
        ''' <returns>A signed number indicating the relative value of this tag and the 'other'
        ''' object parameter.</returns>
        Public Overloads Function CompareTo(obj As Object) As Integer

            ' An argument that is not an EPCEncoding reaches Compare as Nothing.
            Return InvalidEPCTag.Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        ''' <summary>
        ''' Compares this instance to a specified instance and returns an integer indicating
        '''  whether the tag values are less than, equal to, or greater than the other.
        ''' </summary>
        ''' <param name="other">Another instance to compare to.</param>
        ''' <returns>A signed number indicating the relative value of this tag and the 'other'
        ''' object parameter.</returns>
        Public Overloads Function CompareTo(other As InvalidEPCTag) As Integer _
            Implements IComparable(Of InvalidEPCTag).CompareTo

            Return InvalidEPCTag.Compare(Me, other)
        End Function

        ''' <summary>
        ''' Determines whether the tag value equals to the specified instance.
        ''' </summary>
        ''' <param name="other">Another instance to compare for equality.</param>
        ''' <returns>True if the tag values are equal, false otherwise.</returns>
        Public Overloads Function Equals(other As InvalidEPCTag) As Boolean _
            Implements IEquatable(Of InvalidEPCTag).Equals

            ' Equality is defined through Compare, so Equals and a result of 0 from CompareTo
            ' always agree.
            Return InvalidEPCTag.Compare(Me, other) = 0
        End Function

        ''' <summary>
        ''' Compares two instances and returns an integer indicating whether the first value
        '''  is less than, equal to, or greater than the second.
        ''' </summary>
        ''' <param name="v1">The first object to compare.</param>
        ''' <param name="v2">The second object to compare.</param>
        ''' <returns>A signed number indicating the relative value of two objects.</returns>
        Public Shared Shadows Function Compare(v1 As EPCEncoding, v2 As EPCEncoding) As Integer

            ' This hides the inherited Compare, so invalid tags are compared by the same
            ' EPCMemory.Compare as the valid encodings.
            Return EPCMemory.Compare(v1, v2)
        End Function

        ''' <summary>
        ''' INTERNAL Constructor!
        ''' If "EPCData" is provided, this constructor will digest the bits in the EPCData parameter
        ''' according to the tag's encoding schema and attempted to extract the
        ''' relevant fields values.
        ''' </summary>
        ''' <param name="gen2pc">The Gen2 Protocol Control value of the tag if it can be found, and
        '''  if not found = [Gen2ProtocolControlNotFound]</param>
        ''' <param name="epcData">An array of 16-bit integers that contain the tag's memory value.
        '''  The actual data size cannot exceed the number of bits defined for this tag's encoding
        '''  scheme.</param>
        Protected Friend Sub New(Gen2PC As UShort, EPCData As UShort())
            ' CType gives Nothing the Exception type so that the overload taking an exception is
            ' chosen.
            Me.New(Gen2PC, EPCData, CType(Nothing, Exception))
        End Sub

        Protected Friend Sub New(Gen2PC As UShort, EPCData As UShort(), ex As Exception)
            Me.New(Functions.GetNumWordsFromPC(Gen2PC) * 16, Gen2PC, EPCData, ex)
        End Sub

        ''' <summary>
        ''' INTERNAL Constructor!
        ''' If "EPCData" is provided, this constructor will digest the bits in the EPCData parameter
        ''' according to the tag's encoding schema and attempted to extract the
        ''' relevant fields values.
        ''' </summary>
        ''' <param name="NumBits">Total number of bits the tag can store/produce.</param>
        ''' <param name="gen2pc">The Gen2 Protocol Control value of the tag if it can be found, and
        '''  if not found = [Gen2ProtocolControlNotFound]</param>
        ''' <param name="epcData">An array of 16-bit integers that contain the tag's memory value.
        '''  The actual data size cannot exceed the number of bits defined for this tag's encoding
        '''  scheme.</param>
        Protected Friend Sub New(NumBits As Integer, Gen2PC As UShort, EPCData As UShort())
            ' CType gives Nothing the Exception type so that the four-parameter overload is
            ' chosen.
            Me.New(NumBits, Gen2PC, EPCData, CType(Nothing, Exception))
        End Sub

        ''' <summary>
        ''' INTERNAL Constructor!
        ''' If "EPCData" is provided, this constructor will digest the bits in the EPCData parameter
        ''' according to the tag's encoding schema and attempted to extract the
        ''' relevant fields values.
        ''' </summary>
        ''' <param name="NumBits">Total number of bits the tag can store/produce.</param>
        ''' <param name="gen2pc">The Gen2 Protocol Control value of the tag if it can be found, and
        '''  if not found = [Gen2ProtocolControlNotFound]</param>
        ''' <param name="epcData">An array of 16-bit integers that contain the tag's memory value.
        '''  The actual data size cannot exceed the number of bits defined for this tag's encoding
        '''  scheme.</param>
        ''' <param name="ex">An Exception that caused this instance to be created as invalid.</param>
        Protected Friend Sub New(NumBits As Integer, Gen2PC As UShort, EPCData As UShort(), ByVal ex As Exception)
            ' The exception is stored only after InitEPCTag returns, so ExMsg reads Nothing for
            ' the whole time initialization runs.
            Me.mException = Nothing
            Me.InitEPCTag(NumBits, Gen2PC, EPCData)
            Me.mException = ex
        End Sub

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                ' Only the encoding scheme has a name here, because an invalid tag has no URI
                ' form.
                Return DecryptString(53004)
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                ' An invalid tag has no URI tag type, so this returns Nothing.
                Return Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return Nothing
            End Get
        End Property

    End Class
End Namespace
