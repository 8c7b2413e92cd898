Option Strict On : Option Explicit On : Option Infer Off

Namespace RFID.EPCglobal.LLRP
' The LLRP 1.0.1 enumerations. Each underlying type is the field's width on the wire, so an enum
' passed straight to BinaryWriter.Write puts out the right number of bytes.

''' <summary>
''' Air protocol IDs (u8).
''' </summary>
Public Enum AirProtocols As Byte
    Unspecified = 0
    EPCGlobalClass1Gen2 = 1
End Enum

''' <summary>
''' What GET_READER_CAPABILITIES asks for (u8).
''' </summary>
Public Enum GetReaderCapabilitiesRequestedData As Byte
    All = 0
    General_Device_Capabilities = 1
    LLRP_Capabilities = 2
    Regulatory_Capabilities = 3
    LLRP_Air_Protocol_Capabilities = 4
End Enum

''' <summary>
''' What GET_READER_CONFIG asks for (u8).
''' </summary>
Public Enum GetReaderConfigRequestedData As Byte
    All = 0
    Identification = 1
    AntennaProperties = 2
    AntennaConfiguration = 3
    ROReportSpec = 4
    ReaderEventNotificationSpec = 5
    AccessReportSpec = 6
    LLRPConfigurationStateValue = 7
    KeepaliveSpec = 8
    GPIPortCurrentState = 9
    GPOWriteData = 10
    EventsAndReports = 11
End Enum

''' <summary>
''' The regulatory standard a reader follows (u16, written as it is).
''' </summary>
Public Enum CommunicationsStandard As UShort
    Unspecified = 0
    US_FCC_Part_15 = 1
    ETSI_302_208 = 2
    ETSI_300_220 = 3
    Australia_LIPD_1W = 4
    Australia_LIPD_4W = 5
    Japan_ARIB_STD_T89 = 6
    Hong_Kong_OFTA_1049 = 7
    Taiwan_DGT_LP0002 = 8
    Korea_MIC_Article_5_2 = 9
End Enum

''' <summary>
''' State of a ROSpec (u8, written as it is).
''' </summary>
Public Enum ROSpecState As Byte
    Disabled = 0
    Inactive = 1
    Active = 2
End Enum

''' <summary>
''' What starts a ROSpec (u8, written as it is).
''' </summary>
Public Enum ROSpecStartTriggerType As Byte
    Null = 0
    Immediate = 1
    Periodic = 2
    GPI = 3
End Enum

''' <summary>
''' What stops a ROSpec (u8, written as it is).
''' </summary>
Public Enum ROSpecStopTriggerType As Byte
    Null = 0
    Duration = 1
    GPI_With_Timeout = 2
End Enum

''' <summary>
''' What stops an AISpec (u8).
''' </summary>
Public Enum AISpecStopTriggerType As Byte
    Null = 0
    Duration = 1
    GPI_With_Timeout = 2
    Tag_Observation = 3
End Enum

''' <summary>
''' Tag observation trigger of an AISpec (u8).
''' </summary>
Public Enum TagObservationTriggerType As Byte
    Upon_Seeing_N_Tags_Or_Timeout = 0
    Upon_Seeing_No_More_New_Tags_For_Tms_Or_Timeout = 1
    N_Attempts_To_See_All_Tags_In_FOV_Or_Timeout = 2
End Enum

''' <summary>
''' What stops an RFSurveySpec (u8).
''' </summary>
Public Enum RFSurveySpecStopTriggerType As Byte
    Null = 0
    Duration = 1
    N_Iterations_Through_Frequency_Range = 2
End Enum

''' <summary>
''' State of an AccessSpec (u1).
''' </summary>
Public Enum AccessSpecState As Byte
    Disabled = 0
    Active = 1
End Enum

''' <summary>
''' What stops an AccessSpec (u8).
''' </summary>
Public Enum AccessSpecStopTriggerType As Byte
    Null = 0
    Operation_Count = 1
End Enum

''' <summary>
''' Kind of reader ID (u8).
''' </summary>
Public Enum IdentificationType As Byte
    MAC_Address = 0
    EPC = 1
End Enum

''' <summary>
''' When the reader sends KEEPALIVE (u8).
''' </summary>
Public Enum KeepaliveTriggerType As Byte
    Null = 0
    Periodic = 1
End Enum

''' <summary>
''' State of a GPI port (u8).
''' </summary>
Public Enum GPIPortState As Byte
    Low = 0
    High = 1
    Unknown = 2
End Enum

''' <summary>
''' When the reader sends an RO report (u8).
''' </summary>
Public Enum ROReportTriggerType As Byte
    None = 0
    Upon_N_Tags_Or_End_Of_AISpec = 1
    Upon_N_Tags_Or_End_Of_ROSpec = 2
End Enum

