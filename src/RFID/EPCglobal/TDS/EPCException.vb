' Exceptions for EPC encoding errors that carry the encoding scheme name and build their message
' text lazily in Message. EPCFieldInvalidException joins Subject and ReasonClause, and
' EPCFieldOutOfRangeException extends ReasonClause with the allowed range. For scheme "ABC", field
' "Serial", value 1000 and bounds 0..999, Message reads "Field out of Range -- ABC Serial = 1000
' is invalid (0..999).". EPCUriInvalidException reports the rejected URI.
Imports RenleTro.Utility
Namespace RFID.EPCglobal.TDS
    Public Class EPCException
        Inherits Exception

        ''' <summary>
        ''' Set by the subclass constructors. No constructor of this base class sets it.
        ''' </summary>
        Protected mEncodingScheme As String

        Public ReadOnly Property EncodingScheme As String
            Get
                Return Me.mEncodingScheme
            End Get
        End Property

    End Class

#Region "EPC Tag Encapsulated Data Exceptions"
    Public Class EPCFieldInvalidException
        Inherits EPCException

        Protected mFieldName As String
        Protected mActualValue As Object
        Protected mReasonClause As String

        Public Sub New(EncodingScheme As String, FieldName As String)
            Me.New(EncodingScheme, FieldName, Nothing, Nothing)
        End Sub

        Public Sub New(EncodingScheme As String, FieldName As String, ActualValue As Object)
            Me.New(EncodingScheme, FieldName, ActualValue, Nothing)
        End Sub

        Public Sub New(EncodingScheme As String, FieldName As String, ActualValue As Object, ReasonClause As String)
            MyBase.New()
            mEncodingScheme = EncodingScheme
            mFieldName = FieldName
            mActualValue = ActualValue
            mReasonClause = ReasonClause
        End Sub

        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Format("Field out of Range -- {0}{1}.",
                                     Subject,
                                     ReasonClause)
            End Get
        End Property

        Public ReadOnly Property FieldName As String
            Get
                Return mFieldName
            End Get
        End Property

        Public ReadOnly Property ActualValue As Object
            Get
                Return mActualValue
            End Get
        End Property

        ''' <summary>
        ''' Pieces are skipped or replaced when missing. With scheme, field and value all Nothing,
        ''' the result is " value". A Byte() value is shown quoted and hex-formatted through
        ''' ArrayEx.Format with the "0x" prefix, and any other value through ToString.
        ''' </summary>
        Protected Overridable ReadOnly Property Subject As String
            Get
                Dim Str As String = ""
                If Not String.IsNullOrEmpty(Me.mEncodingScheme) Then
                    Str = mEncodingScheme
                End If
                If Not String.IsNullOrEmpty(Me.mFieldName) Then
                    Str += " " + Me.mFieldName
                Else
                    Str += " value"
                End If
                If Me.mActualValue IsNot Nothing Then
                    Dim NVstr As String
                    If TypeOf (Me.mActualValue) Is Byte() Then
                        NVstr = """" + ArrayEx.Format(Of Byte)("0x", DirectCast(Me.mActualValue, Byte()), "") + """"
                    Else
                        NVstr = Me.mActualValue.ToString()
                    End If
                    Str += String.Format(" = {0}", NVstr)
                End If
                Return Str
            End Get
        End Property

        Protected Overridable ReadOnly Property ReasonClause As String
            Get
                ' Only Nothing selects the default text. An empty string supplied by a caller is
                ' used as is, giving no reason text.
                If Me.mReasonClause IsNot Nothing Then
                    Return Me.mReasonClause
                Else
                    Return " is invalid"
                End If
            End Get
        End Property
    End Class

    Public Class EPCFieldOutOfRangeException
        Inherits EPCFieldInvalidException

        Protected mMinValue As Object
        Protected mMaxValue As Object

        Public Sub New(EncodingScheme As String, FieldName As String, ActualValue As Object, MinValue As Object, MaxValue As Object)
            MyBase.New(EncodingScheme, FieldName, ActualValue, Nothing)
            mMinValue = MinValue
            mMaxValue = MaxValue
        End Sub

        Protected Overrides ReadOnly Property ReasonClause As String
            Get
                Dim Str As String = MyBase.ReasonClause
                ' The range is appended only when both bounds are present.
                ' CheckFieldValueOutOfRange always passes both, as boxed ULongs.
                If Me.mMinValue IsNot Nothing AndAlso Me.mMaxValue IsNot Nothing Then
                    Str += String.Format(" ({0}..{1})", Me.mMinValue, Me.mMaxValue)
                End If
                Return Str
            End Get
        End Property
    End Class
#End Region

    Public Class EPCUriInvalidException
        Inherits EPCException

        Protected mUri As String

        Public Sub New(EncodingScheme As String, Uri As String)
            MyBase.New()
            mEncodingScheme = EncodingScheme
            mUri = Uri
        End Sub

        Public ReadOnly Property Uri As String
            Get
                Return mUri
            End Get
        End Property

        Public Overrides ReadOnly Property Message As String
            Get
                Dim ENstr As String
                ' Only Nothing omits the scheme. An empty string, such as the one
                ' EPCEncoding.ParseRawUri passes, still adds a space, so the text reads "Invalid
                ' Uri: ..." with two spaces.
                If mEncodingScheme IsNot Nothing Then
                    ENstr = " " + mEncodingScheme
                Else
                    ENstr = ""
                End If
                Return String.Format("Invalid{1} Uri: {0}", Me.Uri, ENstr)
            End Get
        End Property
    End Class
End Namespace
