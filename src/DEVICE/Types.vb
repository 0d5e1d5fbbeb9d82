Namespace DEVICE

#Region "Enums"

    ''' <summary>
    ''' CLOSED is 0, and the rest follow implicitly: OPEN = 1, IN_USE = 2, PROBLEM = 3.
    ''' </summary>
    Public Enum DEVICE_STATUS As Byte
        'device is closed
        CLOSED = 0
        'device is open
        OPEN
        'dev is being used?
        IN_USE
        'in current target mode?
        [PROBLEM]
    End Enum

    ''' <summary>
    ''' Starts at 1, so 0 is not a member.
    ''' </summary>
    Public Enum DEVICE_ERROR As Byte
        DEVICE_ALREADY_OPEN = 1
        DEVICE_NOT_OPEN = 2
    End Enum

    ''' <summary>
    ''' Implicit values from BUFFER_OVER_FLOW = 0 to TIME_TICKS = 3.
    ''' </summary>
    Public Enum COUNTER_TYPE As Byte
        ''' <summary>BUFF OVERFLOW</summary>
        BUFFER_OVER_FLOW = 0
        ''' <summary>NO OF COMS ERRORS ON ZCU</summary>
        COMS_ERROR
        ''' <summary>NO OF MESSAGES READ/WRITTEN TO ZCU</summary>
        MESSAGES
        ''' <summary>TOTAL OF TICKS SINCE LAST FLUSH IN MILLISECONDS (OR QPC TICKS)</summary>
        TIME_TICKS
    End Enum

    ''' <summary>
    ''' Apart from the last member, the values are implicit from 0: EXT_CMD_SETTIMERRES is 1 and
    ''' EXT_CMD_RECONNECT_DEVICE is 9. Inserting a member shifts every command code after it.
    ''' </summary>
    Public Enum EXTENDED_COMMAND As Byte

        '0 = start capture of all devices attached on A429 high speed link (Channels 0..7)
        '1 = start capture of all devices attached on Tg (CH0), 1553 (CH1-4), 1553 analyser (CAN 1-4) UART (CH0) and ARINC (CH 1-8)
        EXT_CMD_TG = 0                  'command to start capture on specific device on either A429 bus or Tg producing:
        '                                     ZSMSG.ZS429 p429HSMsg = (ZS429 *)(msgWriteBuffer + sizeof(ZSMSG));
        '                                     ZSMSG.ZSTG  pTG429Msg = (ZSTG *)(msgWriteBuffer + sizeof(ZSMSG));

        '1 = set the Timer resolution for each counter on all devices
        '0 = 10 ms resolution
        '1 =  1 ms resolution
        EXT_CMD_SETTIMERRES             'on ZCU - command to set Timer resolution in milliseconds
        EXT_CMD_QUERY_DEVICE            'Query device

        '0 = Start receive all A429 high speed links on Channel 0, Stream output onto Hi speed PCI bus - all reeived words are phlethora
        EXT_CMD_ARINC_RX_HISPEED        'command to Start A429 High Speed RECEIVE on Channel 0
        '0 = Start transmit all A429 high speed links on Channel 0, Stream input onto Hi speed PCI bus - possibility to send phlethora to device
        EXT_CMD_ARINC_TX_HISPEED        'command to Start A429 High Speed TRANSMIT on Channel 0
        EXT_CMD_RESET_DEVICE            'Reset device to default state
        EXT_CMD_1553_POWER_ENABLE       '1553 power up - for 1553 device only
        EXT_CMD_WRITE_UART              'Not used
        EXT_CMD_DISCONNECT_DEVICE       'Disconnet from device - set on Control block so only that device and application disconnected
        EXT_CMD_RECONNECT_DEVICE        'Reconnect from device - unset on Control block so can receive data from device
        ''' <summary>
        ''' Fixed at 240, so it keeps its value whatever is inserted above it.
        ''' </summary>
        EXT_CMD_FAST_LINKS = 240        'FPT ONLY Command

    End Enum

    ''' <summary>
    ''' All values are explicit, 0 to 3, so reordering the members does not change them.
    ''' </summary>
    Public Enum FUNCTION_SEQ_TYPE As Byte
        ''' <summary>Indicates unset function # useful in case Tg or ADAPT has multiple same function positions in sequence possibly contained within a BBR only function</summary>
        FUNCTION_NONE = 0
        ''' <summary>Set function to a steady state for duration specified in ZCU scheduler</summary>
        FUNCTION_NORMAL = 1
        ''' <summary>Set ZCU to toggle after specific time in ZCU scheduler to opposite of current state</summary>
        FUNCTION_ONE_SHOT_SPIKE = 2
        ''' <summary>Set ZCU to toggle after specific time in ZCU scheduler for all of test to opposite of current state</summary>
        FUNCTION_ONE_SHOT_CONTINUOUS = 3
    End Enum

#End Region
End Namespace