''' <summary>
''' When the reader sends an access report (u8).
''' </summary>
Public Enum AccessReportTriggerType As Byte
    Whenever_ROReport_Is_Generated = 0
    End_Of_AccessSpec = 1
End Enum

''' <summary>
''' Reader event types that can be switched on or off (u16).
''' </summary>
Public Enum NotificationEventType As UShort
    Upon_Hopping_To_Next_Channel = 0
    GPI_Event = 1
    ROSpec_Event = 2
    Report_Buffer_Fill_Warning = 3
    Reader_Exception_Event = 4
    RFSurvey_Event = 5
    AISpec_Event = 6
    AISpec_Event_With_Details = 7
    Antenna_Event = 8
End Enum

''' <summary>
''' ROSpecEvent kinds (u8).
''' </summary>
Public Enum ROSpecEventType As Byte
    Start_Of_ROSpec = 0
    End_Of_ROSpec = 1
    Preemption_Of_ROSpec = 2
End Enum

''' <summary>
''' RFSurveyEvent kinds (u8).
''' </summary>
Public Enum RFSurveyEventType As Byte
    Start_Of_RFSurvey = 0
    End_Of_RFSurvey = 1
End Enum

''' <summary>
''' AISpecEvent kinds (u8).
''' </summary>
Public Enum AISpecEventType As Byte
    End_Of_AISpec = 0
End Enum

''' <summary>
''' AntennaEvent kinds (u8).
''' </summary>
Public Enum AntennaEventType As Byte
    Antenna_Disconnected = 0
    Antenna_Connected = 1
End Enum

''' <summary>
''' Outcome of a connection attempt (u16).
''' </summary>
Public Enum ConnectionAttemptStatusType As UShort
    Success = 0
    Failed_A_Reader_Initiated_Connection_Already_Exists = 1
    Failed_A_Client_Initiated_Connection_Already_Exists = 2
    Failed_Reason_Other_Than_A_Connection_Already_Exists = 3
    Another_Connection_Attempted = 4
End Enum

''' <summary>
''' LLRPStatus codes (u16): M_ message, P_ parameter, A_ air protocol, R_ reader errors.
''' </summary>
Public Enum StatusCode As UShort
    M_Success = 0
    M_ParameterError = 100
    M_FieldError = 101
    M_UnexpectedParameter = 102
    M_MissingParameter = 103
    M_DuplicateParameter = 104
    M_OverflowParameter = 105
    M_OverflowField = 106
    M_UnknownParameter = 107
    M_UnknownField = 108
    M_UnsupportedMessage = 109
    M_UnsupportedVersion = 110
    M_UnsupportedParameter = 111
    P_ParameterError = 200
    P_FieldError = 201
    P_UnexpectedParameter = 202
    P_MissingParameter = 203
    P_DuplicateParameter = 204
    P_OverflowParameter = 205
    P_OverflowField = 206
    P_UnknownParameter = 207
    P_UnknownField = 208
    P_UnsupportedParameter = 209
    A_Invalid = 300
    A_OutOfRange = 301
    R_DeviceError = 401
End Enum

''' <summary>
''' C1G2 memory banks (u2).
''' </summary>
Public Enum C1G2MemoryBank As Byte
    Reserved = 0
    EPC = 1
    TID = 2
    User = 3
End Enum

''' <summary>
''' C1G2 divide ratio (u1).
''' </summary>
Public Enum C1G2DRValue As Byte
    DRV_8 = 0
    DRV_64_3 = 1
End Enum

''' <summary>
''' C1G2 modulation (u8).
''' </summary>
Public Enum C1G2MValue As Byte
    MV_FM0 = 0
    MV_2 = 1
    MV_4 = 2
    MV_8 = 3
End Enum

''' <summary>
''' C1G2 forward link modulation (u8).
''' </summary>
Public Enum C1G2ForwardLinkModulation As Byte
    PR_ASK = 0
    SSB_ASK = 1
    DSB_ASK = 2
End Enum

''' <summary>
''' C1G2 spectral mask (u8).
''' </summary>
Public Enum C1G2SpectralMaskIndicator As Byte
    Unknown = 0
    SI = 1
    MI = 2
    DI = 3
End Enum

''' <summary>
''' C1G2 filter truncation (u2).
''' </summary>
Public Enum C1G2TruncateAction As Byte
    Unspecified = 0
    Do_Not_Truncate = 1
    Truncate = 2
End Enum

