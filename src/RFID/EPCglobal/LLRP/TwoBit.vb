' Holds a value that must lie in 0 to 3. The Value setter checks the range, so the constructor and
' the narrowing conversions from Byte and Integer all throw ArgumentOutOfRangeException for larger
' values.
Option Strict On : Option Explicit On : Option Infer Off

Namespace RFID.EPCglobal.LLRP
Public Class TwoBit

    Protected mValue As Byte

    Public Sub New(ByVal Value As Byte)
        Me.Value = Value
    End Sub

    Public Property Value As Byte
        Get
            Return mValue
        End Get
        Set(value As Byte)
            If value > &H3 Then
                Throw New ArgumentOutOfRangeException( _
                    "Value", value, "Valid range is [ 0 - 3 ]")
            End If
            mValue = value
        End Set
    End Property

    Public Shared Widening Operator CType(
        ByVal tb As TwoBit) As Byte
        Return tb.Value
    End Operator

    Public Shared Narrowing Operator CType(
        ByVal Value As Byte) As TwoBit
        Return New TwoBit(Value)
    End Operator

    Public Shared Narrowing Operator CType(
        ByVal Value As Integer) As TwoBit
        ' CByte runs before the range check. For example, 300 throws OverflowException, while 5
        ' throws ArgumentOutOfRangeException.
        Return New TwoBit(CByte(Value))
    End Operator
End Class
End Namespace
