' Exposes one of three kinds of value through the common data source interface: a single DataItem,
' one raw data word of a message, or the message as a whole. The constructor used fixes
' _DataSourceType, and every property then branches on it. For whole messages, the Format byte
' chooses among the command word, the status word and the bus. Editability, age, range and
' formatability follow the message's type and its channel and RT settings.
Option Strict On
Option Explicit On 

Namespace M1553
Public Class DataSource : Inherits DorbeRen.Data.BaseDataSource

    Public Overrides ReadOnly Property Editable() As Boolean
        Get
            ' Any message type not matched here, or a condition that fails, falls through to the
            ' property's default value, False. RX needs bus control on the channel, TX needs RT
            ' emulation allowed and the RT emulated, and MODE needs at least one data word.
            Dim msg As BaseMessage = CType(_Message, BaseMessage)
            Select Case msg.MessageType
                Case MESSAGE_TYPE.RX
                    If msg.RT.Channel.AllowBusControl Then Return True
                Case MESSAGE_TYPE.TX
                    If msg.RT.Channel.AllowRTEmulation And msg.RT.Emulated Then Return True
                Case MESSAGE_TYPE.MODE
                    If msg.DataWords.Count > 0 Then Return True
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property DataSourceType() As DorbeRen.Data.DATASOURCE_TYPE
        Get
            Return _DataSourceType
        End Get
    End Property
    Public ReadOnly Property WordNumber() As Integer
        Get
            Return _WordNumber
        End Get
    End Property

    ''' <summary>
    ''' The Format byte maps onto these values in declaration order: COMMAND_WORD is 0, STATUS_WORD
    ''' is 1 and BUS is 2. The default Format 0 therefore selects the command word.
    ''' </summary>
    Public Enum MESSAGE_DISPLAY_TYPE As Byte
        COMMAND_WORD 'Displays the message's command word in decimal.
        STATUS_WORD
        BUS
    End Enum

    Public Enum WORD_DISPLAY_TYPE As Byte
        ''' <summary>
        ''' RAW is 0, so the default Format selects the raw word for data word sources.
        ''' </summary>
        RAW 'Displays the word's raw value in decimal.
    End Enum

    'Allows the arbitrary display of any value for this message.
    Public Overloads Overrides ReadOnly Property DisplayValue(Optional ByVal Format As Byte = 0) As String
        Get
            Dim msg As BaseMessage

            Select Case _DataSourceType
                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAITEM
                    ' For data items the display text is the stored _DisplayValue; no computation
                    ' happens here.
                    Return _DisplayValue
                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAWORD
                    msg = CType(_Message, BaseMessage)
                    Dim dw As DataWord = msg.DataWords(_WordNumber)

                    ' An empty string is shown when the word does not exist or when the message's
                    ' MsgCount is zero.
                    If dw Is Nothing OrElse dw.Message.MsgCount = 0 Then
                        Return ""
                    Else
                        Return CStr(dw.Raw)
                    End If

                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_MESSAGE

                    If _Message.MsgCount = 0 Then
                        Return ""
                    Else
                        Select Case True
                            Case TypeOf _Message Is RxMessage
                                Dim rx As RxMessage = CType(_Message, RxMessage)

                                Select Case Format
                                    Case MESSAGE_DISPLAY_TYPE.BUS
                                        ' Casting to BUS_HALF makes ToString produce the enum
                                        ' member's name rather than a number.
                                        Return CType(rx.Bus, BUS_HALF).ToString
                                    Case MESSAGE_DISPLAY_TYPE.COMMAND_WORD
                                        Return CStr(rx.CommandWord.Raw)
                                    Case MESSAGE_DISPLAY_TYPE.STATUS_WORD
                                        ' The status word can be Nothing for RX messages, and then
                                        ' "0" is shown. Format values outside the three listed
                                        ' ones match no case, and the string default, Nothing, is
                                        ' returned.
                                        If Not rx.StatusWord Is Nothing Then Return CStr(rx.StatusWord.Raw)
                                        Return CStr(0)
                                End Select
                            Case TypeOf _Message Is TxMessage
                                Dim tx As TxMessage = CType(_Message, TxMessage)

                                Select Case Format
                                    Case MESSAGE_DISPLAY_TYPE.BUS
                                        Return CType(tx.Bus, BUS_HALF).ToString
                                    Case MESSAGE_DISPLAY_TYPE.COMMAND_WORD
                                        ' TX messages use their own command and status word
                                        ' properties. The status word here has no Nothing check.
                                        Return CStr(tx.TxCommandWord.Raw)
                                    Case MESSAGE_DISPLAY_TYPE.STATUS_WORD
                                        Return CStr(tx.TxStatusWord.Raw)
                                End Select

                            Case TypeOf _Message Is ModeMessage
                                Dim tx As ModeMessage = CType(_Message, ModeMessage)

                                Select Case Format
                                    Case MESSAGE_DISPLAY_TYPE.BUS
                                        Return CType(tx.Bus, BUS_HALF).ToString
                                    Case MESSAGE_DISPLAY_TYPE.COMMAND_WORD
                                        Return CStr(tx.CommandWord.Raw)
                                    Case MESSAGE_DISPLAY_TYPE.STATUS_WORD
                                        If Not tx.StatusWord Is Nothing Then Return CStr(tx.StatusWord.Raw)
                                        Return CStr(0)
                                End Select
                        End Select
                    End If
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Raw() As Long
        Get
            Select Case _DataSourceType
                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAITEM
                    Return _Raw
                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAWORD
                    Dim msg As BaseMessage = CType(_Message, BaseMessage)
                    Dim dw As DataWord = msg.DataWords(_WordNumber)

                    ' A missing word gives 0. Unlike Value and DisplayValue, Raw does not look at
                    ' MsgCount, so a word's raw content is returned even when MsgCount is zero.
                    If dw Is Nothing Then Return 0
                    Return dw.Raw

                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_MESSAGE

                    ' Whole-message sources have no single raw value and always report 0.
                    Return 0

            End Select
        End Get
    End Property

    'Allows the arbitrary retrieval of any value for this message.
    Public Overloads Overrides ReadOnly Property Value(Optional ByVal Format As Byte = 0) As Double
        Get
            Select Case _DataSourceType
                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAITEM
                    Return _Value
                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAWORD
                    Dim msg As BaseMessage = CType(_Message, BaseMessage)
                    Dim dw As DataWord = msg.DataWords(_WordNumber)

                    ' This is the same guard as in DisplayValue, but it returns 0 in place of an
                    ' empty string.
                    If dw Is Nothing OrElse dw.Message.MsgCount = 0 Then
                        Return 0
                    Else
                        Return dw.Raw
                    End If
                Case DorbeRen.Data.DATASOURCE_TYPE.M1553_MESSAGE

                    If _Message.MsgCount = 0 Then
                        Return 0
                    Else
                        Select Case True
                            Case TypeOf _Message Is RxMessage
                                Dim rx As RxMessage = CType(_Message, RxMessage)

                                Select Case Format
                                    Case MESSAGE_DISPLAY_TYPE.BUS
                                        ' The bus is converted to its numeric form. GetRange
                                        ' describes 0 as "A" and 1 as "B".
                                        Return CDbl(rx.Bus)
                                    Case MESSAGE_DISPLAY_TYPE.COMMAND_WORD
                                        Return CDbl(rx.CommandWord.Raw)
                                    Case MESSAGE_DISPLAY_TYPE.STATUS_WORD
                                        If Not rx.StatusWord Is Nothing Then Return CDbl(rx.StatusWord.Raw)
                                        Return CDbl(0)
                                End Select
                            Case TypeOf _Message Is TxMessage
                                Dim tx As TxMessage = CType(_Message, TxMessage)

                                Select Case Format
                                    Case MESSAGE_DISPLAY_TYPE.BUS
                                        Return CDbl(tx.Bus)
                                    Case MESSAGE_DISPLAY_TYPE.COMMAND_WORD
                                        Return CDbl(tx.TxCommandWord.Raw)
                                    Case MESSAGE_DISPLAY_TYPE.STATUS_WORD
                                        Return CDbl(tx.TxStatusWord.Raw)
                                End Select
                            Case TypeOf _Message Is ModeMessage
                                Dim modeMsg As ModeMessage = CType(_Message, ModeMessage)

                                Select Case Format
                                    Case MESSAGE_DISPLAY_TYPE.BUS
                                        Return CDbl(modeMsg.Bus)
                                    Case MESSAGE_DISPLAY_TYPE.COMMAND_WORD
                                        Return CDbl(modeMsg.CommandWord.Raw)
                                    Case MESSAGE_DISPLAY_TYPE.STATUS_WORD
                                        If Not modeMsg.StatusWord Is Nothing Then Return CDbl(modeMsg.StatusWord.Raw)
                                        Return CDbl(0)
                                End Select
                        End Select
                    End If
            End Select
        End Get
    End Property

#Region "Constructors"

    Public Sub New(ByRef di As DataItem)
        _Message = di.Message
        _DataItem = di
        ' The word number is copied once at construction, so a later change to the item's
        ' WordNumber is not reflected here.
        _WordNumber = di.WordNumber
        _DataSourceType = DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAITEM
    End Sub

    ''' <summary>
    ''' Only the collection's message and the position are kept. The word is fetched again on each
    ''' read, so it always reflects the current contents of DataWords.
    ''' </summary>
    Public Sub New(ByRef dw As DataWordCollection, ByVal Number As Integer)
        _Message = dw.Message
        _WordNumber = Number
        _DataSourceType = DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAWORD
    End Sub

    ''' <summary>
    ''' _WordNumber stays at its initial -1 for whole-message sources.
    ''' </summary>
    Public Sub New(ByRef msg As BaseMessage)
        _Message = msg
        _DataSourceType = DorbeRen.Data.DATASOURCE_TYPE.M1553_MESSAGE
    End Sub

