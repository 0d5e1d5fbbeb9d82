Namespace LOGFILE

    ''' <summary>
    ''' CLOSED is 0, so a new field of this type starts out CLOSED.
    ''' </summary>
    Public Enum LOG_STATUS As Integer

        ''' <summary>Status of file is CLOSED</summary>
        CLOSED = 0
        ''' <summary>Status of file is OPEN</summary>
        OPEN = 1

    End Enum


#Region "CV File Parameters"

    ''' <summary>Parameters for saving a Log File</summary>
    ''' <remarks> </remarks>
    Public Enum CV_PARAMS As Integer

        ''' <summary>Include the message/label definition at the start of the file</summary>
        INC_PACKAGE_DEF = &H1

        ''' <summary>Include the message occurance number</summary>
        INC_MSG_NO = &H2

        ''' <summary>Include Channel Number</summary>
        INC_CHANNEL_NO = &H4

        ''' <summary>Include the total number of matches up to this event</summary>
        INC_COUNT = &H8

        ''' <summary>Include only events that meet the policy parameters specified. This saves time and processing.</summary>
        INC_MODE_CODES = &H10

        ''' <summary>Normally only full messages are converted to avoid "corrupt" data in the converted log. Setting this parameter includes timed out messages</summary>
        INC_MALFORMED_DATA = &H20

    End Enum

    ''' <summary>Parameters for defining the type of CV process</summary>
    ''' <remarks></remarks>
    Public Enum CV_TYPE As Integer

        ''' <summary>Represents an ammended version of the input fileused as a backup</summary>
        EXPORT = 0
        ''' <summary>Represents a new file format containing only the selected data for graphing or trend analysis</summary>
        SAMPLE = 1

    End Enum

    ''' <summary>Results from Log File CV Methods</summary>
    ''' <remarks></remarks>
    Public Enum LOG_CV_ERRORS As Integer

        ''' <summary>The convert process reports that a test or playback is in progress</summary>
        TEST_OR_PLAYBACK_IN_PROGRESS = 1
        ''' <summary>Input log file is invalid</summary>
        LOG_FILE_INVALID = 2
        ''' <summary>Xml definition file is invalid</summary>
        XML_FILE_INVALID = 3
        ''' <summary>Error creating or writing to log file</summary>
        LOG_FILE_ERROR = 4
        ''' <summary>Error creating or using transform file</summary>
        TRANSFORM_FILE_ERROR = 5
        ''' <summary>Duration of convert has been set to zero</summary>
        ZERO_LENGTH_DURATION = 6
        ''' <summary>A file must be open before this call can be made</summary>
        LOG_FILE_CLOSED = 7

    End Enum

#End Region

    ''' <summary>Results carried by the CONVERT STOPPED event</summary>
    Public Enum COMMONERR As Integer
        SUCCESS = 0
        HARDWARE_BUSY = 1
        FILE_READ_ERROR = 2
        FILE_WRITE_ERROR = 4
        END_OF_FILE = &H80000011
    End Enum

    ''' <summary>
    ''' Friend, so it is only used inside this assembly. OK is the implicit 0 and EOF is 1.
    ''' </summary>
    Friend Enum GNM_ERROR As Integer
        OK
        ''' <summary>
        ''' Reports the end of the input, which is a separate result from OK.
        ''' </summary>
        [EOF]    ' End of Harvester File (EOF)

    End Enum

End Namespace
