' Models MIL-STD-1553 transmit messages, their status words, and a per-RT set of receive messages,
' reading live data through the SOAR hardware wrapper and writing it out as XML. TxMessage.Refresh
' fetches the latest transmit message for its RT and subaddress and classifies it as RT-to-BC,
' RT-to-RT or RT-to-all. It then rebuilds the command, status and data words and decodes every
' data item from those words. StatusWord turns a raw 16-bit word plus a hardware status mask into
' flags. RxMessageCollection holds receive messages for subaddresses 0 to 30 and passes refresh,
' logging and reset calls on to each one. User configuration round-trips through SaveXML and
' LoadXML.
Imports System.ComponentModel
Imports System.Xml

Namespace M1553

''' <summary>
''' Transmit-side message for one RT subaddress. The hardware-derived fields below are filled only
''' by Refresh; until the first successful refresh they keep their initial values.
''' </summary>
Public Class TxMessage
    Inherits BaseMessage

#Region " Declarations "
    ''' <summary>
    ''' The transmitting RT's status is always present; Refresh sets this back to PRESENT on every
    ''' successful read.
    ''' </summary>
    Private _TxStatusResponse As STATUS_RESPONSE = STATUS_RESPONSE.PRESENT
    ''' <summary>
    ''' Starts as MISSING and takes the hardware's status_rx_info on each refresh. Only an RT-to-RT
    ''' message can carry a receive status word.
    ''' </summary>
    Private _RxStatusResponse As STATUS_RESPONSE = STATUS_RESPONSE.MISSING
    Private _Type As TX_MESSAGE_TYPE
    Private _RxCommandWord As CommandWord
    ''' <summary>
    ''' Placeholder built from a zero word so Serialise has a transmit command to write before any
    ''' refresh has run.
    ''' </summary>
    Private _TxCommandWord As New CommandWord(0)
    Private _RxStatusWord As StatusWord
    Private _TxStatusWord As New StatusWord
    Private _RxValid As Boolean
#End Region

