' Routes tag data, given as memory words, an existing encoding or text, to EPCTagFactory or
' NonEPCTagFactory. The choice depends on the PC word's NSI toggle bit or the IsEPCglobal flag.
' Parse tries the binary, hex, raw-URI and tag-URI formats in that order and returns the first
' success. Each ParseX throws ArgumentException on failure, and its TryParseX wrapper catches any
' exception and sets Tag to Nothing. Raw URIs take two steps: EPCEncoding.ParseRawUri builds a
' plain EPCEncoding, and Create(EPCEncoding) then passes its bit count and words on to the
' matching factory.
#Region "Imports"
Imports RenleTro.Utility
#End Region

Namespace RFID.EPCglobal.TDS
    Public Class EPCEncodingFactory

#Region "Creational Methods"

        ''' <summary>
        ''' EPCMemory carries no separate bit count, so the PC-only overload is used, and the length
        ''' comes from the PC word count.
        ''' </summary>
        Public Shared Function Create(EPCMem As EPCMemory) As EPCEncoding
            Return EPCEncodingFactory.Create(EPCMem.ProtocolControl, EPCMem.GetEPCData)
        End Function

        ''' <summary>
        ''' Passes NumBits through, so a bit count taken from a raw URI is kept rather than
        ''' re-derived from the PC.
        ''' </summary>
        Public Shared Function Create(EPCEnc As EPCEncoding) As EPCEncoding
            If EPCEnc.IsEPCglobal Then
                Return EPCTagFactory.Create(EPCEnc.NumBits, EPCEnc.ProtocolControl, EPCEnc.GetEPCData)
            Else
                Return NonEPCTagFactory.Create(EPCEnc.NumBits, EPCEnc.ProtocolControl, EPCEnc.GetEPCData)
            End If
        End Function

        Public Shared Function Create(Gen2PC As UInt16, EPCData() As UInt16) As EPCEncoding
            ' A False NSI toggle means EPCglobal data and True means non-EPC.
            ' EPCEncoding.ParseRawUri sets this bit from whether the URI has an AFI field.
            If Functions.GetNSIToggleBitFromPC(Gen2PC) = False Then
                Return EPCTagFactory.Create(Gen2PC, EPCData)
            Else
                Return NonEPCTagFactory.Create(Gen2PC, EPCData)
            End If
        End Function

        Public Shared Function Create(NumBits As Integer, Gen2PC As UInt16, EPCData() As UInt16) As EPCEncoding
            If Functions.GetNSIToggleBitFromPC(Gen2PC) = False Then
                Return EPCTagFactory.Create(NumBits, Gen2PC, EPCData)
            Else
                Return NonEPCTagFactory.Create(NumBits, Gen2PC, EPCData)
            End If
        End Function

        ''' <summary>
        ''' Order decides ambiguous input. A string that both TryParseBinary and TryParseHex would
        ''' accept, such as one made only of 0s and 1s, is read as binary because binary is tried
        ''' first.
        ''' </summary>
        Public Shared Function Parse(Str As String) As EPCEncoding
            Dim EPCEnc As EPCEncoding = Nothing
            If TryParseBinary(Str, EPCEnc) Then
                Return EPCEnc
            ElseIf TryParseHex(Str, EPCEnc) Then
                Return EPCEnc
            ElseIf TryParseRawUri(Str, EPCEnc) Then
                Return EPCEnc
            ElseIf TryParseTagUri(Str, EPCEnc) Then
                Return EPCEnc
            Else
                Throw New ArgumentException((String.Format("Invalid Tag String {0}", Str)))
            End If
        End Function
        ''' <summary>
        ''' Any exception, including one from Nothing input, becomes False with Tag set to Nothing.
        ''' </summary>
        Public Shared Function TryParse(Str As String, ByRef Tag As EPCEncoding) As Boolean
            Try
                Tag = Parse(Str)
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

        Public Shared Function ParseBinary(Str As String) As EPCEncoding
            Dim EPCEnc As EPCEncoding
            Dim EPCMem As EPCMemory = Nothing
            ' EPCMemory does the text parsing. This method only adds the EPC/non-EPC dispatch
            ' through Create(EPCMemory).
            If EPCMemory.TryParseBinary(Str, EPCMem) Then
                EPCEnc = EPCEncodingFactory.Create(EPCMem)
            Else
                Throw New ArgumentException((String.Format("{0} is not a BINARY EPC", Str)))
            End If
            Return EPCEnc
        End Function
        Public Shared Function TryParseBinary(Str As String, ByRef Tag As EPCEncoding) As Boolean
            Try
                Tag = ParseBinary(Str)
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function


        Public Shared Function ParseHex(Str As String) As EPCEncoding
            Dim EPCEnc As EPCEncoding
            Dim EPCMem As EPCMemory = Nothing
            If EPCMemory.TryParseHex(Str, EPCMem) Then
                EPCEnc = EPCEncodingFactory.Create(EPCMem)
            Else
                Throw New ArgumentException(String.Format("{0} is not a HEXADECIMAL EPC", Str))
            End If
            Return EPCEnc
        End Function

        Public Shared Function TryParseHex(Str As String, ByRef Tag As EPCEncoding) As Boolean
            Try
                Tag = ParseHex(Str)
                Return Tag IsNot Nothing
            Catch ex As Exception

                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing instead of a Boolean, so callers test the result directly.
        ''' </summary>
        Public Shared Function TryConvertTagHexToEPCEncoding(TagHex As String) As EPCEncoding
            Try
                Dim EPCEnc As EPCEncoding = Nothing
                ' The result of TryParseHex is ignored. EPCEnc stays Nothing on failure, so
                ' Nothing signals an unparseable string.
                EPCEncodingFactory.TryParseHex(TagHex, EPCEnc)

                Return EPCEnc
            Catch ex As Exception

                Return Nothing
            End Try
        End Function

        Public Shared Function TryConvertTagDataToEPCEncoding(Gen2PC As UInt16, EPCData() As UInt16) As EPCEncoding
            Try
                ' Writes the PC as four lowercase hex digits and a space, then formats EPCData
                ' with AsString using "x4" and an empty separator. Re-parsing that text as hex
                ' sends memory words through the same path as hex input.
                Dim TagHexStr As String = Gen2PC.ToString("x4") + " " + EPCData.AsString("x4", "")

                Dim EPCEnc As EPCEncoding = Nothing
                EPCEncodingFactory.TryParseHex(TagHexStr, EPCEnc)
                Return EPCEnc
            Catch
                Return Nothing
            End Try
        End Function

        Public Shared Function ParseRawUri(Uri As String) As EPCEncoding
            ' A URI that EPCEncoding accepts is still passed to Create, so the caller gets
            ' whatever the EPC or non-EPC factory builds from the raw bits.
            Dim EPCEnc As EPCEncoding
            Dim RawEPCEnc As EPCEncoding = Nothing
            If EPCEncoding.TryParseRawUri(Uri, RawEPCEnc) Then
                EPCEnc = EPCEncodingFactory.Create(RawEPCEnc)
            Else
                Throw New ArgumentException(String.Format("{0} is not a URI EPC", Uri))
            End If
            Return EPCEnc
        End Function
        Public Shared Function TryParseRawUri(Uri As String, ByRef Tag As EPCEncoding) As Boolean
            Try
                Tag = ParseRawUri(Uri)
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function


        ''' <summary>
        ''' The EPC factory is tried first. Only if it fails is the non-EPC factory tried, and the
        ''' method throws only when both reject the URI.
        ''' </summary>
        Public Shared Function ParseTagUri(Uri As String) As EPCEncoding
            Dim ParsedEPCTag As EPCTag = Nothing
            If EPCTagFactory.TryParseUri(Uri, ParsedEPCTag) Then
                Return ParsedEPCTag
            Else
                Dim ParsedNonEPCTag As NonEPCTag = Nothing
                If NonEPCTagFactory.TryParseUri(Uri, ParsedNonEPCTag) Then
                    Return ParsedNonEPCTag
                Else
                    Throw New ArgumentException(String.Format("{0} is not a URI EPC", Uri))
                End If
            End If
        End Function
        Public Shared Function TryParseTagUri(Uri As String, ByRef Tag As EPCEncoding) As Boolean
            Try
                Tag = ParseTagUri(Uri)
                Return Tag IsNot Nothing
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Like TryConvertTagHexToEPCEncoding, failure shows up only as a Nothing result.
        ''' </summary>
        Public Shared Function TryConvertRawURIToEPCEncoding(RawURI As String) As EPCEncoding
            Try
                Dim EPCEnc As EPCEncoding = Nothing
                EPCEncodingFactory.TryParseRawUri(RawURI, EPCEnc)

                Return EPCEnc
            Catch ex As Exception

                Return Nothing
            End Try
        End Function

#End Region
    End Class

End Namespace
