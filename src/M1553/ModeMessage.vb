' Models the 32 mode code messages of one remote terminal. The collection builds one message for
' each mode code value from 0 to 31 when it is created, so a message's list index equals its mode
' code, and it passes logging, refresh, counter and clear calls on to each member. Each
' ModeMessage fixes its direction and data word slot from its mode code. On Refresh it pulls the
' latest capture for that mode code from the SOAR driver, rebuilds its command, status and data
' words, derives its type and command status, and decodes its data items. Serialise writes that
' state as an MC element, while SaveXML and LoadXML keep only the user-set name, comment, flags
' and data items.
Option Explicit On

Imports System.Xml
Imports System.Text

Namespace M1553

    Public Class ModeMessageCollection
        Implements IEnumerable

#Region " Member variables "

        ''' <summary>
        ''' Taken from the RT's channel at construction; Refresh reads its state and refresh flag.
        ''' </summary>
        Private _HW As HW
        Friend _RT As RT
        Private _ArrayList As New ArrayList

#End Region

#Region " Properties "

        Public ReadOnly Property RT() As Object
            Get
                Return _RT
            End Get
        End Property

        Default Public ReadOnly Property Message(ByVal Index As Integer) As ModeMessage
            Get
                ' Gives Nothing for an index at or past Count.
                If Index < _ArrayList.Count Then Return CType(_ArrayList.Item(Index), ModeMessage)
            End Get
        End Property

        Default Public ReadOnly Property Message(ByVal Index As MODE_CODES) As ModeMessage
            Get
                ' Takes a mode code directly; because the list is built in mode code order, the
                ' code's numeric value is its index. Values of 32 or more give Nothing.
                If Index < _ArrayList.Count And Index < 32 Then Return CType(_ArrayList.Item(Index), ModeMessage)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _ArrayList.Count
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Every message shares the channel's mode code subaddress, an empty name and the same
        ''' Refreshable flag.
        ''' </summary>
        Friend Sub New(ByRef RT As RT, Optional ByVal Refreshable As Boolean = False)
            _HW = RT._Channel._HW
            _RT = RT
            For cnt As Integer = 0 To 31
                _ArrayList.Add(New ModeMessage(_RT, RT._Channel.ModeCodeSubAddress, CType(cnt, MODE_CODES), "", Refreshable))
            Next
        End Sub

#End Region

#Region " ModeMessageEnumerator "

        Protected Class ModeMessageEnumerator
            Implements IEnumerator

            Private _Pos As Integer = -1
            Private _Messages As ModeMessageCollection

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Current = _Messages.Message(_Pos)
                End Get
            End Property

            Public Sub New(ByVal Messages As ModeMessageCollection)
                _Messages = Messages
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                If _Pos < _Messages.Count - 1 Then
                    _Pos += 1
                    Return True
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub

        End Class

#End Region

#Region " Methods "

        Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New ModeMessageEnumerator(Me)
        End Function

        ''' <summary>
        ''' Each message's Logged setter sends the filter to the driver while a run is active, two
        ''' calls per message, so one call here can make 64 driver calls.
        ''' </summary>
        Public Sub SetLogging(ByVal Logging As Boolean)
            For Each m As ModeMessage In Me
                m.Logged = Logging
            Next
        End Sub

        ''' <summary>
        ''' Turns the hardware refresh flag on once for the whole pass if it was off, so each
        ''' member's Refresh finds it already on and leaves it alone. The flag is turned off again
        ''' only if this method turned it on. Nothing happens while the hardware is idle.
        ''' </summary>
        Public Sub Refresh()
            Dim RefreshEnabled As Boolean

            If _HW.State <> HW_STATE.IDLE Then
                If _HW.RefreshEnabled = False Then
                    _HW.RefreshEnabled = True
                    RefreshEnabled = True
                End If

                For Each m As ModeMessage In Me
                    m.Refresh()
                Next

                If RefreshEnabled = True Then _HW.RefreshEnabled = False
            End If
        End Sub

        Public Sub ResetCounters()
            For Each m As ModeMessage In Me
                m.ResetCounters()
            Next
        End Sub

        Public Sub Reinitialise()
            For Each m As ModeMessage In Me
                m.Reinitialise()
            Next
        End Sub

        ''' <summary>
        ''' Removes the data items of every message; names and comments stay.
        ''' </summary>
        Public Sub Clear()
            For Each m As ModeMessage In Me
                m.DataItems.Clear()
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return "Mode Codes"
        End Function

#End Region

    End Class

    Public Class ModeMessage
        Inherits BaseMessage

#Region " Member variables "

        ''' <summary>
        ''' Set on each Refresh whose capture matches this subaddress, from the RT address and mode
        ''' code; keeps its default until then.
        ''' </summary>
        Private _Type As MODE_MESSAGE_TYPE
        Private _ModeCode As MODE_CODES
        Private _Flow As FLOW_TYPE = FLOW_TYPE.TX
        Private _CommandWord As CommandWord
        Private _StatusWord As StatusWord

#End Region

#Region " Properties "

        <System.ComponentModel.CategoryAttribute("General")> _
            Public Overrides Property Logged() As Boolean
            Get
                Return _Logged
            End Get
            Set(ByVal Value As Boolean)
                ' The stored flag changes only when the driver accepts the filter for both
                ' directions, or without any driver call while idle; on failure the old value
                ' stays.
                If SetLogging(Value) = 0 Then _Logged = Value
            End Set
        End Property

        <System.ComponentModel.CategoryAttribute("Message")> _
            Public ReadOnly Property Flow() As FLOW_TYPE
            Get
                Return _Flow
            End Get
        End Property

        <System.ComponentModel.CategoryAttribute("Message")> _
            Public ReadOnly Property ModeCode() As MODE_CODES
            Get
                Return _ModeCode
            End Get
        End Property

        <System.ComponentModel.CategoryAttribute("Message")> _
            Public ReadOnly Property Type() As MODE_MESSAGE_TYPE
            Get
                Return _Type
            End Get
        End Property

        <System.ComponentModel.BrowsableAttribute(False)> _
        Public ReadOnly Property CommandWord() As CommandWord
            Get
                Return _CommandWord
            End Get
        End Property

        <System.ComponentModel.BrowsableAttribute(False)> _
        Public ReadOnly Property StatusWord() As StatusWord
            Get
                Return _StatusWord
            End Get
        End Property

        Public Overrides ReadOnly Property IsModified() As Boolean
            Get
                ' Any user-set name, comment or data item makes the message worth saving; SaveXML
                ' writes nothing otherwise.
                Return _Name <> "" Or _Comment <> "" Or _DataItems.Count > 0
            End Get
        End Property

#End Region

#Region " Constructor "

        Friend Sub New(ByRef RT As RT, ByVal SubAddress As Integer, ByVal ModeCode As MODE_CODES, Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False)
            _HW = RT._Channel._HW
            _RT = RT
            _SubAddress = SubAddress
            _ModeCode = ModeCode
            _Name = Name
            _Refreshable = Refreshable
            _Value = New DataSource(Me)

            ' These three codes are marked RX and every other code keeps the TX default; the
            ' command word must be built after this choice because it takes the flow.
            If ModeCode = MODE_CODES.SYNCHRONISE_WITH_DATA Or ModeCode = MODE_CODES.SELECTED_TRANSMITTER_SHUTDOWN Or _
                            ModeCode = MODE_CODES.OVERRIDE_SELECTED_TRANSMITTER_SHUTDOWN Then
                _Flow = FLOW_TYPE.RX
            End If

            _CommandWord = New CommandWord(_Flow)

            ' Only these three codes get a named data word slot, e.g. TRANSMIT_BIT_WORD is named
            ' "TRANSMIT BIT WORD"; every other code gets zero slots.
            If ModeCode = MODE_CODES.SYNCHRONISE_WITH_DATA Or ModeCode = MODE_CODES.TRANSMIT_VECTOR_WORD Or _
                            ModeCode = MODE_CODES.TRANSMIT_BIT_WORD Then
                _DataWords = New DataWordCollection(Me, 1)
                _DataWords.WordName(0) = CType(ModeCode, System.Enum).ToString.Replace("_", " ")
            Else
                _DataWords = New DataWordCollection(Me, 0)
            End If

        End Sub

#End Region

#Region " Methods "
        Public Overrides Sub Refresh()
            Dim RefreshEnabled As Boolean

            ' The channel must exist on the active source: during a test the device's channel
            ' count bounds it, and during playback or conversion the log file's count does, so
            ' channel 2 on a two-channel device stops here.
            Select Case _HW.State
                Case HW_STATE.TEST_RUNNING
                    If _RT.Channel.Number >= _HW.ActiveDevice.M1553ChannelCount Then Exit Sub
                Case HW_STATE.PLAYBACK_RUNNING, HW_STATE.CONVERSION_RUNNING
                    If _RT.Channel.Number >= _HW.ActiveLogFile.M1553ChannelCount Then Exit Sub
                Case HW_STATE.IDLE
                    If _RT.Channel.Number < 0 Then Exit Sub
            End Select

            If _Refreshable = True And _HW.State <> HW_STATE.IDLE Then
                Dim Handle As AF_HANDLE = _HW.GetActiveHandle(False)
                Dim ModeMsg As HW_DLLS.SOAR.AF_1553Msg_Mode

                ' Same set-and-restore as the collection's Refresh: the flag goes off again only
                ' if this call turned it on, including on the error exit below.
                If _HW.RefreshEnabled = False Then
                    _HW.RefreshEnabled = True
                    RefreshEnabled = True
                End If

                With ModeMsg
                    .rt = _RT.Number
                    .mode_code = _ModeCode
                    ' CBool of the flow enum gives the driver's direction flag.
                    .direction = CBool(_Flow)

                    Dim retcode As Integer = HW_DLLS.SOAR.WAF_1553BMLatestMessage_Mode(Handle, _RT._Channel.Number, ModeMsg)
                    ' A return of AF_ERROR_NO_DATA is let through like 0; any other nonzero code is
                    ' raised and the message keeps its previous values.
                    If retcode <> 0 And retcode <> HW_DLLS.SOAR.AF_ERROR.AF_ERROR_NO_DATA Then
                        _HW.RaiseHardwareError(retcode)
                        If RefreshEnabled = True Then _HW.RefreshEnabled = False
                        Exit Sub
                    End If

                    ' These counters are also copied when the driver reported no data.
                    _Age = .age
                    _MsgCount = .count
                    _LastInterval = .last_interval
                    _ReceivedAt = .received_at

                    ' A message counts as commanded when it has been seen at least once and,
                    ' unless the threshold is 0, its age is below the threshold: with a threshold
                    ' of 500, an age of 200 gives COMMANDS and an age of 600 gives NO_COMMANDS.
                    Dim threshold As Integer = _HW.M1553_Channels(_RT._Channel.Number).CommandStatusThreshold
                    If _MsgCount > 0 And (threshold = 0 Or threshold > _Age) Then
                        _CommandStatus = MESSAGE_COMMAND_STATUS.COMMANDS
                    Else
                        _CommandStatus = MESSAGE_COMMAND_STATUS.NO_COMMANDS
                    End If

                    ' Words are rebuilt only when the captured command used this message's
                    ' subaddress; otherwise the previous words stay.
                    If .command.subaddress = _SubAddress Then
                        _DataWords.RemoveAll()

                        ' RT address 31 is handled as broadcast and gets no status word, and mode
                        ' codes above 15 carry a data word: RT 31 with code 17 becomes
                        ' BROADCAST_WITH_DW, while RT 5 with code 2 becomes COMMAND_WITHOUT_DW.
                        If _RT.Number = 31 Then
                            If _ModeCode > 15 Then
                                _Type = MODE_MESSAGE_TYPE.BROADCAST_WITH_DW
                                'Add the data word
                                _DataWords.Add(ExtractDataWord(.dataword, 0))
                            Else
                                _Type = MODE_MESSAGE_TYPE.BROADCAST_WITHOUT_DW
                            End If

                            _StatusWord = Nothing
                        Else
                            If _ModeCode > 15 Then
                                _Type = MODE_MESSAGE_TYPE.COMMAND_WITH_DW
                                'Add the data word
                                _DataWords.Add(ExtractDataWord(.dataword, 0))
                            Else
                                _Type = MODE_MESSAGE_TYPE.COMMAND_WITHOUT_DW
                            End If

                            ' This empty StatusWord only marks that a status word is expected; the
                            ' next steps replace it with the decoded one.
                            _StatusWord = New StatusWord
                        End If

                        _CommandWord = ExtractCommandWord(.command)
                        If _StatusWord IsNot Nothing Then _StatusWord = ExtractStatusWord(.status)
                        ' Parity, Manchester error and bus half are written straight into this
                        ' message's fields.
                        ExtractMessageStatus(.message_status, _Parity, _ManchesterError, _Bus)

                        ' Data items are decoded from the data word list refilled above, so this
                        ' must come after it.
                        If _MsgCount > 0 Then RefreshDataItems()
                    End If
                End With

                If RefreshEnabled = True Then _HW.RefreshEnabled = False
            End If
        End Sub

        ''' <summary>
        ''' Words are written in transfer order: for RX the data word comes before the status word,
        ''' for TX after it. A missing word is skipped, since the indexer gives Nothing for an empty
        ''' list.
        ''' </summary>
        Public Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams)
            xml.Append(ControlChars.Tab, params.Indent)
            xml.Append("<MC")
            If params.IncludeMessageNo Then xml.AppendFormat(" N='{0}'", params.MessageNo)
            If params.IncludeTime Then xml.AppendFormat(" T='{0}'", Format(params.Time, "0.000"))
            If params.IncludeChannelNo Then xml.AppendFormat(" C='{0}'", _RT._Channel.Number)
            ' With no messages seen, the element is closed at once with F='NO_DATA' and carries no
            ' words.
            If _MsgCount = 0 Then
                xml.Append(" F='NO_DATA'/>")
                xml.Append(vbCrLf)
                Exit Sub
            End If
            xml.AppendFormat(" B='{0}'", CType(_Bus, System.Enum).ToString)
            xml.AppendFormat(" F='{0}'", CType(_ModeCode, System.Enum).ToString)
            If params.IncludeCount Then xml.AppendFormat(" O='{0}'", _MsgCount)
            If _Parity = PARITY.BAD Then xml.Append(" P='BAD'")
            If _ManchesterError = True Then xml.Append(" E='1'")
            ' Escaping keeps quotes or angle brackets in the name from breaking the attribute.
            If params.IncludePackageDef AndAlso _Name <> "" Then xml.AppendFormat(" Name='{0}'", System.Security.SecurityElement.Escape(_Name))
            xml.Append(">")
            xml.Append(vbCrLf)

            xml.Append(ControlChars.Tab, params.Indent + 1)
            _CommandWord.Serialise(xml)
            xml.Append(vbCrLf)

            If _Flow = FLOW_TYPE.RX Then
                If _DataWords(0) IsNot Nothing Then
                    xml.Append(ControlChars.Tab, params.Indent + 1)
                    _DataWords(0).Serialise(xml)
                    xml.Append(vbCrLf)
                End If

                If _StatusWord IsNot Nothing Then
                    xml.Append(ControlChars.Tab, params.Indent + 1)
                    _StatusWord.Serialise(xml)
                    xml.Append(vbCrLf)
                End If
            Else
                If _StatusWord IsNot Nothing Then
                    xml.Append(ControlChars.Tab, params.Indent + 1)
                    _StatusWord.Serialise(xml)
                    xml.Append(vbCrLf)
                End If

                If _DataWords(0) IsNot Nothing Then
                    xml.Append(ControlChars.Tab, params.Indent + 1)
                    _DataWords(0).Serialise(xml)
                    xml.Append(vbCrLf)
                End If
            End If

            ' Data item definitions go inside the element only when package definitions are
            ' requested.
            If params.IncludePackageDef Then _DataItems.Serialise(xml, params.Indent + 1)

            xml.Append(ControlChars.Tab, params.Indent)
            xml.Append("</MC>")
            xml.Append(vbCrLf)
        End Sub

        Public Overrides Function ToString() As String
            Return CType(_ModeCode, System.Enum).ToString.Replace("_", " ")
        End Function