#Region " Interface "
    ''' <summary>
    ''' The setter stores the new value only when SetLogging returns 0. If the hardware filter call
    ''' fails, Logged keeps its previous value and the caller gets no error.
    ''' </summary>
    <CategoryAttribute("General")> _
    Public Overrides Property Logged() As Boolean
        Get
            Return _Logged
        End Get
        Set(ByVal Value As Boolean)
            If SetLogging(Value) = 0 Then
                _Logged = Value
            End If
        End Set
    End Property
    <CategoryAttribute("Message")> _
    Public ReadOnly Property RxStatusResponse() As STATUS_RESPONSE
        Get
            Return _RxStatusResponse
        End Get
    End Property
    <CategoryAttribute("Message")> _
    Public ReadOnly Property TxStatusResponse() As STATUS_RESPONSE
        Get
            Return _TxStatusResponse
        End Get
    End Property
    <CategoryAttribute("Message")> _
    Public ReadOnly Property Type() As TX_MESSAGE_TYPE
        Get
            Return _Type
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property RxCommandWord() As CommandWord
        Get
            Return _RxCommandWord
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property TxCommandWord() As CommandWord
        Get
            Return _TxCommandWord
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property RxStatusWord() As StatusWord
        Get
            Return _RxStatusWord
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property TxStatusWord() As StatusWord
        Get
            Return _TxStatusWord
        End Get
    End Property
    <CategoryAttribute("Message")> _
    Public ReadOnly Property RxValid() As Boolean
        Get
            Return _RxValid
        End Get
    End Property
    ''' <summary>
    ''' True when the user has set any configuration: a name, a comment, data items or data word
    ''' names. Otherwise the getter ends without a Return and yields False. SaveXML relies on this
    ''' to skip untouched messages.
    ''' </summary>
    Public Overrides ReadOnly Property IsModified() As Boolean
        Get
            If _Name <> "" Or _Comment <> "" Or _DataItems.Count > 0 Or _DataWords.DataWordNamesAreSet Then
                Return True
            End If
        End Get
    End Property
#End Region

#Region " Construction/Destruction "
    ''' <summary>
    ''' Takes the hardware object from the RT's channel, so the RT must already be attached to a
    ''' channel. The data word collection is sized for 32 words, the most a 1553 message can carry.
    ''' </summary>
    Friend Sub New(ByRef RT As RT, ByVal SubAddress As Integer, Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False)

        _HW = RT._Channel._HW
        _RT = RT
        _SubAddress = SubAddress
        _Name = Name
        _Refreshable = Refreshable

        _DataWords = New DataWordCollection(Me, 32)
        _Value = New DataSource(Me)

    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Copies the hardware's latest transmit message for this RT and subaddress into the object. It
    ''' sets the message type, command and status words, data words and error flags, and re-decodes
    ''' data items only when at least one message has been seen.
    ''' </summary>
    Public Overrides Sub Refresh()

        Dim Message As HW_DLLS.SOAR.AF_1553Msg_Transmit_Mod
        Dim RetVal As Integer
        Dim StatusThreshold As Integer
        Dim HadRefresh As Boolean = False
        Dim Index As Integer

        ' Exits early when this channel number is outside the range the active device or log file
        ' provides. For example, channel 2 on a two-channel device is skipped. In the IDLE state,
        ' only a negative channel is rejected.
        Select Case _HW.State
            Case HW_STATE.TEST_RUNNING
                If _RT.Channel.Number >= _HW.ActiveDevice.M1553ChannelCount Then
                    Exit Sub
                End If
            Case HW_STATE.CONVERSION_RUNNING, HW_STATE.PLAYBACK_RUNNING
                If _RT.Channel.Number >= _HW.ActiveLogFile.M1553ChannelCount Then
                    Exit Sub
                End If
            Case HW_STATE.IDLE
                If _RT.Channel.Number < 0 Then
                    Exit Sub
                End If
        End Select

        ' Non-refreshable messages and the IDLE state do nothing. If refresh was off, it is
        ' switched on just for this read, and HadRefresh records that it must be switched off
        ' again.
        If _Refreshable And _HW.State <> HW_STATE.IDLE Then
            If Not _HW.RefreshEnabled Then
                _HW.RefreshEnabled = True
                HadRefresh = True
            End If

            ' ---------------------------------------------------------------
            ' Get the info for the latest message and copy into the class
            ' ---------------------------------------------------------------
            Message.rt = _RT.Number
            Message.subaddress = _SubAddress

            ' Message is a structure passed by reference, with rt and subaddress already set as
            ' the lookup key. The call fills in counts, timing, words and status.
            RetVal = HW_DLLS.SOAR.WAF_1553BMLatestMessage_Transmit(_HW.GetActiveHandle(False), _RT._Channel.Number, Message)

            ' NO_DATA is accepted like success, so a message never seen on the bus still updates
            ' its fields, typically with a count of zero, instead of raising a hardware error.
            If RetVal = 0 Or RetVal = HW_DLLS.SOAR.AF_ERROR.AF_ERROR_NO_DATA Then
                _Age = Convert.ToInt64(Message.age)
                _MsgCount = Convert.ToInt64(Message.count)
                _LastInterval = Convert.ToInt64(Message.last_interval)
                _ReceivedAt = Convert.ToInt64(Message.received_at)
                _RxValid = Message.command_rx_valid

                ' A threshold of 0 disables the age limit. Example: count 3, threshold 100, age 40
                ' gives COMMANDS; age 150 gives NO_COMMANDS; count 0 always gives NO_COMMANDS.
                StatusThreshold = _HW.M1553_Channels(_RT._Channel.Number).CommandStatusThreshold
                If _MsgCount > 0 And (StatusThreshold = 0 Or StatusThreshold > _Age) Then
                    _CommandStatus = MESSAGE_COMMAND_STATUS.COMMANDS
                Else
                    _CommandStatus = MESSAGE_COMMAND_STATUS.NO_COMMANDS
                End If

                ' The transmit status is forced to PRESENT here, while the receive status comes
                ' from the hardware and decides below whether a receive status word is decoded.
                _RxStatusResponse = Message.status_rx_info
                _TxStatusResponse = STATUS_RESPONSE.PRESENT
                ' A valid receive command means a second RT was commanded to receive the data, so
                ' the message is RT-to-RT or broadcast. Without one, the data went to the bus
                ' controller.
                If Message.command_rx_valid Then
                    ' RT address 31 is the 1553 broadcast address. Broadcast receivers do not
                    ' return status, so the receive status word is always cleared in this branch.
                    If Message.command_rx.rt = 31 Then
                        _Type = TX_MESSAGE_TYPE.RT_TO_ALL
                        _RxCommandWord = ExtractCommandWord(Message.command_rx)
                        _TxCommandWord = ExtractCommandWord(Message.command_tx)
                        _RxStatusWord = Nothing
                        _TxStatusWord = ExtractStatusWord(Message.status_tx)
                    Else
                        _Type = TX_MESSAGE_TYPE.RT_TO_RT
                        _RxCommandWord = ExtractCommandWord(Message.command_rx)
                        _TxCommandWord = ExtractCommandWord(Message.command_tx)
                        If _RxStatusResponse = STATUS_RESPONSE.PRESENT Then
                            _RxStatusWord = ExtractStatusWord(Message.status_rx)
                        Else
                            _RxStatusWord = Nothing
                        End If
                        _TxStatusWord = ExtractStatusWord(Message.status_tx)
                    End If
                Else
                    ' RT-to-BC has only the transmit command and transmit status. Both
                    ' receive-side words are set to Nothing, so Serialise omits them.
                    _Type = TX_MESSAGE_TYPE.RT_TO_BC
                    _RxCommandWord = Nothing
                    _TxCommandWord = ExtractCommandWord(Message.command_tx)
                    _RxStatusWord = Nothing
                    _TxStatusWord = ExtractStatusWord(Message.status_tx)
                End If

                ' ----------------------------
                ' Extract the data word info
                ' ----------------------------
                _DataWords.RemoveAll()

                ' The hardware structure holds 32 fixed fields instead of an array, so the index
                ' selects the field. Any count above 32 matches no Case and adds nothing. The list
                ' is emptied first, so a shorter message does not keep stale words from a longer
                ' one.
                For Index = 0 To Message.dataword_count - 1
                    Select Case Index
                        Case 0 : _DataWords.Add(ExtractDataWord(Message.dataword0, Index))
                        Case 1 : _DataWords.Add(ExtractDataWord(Message.dataword1, Index))
                        Case 2 : _DataWords.Add(ExtractDataWord(Message.dataword2, Index))
                        Case 3 : _DataWords.Add(ExtractDataWord(Message.dataword3, Index))
                        Case 4 : _DataWords.Add(ExtractDataWord(Message.dataword4, Index))
                        Case 5 : _DataWords.Add(ExtractDataWord(Message.dataword5, Index))
                        Case 6 : _DataWords.Add(ExtractDataWord(Message.dataword6, Index))
                        Case 7 : _DataWords.Add(ExtractDataWord(Message.dataword7, Index))
                        Case 8 : _DataWords.Add(ExtractDataWord(Message.dataword8, Index))
                        Case 9 : _DataWords.Add(ExtractDataWord(Message.dataword9, Index))
                        Case 10 : _DataWords.Add(ExtractDataWord(Message.dataword10, Index))
                        Case 11 : _DataWords.Add(ExtractDataWord(Message.dataword11, Index))
                        Case 12 : _DataWords.Add(ExtractDataWord(Message.dataword12, Index))
                        Case 13 : _DataWords.Add(ExtractDataWord(Message.dataword13, Index))
                        Case 14 : _DataWords.Add(ExtractDataWord(Message.dataword14, Index))
                        Case 15 : _DataWords.Add(ExtractDataWord(Message.dataword15, Index))
                        Case 16 : _DataWords.Add(ExtractDataWord(Message.dataword16, Index))
                        Case 17 : _DataWords.Add(ExtractDataWord(Message.dataword17, Index))
                        Case 18 : _DataWords.Add(ExtractDataWord(Message.dataword18, Index))
                        Case 19 : _DataWords.Add(ExtractDataWord(Message.dataword19, Index))
                        Case 20 : _DataWords.Add(ExtractDataWord(Message.dataword20, Index))
                        Case 21 : _DataWords.Add(ExtractDataWord(Message.dataword21, Index))
                        Case 22 : _DataWords.Add(ExtractDataWord(Message.dataword22, Index))
                        Case 23 : _DataWords.Add(ExtractDataWord(Message.dataword23, Index))
                        Case 24 : _DataWords.Add(ExtractDataWord(Message.dataword24, Index))
                        Case 25 : _DataWords.Add(ExtractDataWord(Message.dataword25, Index))
                        Case 26 : _DataWords.Add(ExtractDataWord(Message.dataword26, Index))
                        Case 27 : _DataWords.Add(ExtractDataWord(Message.dataword27, Index))
                        Case 28 : _DataWords.Add(ExtractDataWord(Message.dataword28, Index))
                        Case 29 : _DataWords.Add(ExtractDataWord(Message.dataword29, Index))
                        Case 30 : _DataWords.Add(ExtractDataWord(Message.dataword30, Index))
                        Case 31 : _DataWords.Add(ExtractDataWord(Message.dataword31, Index))
                    End Select
                Next

                ' --------------------
                ' Extract the errors
                ' --------------------
                ExtractMessageStatus(Message.message_status, _Parity, _ManchesterError, _Bus)

                ' Data items are decoded from the data words just rebuilt, so this must run after
                ' the word extraction above.
                If _MsgCount > 0 Then

                    ' ---------------------------
                    ' Refresh the data item info
                    ' ---------------------------
                    RefreshDataItems()

                End If

            Else
                ' On a hardware error, the refresh flag is restored before the error is raised, so
                ' the early Exit Sub does not leave refresh switched on.
                If HadRefresh Then
                    _HW.RefreshEnabled = False
                End If
                _HW.RaiseHardwareError(RetVal)
                Exit Sub
            End If

            ' Restores the refresh flag only when this call switched it on, leaving a caller's own
            ' setting untouched.
            If HadRefresh Then
                _HW.RefreshEnabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Appends one TX element at the given indent. A message with no traffic becomes a single
    ''' self-closing element marked F='NO_DATA'. Otherwise the child words appear in bus order:
    ''' receive command, transmit command, transmit status, data words, then receive status.
    ''' </summary>
    Public Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams)

        xml.Append(vbTab, params.Indent)
        xml.Append("<TX")
        If params.IncludeMessageNo Then
            xml.AppendFormat(" N='{0}'", params.MessageNo)
        End If
        If params.IncludeTime Then
            xml.AppendFormat(" T='{0}'", Format(params.Time, "0.000"))
        End If
        If params.IncludeChannelNo Then
            xml.AppendFormat(" C='{0}'", _RT._Channel.Number)
        End If
        ' MsgCount is only set by Refresh, so a message that was never refreshed is also written
        ' as NO_DATA.
        If _MsgCount = 0 Then
            xml.Append(" F='NO_DATA'/>")
            xml.Append(vbCrLf)
        Else
            xml.AppendFormat(" B='{0}'", _Bus.ToString)
            xml.AppendFormat(" F='{0}'", [_Type].ToString)
            If params.IncludeCount Then
                xml.AppendFormat(" O='{0}'", _MsgCount)
            End If
            If _Parity = PARITY.BAD Then
                xml.Append(" P='BAD'")
            End If
            If _ManchesterError Then
                xml.Append(" E='1'")
            End If
            ' The name is escaped because it is user text placed inside a single-quoted attribute.
            If params.IncludePackageDef And _Name <> "" Then
                xml.AppendFormat(" Name='{0}'", System.Security.SecurityElement.Escape(_Name))
            End If
            xml.Append(">")
            xml.Append(vbCrLf)

            ' Each word is written only if Refresh left it set. Nothing is written for words the
            ' message type does not use.
            If _RxCommandWord IsNot Nothing Then
                xml.Append(vbTab, params.Indent + 1)
                RxCommandWord.Serialise(xml)
                xml.Append(vbCrLf)
            End If
            If _TxCommandWord IsNot Nothing Then
                xml.Append(vbTab, params.Indent + 1)
                _TxCommandWord.Serialise(xml)
                xml.Append(vbCrLf)
            End If
            If _TxStatusWord IsNot Nothing Then
                xml.Append(vbTab, params.Indent + 1)
                _TxStatusWord.Serialise(xml)
                xml.Append(vbCrLf)
            End If
            _DataWords.Serialise(xml, params.Indent + 1)
            ' Comes after the data words because the receiving RT sends its status last on the
            ' bus.
            If _RxStatusWord IsNot Nothing Then
                xml.Append(vbTab, params.Indent + 1)
                _RxStatusWord.Serialise(xml)
                xml.Append(vbCrLf)
            End If

            If params.IncludePackageDef Then
                _DataItems.Serialise(xml, params.Indent + 1)
            End If

            xml.Append(vbTab, params.Indent)
            xml.Append("</TX>")
            xml.Append(vbCrLf)
        End If

    End Sub
    ''' <summary>
    ''' Two-digit subaddress, followed by the name when one is set. Example: subaddress 5 named Nav
    ''' gives "05 Nav", and unnamed gives "05".
    ''' </summary>
    Public Overrides Function ToString() As String
        If _Name = "" Then
            Return Format(_SubAddress, "00")
        Else
            Return Format(_SubAddress, "00") & " " & _Name
        End If
    End Function
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Returns the hardware error code only when the filter call fails. In the IDLE state, or on
    ''' success, the function ends without a Return and yields 0, which lets the Logged setter store
    ''' the value.
    ''' </summary>
    Private Function SetLogging(ByVal Logging As Boolean) As Integer
        Dim RetVal As Integer
        Dim Message As HW_DLLS.SOAR.AF_1553Msg_Transmit_Mod

        If _HW.State <> HW_STATE.IDLE Then
            Message.rt = _RT.Number
            Message.subaddress = _SubAddress
            RetVal = HW_DLLS.SOAR.WAF_1553BMLogFilterMessage_Transmit(_HW.GetActiveHandle(False), _RT._Channel.Number, Message, Logging)
            If RetVal <> 0 Then
                Return RetVal
            End If
        End If
    End Function
    ''' <summary>
    ''' Recomputes the raw and display values of each data item from the current data words.
    ''' Decoding and trigger checks run only when the raw value changed, and items whose word is
    ''' absent are blanked.
    ''' </summary>
    Private Sub RefreshDataItems()
        Dim RetVal As Integer
        Dim Conv As HW_DLLS.CONVERT.CV_CONVERSION
        Dim RawValue As Long
        Dim MSW As Long
        Dim LSW As Long
        Dim DataItem As DataItem

        For Each DataItem In _DataItems
            ' WordNumber is zero-based. An item pointing past the words actually received, or any
            ' item when no message has been seen, is reset instead of decoded.
            If DataItem.WordNumber < _DataWords.Count And _MsgCount > 0 Then
                ' ------------------------------------------
                ' Get the latest raw value for the dataitem
                ' ------------------------------------------
                If DataItem.DoubleWord Then
                    ' A double-word item takes its high half from WordNumber and its low half from
                    ' the next word. If the next word was not received, the low half becomes 0.
                    MSW = Convert.ToInt32(_DataWords(DataItem.WordNumber).Raw)
                    If DataItem.WordNumber + 1 < _DataWords.Count Then
                        LSW = Convert.ToInt32(_DataWords(DataItem.WordNumber + 1).Raw)
                    Else
                        LSW = 0
                    End If
                    ' Example: MSW 0x1234 and LSW 0x5678 give 0x12345678. Both halves are Long, so
                    ' the shift does not overflow.
                    MSW = MSW << 16
                    RawValue = LSW Or MSW
                Else
                    RawValue = Convert.ToInt32(_DataWords(DataItem.WordNumber).Raw)
                End If
                ' Skipping unchanged values avoids a decode call and stops triggers firing again
                ' for the same sample.
                If RawValue <> DataItem._Value._Raw Then
                    DataItem._Value._Raw = RawValue

                    ' -------------------------------------------------------
                    ' Decode the raw value using the latest conversion info
                    ' -------------------------------------------------------
                    With Conv
                        .msb_pos = DataItem.MSBPos
                        .length = DataItem.Length
                        .msb_weight = DataItem.MSBWeight
                        .sign_pos = DataItem.SignPos
                        .enum_text = DataItem.EnumText
                        .precision = DataItem.Precision
                        .positive = DataItem.PositivePrefix
                        .negative = DataItem.NegativePrefix
                        RetVal = HW_DLLS.CONVERT.WCV_Decode(DataItem.ConversionType, _
                                                            Conv, _
                                                            DataItem._Value._DisplayValue, _
                                                            RawValue)
                    End With
                    ' Any nonzero return from the decoder replaces the display text with an error
                    ' marker. The raw value is still stored.
                    If RetVal Then
                        DataItem._Value._DisplayValue = "!ERROR!"
                    End If

                    ' ----------------------------
                    ' Check for alarm triggering
                    ' ----------------------------
                    If _HW.LoggingEnabled = True AndAlso _
                        DataItem.TriggersEnabled AndAlso _
                        DataItem.Triggers.Count > 0 Then
                        DataItem.CheckTriggers(DataItem._Value._Value, _ReceivedAt, _HW)
                    End If
                End If
            Else
                ' Clears raw, numeric and display values so the item shows nothing while its word
                ' is absent.
                DataItem._Value._Raw = 0
                DataItem._Value._Value = 0
                DataItem._Value._DisplayValue = ""
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes a message element only when IsModified is true. It holds the subaddress, name and
    ''' filter flag, then optional logged, comment, named data words and data item children.
    ''' </summary>
    Friend Overrides Sub SaveXML(ByRef xmlwr As XmlTextWriter)

        Dim Index As Integer
        Dim DataItem As DataItem

        With xmlwr
            If Me.IsModified Then
                .WriteStartElement("message")
                .WriteAttributeString("subaddress", _SubAddress)
                .WriteAttributeString("name", _Name)
                .WriteAttributeString("filtered", _Filtered)
                If _Logged Then
                    .WriteElementString("logged", _Logged)
                End If
                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If
                If _DataWords.DataWordNamesAreSet Then
                    .WriteStartElement("datawords")
                    ' Covers all 32 word positions but writes only the named ones. Each entry
                    ' keeps its index, so LoadXML can put the name back in the right place.
                    For Index = 0 To 31
                        If _DataWords.WordName(Index) <> "" Then
                            .WriteStartElement("dataword")
                            .WriteAttributeString("number", Index)
                            .WriteAttributeString("name", _DataWords.WordName(Index))
                            .WriteEndElement()
                        End If
                    Next
                    .WriteEndElement()
                End If
                If _DataItems.Count > 0 Then
                    .WriteStartElement("dataitems")
                    For Each DataItem In _DataItems
                        DataItem.SaveXML(xmlwr)
                    Next
                    .WriteEndElement()
                End If
                .WriteEndElement()
            End If
        End With

    End Sub
    ''' <summary>
    ''' Expects the reader on the message start element. It reads the attributes, then steps through
    ''' child nodes until it reaches the node named message, which is the closing tag. Unknown child
    ''' elements are read past.
    ''' </summary>
    Friend Overrides Sub LoadXML(ByRef xmlrd As XmlTextReader)
        Dim DataItem As DataItem
        With xmlrd
            _Name = .GetAttribute("name")
            If .GetAttribute("filtered") <> "" Then
                _Filtered = CType(.GetAttribute("filtered"), System.Boolean)
            End If
            ' An empty element such as <message .../> has no closing tag. Reading into it would
            ' run past the message, so children are read only when the element has content.
            If Not .IsEmptyElement And .IsStartElement() Then
                .Read()
                ' Both the inner and outer loops end when they reach a node named after their own
                ' element, which is normally the matching end tag. A child with the same name
                ' would end the loop early.
                While .LocalName <> "message"
                    Select Case .LocalName
                        Case "logged"
                            _Logged = CType(.ReadString(), System.Boolean)
                        Case "comment"
                            _Comment = .ReadString()
                        Case "datawords"
                            If Not .IsEmptyElement And .IsStartElement() Then
                                .Read()
                                While .LocalName <> "datawords"
                                    Select Case .LocalName
                                        Case "dataword"
                                            ' The number attribute is the zero-based word index
                                            ' written by SaveXML.
                                            _DataWords.WordName(CType(.GetAttribute("number"), System.Int32)) = .GetAttribute("name")
                                    End Select
                                    .Read()
                                End While
                            End If
                        Case "dataitems"
                            If Not .IsEmptyElement And .IsStartElement() Then
                                .Read()
                                While .LocalName <> "dataitems"
                                    Select Case .LocalName
                                        Case "dataitem"
                                            ' The item is created by name first, and
                                            ' DataItem.LoadXML then reads the rest of its element
                                            ' from the same reader.
                                            DataItem = _DataItems.Add(.GetAttribute("name"))
                                            DataItem.LoadXML(xmlrd)
                                    End Select
                                    .Read()
                                End While
                            End If
                    End Select
                    .Read()
                End While
            End If
        End With
    End Sub
