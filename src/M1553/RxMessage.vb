' Models the receive side of one RT subaddress on a 1553 channel. Refresh pulls the latest
' matching message from the hardware driver into timing counts, type, command, status and data
' words. It then re-decodes any configured data items whose raw value has changed. Serialise
' writes that snapshot as an RX XML element for output. SaveXML and LoadXML persist the user
' configuration: name, comment, filter, logging, data word names and data items. The Logged setter
' goes through SetLogging, so the driver's log filter and the stored flag are changed together.
Option Explicit On

Imports System.ComponentModel
Imports Zeus_Data

Namespace M1553
    Public Class RxMessage
        Inherits BaseMessage

#Region "Variables"

        'node
        Private _RxStatusResponse As STATUS_RESPONSE
        ''' <summary>
        ''' Set by Refresh from the RT address: broadcast or directed.
        ''' </summary>
        Private _Type As RX_MESSAGE_TYPE

        'fields
        '---------------------
        Private _CommandWord As New CommandWord(FLOW_TYPE.RX)
        ''' <summary>
        ''' Holds Nothing whenever the last refresh reported no status response.
        ''' </summary>
        Private _StatusWord As StatusWord

#End Region

#Region "Properties"

        ''' <summary>
        ''' The new value is stored only when SetLogging returns 0, so a driver error leaves the old
        ''' value. While the hardware is idle, SetLogging returns 0 without calling the driver, so
        ''' the flag still changes.
        ''' </summary>
        <CategoryAttribute("General")> _
        Public Overrides Property Logged() As Boolean
            Get
                Return _Logged
            End Get
            Set(ByVal OnOff As Boolean)
                If SetLogging(OnOff) = 0 Then
                    _Logged = OnOff
                End If
            End Set
        End Property

        ''' <summary>
        ''' Filled from the driver's status_info on each refresh, and it decides whether StatusWord
        ''' is kept.
        ''' </summary>
        <CategoryAttribute("Message")> _
        Public ReadOnly Property RxStatusResponse() As STATUS_RESPONSE
            Get
                Return _RxStatusResponse
            End Get
        End Property

        <CategoryAttribute("Message")> _
        Public ReadOnly Property Type() As RX_MESSAGE_TYPE
            Get
                Return _Type
            End Get
        End Property

        '------------------------------------------------------------------------------------
        ' fields
        '------------------------------------------------------------------------------------
        <Browsable(False)> _
        Public ReadOnly Property CommandWord() As CommandWord
            Get
                Return _CommandWord
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property StatusWord() As StatusWord
            Get
                Return _StatusWord
            End Get
        End Property

        ''' <summary>
        ''' True when any user-entered setting exists; otherwise the getter falls through and
        ''' returns the Boolean default, False. SaveXML relies on this to skip unconfigured
        ''' messages.
        ''' </summary>
        Public Overrides ReadOnly Property IsModified() As Boolean
            Get
                If _Name <> "" Or _Comment <> "" Or _DataItems.Count > 0 Or _DataWords.DataWordNamesAreSet() Then
                    Return True
                End If
            End Get
        End Property

#End Region

