''' <summary>
''' Transmit parity choice. It has SET_PARITY as a third value that PARITY does not have, so the
''' two enums do not convert one to one.
''' </summary>
Public Enum TX_PARITY
    GOOD = 0
    BAD = 1
    SET_PARITY = 2
End Enum

Public Enum PARITY
    GOOD = 0
    BAD = 1
End Enum

''' <summary>
''' Stored as a Byte. NONE is fixed at &amp;HFF, apart from the implicit 0 to 2, so adding a bus
''' type does not change its value.
''' </summary>
Public Enum BUS_TYPE As Byte
    M1553
    A429
    A717
    NONE = &HFF
End Enum

''' <summary>Channel type attribute in the package file, the BUS_TYPE values</summary>
Public Enum PANEL_CHANNEL_TYPES As Byte
    MILSTD1553
    ARINC429
    ARINC717
End Enum

''' <summary>Used by delegates who wish to attach an event that gets fired when a ZCU is connected or disconnected</summary>
Public Delegate Sub FuncNotify(ByVal [Function] As Short, ByVal Index As Integer, ByVal Data As UInt32)


''' <summary>Enumerations of significance of time for Actions</summary>
Public Enum ACTION_TYPE As Byte

    ''' <summary>The log time is the time that this action happened during a test</summary>
    [TEST] = 0
    ''' <summary>The log time is the time that this action happened during a playback</summary>
    [PLAYBACK] = 1
    ''' <summary>The log time has no meaning</summary>
    [CONVERT] = 2

End Enum

Public Enum ACTION_EVENT As Byte
    STARTED = 0
    STOPPED = 1
    PAUSED = 2
    PROGRESS = 3
    TIMECHANGE = 4
End Enum


''' <summary>
''' Wraps a 32-bit handle in a structure, so it is copied by value on assignment.
''' </summary>
Public Structure AF_HANDLE

    Public handle As UInt32

End Structure
''' <summary>
''' BaseChannel.Refresh does nothing while the state is IDLE.
''' </summary>
Public Enum HW_STATE As Byte
    ''' <summary>Current idle state</summary>
    IDLE = 0
    ''' <summary>Current state is when the harware is in test mode recording data</summary>
    TEST_RUNNING = 1
    ''' <summary>Current state is when the hardware is in playback mode and streaming data</summary>
    PLAYBACK_RUNNING = 2
    ''' <summary> Current state is when the hardware is running a conversion only. </summary>
    CONVERSION_RUNNING = 3
End Enum

Public Enum FLOW_TYPE As Byte
    ''' <summary>Being received</summary>
    RX = 0
    ''' <summary>Being transmitted</summary>
    TX = 1
End Enum

Public Enum MOVE_DIRECTION As Byte
    UP = 0
    DOWN = 1
    TOP = 2
    BOTTOM = 3
End Enum

''' <summary>
''' Values are implicit, from 0 in declaration order. Inserting or reordering a member changes
''' the number of every member after it.
''' </summary>
Public Enum CONVERSION_TYPE As Integer
    CV_TWOSCOMP
    CV_SIGNED_BIN
    CV_UNSIGNED_BIN
    CV_BCD_NO_SIGN
    CV_BCD_SSM_SIGN
    CV_DISCRETE
    CV_ENUM
    CV_HEX
    CV_LAT
    CV_LONG
    CV_BIT18_0_05
    CV_BIT14_0_5
    CV_PLUS100
    CV_DATE_FLT_LEG
    CV_BCD_TIME
    CV_BIN_TIME
    CV_DATE
    CV_DECIMAL
    CV_BINARY
End Enum

#Region "Serialisation Type"

''' <summary>
''' Passed ByRef to Serialise, so changes an implementation makes, for example to MessageNo,
''' reach the caller. A new instance starts with zeros and False.
''' </summary>
Public Structure SerialisationParams
    'XML Parameters
    Public Indent As Integer
    'Tagged Parameters
    Public Time As Double
    'CSV Parameters
    'all
    Public MessageNo As Long
    'CSV Parameters
    Public IncludePackageDef As Boolean
    'SaveFileParams
    Public IncludeMessageNo As Boolean
    Public IncludeChannelNo As Boolean
    Public IncludeTime As Boolean
    Public IncludeCount As Boolean
    Public IncludeSDI As Boolean
End Structure

#End Region