#End Region

End Class

''' <summary>
''' Decoded form of a 1553 status word. The 11 low bits are status flags and the top 5 are the RT
''' address, alongside the parity, Manchester and sync errors reported by the hardware.
''' </summary>
Public Class StatusWord
    Inherits BaseWord

#Region " Declarations"
    ''' <summary>
    ''' True when all 11 flag bits are zero. Serialise then writes only the raw word and error
    ''' attributes.
    ''' </summary>
    Friend _Clear As Boolean
    Friend _RT As Integer
    Friend _MessageError As Boolean
    Friend _Instrumentation As Boolean
    Friend _ServiceRequest As Boolean
    Friend _Reserved1 As Boolean
    Friend _Reserved2 As Boolean
    Friend _Reserved3 As Boolean
    Friend _BroadcastReceived As Boolean
    Friend _Busy As Boolean
    Friend _SubSystemFlag As Boolean
    Friend _DBCAcceptance As Boolean
    Friend _TerminalFlag As Boolean
#End Region

#Region " Interface "
    Public ReadOnly Property Clear() As Boolean
        Get
            Return _Clear
        End Get
    End Property
    Public ReadOnly Property MessageError() As Boolean
        Get
            Return _MessageError
        End Get
    End Property
    Public ReadOnly Property Instrumentation() As Boolean
        Get
            Return _Instrumentation
        End Get
    End Property
    Public ReadOnly Property ServiceRequest() As Boolean
        Get
            Return _ServiceRequest
        End Get
    End Property
    Public ReadOnly Property Reserved1() As Boolean
        Get
            Return _Reserved1
        End Get
    End Property
    Public ReadOnly Property Reserved2() As Boolean
        Get
            Return _Reserved2
        End Get
    End Property
    Public ReadOnly Property Reserved3() As Boolean
        Get
            Return _Reserved3
        End Get
    End Property
    Public ReadOnly Property BroadcastReceived() As Boolean
        Get
            Return _BroadcastReceived
        End Get
    End Property
    Public ReadOnly Property Busy() As Boolean
        Get
            Return _Busy
        End Get
    End Property
    Public ReadOnly Property SubSystemFlag() As Boolean
        Get
            Return _SubSystemFlag
        End Get
    End Property
    Public ReadOnly Property DBCAcceptance() As Boolean
        Get
            Return _DBCAcceptance
        End Get
    End Property
    Public ReadOnly Property TerminalFlag() As Boolean
        Get
            Return _TerminalFlag
        End Get
    End Property
