' Declares the ARINC 429 delegate and enums that channels and labels share for label status, SDI,
' SSM, error policy and bus speed.
Namespace A429

#Region "Delegates"
    Public Delegate Sub A429WordNotify(ByVal Channel As Integer, ByVal Word As UInt32, ByVal Status As Integer)

#End Region

#Region "Enums"

    Public Enum LABEL_STATUS As Byte
        NO_DATA_RECEIVED = 0
        DATA_RECEIVED = 1
    End Enum

    Public Enum CHANNEL_FLOW As Byte
        RX = 0
        TX = 1
    End Enum

    Public Enum PARK_STATE As Byte
        NORMAL = 0
        HIGH = 1
        LOW = 2
    End Enum

    ''' <summary>
    ''' Keep the SDI_ prefix: GetDefaultLabelName drops the first four characters of the name, so
    ''' SDI_01 gives "Label (01)".
    ''' </summary>
    Public Enum SDI_VALUES As Byte
        SDI_00
        SDI_01
        SDI_10
        SDI_11
        SDI_ANY
    End Enum

    Public Enum SSM_VALUES As Byte
        SSM_00
        SSM_01
        SSM_10
        SSM_11
        SSM_ANY
    End Enum

    ''' <summary>
    ''' These bits match the word status bits that ExtractWordStatus tests, so ALL = 1 Or 2 Or 4 =
    ''' &amp;H7.
    ''' </summary>
    Public Enum POLICY_TYPE As Byte
        PARITY = &H1
        BITCOUNT = &H2
        ENCODING = &H4
        ALL = &H7
    End Enum

    Public Enum BUS_SPEED As Byte
        LOW
        HIGH
    End Enum


#End Region

End Namespace