#Region "PublicMethods"

        ''' <summary>
        ''' The hardware reference is taken from the RT's channel. The data word collection is sized
        ''' for 32 words, the largest data block a 1553 message can carry.
        ''' </summary>
        Friend Sub New(ByRef RT As RT, ByVal SubAddress As Integer, Optional ByVal Name As String = "", _
                       Optional ByVal Refreshable As Boolean = False)

            _HW = RT._Channel._HW
            _RT = RT
            _SubAddress = SubAddress
            _Name = Name
            _Refreshable = Refreshable

            _DataWords = New DataWordCollection(Me, 32)
            _Value = New DataSource(Me)

        End Sub

        Public Overrides Sub Refresh()

            Dim StartedHere As Boolean = False

            'how many channels to scan, if things are running
            Select Case _HW.State
                ' The channel limit depends on the data source. A live test uses the active
                ' device's channel count, while playback and conversion use the log file's count.
                ' A channel number at or above that count is skipped.
                Case HW_STATE.TEST_RUNNING
                    If (_RT.Channel.Number >= _HW.ActiveDevice.M1553ChannelCount) Then Exit Sub
                Case HW_STATE.PLAYBACK_RUNNING, HW_STATE.CONVERSION_RUNNING
                    If (_RT.Channel.Number >= _HW.ActiveLogFile.M1553ChannelCount) Then Exit Sub
                ' When idle, only a negative channel number exits here; the state test below then
                ' skips the hardware read anyway.
                Case HW_STATE.IDLE
                    If (_RT.Channel.Number < 0) Then Exit Sub
            End Select

            Dim nRet As Integer

            ' Hardware is read only for messages built as refreshable, and never while idle.
            If _Refreshable And _HW.State <> HW_STATE.IDLE Then

                'start refreshing hardware values every RT in a bg thread
                If _HW.RefreshEnabled = False Then
                    _HW.RefreshEnabled = True
                    StartedHere = True
                End If

                ' get message info from the hardware
                '-----------------------------------
                Dim Message As DorbeRen.HW_DLLS.SOAR.AF_1553Msg_Receive_Mod
                '
                Message.rt = _RT.Number
                ' The driver fills the latest message matching this RT address and subaddress.
                Message.subaddress = _SubAddress

                nRet = DorbeRen.HW_DLLS.SOAR.WAF_1553BMLatestMessage_Receive(_HW.GetActiveHandle(False), _RT._Channel.Number, _
                            Message)
                ' AF_ERROR_NO_DATA is not treated as a failure, so processing goes on with the
                ' returned structure. Any other nonzero code is reported, and the refresh flag is
                ' restored before leaving.
                If nRet <> 0 And nRet <> HW_DLLS.SOAR.AF_ERROR.AF_ERROR_NO_DATA Then
                    _HW.RaiseHardwareError(CStr(nRet))
                    If StartedHere Then _HW.RefreshEnabled = False
                    Exit Sub
                End If

                'update attributes
                '-------------------------------------------------------
                'message info
                _Age = CLng(Message.age)
                ' Age, count, interval and receive time are copied as they come; the threshold
                ' test below compares age in the same units.
                _MsgCount = CLng(Message.count)
                _LastInterval = CLng(Message.last_interval)
                _ReceivedAt = CLng(Message.received_at)

                'get command status per msg according to channel command status threshold
                Dim nThreshold As Integer = _HW.M1553_Channels(_RT._Channel.Number).CommandStatusThreshold
                ' A channel threshold of 0 turns off the age test. Otherwise a message counts as
                ' commanded only while its age is below the threshold. For example, with a
                ' threshold of 500, an age of 120 gives COMMANDS and an age of 800 gives
                ' NO_COMMANDS. A count of 0 always gives NO_COMMANDS.
                If (_MsgCount > 0 And (nThreshold = 0 Or nThreshold > _Age)) Then
                    _CommandStatus = MESSAGE_COMMAND_STATUS.COMMANDS
                Else
                    _CommandStatus = MESSAGE_COMMAND_STATUS.NO_COMMANDS
                End If
                '
                If _RT.Number = 31 Then
                    ' RT address 31 is the 1553 broadcast address, so a message to it is addressed
                    ' to all RTs.
                    _Type = RX_MESSAGE_TYPE.BC_TO_ALL
                Else
                    _Type = RX_MESSAGE_TYPE.BC_TO_RT
                End If

                ' The driver value is cast straight onto the enum, so the two must keep matching
                ' numbers.
                _RxStatusResponse = CType(Message.status_info, STATUS_RESPONSE)

                ' Data words are rebuilt from empty on each refresh, so the collection length
                ' follows dataword_count. The driver keeps each word in its own field, which is
                ' why a Select maps the index to a field. Any count above 32 adds nothing past
                ' index 31.
                _DataWords.RemoveAll()
                Dim n As Integer
                For n = 0 To Message.dataword_count - 1
                    Select Case n
                        Case 0
                            _DataWords.Add(ExtractDataWord(Message.dataword0, n))
                        Case 1
                            _DataWords.Add(ExtractDataWord(Message.dataword1, n))
                        Case 2
                            _DataWords.Add(ExtractDataWord(Message.dataword2, n))
                        Case 3
                            _DataWords.Add(ExtractDataWord(Message.dataword3, n))
                        Case 4
                            _DataWords.Add(ExtractDataWord(Message.dataword4, n))
                        Case 5
                            _DataWords.Add(ExtractDataWord(Message.dataword5, n))
                        Case 6
                            _DataWords.Add(ExtractDataWord(Message.dataword6, n))
                        Case 7
                            _DataWords.Add(ExtractDataWord(Message.dataword7, n))
                        Case 8
                            _DataWords.Add(ExtractDataWord(Message.dataword8, n))
                        Case 9
                            _DataWords.Add(ExtractDataWord(Message.dataword9, n))
                        Case 10
                            _DataWords.Add(ExtractDataWord(Message.dataword10, n))
                        Case 11
                            _DataWords.Add(ExtractDataWord(Message.dataword11, n))
                        Case 12
                            _DataWords.Add(ExtractDataWord(Message.dataword12, n))
                        Case 13
                            _DataWords.Add(ExtractDataWord(Message.dataword13, n))
                        Case 14
                            _DataWords.Add(ExtractDataWord(Message.dataword14, n))
                        Case 15
                            _DataWords.Add(ExtractDataWord(Message.dataword15, n))
                        Case 16
                            _DataWords.Add(ExtractDataWord(Message.dataword16, n))
                        Case 17
                            _DataWords.Add(ExtractDataWord(Message.dataword17, n))
                        Case 18
                            _DataWords.Add(ExtractDataWord(Message.dataword18, n))
                        Case 19
                            _DataWords.Add(ExtractDataWord(Message.dataword19, n))
                        Case 20
                            _DataWords.Add(ExtractDataWord(Message.dataword20, n))
                        Case 21
                            _DataWords.Add(ExtractDataWord(Message.dataword21, n))
                        Case 22
                            _DataWords.Add(ExtractDataWord(Message.dataword22, n))
                        Case 23
                            _DataWords.Add(ExtractDataWord(Message.dataword23, n))
                        Case 24
                            _DataWords.Add(ExtractDataWord(Message.dataword24, n))
                        Case 25
                            _DataWords.Add(ExtractDataWord(Message.dataword25, n))
                        Case 26
                            _DataWords.Add(ExtractDataWord(Message.dataword26, n))
                        Case 27
                            _DataWords.Add(ExtractDataWord(Message.dataword27, n))
                        Case 28
                            _DataWords.Add(ExtractDataWord(Message.dataword28, n))
                        Case 29
                            _DataWords.Add(ExtractDataWord(Message.dataword29, n))
                        Case 30
                            _DataWords.Add(ExtractDataWord(Message.dataword30, n))
                        Case 31
                            _DataWords.Add(ExtractDataWord(Message.dataword31, n))
                    End Select
                Next n
                '
                _CommandWord = ExtractCommandWord(Message.command)
                '
                'status not valid for BC messages
                If _RxStatusResponse = STATUS_RESPONSE.PRESENT Then
                    ' A status word exists only when an RT answered; otherwise it is cleared so
                    ' that Serialise leaves it out.
                    _StatusWord = ExtractStatusWord(Message.status)
                Else
                    _StatusWord = Nothing
                End If
                '
                ExtractMessageStatus(Message.message_status, _Parity, _ManchesterError, _Bus)

                ' Data items are decoded only once at least one message has been received.
                If _MsgCount > 0 Then
                    'refresh data items
                    RefreshDataItems()
                End If

                ' Restores the refresh flag only if this call switched it on.
                If StartedHere Then _HW.RefreshEnabled = False
            End If

        End Sub

        ''' <summary>
        ''' Writes one RX element indented by params.Indent tabs. It has optional N, T (three
        ''' decimals) and C attributes, and its children are indented one tab deeper.
        ''' </summary>
        Public Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams)

            xml.Append(vbTab, params.Indent)
            xml.Append("<RX")

            If params.IncludeMessageNo Then _
                xml.AppendFormat(" N='{0}'", params.MessageNo)
            If params.IncludeTime Then _
                xml.AppendFormat(" T='{0}'", Format(params.Time, "0.000"))
            If params.IncludeChannelNo Then _
                xml.AppendFormat(" C='{0}'", _RT._Channel.Number)

            ' With no messages received, the element closes at once with F='NO_DATA', and no word
            ' children follow.
            If _MsgCount = 0 Then
                xml.Append(" F='NO_DATA'/>")
                xml.Append(vbCrLf)
                Exit Sub
            End If

            xml.AppendFormat(" B='{0}'", _Bus.ToString)
            xml.AppendFormat(" F='{0}'", _Type.ToString)

            If params.IncludeCount Then _
                xml.AppendFormat(" O='{0}'", _MsgCount)
            ' Parity and Manchester attributes are written only for faulty words, so normal
            ' records stay short.
            If _Parity = PARITY.BAD Then _
                xml.Append(" P='BAD'")
            If _ManchesterError Then _
                xml.Append(" E='1'")

            ' The name appears only when package definitions are requested and a name has been
            ' set.
            If params.IncludePackageDef And Not _Name = "" Then xml.Append(" Name='" & _Name & "'")

            xml.Append(">")
            xml.Append(vbCrLf)

            'command word
            xml.Append(vbTab, params.Indent + 1)
            ' Child order is command word, data words, status word, then data items.
            _CommandWord.Serialise(xml)
            xml.Append(vbCrLf)

            'datawords
            _DataWords.Serialise(xml, params.Indent + 1)

            If Not _StatusWord Is Nothing Then
                xml.Append(vbTab, params.Indent + 1)
                _StatusWord.Serialise(xml)
                xml.Append(vbCrLf)
            End If

            'dataitems
            If params.IncludePackageDef Then
                ' Data items are written only with package definitions, matching the Name
                ' attribute rule above.
                _DataItems.Serialise(xml, params.Indent + 1)
            End If

            xml.Append(vbTab, params.Indent)
            xml.Append("</RX>")
            xml.Append(vbCrLf)

        End Sub

        ''' <summary>
        ''' For example, subaddress 5 named "Nav" gives "05 Nav", and an unnamed one gives "05".
        ''' </summary>
        Public Overrides Function ToString() As String
            If _Name = "" Then
                Return (Format(_SubAddress, "00"))
            Else
                Return (Format(_SubAddress, "00") & " " & _Name)
            End If
        End Function

#End Region

#Region "PrivateMethods"

        Private Function SetLogging(ByVal Logging As Boolean) As Integer

            ' While idle the function ends here and returns the Integer default, 0, so Logged
            ' still accepts the value.
            If _HW.State = HW_STATE.IDLE Then Exit Function

            'define a filter covering the rt and the sa
            '--------------------------------------------------------------------------

            Dim nRet As Integer

            ' The filter is keyed on this RT address and subaddress only.
            Dim Message As New DorbeRen.HW_DLLS.SOAR.AF_1553Msg_Receive_Mod
            Message.rt = _RT.Number
            Message.subaddress = _SubAddress

            nRet = DorbeRen.HW_DLLS.SOAR.WAF_1553BMLogFilterMessage_Receive(_HW.GetActiveHandle(False), _RT._Channel.Number, _
                             Message, Logging)

            ' A nonzero driver code is passed back; success falls through and returns 0.
            If nRet <> 0 Then
                Return nRet
            End If

        End Function

        ''' <summary>
        ''' For each data item whose word index exists, builds its raw value. Only when that raw
        ''' value differs from the last one does it re-run the decode and trigger check, so
        ''' unchanged words cost no conversion.
        ''' </summary>
        Private Sub RefreshDataItems()

            Dim nRet As Integer

            Dim d As System.Convert
            Dim DataItem As DataItem
            For Each DataItem In _DataItems

                'check that dataword number exists
                If DataItem.WordNumber < _DataWords.Count And _MsgCount > 0 Then

                    'new message since last time ?
                    Dim Raw As Long
                    ' The item's own word becomes the high 16 bits and the next word the low 16
                    ' bits. For example, 0x1234 and 0x5678 give 0x12345678. If the item sits on
                    ' the last received word, the low half is 0.
                    If DataItem.DoubleWord Then
                        Dim Word1, Word2 As Long
                        Word1 = d.ToInt32(_DataWords(DataItem.WordNumber).Raw)
                        If DataItem.WordNumber + 1 < _DataWords.Count Then
                            Word2 = d.ToInt32(_DataWords(DataItem.WordNumber + 1).Raw)
                        Else
                            Word2 = 0
                        End If
                        Word1 = Word1 << 16
                        Raw = Word2 Or Word1
                    Else
                        Raw = d.ToInt32(_DataWords(DataItem.WordNumber).Raw)
                    End If

                    ' An unchanged raw value keeps the existing display text and skips the
                    ' triggers.
                    If Raw <> DataItem._Value._Raw Then

                        'update value
                        DataItem._Value._Raw = Raw

                        With DataItem

                            'decode raw data word into a displayable value
                            '--------------------------------------------------------------
                            Dim Conversion As HW_DLLS.CONVERT.CV_CONVERSION

                            ' The item's scaling and formatting settings are copied into the
                            ' driver's conversion structure.
                            Conversion.msb_pos = CInt(.MSBPos)
                            Conversion.length = CInt(.Length)
                            Conversion.msb_weight = CSng(.MSBWeight)
                            Conversion.sign_pos = CInt(.SignPos)
                            Conversion.enum_text = CStr(.EnumText)
                            Conversion.precision = CInt(.Precision)
                            Conversion.positive = CStr(.PositivePrefix)
                            Conversion.negative = CStr(.NegativePrefix)

                            With DataItem._Value
                                'To save updates rebuilding displayvalue, only rebuild when given a new value  
                                nRet = DorbeRen.HW_DLLS.CONVERT.WCV_Decode(CInt(DataItem.ConversionType), Conversion, ._DisplayValue, Raw)
                                ' A nonzero decode result replaces the display text with
                                ' "!ERROR!".
                                If nRet <> 0 Then
                                    DataItem._Value._DisplayValue = "!ERROR!"
                                End If
                            End With

                            'check for threshold crossed, but only if logging
                            If _HW.LoggingEnabled Then
                                ' Triggers are checked only while hardware logging is on, triggers
                                ' are enabled and at least one exists; the message receive time is
                                ' passed along with the value.
                                If DataItem.TriggersEnabled Then
                                    If DataItem.Triggers.Count > 0 Then _
                                        DataItem.CheckTriggers(DataItem._Value._Value, _ReceivedAt, _HW)
                                End If
                            End If

                        End With
                    End If
                Else
                    'no data word data
                    DataItem._Value._Raw = 0
                    ' An item that points past the received words is blanked, so it shows no stale
                    ' value.
                    DataItem._Value._Value = 0
                    DataItem._Value._DisplayValue = ""
                End If
            Next

        End Sub