#End Region

#Region " Construction/Destruction "
    Public Sub New()
    End Sub
    ''' <summary>
    ''' word is the raw 16-bit status word. status is the hardware status mask: &amp;H10 marks a
    ''' Manchester error, &amp;H8 bad parity, and &amp;H4 lost sync.
    ''' </summary>
    Public Sub New(ByVal word As Short, ByVal status As Short)
        ' Example: word &H0801 has bit 0 set, so Clear is False and TerminalFlag is True. Word
        ' &H0800 has all of the low 11 bits clear, so Clear is True.
        If word And &H7FF Then
            _Clear = False
        Else
            _Clear = True
        End If
        ' Shifting a negative Short sign-extends, but masking with 31 keeps only bits 15 to 11.
        ' Word &H0801 therefore gives RT 1.
        _RT = CType(word >> 11, System.Int16) And 31
        _MessageError = (CType(word >> 10, System.Int16) And &H1)
        _Instrumentation = (CType(word >> 9, System.Int16) And &H1)
        _ServiceRequest = (CType(word >> 8, System.Int16) And &H1)
        _Reserved1 = (CType(word >> 7, System.Int16) And &H1)
        _Reserved2 = (CType(word >> 6, System.Int16) And &H1)
        _Reserved3 = (CType(word >> 5, System.Int16) And &H1)
        _BroadcastReceived = (CType(word >> 4, System.Int16) And &H1)
        _Busy = (CType(word >> 3, System.Int16) And &H1)
        _SubSystemFlag = (CType(word >> 2, System.Int16) And &H1)
        _DBCAcceptance = (CType(word >> 1, System.Int16) And &H1)
        _TerminalFlag = (CType(word >> 0, System.Int16) And &H1)
        ' A word with bit 15 set is negative as a Short, and that sign carries into the Int32.
        ' Serialise handles this case when it formats the word as hex.
        _Raw = Convert.ToInt32(word)
        ' Each status bit is tested on its own, so one word can have all three error flags set at
        ' once.
        If Convert.ToInt32(status) And &H10 Then
            _ManchesterError = True
        Else
            _ManchesterError = False
        End If

        If Convert.ToInt32(status) And &H8 Then
            _Parity = PARITY.BAD
        Else
            _Parity = PARITY.GOOD
        End If
        If Convert.ToInt32(status) And &H4 Then
            _LostSync = True
        Else
            _LostSync = False
        End If
    End Sub
