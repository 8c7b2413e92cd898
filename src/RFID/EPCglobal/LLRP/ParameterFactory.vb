' Turns LLRP parameter bytes into typed Parameter objects. ParseOne and ParseAll wrap byte arrays
' in a BinaryReader and funnel every parse into ParseParameter, which reads the type code and
' hands the same reader to the matching subclass constructor, which reads that parameter's bytes
' from it. ParseAll repeats this until a byte budget from the starting position is used up. Type
' 1023 goes first to an optional shared delegate set by RegisterCustomParameters, falling back to
' UnknownCustomParameter. LookupTypeName maps the same codes, apart from 1023, to class names
' without reading any bytes, so a new type needs an entry in both Select Case tables.
Imports RenleTro.RFID.EPCglobal.LLRP

Namespace RFID.EPCglobal.LLRP

  ''' <remarks> A method factory to construct Parameter depending upon the Parameter Type encountered in a byte stream.
  ''' </remarks>
  Public NotInheritable Class ParameterFactory

    ''' <summary>
    ''' A registered parser may return Nothing to decline a custom parameter, and
    ''' ParseCustomParameter then falls back to UnknownCustomParameter.
    ''' </summary>
    Public Delegate Function ParseCustomParameterDelegate(ByVal br As BinaryReader) As CustomParameter

    ''' <remarks> The method registered to parse CustomParameters; ParseCustomParameter tries it first.</remarks>
    Private Shared mParseCustomParameterDelegate As ParseCustomParameterDelegate = Nothing

    ''' <remarks> Parses the byte[] and returns a Parameter.</remarks>
    Public Shared Function ParseOne(ByVal Data() As Byte) As Parameter
      ' Only the first parameter in Data is parsed. Any bytes after it are ignored, and the reader
      ' built here is not handed back, so the caller cannot tell how many bytes were used.
      Return ParseOne(New BinaryReader(Data))
    End Function

    ''' <remarks> Parses one Parameter from the BinaryReader.  This works if the LengthOfParameterMember is stored
    ''' in the byte stream or not stored.  This works by inspecting the next Type member int the byte stream
    ''' passing control to the constructor of the detected Parameter.</remarks>
    Public Shared Function ParseOne(ByVal br As BinaryReader) As Parameter
      ' Kept as a thin public entry so ParseParameter stays private; ParseAll loops through this
      ' overload, so a change here affects both single and bulk parsing.
      Return ParseParameter(br)
    End Function

    ''' <remarks> Parses the Byte[] for all specified Parameter.</remarks>
    Public Shared Function ParseAll(ByVal Data() As Byte) As List(Of Parameter)
      Return ParseAll(New BinaryReader(Data))
    End Function

    ''' <remarks> Parses a Parameter from the BinaryReader until the end of the byte stream is encountered.</remarks>
    Public Shared Function ParseAll(ByVal br As BinaryReader) As List(Of Parameter)
      ' Count is the bytes left from the reader's current position, not its full length. A reader
      ' already partway through parses only the rest, and an empty or fully read reader gives
      ' Count 0, which ParseAll turns into an empty list.
      Dim Count As Long = br.Length - br.Position
      Return ParseAll(br, Count)
    End Function

    ''' <remarks> Registers the method used to parse Custom Parameters.</remarks>
    Public Shared Sub RegisterCustomParameters(ByVal ParseCustomParameter As ParseCustomParameterDelegate)
      ' Replaces any earlier registration rather than chaining to it, so only the last parser
      ' registered is ever tried. Passing Nothing makes every type 1023 parameter an
      ' UnknownCustomParameter again.
      mParseCustomParameterDelegate = ParseCustomParameter
    End Sub

    ''' <remarks> Returns the Parameter name for the specified type index.
    ''' </remarks>
    Public Shared Function LookupTypeName(ByVal Type As Byte) As String
      ' Widens the byte so single-byte codes share the UInt16 table below; for example 128 widens
      ' to 128 and returns the UTCTimestamp name. Codes above 255 can only be reached through the
      ' UInt16 overload.
      Return ParameterFactory.LookupTypeName(CType(Type, UInt16))
    End Function

    ''' <remarks> Returns the Parameter name for the specified type index.
    ''' </remarks>
    Public Shared Function LookupTypeName(ByVal Type As UInt16) As String
      ' NameOf yields the class name as a string fixed at compile time, so renaming a class
      ' changes what this returns. The case order does not matter because each code is a distinct
      ' constant.
      Select Case Type
        'TV Type value follows
        Case 1 : Return NameOf(AntennaID)
        Case 2 : Return NameOf(FirstSeenTimestampUTC)
        Case 3 : Return NameOf(FirstSeenTimestampUptime)
        Case 4 : Return NameOf(LastSeenTimestampUTC)
        Case 5 : Return NameOf(LastSeenTimestampUptime)
        Case 6 : Return NameOf(PeakRSSI)
        Case 7 : Return NameOf(ChannelIndex)
        Case 8 : Return NameOf(TagSeenCount)
        Case 9 : Return NameOf(ROSpecID)
        Case 10 : Return NameOf(InventoryParameterSpecID)
        Case 11 : Return NameOf(C1G2CRC)
        Case 12 : Return NameOf(C1G2PC)
        Case 13 : Return NameOf(EPC96)
        Case 14 : Return NameOf(SpecIndex)
        Case 15 : Return NameOf(ClientRequestOpSpecResult)
        Case 16 : Return NameOf(AccessSpecID)
        Case 17 : Return NameOf(OpSpecID)
        Case 18 : Return NameOf(C1G2SingulationDetails)

        'TLV Type Value follows
        Case 242 : Return NameOf(RFSurveyReportData)
        Case 243 : Return NameOf(FrequencyRSSILevelEntry)
        Case 244 : Return NameOf(ReaderEventNotificationSpec)
        Case 245 : Return NameOf(EventNotificationState)
        Case 246 : Return NameOf(ReaderEventNotificationData)
        Case 247 : Return NameOf(HoppingEvent)
        Case 248 : Return NameOf(GPIEvent)
        Case 249 : Return NameOf(ROSpecEvent)
        Case 250 : Return NameOf(ReportBufferLevelWarningEvent)
        Case 251 : Return NameOf(ReportBufferOverflowErrorEvent)
        Case 252 : Return NameOf(ReaderExceptionEvent)
        Case 253 : Return NameOf(RFSurveyEvent)
        Case 254 : Return NameOf(AISpecEvent)
        Case 255 : Return NameOf(AntennaEvent)
        Case 256 : Return NameOf(ConnectionAttemptEvent)
        Case 257 : Return NameOf(ConnectionCloseEvent)
        Case 287 : Return NameOf(LLRPStatus)
        Case 288 : Return NameOf(FieldError)
        Case 289 : Return NameOf(ParameterError)
        Case 327 : Return NameOf(C1G2LLRPCapabilities)
        Case 328 : Return NameOf(C1G2UHFRFModeTable)
        Case 329 : Return NameOf(C1G2UHFRFModeTableEntry)
        Case 330 : Return NameOf(C1G2InventoryCommand)
        Case 331 : Return NameOf(C1G2Filter)
        Case 332 : Return NameOf(C1G2TagInventoryMask)
        Case 333 : Return NameOf(C1G2TagInventoryStateAwareFilterAction)
        Case 334 : Return NameOf(C1G2TagInventoryStateUnawareFilterAction)
        Case 335 : Return NameOf(C1G2RFControl)
        Case 336 : Return NameOf(C1G2SingulationControl)
        Case 337 : Return NameOf(C1G2TagInventoryStateAwareSingulationAction)
        Case 338 : Return NameOf(C1G2TagSpec)
        Case 339 : Return NameOf(C1G2TargetTag)
        Case 341 : Return NameOf(C1G2Read)
        Case 342 : Return NameOf(C1G2Write)
        Case 343 : Return NameOf(C1G2Kill)
        Case 344 : Return NameOf(C1G2Lock)
        Case 345 : Return NameOf(C1G2LockPayload)
        Case 346 : Return NameOf(C1G2BlockErase)
        Case 347 : Return NameOf(C1G2BlockWrite)
        Case 348 : Return NameOf(C1G2EPCMemorySelector)
        Case 349 : Return NameOf(C1G2ReadOpSpecResult)
        Case 350 : Return NameOf(C1G2WriteOpSpecResult)
        Case 351 : Return NameOf(C1G2KillOpSpecResult)
        Case 352 : Return NameOf(C1G2LockOpSpecResult)
        Case 353 : Return NameOf(C1G2BlockEraseOpSpecResult)
        Case 354 : Return NameOf(C1G2BlockWriteOpSpecResult)
        Case 355 : Return NameOf(LoopSpec)

        'non-standard but used
        Case 128 : Return NameOf(UTCTimestamp)
        Case 129 : Return NameOf(Uptime)
        Case 137 : Return NameOf(GeneralDeviceCapabilities)
        Case 139 : Return NameOf(ReceiveSensitivityTableEntry)
        Case 140 : Return NameOf(PerAntennaAirProtocol)
        Case 141 : Return NameOf(GPIOCapabilities)
        Case 142 : Return NameOf(LLRPCapabilities)
        Case 143 : Return NameOf(RegulatoryCapabilities)
        Case 144 : Return NameOf(UHFBandCapabilities)
        Case 145 : Return NameOf(TransmitPowerLevelTableEntry)
        Case 146 : Return NameOf(FrequencyInformation)
        Case 147 : Return NameOf(FrequencyHopTable)
        Case 148 : Return NameOf(FixedFrequencyTable)
        Case 149 : Return NameOf(PerAntennaReceiveSensitivityRange)
        Case 177 : Return NameOf(ROSpec)
        Case 178 : Return NameOf(ROBoundarySpec)
        Case 179 : Return NameOf(ROSpecStartTrigger)
        Case 180 : Return NameOf(PeriodicTriggerValue)
        Case 181 : Return NameOf(GPITriggerValue)
        Case 182 : Return NameOf(ROSpecStopTrigger)
        Case 183 : Return NameOf(AISpec)
        Case 184 : Return NameOf(AISpecStopTrigger)
        Case 185 : Return NameOf(TagObservationTrigger)
        Case 186 : Return NameOf(InventoryParameterSpec)
        Case 187 : Return NameOf(RFSurveySpec)
        Case 188 : Return NameOf(RFSurveySpecStopTrigger)
        Case 207 : Return NameOf(AccessSpec)
        Case 208 : Return NameOf(AccessSpecStopTrigger)
        Case 209 : Return NameOf(AccessCommand)
        Case 210 : Return NameOf(ClientRequestOpSpec)
        Case 211 : Return NameOf(ClientRequestResponse)
        Case 217 : Return NameOf(LLRPConfigurationStateValue)
        Case 218 : Return NameOf(Identification)
        Case 219 : Return NameOf(GPOWriteData)
        Case 220 : Return NameOf(KeepaliveSpec)
        Case 221 : Return NameOf(AntennaProperties)
        Case 222 : Return NameOf(AntennaConfiguration)
        Case 223 : Return NameOf(RFReceiver)
        Case 224 : Return NameOf(RFTransmitter)
        Case 225 : Return NameOf(GPIPortCurrentState)
        Case 226 : Return NameOf(EventsAndReports)
        Case 237 : Return NameOf(ROReportSpec)
        Case 238 : Return NameOf(TagReportContentSelector)
        Case 239 : Return NameOf(AccessReportSpec)
        Case 240 : Return NameOf(TagReportData)
        Case 241 : Return NameOf(EPCData)

        Case Else
          ' Any code without a case, such as 340 or the custom type 1023, gives Nothing instead of
          ' an exception, so callers that format the name must handle Nothing.
          Return Nothing
      End Select
    End Function


    ''' <remarks> Parses the BinaryReader for Parameters until a specified Count of bytes encountered.</remarks>
    Protected Friend Shared Function ParseAll(ByVal br As BinaryReader, ByVal Count As Long) As List(Of Parameter)
      ' A fresh list on each call, so results from earlier calls are never mixed in.
      Dim Parameters As New List(Of Parameter)
      ' Ending is an absolute stream position fixed before the loop. For example, Position 10 and
      ' Count 20 give Ending 30; parameters of 12 and 8 bytes bring Position to 22 and then 30,
      ' and the loop stops. A Count of zero or less gives an empty list.
      Dim Ending As Long = br.Position + Count
      ' The test is strictly less than, so a parameter that runs past Ending is still kept whole
      ' and ends the loop, and no overshoot is reported. With Ending 30, a 12-byte parameter read
      ' from 22 ends at 34 and is added.
      While br.Position < Ending
        ' The loop depends on each parse moving br.Position forward; every constructor reached
        ' through ParseOne reads its own parameter from br, which is what advances the position
        ' toward Ending.
        Parameters.Add(ParseOne(br))
      End While
      Return Parameters
    End Function

    Private Shared Function ParseParameter(ByVal b As BinaryReader) As Parameter
      ' The type code decides which constructor runs; the chosen constructor receives the same
      ' reader b and reads the parameter from it.
      Dim Type As UInt16 = Parameter.PeekParameterType(b)
      Select Case Type
        ' Every case passes b straight to a constructor, so the parse state lives only in the
        ' reader, and each returned object has read its own part of the stream.
        Case 177 : Return New ROSpec(b)
        Case 178 : Return New ROBoundarySpec(b)
        Case 179 : Return New ROSpecStartTrigger(b)
        Case 180 : Return New PeriodicTriggerValue(b)
        Case 181 : Return New GPITriggerValue(b)
        Case 182 : Return New ROSpecStopTrigger(b)
        Case 183 : Return New AISpec(b)
        Case 184 : Return New AISpecStopTrigger(b)
        Case 185 : Return New TagObservationTrigger(b)
        Case 186 : Return New InventoryParameterSpec(b)
        Case 187 : Return New RFSurveySpec(b)
        Case 188 : Return New RFSurveySpecStopTrigger(b)
        Case 128 : Return New UTCTimestamp(b)
        Case 129 : Return New Uptime(b)
        Case 137 : Return New GeneralDeviceCapabilities(b)
        Case 139 : Return New ReceiveSensitivityTableEntry(b)
        Case 140 : Return New PerAntennaAirProtocol(b)
        Case 141 : Return New GPIOCapabilities(b)
        Case 142 : Return New LLRPCapabilities(b)
        Case 143 : Return New RegulatoryCapabilities(b)
        Case 144 : Return New UHFBandCapabilities(b)
        Case 145 : Return New TransmitPowerLevelTableEntry(b)
        Case 146 : Return New FrequencyInformation(b)
        Case 147 : Return New FrequencyHopTable(b)
        Case 148 : Return New FixedFrequencyTable(b)
        Case 149 : Return New PerAntennaReceiveSensitivityRange(b)
        Case 207 : Return New AccessSpec(b)
        Case 208 : Return New AccessSpecStopTrigger(b)
        Case 209 : Return New AccessCommand(b)
        Case 210 : Return New ClientRequestOpSpec(b)
        Case 211 : Return New ClientRequestResponse(b)
        Case 217 : Return New LLRPConfigurationStateValue(b)
        Case 218 : Return New Identification(b)
        Case 219 : Return New GPOWriteData(b)
        Case 220 : Return New KeepaliveSpec(b)
        Case 221 : Return New AntennaProperties(b)
        Case 222 : Return New AntennaConfiguration(b)
        Case 223 : Return New RFReceiver(b)
        Case 224 : Return New RFTransmitter(b)
        Case 225 : Return New GPIPortCurrentState(b)
        Case 226 : Return New EventsAndReports(b)
        Case 237 : Return New ROReportSpec(b)
        Case 238 : Return New TagReportContentSelector(b)
        Case 239 : Return New AccessReportSpec(b)
        Case 240 : Return New TagReportData(b)
        Case 241 : Return New EPCData(b)

        'Ordered by Specification.
        'TV Parameters
        Case 1 : Return New AntennaID(b)
        Case 2 : Return New FirstSeenTimestampUTC(b)
        Case 3 : Return New FirstSeenTimestampUptime(b)
        Case 4 : Return New LastSeenTimestampUTC(b)
        Case 5 : Return New LastSeenTimestampUptime(b)
        Case 6 : Return New PeakRSSI(b)
        Case 7 : Return New ChannelIndex(b)
        Case 8 : Return New TagSeenCount(b)
        Case 9 : Return New ROSpecID(b)
        Case 10 : Return New InventoryParameterSpecID(b)
        Case 11 : Return New C1G2CRC(b)
        Case 12 : Return New C1G2PC(b)
        Case 13 : Return New EPC96(b)
        Case 14 : Return New SpecIndex(b)
        Case 15 : Return New ClientRequestOpSpecResult(b)
        Case 16 : Return New AccessSpecID(b)
        Case 17 : Return New OpSpecID(b)
        Case 18 : Return New C1G2SingulationDetails(b)

          'TLV Parameters
        Case 242 : Return New RFSurveyReportData(b)
        Case 243 : Return New FrequencyRSSILevelEntry(b)
        Case 244 : Return New ReaderEventNotificationSpec(b)
        Case 245 : Return New EventNotificationState(b)
        Case 246 : Return New ReaderEventNotificationData(b)
        Case 247 : Return New HoppingEvent(b)
        Case 248 : Return New GPIEvent(b)
        Case 249 : Return New ROSpecEvent(b)
        Case 250 : Return New ReportBufferLevelWarningEvent(b)
        Case 251 : Return New ReportBufferOverflowErrorEvent(b)
        Case 252 : Return New ReaderExceptionEvent(b)
        Case 253 : Return New RFSurveyEvent(b)
        Case 254 : Return New AISpecEvent(b)
        Case 255 : Return New AntennaEvent(b)
        Case 256 : Return New ConnectionAttemptEvent(b)
        Case 257 : Return New ConnectionCloseEvent(b)
        Case 287 : Return New LLRPStatus(b)
        Case 288 : Return New FieldError(b)
        Case 289 : Return New ParameterError(b)


        ' Type 1023 is the only code that does not map to a single class; the actual subclass
        ' depends on the registered delegate, or on the UnknownCustomParameter fallback when no
        ' delegate is registered or it declines.
        Case 1023 : Return ParseCustomParameter(b)

          'Standard Class 1 Gen 2 Parameter       
        Case 327 : Return New C1G2LLRPCapabilities(b)
        Case 328 : Return New C1G2UHFRFModeTable(b)
        Case 329 : Return New C1G2UHFRFModeTableEntry(b)
        Case 330 : Return New C1G2InventoryCommand(b)
        Case 331 : Return New C1G2Filter(b)
        Case 332 : Return New C1G2TagInventoryMask(b)
        Case 333 : Return New C1G2TagInventoryStateAwareFilterAction(b)
        Case 334 : Return New C1G2TagInventoryStateUnawareFilterAction(b)
        Case 335 : Return New C1G2RFControl(b)
        Case 336 : Return New C1G2SingulationControl(b)
        Case 337 : Return New C1G2TagInventoryStateAwareSingulationAction(b)
        Case 338 : Return New C1G2TagSpec(b)
        Case 339 : Return New C1G2TargetTag(b)
        Case 341 : Return New C1G2Read(b)
        Case 342 : Return New C1G2Write(b)
        Case 343 : Return New C1G2Kill(b)
        Case 344 : Return New C1G2Lock(b)
        Case 345 : Return New C1G2LockPayload(b)
        Case 346 : Return New C1G2BlockErase(b)
        Case 347 : Return New C1G2BlockWrite(b)
        Case 348 : Return New C1G2EPCMemorySelector(b)
        Case 349 : Return New C1G2ReadOpSpecResult(b)
        Case 350 : Return New C1G2WriteOpSpecResult(b)
        Case 351 : Return New C1G2KillOpSpecResult(b)
        Case 352 : Return New C1G2LockOpSpecResult(b)
        Case 353 : Return New C1G2BlockEraseOpSpecResult(b)
        Case 354 : Return New C1G2BlockWriteOpSpecResult(b)
        Case 355 : Return New LoopSpec(b)

        Case Else
          ' An unknown TLV code, such as the unlisted 340, is kept whole as UnknownTLVParameter. An
          ' unknown TV code has no length to skip by, so it stops parsing; inside ParseAll this
          ' exception discards every parameter already read in that call.
          If TVParameter.IsTVParameter(b) Then Throw New Exception($"Unknown Parameter type: {(Type)}")
          ' UnknownTLVParameter reads from the same reader, so ParseAll goes on to the parameters
          ' after it instead of stopping.
          Return New UnknownTLVParameter(b)
      End Select
    End Function

    ''' <summary>
    ''' Returns a CustomParameter rather than a plain Parameter, so a registered parser can only
    ''' supply custom types; ParseParameter widens the result back to Parameter.
    ''' </summary>
    Private Shared Function ParseCustomParameter(ByVal b As BinaryReader) As CustomParameter
      Dim CustomParam As CustomParameter = Nothing
      ' Without a registered delegate this is skipped, and every custom parameter becomes an
      ' UnknownCustomParameter.
      If (Not mParseCustomParameterDelegate Is Nothing) Then
        ' The delegate receives the same reader b, so any bytes it reads are consumed from the
        ' stream that ParseAll is walking.
        CustomParam = mParseCustomParameterDelegate(b)
      End If
      ' Nothing from the delegate means it declined; UnknownCustomParameter then reads from
      ' wherever the delegate left the reader, so the two share one position.
      If (CustomParam Is Nothing) Then
        CustomParam = New UnknownCustomParameter(b)
      End If
      ' Never returns Nothing: either the delegate's object or the fallback is returned, so
      ' ParseAll never adds a Nothing entry for type 1023.
      Return CustomParam
    End Function

  End Class

End Namespace
