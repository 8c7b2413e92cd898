Namespace RFID.EPCglobal.TDS
    ''' <summary>
    ''' Represents the EPC Standard TDS v1.1.2 Encoding schemes:
    ''' </summary>
    ''' <remarks></remarks>
    ''' <seealso cref="UserMemory"/>    
    <CLSCompliant(False)>
    Public Class UserMemoryTag
        Inherits UserEncoding
        Implements IComparable(Of UserMemoryTag), IEquatable(Of UserMemoryTag)

#Region "Variable Decalarations"

        Public Const TagEncodingName As String = "UserMemory"

#End Region

#Region "Public Subs and Functions"

        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region "Constructors for ParallelArray TagFactory and Generic"

        ''' <summary>
        ''' Init from Array of UserData
        ''' </summary>
        ''' <param name="UserData"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal UserData() As UShort)
            MyBase.New(UserData)
        End Sub

        Public Sub New(ByVal NumBits As Integer, ByVal UserData() As UShort)
            MyBase.New(NumBits, UserData)
        End Sub

#End Region

#Region "IComparable and IEquatable"

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' An obj that is not a UserMemoryTag casts to Nothing, and comparing against Nothing
            ' returns 1.
            Return Compare(Me, TryCast(obj, UserMemoryTag))
        End Function

        Public Overloads Function CompareTo(ByVal other As UserMemoryTag) As Integer Implements System.IComparable(Of UserMemoryTag).CompareTo
            Return Compare(Me, other)
        End Function

        Public Overloads Function Equals(ByVal other As UserMemoryTag) As Boolean Implements System.IEquatable(Of UserMemoryTag).Equals
            ' Equality depends only on the stored words, not on NumBits or on the encoding class.
            Return Compare(Me, other) = 0
        End Function

        Public Shared Shadows Function Compare(ByVal v1 As UserEncoding, ByVal v2 As UserEncoding) As Integer
            ' Shadows rather than overrides, so the result is the same whichever of the two
            ' Compare methods is called.
            Return UserMemory.Compare(v1, v2)
        End Function

#End Region

#Region "Initialization"

        Protected Sub New()
        End Sub

        Protected Sub InitUserMemoryTag(ByVal NumBits As Integer, ByVal UserData() As UShort)
            MyBase.InitUserEncoding(NumBits, UserData)
        End Sub

#End Region

#Region "EPC Bit Field Encoding"

        ''' <summary>
        ''' Name of the encoding scheme
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return TagEncodingName
            End Get
        End Property

#End Region

    End Class

#Region "TagFactory & Support Classes for UserMemoryTag"

    Public Class UserMemoryTagFactory


        ' Construction of UserMemoryTagSubFactory-s is placed in parallel arrays here.
        Protected Shared mUserMemoryTagFactories As List(Of UserMemoryTagSubFactory)

        Shared Sub New()
            mUserMemoryTagFactories = New Generic.List(Of UserMemoryTagSubFactory)
        End Sub

        ''' <summary>
        ''' Register the given factory if it has not already been registered.
        ''' </summary>
        ''' <param name="Factory">factory to register</param>
        ''' <remarks></remarks>
        Public Shared Sub Register(ByVal Factory As UserMemoryTagSubFactory)
            ' Duplicates are detected with Equals, so a factory registered twice is still tried
            ' only once.
            If Not mUserMemoryTagFactories.Contains(Factory) Then mUserMemoryTagFactories.Add(Factory)
        End Sub

        ''' <summary>
        ''' Unregister the given factory if it is registered.
        ''' </summary>
        ''' <param name="Factory">factory to unregister</param>
        ''' <remarks></remarks>
        Public Shared Sub Unregister(ByVal Factory As UserMemoryTagSubFactory)
            ' Removing a factory that was never registered does nothing.
            mUserMemoryTagFactories.Remove(Factory)
        End Sub


        ''' <summary>
        ''' Attempts to create a tag from the given UserData.  If the tag cannot be decoded then 
        ''' UserMemoryTag will be returned.
        ''' </summary>
        ''' <param name="UserData">tag data</param>
        ''' <returns>tag instance</returns>
        ''' <remarks></remarks>
        Public Shared Function Create(ByVal UserData() As UShort) As UserMemoryTag
            ' -1 makes Create derive the bit count from the array length.
            Return Create(-1, UserData)
        End Function


        ''' <summary>
        ''' Attempts to create a tag from the given UserData.  If the tag cannot be decoded then UserMemoryTag will be returned.
        ''' </summary>
        ''' <param name="NumBits">specified number of bits in the user data</param>
        ''' <param name="UserData">tag data</param>
        ''' <returns>tag instance</returns>
        ''' <remarks></remarks>
        Public Shared Function Create(ByVal NumBits As Integer, ByVal UserData() As UShort) As UserMemoryTag
            Dim Tag As UserMemoryTag
            ' For example, 3 words give 48 bits. A Nothing array throws here.
            If NumBits < 0 Then NumBits = UserData.Length * 16
            Tag = Nothing
            ' Factories are tried in registration order and the first one that returns a tag wins,
            ' so register more specific decoders first. Changing the list during this loop throws
            ' InvalidOperationException.
            For Each f As UserMemoryTagSubFactory In mUserMemoryTagFactories
                If f.TryCreate(NumBits, UserData, Tag) Then Return Tag
            Next
            ' Fallback: data that no factory accepted still yields a plain UserMemoryTag, so
            ' Create never returns Nothing.
            Return New UserMemoryTag(NumBits, UserData)
        End Function

    End Class

    Public MustInherit Class UserMemoryTagSubFactory

        Public MustOverride Function Create(ByVal UserData() As UShort) As UserMemoryTag
        Public MustOverride Function Create(ByVal NumBits As Integer, ByVal UserData() As UShort) As UserMemoryTag

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Attempts to create the tag
        ''' </summary>
        ''' <param name="UserData">tag data</param>
        ''' <param name="Tag">tag instance</param>
        ''' <returns>true if successful</returns>
        ''' <remarks></remarks>
        Public Function TryCreate(ByVal UserData() As UShort, ByRef Tag As UserMemoryTag) As Boolean
            ' Any exception from a sub-factory is swallowed, so the caller can move on to the next
            ' factory.
            Try
                Tag = Create(UserData)
                ' A factory that returns Nothing counts as a failure, the same as one that throws.
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Attempts to create the tag
        ''' </summary>
        ''' <param name="NumBits">number of bits in user data</param>
        ''' <param name="UserData">tag data</param>
        ''' <param name="Tag">tag instance</param>
        ''' <returns>true if successful</returns>
        ''' <remarks></remarks>
        Public Function TryCreate(ByVal NumBits As Integer, ByVal UserData() As UShort, ByRef Tag As UserMemoryTag) As Boolean
            Try
                Tag = Create(NumBits, UserData)
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

    End Class

#End Region

End Namespace