#End Region

#Region "Friend Methods"
    ''' <summary>
    ''' Writes a self-closing SW element with the raw word as exactly four hex digits. Error
    ''' attributes and set flags are included only when true.
    ''' </summary>
    Public Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder)
        Dim Raw As String

        ' Hex of a negative Int32 gives eight digits, for example FFFF8001, which the substring
        ' trims to 8001. A short value such as &H21 is left-padded to 0021.
        Raw = New String(Hex(_Raw))
        If Raw.Length > 4 Then
            Raw = Raw.Substring(Raw.Length - 4)
        ElseIf Raw.Length < 4 Then
            Raw = Raw.PadLeft(4, "0"c)
        End If
        xml.AppendFormat("<SW R='{0}'", Raw)
        If _Parity = PARITY.BAD Then
            xml.Append(" P='BAD'")
        End If
        If _ManchesterError Then
            xml.Append(" E='1'")
        End If
        If _LostSync Then
            xml.Append(" L='1'")
        End If
        ' Flag attributes are tested only for a non-clear word, since a clear word has none of
        ' these bits set.
        If Not _Clear Then
            If _MessageError Then
                xml.Append(" MsgErr='1'")
            End If
            If _Instrumentation Then
                xml.Append(" Instr='1'")
            End If
            If _ServiceRequest Then
                xml.Append(" ServReq='1'")
            End If
            If _Reserved1 Then
                xml.Append(" Res1='1'")
            End If
            If _Reserved2 Then
                xml.Append(" Res2='1'")
            End If
            If _Reserved3 Then
                xml.Append(" Res3='1'")
            End If
            If _BroadcastReceived Then
                xml.Append(" BRec='1'")
            End If
            If _Busy Then
                xml.Append(" Busy='1'")
            End If
            If _SubSystemFlag Then
                xml.Append(" SubSysFlag='1'")
            End If
            If _DBCAcceptance Then
                xml.Append(" DBCAcc='1'")
            End If
            If _TerminalFlag Then
                xml.Append(" TermFlag='1'")
            End If
        End If
        xml.Append("/>")
    End Sub
