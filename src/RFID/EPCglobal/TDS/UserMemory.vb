' Holds a tag's user memory as an array of 16-bit words and offers parsing from binary or hex
' text, rendering back to binary or hex strings, and ordering and equality by word content. Every
' constructor, public or protected, routes its words through InitUserMemory, so mUserData always
' comes from ArrayEx.Clone of the input. The static parsers check the text against a regex, turn
' it into words through EPCBitSet, and wrap the words in a new instance. Their Try variants turn
' any exception into a False result with a Nothing output.
Namespace RFID.EPCglobal.TDS
    ''' <summary>
    ''' Represents a User Membory EPC
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
    <CLSCompliant(False)>
    Public Class UserMemory
        Implements IComparable, IComparable(Of UserMemory), IEquatable(Of UserMemory)

#Region "Variable Declarations"

        ''' <summary>
        ''' Word width used when sizing bit sets from word counts; UserEncoding computes its default
        ''' bit count as word count times 16.
        ''' </summary>
        Public Const NumBitsPerWord As Integer = 16
        ''' <summary>
        ''' The + quantifier means an empty string never matches, so ParseBinary rejects it.
        ''' </summary>
        Public Const BinRegexPattern As String = "^[01]+$"
        Public Const HexRegexPatternShort As String = "^[0-9A-Fa-f]+$"
        ''' <summary>
        ''' Protected so that UserEncoding can build its EPCBitSet over these same words after
        ''' InitUserMemory has filled them.
        ''' </summary>
        Protected mUserData() As UShort

#End Region

#Region "Public Methods/ Properties"

        Public Sub New(ByVal UserData() As UShort)
            InitUserMemory(UserData)
        End Sub

        Public Sub New(ByVal UserMem As UserMemory)
            InitUserMemory(UserMem.mUserData)
        End Sub

        ''' <summary>
        ''' Number of 16bit words used when constructing the tag
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property NumWords() As Integer
            Get
                Return mUserData.Length
            End Get
        End Property

        ''' <summary>
        ''' Access to UserData words (Zero indexed)
        ''' </summary>
        ''' <remarks></remarks>
        Default Public ReadOnly Property UserData(ByVal Index As Integer) As UShort
            Get
                Return mUserData(Index)
            End Get
        End Property

        ''' <summary>
        ''' Returns the underlying user data as a byte array.
        ''' </summary>
        ''' <returns>user data as a byte array.</returns>
        ''' <remarks></remarks>
        Public Function GetUserDataAsBytes() As Byte()
            Dim Writer As Utility.ByteWriter
            Writer = New Utility.ByteWriter
            ' Writes the GetUserData result, not mUserData itself, so the writer works on what
            ' ArrayEx.Clone returns.
            Writer.Write(GetUserData)
            Return Writer.Data
        End Function

        Public Function GetUserData() As UShort()
            Return Utility.ArrayEx.Clone(mUserData)
        End Function

        Public Overridable Function GetBinString() As String
            Dim Bit As EPCBitSet

            ' A new EPCBitSet is built from the words on every call, so the bit count here is
            ' always word count times 16. UserEncoding overrides this to use its stored bit set,
            ' which may hold a different bit count.
            Bit = New EPCBitSet(Me.mUserData)
            Return Bit.GetBinString
        End Function

        Public Overridable Function GetHexString() As String
            Dim Bit As EPCBitSet
            Bit = New EPCBitSet(Me.mUserData)
            Return Bit.GetHexString
        End Function

#End Region