#End Region

        ''' <summary>
        ''' Writes a message element only when IsModified. The order is attributes, logged, comment,
        ''' datawords, then dataitems, and LoadXML reads them back by tag name.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

            With xmlwr

                If IsModified Then

                    .WriteStartElement("message")
                    .WriteAttributeString("subaddress", CStr(_SubAddress))
                    .WriteAttributeString("name", _Name)
                    .WriteAttributeString("filtered", CStr(_Filtered))
                    If _Logged Then _
                        .WriteElementString("logged", CStr(_Logged))
                    If _Comment <> "" Then _
                        .WriteElementString("comment", _Comment)

                    'datawords
                    If _DataWords.DataWordNamesAreSet Then
                        .WriteStartElement("datawords")
                        Dim n As Integer
                        ' All 32 word slots are scanned, and only named ones are written. Each
                        ' carries its index so LoadXML can return the name to the same slot.
                        For n = 0 To 31
                            If _DataWords.WordName(n) <> "" Then
                                .WriteStartElement("dataword")
                                .WriteAttributeString("number", CStr(n))
                                .WriteAttributeString("name", _DataWords.WordName(n))
                                .WriteEndElement()
                            End If
                        Next n
                        .WriteEndElement()
                    End If

                    'dataitems
                    If _DataItems.Count > 0 Then
                        .WriteStartElement("dataitems")
                        Dim DataItem As DataItem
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
        ''' Expects the reader on a message start element. After the attributes it reads child
        ''' elements until it reaches a node whose local name is message again, which is the closing
        ''' tag.
        ''' </summary>
        Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

            Dim DataItem As DataItem

            With xmlrd

                _Name = .GetAttribute("name")

                ' A missing filtered attribute leaves the current value in place.
                If .GetAttribute("filtered") <> "" Then _
                    _Filtered = CBool(.GetAttribute("filtered"))

                ' An empty message element has no children, so nothing more is read.
                If Not .IsEmptyElement And .IsStartElement() Then
                    Dim Tag As String
                    .Read()
                    While Not .LocalName = "message"
                        Tag = .LocalName
                        Select Case Tag
                            Case "logged"
                                ' Sets the field directly, bypassing SetLogging, so the driver
                                ' filter is not changed here.
                                _Logged = CBool(.ReadString())

                            Case "comment"
                                _Comment = .ReadString()

                            Case "datawords"
                                'reading datawords in this way maintains endian compatibility
                                'when storing in xml
                                If Not .IsEmptyElement And .IsStartElement() Then
                                    .Read()
                                    ' The inner loops likewise stop on the closing datawords or
                                    ' dataitems tag; the Read at the end of the outer loop then
                                    ' moves past it.
                                    While Not .LocalName = "datawords"
                                        Dim sTag As String = .LocalName
                                        Select Case sTag
                                            Case "dataword"
                                                Dim n As Integer = CInt(.GetAttribute("number"))
                                                _DataWords.WordName(n) = .GetAttribute("name")
                                        End Select
                                        .Read()
                                    End While
                                End If

                            Case "dataitems"
                                If Not .IsEmptyElement And .IsStartElement() Then
                                    .Read()
                                    While Not .LocalName = "dataitems"
                                        Dim sTag As String = .LocalName
                                        Select Case sTag
                                            Case "dataitem"
                                                ' Each data item is added by name, and the reader is
                                                ' handed to DataItem.LoadXML to read that item's own
                                                ' contents.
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

    End Class
End Namespace