#End Region

End Class

''' <summary>
''' Holds the receive messages of one RT, stored by subaddress, and forwards logging, refresh,
''' counter, reinitialise and clear calls to each of them through enumeration.
''' </summary>
Public Class RxMessageCollection
    Implements IEnumerable

#Region " Declarations "
    Private _HW As HW
    Friend _RT As RT
    Private _ArrayList As New ArrayList
#End Region

#Region " Interface "
    Public ReadOnly Property RT() As Object
        Get
            Return _RT
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing for index 0, and for any index the list rejects, instead of throwing an
    ''' exception.
    ''' </summary>
    Default Public ReadOnly Property Message(ByVal Index As Integer) As RxMessage
        Get
            If Index = 0 Then
                Return Nothing
            End If
            Try
                Return CType(_ArrayList.Item(Index), RxMessage)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return _ArrayList.Count
        End Get
    End Property
#End Region

#Region " Construction/Destruction "
    ''' <summary>
    ''' Builds one RxMessage for each position from 0 to 30, using the position as the subaddress
    ''' and the same Refreshable setting for all.
    ''' </summary>
    Friend Sub New(ByRef RT As RT, Optional ByVal Refreshable As Boolean = False)
        Dim Index As Integer

        _HW = RT._Channel._HW
        _RT = RT
        For Index = 0 To 30
            _ArrayList.Add(New RxMessage(_RT, Index, "", Refreshable))
        Next
    End Sub
