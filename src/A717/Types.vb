' Declares the ARINC 717 enums for channel direction, park state, source encoding, word rate, FOM,
' word status, sync pattern and subframe.
Namespace A717

    ''' <summary>
    ''' The values match the A429 enums of the same names, but these are separate types, so moving a
    ''' value between the two namespaces needs a cast.
    ''' </summary>
    Public Enum CHANNEL_FLOW As Byte
        RX = 0
        TX = 1
    End Enum

    Public Enum PARK_STATE As Byte
        NORMAL = 0
        HIGH = 1
        LOW = 2
    End Enum

    Public Enum SOURCE_TYPE As Byte
        TX_UNKNOWN = 0
        HARVARD_BIPHASE = 1
        BIPOLAR_RZ = 2
    End Enum

    ''' <summary>
    ''' The stored byte is an ordinal code and not a rate: WR_64 is 2 and WR_4096 is 14, so the
    ''' number cannot be read as words per second.
    ''' </summary>
    Public Enum WORD_RATE As Byte
        WR_UNKNOWN = 0
        WR_32 = 1
        WR_64 = 2
        WR_96 = 3
        WR_128 = 4
        WR_192 = 5
        WR_256 = 6
        WR_384 = 7
        WR_512 = 8
        WR_768 = 9
        WR_1024 = 10
        WR_1536 = 11
        WR_2048 = 12
        WR_3072 = 13
        WR_4096 = 14
    End Enum

#Region "Field of Merit"

    Public Enum FOM As Byte
        FULL = 0
        LOST = 1
        POOR = 2
        GOOD = 3
        TRANSMIT = 4
        NO_DATA = 5
    End Enum

#End Region

#Region "Word Status"

    Public Enum WORD_STATUS As Byte
        NO_DATA_RECEIVED = 0
        DATA_RECEIVED = 1
    End Enum

#End Region

#Region "Sub Frames"

    Public Enum SYNC_PATTERN As Byte
        SP_NONE = 0
        SP_101 = 1
        SP_111 = 2
        SP_LONG = 3
    End Enum

    ''' <summary>
    ''' Zero-based, so SUBFRAME_1 = 0 and SUBFRAME_4 = 3 can index a four-element array directly.
    ''' </summary>
    Public Enum SUBFRAME_TYPE As Byte
        SUBFRAME_1 = 0
        SUBFRAME_2 = 1
        SUBFRAME_3 = 2
        SUBFRAME_4 = 3
    End Enum


#End Region

End Namespace
