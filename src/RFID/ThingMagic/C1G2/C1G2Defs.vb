Namespace RFID.ThingMagic.C1G2

    ''' <summary>
    ''' The four memory banks of a Gen2 tag.
    ''' </summary>
    Public Enum MemoryBank As Byte
        ''' <summary>Kill password (words 0-1) and access password (words 2-3).</summary>
        Reserved = 0
        ''' <summary>CRC (word 0), PC (word 1), then the EPC.</summary>
        EPC = 1
        TID = 2
        User = 3
    End Enum

    Public Enum Session As Byte
        S0 = 0
        S1 = 1
        S2 = 2
        S3 = 3
    End Enum

    Public Enum Target As Byte
        A = 0
        B = 1
    End Enum

    Public Enum AccessStatus As Byte
        Success = 0
    End Enum

    Public Enum ErrorCodes As Byte
        NoError = 0
    End Enum

    Public Enum WriteResult As Byte
        Success = 0
    End Enum

End Namespace