#End Region

#Region " Private Class "
    ''' <summary>
    ''' _Pos starts at 0, and MoveNext increments before the first Current. Enumeration therefore
    ''' yields positions 1 to Count - 1, and every For Each in this class skips position 0.
    ''' </summary>
    Protected Class RxMessageEnumerator
        Implements IEnumerator

        Private _Pos As Integer = 0
        Private _Messages As RxMessageCollection

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return _Messages.Message(_Pos)
            End Get
        End Property
        ''' <summary>
        ''' Example: with 31 messages, MoveNext returns True 30 times (positions 1 to 30) and False
        ''' after that.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _Pos < _Messages.Count - 1 Then
                _Pos += 1
                Return True
            End If
            Return False
        End Function
        Public Sub Reset() Implements IEnumerator.Reset
            _Pos = 0
        End Sub
        Public Sub New(ByVal Messages As RxMessageCollection)
            _Messages = Messages
        End Sub
    End Class
#End Region

#Region " Public Methods "
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New RxMessageEnumerator(Me)
    End Function
    Public Sub SetLogging(ByVal Logging As Boolean)
        Dim Message As RxMessage

        For Each Message In Me
            Message.Logged = Logging
        Next
    End Sub
    ''' <summary>
    ''' Switches the hardware refresh flag on once around the whole loop, if it was off, and
    ''' restores it afterwards. In the IDLE state nothing is refreshed.
    ''' </summary>
    Public Sub Refresh()
        Dim HadRefresh As Boolean = False
        Dim Message As RxMessage

        If _HW.State <> HW_STATE.IDLE Then
            If Not _HW.RefreshEnabled Then
                _HW.RefreshEnabled = True
                HadRefresh = True
            End If

            For Each Message In Me
                Message.Refresh()
            Next

            If HadRefresh Then
                _HW.RefreshEnabled = False
            End If
        End If
    End Sub
    Public Sub ResetCounters()
        Dim Message As RxMessage

        For Each Message In Me
            Message.ResetCounters()
        Next
    End Sub
    Public Sub Reinitialise()
        Dim Message As RxMessage

        For Each Message In Me
            Message.Reinitialise()
        Next
    End Sub
    ''' <summary>
    ''' Removes the data items of each enumerated message. The messages themselves and their data
    ''' words are kept.
    ''' </summary>
    Public Sub Clear()
        Dim Message As RxMessage

        For Each Message In Me
            Message.DataItems.Clear()
        Next
    End Sub
    Public Overrides Function ToString() As String
        Return "Rx Messages"
    End Function
#End Region

End Class
End Namespace
