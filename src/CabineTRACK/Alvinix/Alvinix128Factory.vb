Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS

Namespace CabineTRACK.Alvinix
''' <summary>
''' Lets the non-EPC tag factory build Alvinix128 tags from tag data and URIs once registered.
''' </summary>
<System.CLSCompliant(False)> Public Class Alvinix128Factory
    Inherits NonEPCTagSubFactory

    ''' <summary>One instance, so registering again on every reader start adds nothing.</summary>
    Private Shared ReadOnly sInstance As New Alvinix128Factory

    Public Shared Sub Register()
        NonEPCTagFactory.Register(sInstance)
    End Sub

    Public Overrides Function IsValidAFI(AFI As Byte) As Boolean
        Return AFI >= &H8 AndAlso AFI <= (&H8 Or 2)
    End Function

    Public Overrides Function IsValidTagEncoding(Uri As String) As Boolean
        Return Regex.IsMatch(Uri, Alvinix128.UriRegexPatternTag) OrElse Regex.IsMatch(Uri, Alvinix128.UriRegexPatternTagShort)
    End Function

    Public Overrides Function Create(Gen2PC As UInt16, EPCData As UInt16()) As NonEPCTag
        If Not Alvinix128.IsValidGen2PC(Gen2PC) OrElse Not IsValidAFI(Functions.GetAFIFromPC(Gen2PC)) Then Return Nothing
        If EPCData Is Nothing OrElse EPCData.Length <> 8 Then Return Nothing
        ' Tag data whose fields do not decode is left to the plain NonEPCTag.
        Return Alvinix128.TryCreateValid(Gen2PC, EPCData)
    End Function

    Public Overrides Function Create(NumBits As Integer, Gen2PC As UInt16, EPCData As UInt16()) As NonEPCTag
        If NumBits <> Alvinix128.NumBits Then Return Nothing
        Return Create(Gen2PC, EPCData)
    End Function

    Public Overrides Function ParseTagEncodingUri(Uri As String) As NonEPCTag
        Return Alvinix128.ParseTagEncodingURI(Uri)
    End Function

End Class
End Namespace
