Option Strict On
Imports System.Runtime.CompilerServices

Namespace Utility
''' <summary>
''' Helpers for arrays: text output, subsets, copies, joins and comparison.
''' </summary>
Public Module ArrayEx

    ''' <summary>
    ''' Writes each value with <paramref name="Format"/>, joined by <paramref name="Separator"/>.
    ''' A Format starting with "0x" writes each value as 0x-prefixed hex digits.
    ''' </summary>
    <Extension()> _
    Public Function AsString(Of T)(ByVal Values As T(), Optional ByVal Format As String = Nothing, Optional ByVal Separator As String = " ") As String
        If Values Is Nothing Then Return ""
        If Format IsNot Nothing AndAlso Format.StartsWith("0x") Then Return ArrayEx.Format("0x", Values, Separator)
        Dim Parts As New List(Of String)
        For Each Value As T In Values
            Dim Formattable As IFormattable = TryCast(Value, IFormattable)
            If String.IsNullOrEmpty(Format) OrElse Formattable Is Nothing Then
                Parts.Add(Convert.ToString(Value))
            Else
                Parts.Add(Formattable.ToString(Format, Nothing))
            End If
        Next
        Return String.Join(If(Separator, ""), Parts)
    End Function

    ''' <summary>
    ''' Writes each value as <paramref name="Prefix"/> followed by its hex digits (two per byte of
    ''' the value's type), joined by <paramref name="Separator"/>.
    ''' </summary>
    Public Function Format(Of T)(ByVal Prefix As String, ByVal Values As T(), ByVal Separator As String) As String
        If Values Is Nothing Then Return ""
        Dim Digits As String = "X" & HexDigits(GetType(T)).ToString
        Dim Parts As New List(Of String)
        For Each Value As T In Values
            Parts.Add(Prefix & Convert.ToUInt64(Value).ToString(Digits))
        Next
        Return String.Join(If(Separator, ""), Parts)
    End Function

    Private Function HexDigits(ByVal ValueType As Type) As Integer
        Select Case Type.GetTypeCode(ValueType)
            Case TypeCode.Byte, TypeCode.SByte : Return 2
            Case TypeCode.Int16, TypeCode.UInt16 : Return 4
            Case TypeCode.Int64, TypeCode.UInt64 : Return 16
            Case Else : Return 8
        End Select
    End Function

    Public Function GetSubset(Of T)(ByVal Values As T(), ByVal Start As Integer, ByVal Count As Integer) As T()
        Dim Result(Count - 1) As T
        Array.Copy(Values, Start, Result, 0, Count)
        Return Result
    End Function

    Public Function Clone(Of T)(ByVal Values As T()) As T()
        If Values Is Nothing Then Return Nothing
        Return DirectCast(Values.Clone, T())
    End Function

    Public Function Concat(Of T)(ByVal A As T(), ByVal B As T()) As T()
        Return Concat(A, A.Length, B, B.Length)
    End Function

    ''' <summary>
    ''' Returns the first <paramref name="ACount"/> values of A followed by the first
    ''' <paramref name="BCount"/> values of B.
    ''' </summary>
    Public Function Concat(Of T)(ByVal A As T(), ByVal ACount As Integer, ByVal B As T(), ByVal BCount As Integer) As T()
        Dim Result(ACount + BCount - 1) As T
        Array.Copy(A, 0, Result, 0, ACount)
        Array.Copy(B, 0, Result, ACount, BCount)
        Return Result
    End Function

    ''' <summary>
    ''' Compares value by value, then by length: negative, zero or positive.
    ''' </summary>
    Public Function Compare(Of T As IComparable(Of T))(ByVal A As T(), ByVal B As T()) As Integer
        For i As Integer = 0 To Math.Min(A.Length, B.Length) - 1
            Dim Result As Integer = A(i).CompareTo(B(i))
            If Result <> 0 Then Return Result
        Next
        Return A.Length.CompareTo(B.Length)
    End Function

End Module
End Namespace
