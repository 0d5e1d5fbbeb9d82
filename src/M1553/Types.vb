Namespace M1553
#Region "Enums"


#Region "Message Enums"

    ''' <summary>
    ''' Bit flags. ALL = &amp;H1F is all five ORed together. Bit &amp;H2 here is manchester, while
    ''' in A429.POLICY_TYPE it is bit count, so the two enums cannot be swapped.
    ''' </summary>
    Public Enum POLICY_TYPE As Integer

        ''' <summary>Includes bad parity</summary>
        [PARITY] = &H1

        ''' <summary>Includes bad manchester</summary>
        MANCHESTER = &H2

        ''' <summary>Missing status response from command word</summary>
        ''' <remarks>If a bus timeout occurs then this bit is set on the appropriate bus</remarks>
        MISSING_STATUS_RESP = &H4

        ''' <summary>Message error bit set in status response</summary>
        MSG_ERROR_SET = &H8

        ''' <summary>Status Response word not cleared from previous message</summary>
        STATUS_RESP_NOT_CLEAR = &H10

        ''' <summary>Includes all errors</summary>
        ALL = &H1F

    End Enum

    ''' <summary>
    ''' Implicit values: RX = 0, TX = 1, MODE = 2.
    ''' </summary>
    Public Enum MESSAGE_TYPE As Integer
        ''' <summary>BC to RT or RT to RT transfer with data words</summary>
        RX = 0
        ''' <summary>RT to BC or RT to RT transfer with data words</summary>
        TX
        ''' <summary>Mode command</summary>
        MODE
    End Enum

    ''' <summary>
    ''' Implicit values: BC_TO_ALL = 0, BC_TO_RT = 1.
    ''' </summary>
    Public Enum RX_MESSAGE_TYPE As Integer

        ''' <summary>Receive Command</summary>
        [BC_TO_ALL]

        ''' <summary>Broadcast Message</summary>
        [BC_TO_RT]

    End Enum

    ''' <summary>
    ''' Implicit values: RT_TO_ALL = 0, RT_TO_RT = 1, RT_TO_BC = 2.
    ''' </summary>
    Public Enum TX_MESSAGE_TYPE As Integer

        ''' <summary>Transmit Message from an RT</summary>
        [RT_TO_ALL]

        ''' <summary>RT to RT transfer</summary>
        [RT_TO_RT]

        ''' <summary>Transmit Message from an RT to a BC</summary>
        [RT_TO_BC]

    End Enum

    Public Enum TRANSMIT_TYPE As Integer
        BC_RT
        RT_BC
        RT_RT
    End Enum

    Public Enum MESSAGE_COMMAND_STATUS As Integer
        ''' <summary>No commands in message</summary>
        NO_COMMANDS = &H0

        ''' <summary>Commands in message</summary>
        COMMANDS = &H1
    End Enum

    ''' <summary>
    ''' TX_COMMANDS and RX_COMMANDS are separate bits and RXTX_COMMANDS is their OR, so test each
    ''' one with And rather than equality.
    ''' </summary>
    Public Enum RT_COMMAND_STATUS As Integer
        ''' <summary>No commands in message</summary>
        NO_COMMANDS = &H0

        ''' <summary>Transmit commands in message</summary>
        TX_COMMANDS = &H1

        ''' <summary>Receive commands in message</summary>
        RX_COMMANDS = &H2

        ''' <summary>Transmit and Receive commands in message</summary>
        RXTX_COMMANDS = &H3
    End Enum

    ''' <summary>
    ''' One bit per bus: A is &amp;H1, B is &amp;H2, and BUS_AB_ERRORS = &amp;H3 sets both.
    ''' </summary>
    Public Enum RT_ERROR_STATUS As Integer
        ''' <summary>No errors</summary>
        NO_ERRORS = &H0

        ''' <summary>Errors on bus A</summary>
        BUS_A_ERRORS = &H1

        ''' <summary>Errors on bus B</summary>
        BUS_B_ERRORS = &H2

        ''' <summary>Errors on both buses</summary>
        BUS_AB_ERRORS = &H3
    End Enum

    ''' <summary>
    ''' 0 means no bus responded and 3 means both did. 1 and 2 each mean exactly one bus responded.
    ''' </summary>
    Public Enum RT_RESPONSE_STATUS As Integer
        ''' <summary>No status response received</summary>
        ''' <remarks>The RT responded on neither Bus A or bus B</remarks>
        BUS_AB_NOT_RESPONDING = 0

        ''' <summary>No response received on A</summary>
        ''' <remarks>The RT responded on Bus B but not Bus A</remarks>
        BUS_B_NOT_RESPONDING = 1

        ''' <summary>No response received on B</summary>
        ''' <remarks>The RT responded on Bus A but not Bus B</remarks>
        BUS_A_NOT_RESPONDING = 2

        ''' <summary>Status response received both buses</summary>
        ''' <remarks>The RT responded on Bus B and Bus A</remarks>
        BUS_AB_RESPONDING = 3
    End Enum

    ''' <summary>
    ''' Implicit values: PRESENT = 0, NA = 1, MISSING = 2.
    ''' </summary>
    Public Enum STATUS_RESPONSE As Integer
        PRESENT
        NA
        MISSING
    End Enum

#End Region

#Region "Mode Code Enums"

    ''' <summary>
    ''' Each value equals the five-bit mode code, 0 to 31. Each reserved name spells its own code in
    ''' binary, so RESERVED_01001 is 9.
    ''' </summary>
    Public Enum MODE_CODES As Integer
        DYNAMIC_BUS_CONTROL = 0
        SYNCHRONISE = 1
        TRANSMIT_STATUS_WORD = 2
        INITIATE_SELF_TEST = 3
        TRANSMITTER_SHUTDOWN = 4
        OVERRIDE_TRANSMITTER_SHUTDOWN = 5
        INHIBIT_TERMINAL_FLAG_BIT = 6
        OVERRIDE_INHIBIT_TERMINAL_FLAG_BIT = 7
        RESET_REMOTE_TERMINAL = 8

        RESERVED_01001 = 9
        RESERVED_01010 = 10
        RESERVED_01011 = 11
        RESERVED_01100 = 12
        RESERVED_01101 = 13
        RESERVED_01110 = 14
        RESERVED_01111 = 15

        ''' <summary>
        ''' In MIL-STD-1553, mode codes from 16 (10000) upward come with a data word and codes 0 to
        ''' 15 do not.
        ''' </summary>
        TRANSMIT_VECTOR_WORD = 16
        SYNCHRONISE_WITH_DATA = 17
        TRANSMIT_LAST_COMMAND = 18
        TRANSMIT_BIT_WORD = 19
        SELECTED_TRANSMITTER_SHUTDOWN = 20
        OVERRIDE_SELECTED_TRANSMITTER_SHUTDOWN = 21

        RESERVED_10110 = 22
        RESERVED_10111 = 23
        RESERVED_11000 = 24
        RESERVED_11001 = 25
        RESERVED_11010 = 26
        RESERVED_11011 = 27
        RESERVED_11100 = 28
        RESERVED_11101 = 29
        RESERVED_11110 = 30
        RESERVED_11111 = 31
    End Enum

    ''' <summary>
    ''' Implicit 0 to 3. The broadcast pair is declared in the opposite order to the command pair.
    ''' </summary>
    Public Enum MODE_MESSAGE_TYPE As Integer

        ''' <summary>Message command with no data word</summary>
        COMMAND_WITHOUT_DW

        ''' <summary>Message command with data word</summary>
        COMMAND_WITH_DW

        ''' <summary>Broadcast with Data word</summary>
        BROADCAST_WITH_DW

        ''' <summary>Broadcast wit ho0ut Data word</summary>
        BROADCAST_WITHOUT_DW

    End Enum

#End Region

#End Region

    ''' <summary>
    ''' COUNT_TOTAL is 0 and the rest follow in order, up to COUNT_LOST_SYNC = 6.
    ''' </summary>
    Public Enum PROPERTY_TYPE As Integer
        ''' <summary>Total Messages</summary>
        COUNT_TOTAL = 0

        ''' <summary>Number of Full messages</summary>
        COUNT_FULL_OK

        ''' <summary>Number of Full message errors</summary>
        COUNT_FULL_ERROR

        ''' <summary>Number of Missing messages</summary>
        COUNT_MISSING_OK

        ''' <summary>Number of missing message errors</summary>
        COUNT_MISSING_ERROR

        ''' <summary>Number of Malformed messages</summary>
        COUNT_MALFORMED

        ''' <summary>Number of lost of system messages</summary>
        COUNT_LOST_SYNC
    End Enum

    ''' <summary>
    ''' A and B have the same values as in BUS_HALF. A_AND_B = 2 and NONE = 3 have no match there.
    ''' </summary>
    Public Enum EMULATED_BUS_HALF As Integer
        A
        B
        A_AND_B
        NONE
    End Enum

    Public Enum BUS_HALF As Integer
        A
        B
    End Enum

End Namespace