''' <summary>
''' C1G2 state-aware filter target (u8).
''' </summary>
Public Enum C1G2StateAwareTarget As Byte
    SL = 0
    Inventoried_State_For_Session_S0 = 1
    Inventoried_State_For_Session_S1 = 2
    Inventoried_State_For_Session_S2 = 3
    Inventoried_State_For_Session_S3 = 4
End Enum

''' <summary>
''' C1G2 state-aware filter action (u8).
''' </summary>
Public Enum C1G2StateAwareAction As Byte
    AssertSLOrA_DeassertSLOrB = 0
    AssertSLOrA_Noop = 1
    Noop_DeassertSLOrB = 2
    NegateSLOrABBA_Noop = 3
    DeassertSLOrB_AssertSLOrA = 4
    DeassertSLOrB_Noop = 5
    Noop_AssertSLOrA = 6
    Noop_NegateSLOrABBA = 7
End Enum

''' <summary>
''' C1G2 state-unaware filter action (u8).
''' </summary>
Public Enum C1G2StateUnawareAction As Byte
    Select_Unselect = 0
    Select_DoNothing = 1
    DoNothing_Unselect = 2
    Unselect_DoNothing = 3
    Unselect_Select = 4
    DoNothing_Select = 5
End Enum

''' <summary>
''' C1G2 inventoried state (u1).
''' </summary>
Public Enum C1G2TagInventoryStateAwareI As Byte
    State_A = 0
    State_B = 1
End Enum

''' <summary>
''' C1G2 SL flag state (u1).
''' </summary>
Public Enum C1G2TagInventoryStateAwareS As Byte
    SL = 0
    Not_SL = 1
End Enum

''' <summary>
''' C1G2 lock privilege (u8).
''' </summary>
Public Enum C1G2LockPrivilege As Byte
    Read_Write = 0
    Perma_Lock = 1
    Perma_Unlock = 2
    Unlock = 3
End Enum

''' <summary>
''' C1G2 field to lock (u8).
''' </summary>
Public Enum C1G2LockDataField As Byte
    Kill_Password = 0
    Access_Password = 1
    EPC_Memory = 2
    TID_Memory = 3
    User_Memory = 4
End Enum

''' <summary>
''' C1G2 read result (u8).
''' </summary>
Public Enum C1G2ReadResultType As Byte
    Success = 0
    Nonspecific_Tag_Error = 1
    No_Response_From_Tag = 2
    Nonspecific_Reader_Error = 3
End Enum

''' <summary>
''' C1G2 write result (u8).
''' </summary>
Public Enum C1G2WriteResultType As Byte
    Success = 0
    Tag_Memory_Overrun_Error = 1
    Tag_Memory_Locked_Error = 2
    Insufficient_Power = 3
    Nonspecific_Tag_Error = 4
    No_Response_From_Tag = 5
    Nonspecific_Reader_Error = 6
End Enum

''' <summary>
''' C1G2 kill result (u8).
''' </summary>
Public Enum C1G2KillResultType As Byte
    Success = 0
    Zero_Kill_Password_Error = 1
    Insufficient_Power = 2
    Nonspecific_Tag_Error = 3
    No_Response_From_Tag = 4
    Nonspecific_Reader_Error = 5
End Enum

''' <summary>
''' C1G2 lock result (u8).
''' </summary>
Public Enum C1G2LockResultType As Byte
    Success = 0
    Insufficient_Power = 1
    Nonspecific_Tag_Error = 2
    No_Response_From_Tag = 3
    Nonspecific_Reader_Error = 4
End Enum

''' <summary>
''' C1G2 block erase result (u8).
''' </summary>
Public Enum C1G2BlockEraseResultType As Byte
    Success = 0
    Tag_Memory_Overrun_Error = 1
    Tag_Memory_Locked_Error = 2
    Insufficient_Power = 3
    Nonspecific_Tag_Error = 4
    No_Response_From_Tag = 5
    Nonspecific_Reader_Error = 6
End Enum

''' <summary>
''' C1G2 block write result (u8).
''' </summary>
Public Enum C1G2BlockWriteResultType As Byte
    Success = 0
    Tag_Memory_Overrun_Error = 1
    Tag_Memory_Locked_Error = 2
    Insufficient_Power = 3
    Nonspecific_Tag_Error = 4
    No_Response_From_Tag = 5
    Nonspecific_Reader_Error = 6
End Enum

''' <summary>
''' Header type values of the notifications LLRPComm dispatches (compared with Message.Type).
''' </summary>
Public Enum MessageType As UShort
    RO_ACCESS_REPORT = 61
    KEEPALIVE = 62
    READER_EVENT_NOTIFICATION = 63
End Enum

''' <summary>
''' Type values of the reader events LLRPComm looks at (compared with Parameter.Type).
''' </summary>
Public Enum ParameterType As UShort
    ROSpecEvent = 249
    ReportBufferLevelWarningEvent = 250
    ReportBufferOverflowErrorEvent = 251
    ReaderExceptionEvent = 252
    RFSurveyEvent = 253
    AISpecEvent = 254
    AntennaEvent = 255
    ConnectionAttemptEvent = 256
    ConnectionCloseEvent = 257
End Enum

End Namespace