#End Region

    ''' <summary>
    ''' Initial value -1 means no word; only the data item and data word constructors set it.
    ''' </summary>
    Friend _WordNumber As Integer = -1

    Public Overrides Function GetAge() As Data.DATA_AGE
        Dim msg As BaseMessage = CType(_Message, BaseMessage)
        ' And evaluates both sides. Data counts as new only while the message is commanding and
        ' has MsgCount above zero. Otherwise a positive Age means old data, and anything else
        ' means no data.
        If msg.CommandStatus = MESSAGE_COMMAND_STATUS.COMMANDS And msg.MsgCount > 0 Then
            Return DorbeRen.Data.DATA_AGE.NEW_DATA
        ElseIf msg.Age > 0 Then
            Return DorbeRen.Data.DATA_AGE.OLD_DATA
        Else : Return DorbeRen.Data.DATA_AGE.NO_DATA
        End If
    End Function

    ''' <summary>
    ''' Data items never accept a format. Data words accept only RAW (0). Messages accept the
    ''' command and status words but not the bus. Any other value reaches the end and returns the
    ''' default, False.
    ''' </summary>
    Public Overrides Function IsFormatableType(ByVal Format As Byte) As Boolean
        Select Case _DataSourceType
            Case Is = DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAITEM
                Return False
            Case Is = DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAWORD
                Select Case Format
                    Case WORD_DISPLAY_TYPE.RAW : Return True
                    Case Else : Return False
                End Select
            Case Is = DorbeRen.Data.DATASOURCE_TYPE.M1553_MESSAGE
                Select Case Format
                    Case Is = MESSAGE_DISPLAY_TYPE.COMMAND_WORD : Return True
                    Case Is = MESSAGE_DISPLAY_TYPE.STATUS_WORD : Return True
                    Case Is = MESSAGE_DISPLAY_TYPE.BUS : Return False
                End Select
        End Select
    End Function

    Public Overrides Sub GetRange(ByRef MinValue As Double, ByRef MinDisplayValue As String, ByRef MaxValue As Double, ByRef MaxDisplayValue As String, Optional ByVal Format As Byte = 0)
        Select Case _DataSourceType
            Case Is = DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAITEM
                ' Data items delegate to their own range and ignore Format.
                _DataItem.GetRange(MinValue, MinDisplayValue, MaxValue, MaxDisplayValue)
            Case Is = DorbeRen.Data.DATASOURCE_TYPE.M1553_DATAWORD
                Select Case Format
                    Case Is = WORD_DISPLAY_TYPE.RAW
                        ' Both limits span a 16-bit word, from 0 to 65535. Format values not
                        ' listed leave the ByRef arguments as the caller passed them.
                        MinValue = 0 : MinDisplayValue = "0" : MaxValue = 65535 : MaxDisplayValue = "65535"
                End Select
            Case Is = DorbeRen.Data.DATASOURCE_TYPE.M1553_MESSAGE
                Select Case Format
                    Case Is = MESSAGE_DISPLAY_TYPE.COMMAND_WORD, MESSAGE_DISPLAY_TYPE.STATUS_WORD
                        MinValue = 0 : MinDisplayValue = "0" : MaxValue = 65535 : MaxDisplayValue = "65535"
                    Case Is = MESSAGE_DISPLAY_TYPE.BUS
                        ' The bus range maps 0 to "A" and 1 to "B".
                        MinValue = 0 : MinDisplayValue = "A" : MaxValue = 1 : MaxDisplayValue = "B"
                End Select
        End Select
    End Sub

End Class
End Namespace
