Imports RenleTro.RFID.EPCglobal.TDS

Namespace CabineTRACK.Alvinix.MelleLio
''' <summary>
''' Base of the MelleLio non-EPC tags (NSI bit set). Each tag type names itself through
''' _UriTagType, which gives the URI prefix urn:mellelio:tag:&lt;type&gt;:.
''' </summary>
<System.CLSCompliant(False)> Public MustInherit Class MelleLioTag
    Inherits NonEPCTag

    ''' <summary>What every MelleLio tag URI starts with, before the tag type.</summary>
    Public Const UriTagTypePrefix As String = "urn:mellelio:tag:"

    ''' <summary>Reason clause of the exceptions for an empty field.</summary>
    Protected Const ZERO_LENGTH As String = " is empty"

    Protected Sub New()
        MyBase.New()
    End Sub

    Protected Sub InitMelleLioTag(NumBits As Integer, Gen2PC As UInt16, EPCData As UInt16())
        MyBase.InitNonEPCTag(NumBits, Gen2PC, EPCData)
    End Sub

    Protected Overridable ReadOnly Property _UriTagType As String
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property UriTagPrefix As String
        Get
            If _UriTagType Is Nothing Then Return Nothing
            Return UriTagTypePrefix & _UriTagType & ":"
        End Get
    End Property

End Class
End Namespace