#Region "IComparable and IEquatable"

        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            ' TryCast gives Nothing for any object that is not a UserMemory. Because Me is never
            ' Nothing, such an argument always yields 1.
            Return Compare(Me, TryCast(obj, UserMemory))
        End Function

        Public Function CompareTo(ByVal other As UserMemory) As Integer Implements IComparable(Of UserMemory).CompareTo
            Return Compare(Me, other)
        End Function

        Public Function Equals(ByVal other As UserMemory) As Boolean Implements IEquatable(Of UserMemory).Equals
            Return Compare(Me, other) = 0
        End Function

        Public Shared Function Compare(ByVal v1 As UserMemory, ByVal v2 As UserMemory) As Integer
            ' The reference check comes first, so two Nothing arguments compare equal (0). A
            ' Nothing argument on only one side sorts below any instance.
            If v1 Is v2 Then
                Return 0
            ElseIf v2 Is Nothing Then
                Return 1
            ElseIf v1 Is Nothing Then
                Return -1
            Else
                ' Only the word arrays are compared, so instances of different subclasses holding
                ' the same words return 0.
                Return Utility.ArrayEx.Compare(v1.mUserData, v2.mUserData)
            End If
        End Function

#End Region

#Region "Tag Parse and Constructors Routines"

        ''' <summary>
        ''' Private constructor used by the static method Create or Parse User Memory
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New(ByVal NumWords As Integer, Optional ByVal UserData() As UShort = Nothing)
            InitUserMemory(UserData)
        End Sub

        ''' <summary>
        ''' Provides a string rep displayed as <code>user data[0x00] user data[0x01]...</code>
        ''' </summary>
        ''' <returns>string representation of the user data</returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Dim Str As String

            Str = Utility.ArrayEx.AsString(mUserData, "0x", " ")
            ' The word count is compared with NumBitsPerWord (16). With 17 or more words, the text
            ' is cut to its first 80 characters and " (...)" is appended.
            If mUserData.Length > NumBitsPerWord Then
                Str = Str.Substring(0, 80) & " (...)"
            End If

            Return Str
        End Function

        Public Shared Function ParseBinary(ByVal Str As String) As UserMemory
            Dim Mem As UserMemory
            Dim Bit As EPCBitSet

            ' The whole string is validated before EPCBitSet parses it. For example, "1012" fails
            ' here and throws ArgumentException.
            If System.Text.RegularExpressions.Regex.IsMatch(Str, BinRegexPattern) Then
                Bit = EPCBitSet.ParseBinary(Str)
                Mem = New UserMemory(Bit.GetWords())
            Else
                Throw New ArgumentException("String must be a string containing only 1's and 0's.")
            End If
            Return Mem
        End Function

        ''' <summary>
        ''' Any failure, whether from the regex check or from EPCBitSet, is caught here and reported
        ''' as False with UserMem set to Nothing.
        ''' </summary>
        Public Shared Function TryParseBinary(ByVal Str As String, ByRef UserMem As UserMemory) As Boolean
            Try
                UserMem = ParseBinary(Str)
                Return True
            Catch
                UserMem = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Create User data tag from a Hex string of User Data 
        ''' </summary>
        ''' <param name="HexString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ParseHex(ByVal HexString As String) As UserMemory
            Dim Mem As UserMemory
            Dim UserData() As UShort

            ' The pattern accepts hex digits of either case with no "0x" prefix and no separators,
            ' and it rejects an empty string.
            If System.Text.RegularExpressions.Regex.IsMatch(HexString, HexRegexPatternShort) Then
                UserData = EPCBitSet.ParseHex(HexString).GetWords()
                Mem = New UserMemory(UserData)
            Else
                Throw New ArgumentException("String must be a valid hex string.")
            End If
            Return Mem
        End Function


        Public Shared Function TryParseHex(ByVal Str As String, ByRef UserMem As UserMemory) As Boolean
            Try
                UserMem = ParseHex(Str)
                Return True
            Catch
                UserMem = Nothing
                Return False
            End Try
        End Function

#End Region

#Region "Initialization"

        ''' <summary>
        ''' Empty constructior for sub-classing
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()
            ' Starts subclasses with an empty array, so NumWords is 0 and the other members have
            ' an array to read.
            InitUserMemory(New UShort() {})
        End Sub

        Protected Sub InitUserMemory(ByVal UserData() As UShort)
            mUserData = Utility.ArrayEx.Clone(UserData)
        End Sub

#End Region

    End Class

End Namespace