#End Region

#Region " Private methods "

        ''' <summary>
        ''' Sets the driver's log filter for this mode code in both directions. Both calls are
        ''' always made and the first nonzero code is returned; when idle or when both succeed, the
        ''' result is 0, since Nothing as Integer is 0.
        ''' </summary>
        Private Function SetLogging(ByVal Logging As Boolean) As Integer
            If _HW.State <> HW_STATE.IDLE Then
                Dim Handle As AF_HANDLE = _HW.GetActiveHandle(False)
                Dim ModeMsg As HW_DLLS.SOAR.AF_1553Msg_Mode
                With ModeMsg
                    .rt = _RT.Number
                    .mode_code = _ModeCode
                    .direction = True
                    Dim retcode As Integer = HW_DLLS.SOAR.WAF_1553BMLogFilterMessage_Mode(Handle, _RT._Channel.Number, ModeMsg, Logging)

                    .direction = False
                    Dim retcode2 As Integer = HW_DLLS.SOAR.WAF_1553BMLogFilterMessage_Mode(Handle, _RT._Channel.Number, ModeMsg, Logging)
                    If retcode = 0 Then retcode = retcode2

                    If retcode <> 0 Then Return retcode
                End With
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Each item follows word 0. If the raw value has not changed, nothing is redone. Otherwise
        ''' the raw value is stored, the item's conversion settings are copied into the driver
        ''' structure and decoded into its display text, which becomes "!ERROR!" on a nonzero
        ''' return. Triggers are checked only when logging is on, the item's triggers are enabled
        ''' and it has at least one. Without a data word, each item is zeroed and its text cleared.
        ''' </summary>
        Private Sub RefreshDataItems()
            Dim retcode As Integer, conv As HW_DLLS.CONVERT.CV_CONVERSION

            For Each d As DataItem In _DataItems
                If _DataWords(0) IsNot Nothing And _MsgCount > 0 Then
                    If _DataWords(0).Raw = d._Value._Raw Then
                        'Value has not changed - don't do anything
                    Else
                        d._Value._Raw = _DataWords(0).Raw
                        conv.msb_pos = CInt(d.MSBPos)
                        conv.length = CInt(d.Length)
                        conv.msb_weight = d.MSBWeight
                        conv.sign_pos = CInt(d.SignPos)
                        conv.enum_text = d.EnumText
                        conv.precision = CInt(d.Precision)
                        conv.positive = d.PositivePrefix
                        conv.negative = d.NegativePrefix
                        ' CLng widens the raw word for the decoder, which writes the decoded text
                        ' straight into the item's display value.
                        retcode = HW_DLLS.CONVERT.WCV_Decode(d.ConversionType, conv, d._Value._DisplayValue, CLng(_DataWords(0).Raw))
                        If retcode <> 0 Then d._Value._DisplayValue = "!ERROR!"

                        If _HW.LoggingEnabled = True Then
                            If d.TriggersEnabled = True Then
                                If d.Triggers.Count > 0 Then
                                    'Check triggers for this item.
                                    d.CheckTriggers(d._Value._Value, _ReceivedAt, _HW)
                                End If
                            End If
                        End If
                    End If
                Else
                    d._Value._Raw = 0
                    d._Value._Value = 0
                    d._Value._DisplayValue = ""
                End If
            Next
        End Sub

        ''' <summary>
        ''' The element holds the mode code number, name and filter flag. The logged and comment
        ''' elements appear only when set, and dataitems only when there are any.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As XmlTextWriter)
            With xmlwr
                If IsModified Then
                    .WriteStartElement("message")
                    .WriteAttributeString("modecode", _ModeCode)
                    .WriteAttributeString("name", _Name)
                    .WriteAttributeString("filtered", _Filtered)
                    If _Logged Then .WriteElementString("logged", _Logged)
                    If _Comment <> "" Then .WriteElementString("comment", _Comment)

                    If _DataItems.Count > 0 Then
                        .WriteStartElement("dataitems")
                        For Each d As DataItem In _DataItems
                            d.SaveXML(xmlwr)
                        Next
                        .WriteEndElement()
                    End If
                    .WriteEndElement()
                End If
            End With
        End Sub

        ''' <summary>
        ''' Expects the reader on the message start element. It reads one node at a time until it
        ''' reaches a node named "message" again, and inside dataitems it loops the same way up to
        ''' the next dataitems node, adding each dataitem by name and letting it read its own
        ''' content. An empty message element reads no children.
        ''' </summary>
        Friend Overrides Sub LoadXML(ByRef xmlrd As XmlTextReader)
            With xmlrd
                _Name = .GetAttribute("name")
                _ModeCode = CType(CInt(.GetAttribute("modecode")), MODE_CODES)
                If .GetAttribute("filtered") <> "" Then _Filtered = CBool(.GetAttribute("filtered"))
                If .IsEmptyElement = False And .IsStartElement Then
                    .Read()
                    Do While Not (.LocalName = "message")
                        Select Case .LocalName
                            Case "logged"
                                ' The text is converted with CBool, so it must read as a Boolean
                                ' value such as True.
                                _Logged = CBool(CType(xmlrd, System.Xml.XmlReader).ReadString)
                            Case "comment"
                                _Comment = CType(xmlrd, System.Xml.XmlReader).ReadString
                            Case "dataitems"
                                If .IsEmptyElement = False And .IsStartElement Then
                                    .Read()
                                    Do While Not (.LocalName = "dataitems")
                                        Select Case .LocalName
                                            Case "dataitem"
                                                Dim i As DataItem = _DataItems.Add(.GetAttribute("name"))
                                                i.LoadXML(xmlrd)
                                        End Select
                                        .Read()
                                    Loop
                                End If
                        End Select
                        .Read()
                    Loop
                End If
            End With
        End Sub

#End Region

    End Class

End Namespace
