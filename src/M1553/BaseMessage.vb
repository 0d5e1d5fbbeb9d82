Imports System.Xml
Imports System.ComponentModel
Imports DorbeRen.HW_DLLS

Namespace M1553

    ''' <summary>
    ''' Base for RxMessage, TxMessage and ModeMessage. Subclasses supply IsModified and the XML load
    ''' and save.
    ''' </summary>
    Public MustInherit Class BaseMessage
        Implements IMessage

        'In M1553, an actual data transfer is conisdered to be a "message". This consists
        'of a COMMAND WORD, followed by either STATUS/RESPONSE WORD, or DATA WORDS (depending
        'on the type of message).

        'Rather annoyingly, the other major bus protocols in Zeus use the term "message"
        'differently - to represent a whole group of data items using
        'one associated bit of data. For example, "Left Circuit Breaker" will be contained within
        'the "Power" message, which communicates this information along with other information.

#Region " Class Declarations "

        Protected _HW As HW
        Friend _RT As RT                                                'Average needed for Message and ModeMessage
        Protected _SubAddress As Integer                                'Ditto
        Protected _Name As String                                       'Average needed for Message and ModeMessage
        Protected _Refreshable As Boolean                               'Average needed for Message and ModeMessage
        Protected _Logged As Boolean                                    'Average needed for Message and ModeMessage (not ModeMessage yet,
        'because we have yet to implement the mode code/message data logging
        'user interface)

        'Variables used for counting messages
        Protected _Age As Long                                          'Average needed for Message and ModeMessage
        Protected _MsgCount As Long                                     'Ditto
        Protected _LastInterval As Long                                 'Ditto
        Protected _ReceivedAt As Long                                   'Ditto

        'Variables just for modecodes
        Protected _Bus As BUS_HALF                                      'Not used by received modecodes

        'Variables used for command, status and data words
        Protected _Parity As PARITY
        Protected _ManchesterError As Boolean                           'Just for modecodes and messages
        Protected _CommandStatus As MESSAGE_COMMAND_STATUS = MESSAGE_COMMAND_STATUS.NO_COMMANDS 'Just for modecodes
        Protected _DataItems As New DataItemCollection(Me)              'Just for messages
        Protected _DataWords As DataWordCollection                      'Average needed for Message and ModeMessage

        Protected _Comment As String                                    'Average needed for Message and ModeMessage
        Protected _Value As DataSource
        Protected _Filtered As Boolean = False

#End Region

#Region " Class Properties "

        Public Property Filtered() As Boolean
            Get
                Return _Filtered
            End Get
            Set(ByVal Value As Boolean)
                _Filtered = Value
            End Set
        End Property

        Public ReadOnly Property Value() As DataSource
            Get
                Value = _Value
            End Get
        End Property

        ''' <summary>
        ''' A subclass other than these three gets MESSAGE_TYPE's default value.
        ''' </summary>
        Public ReadOnly Property [MessageType]() As MESSAGE_TYPE
            'What type of 1553 message are we dealing with?
            Get
                If TypeOf Me Is RxMessage Then
                    MessageType = MESSAGE_TYPE.RX
                ElseIf TypeOf Me Is TxMessage Then
                    MessageType = MESSAGE_TYPE.TX
                ElseIf TypeOf Me Is ModeMessage Then
                    MessageType = MESSAGE_TYPE.MODE
                End If
            End Get
        End Property

        <CategoryAttribute("Message")> _
        Public ReadOnly Property [RT]() As RT
            Get
                [RT] = _RT
            End Get
        End Property

        <CategoryAttribute("Message")> _
        Public ReadOnly Property [SubAddress]() As Integer
            Get
                SubAddress = _SubAddress
            End Get
        End Property

        <CategoryAttribute("General")> _
        Public Property [Name]() As String Implements IMessage.Name
            Get
                ' For mode messages the stored _Name is ignored and the name comes from the
                ' ModeCode member name with underscores turned into spaces, so A_B reads "A B".
                If TypeOf (Me) Is ModeMessage Then
                    Name = CType(Me, ModeMessage).ModeCode.ToString().Replace("_", " ")
                Else
                    Name = _Name
                End If
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        <CategoryAttribute("General")> _
        Public Property [Comment]() As String
            'Comment should be added to data downsizing
            Get
                Return _Comment
            End Get
            Set(ByVal Value As String)
                _Comment = Value
            End Set
        End Property

        ''' <summary>
        ''' The base class always reads False and ignores writes, so Copy takes False from any
        ''' source that doesn't override this.
        ''' </summary>
        <CategoryAttribute("Message")> _
        Public Overridable Property [Logged]() As Boolean
            'See later comment - all ModeMessages have to be logged at the
            'moment
            Get
                [Logged] = False
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property

        <CategoryAttribute("General")> _
        Public Property [Refreshable]() As Boolean Implements IMessage.Refreshable
            Get
                Return _Refreshable
            End Get
            Set(ByVal value As Boolean)
                ' This only ever sets the RT's flag. Setting false leaves the RT flag as it was.
                _Refreshable = value
                If value = True Then
                    _RT.Refreshable = True
                End If
            End Set
        End Property

        <CategoryAttribute("Counters")> _
        Public ReadOnly Property [Age]() As Long Implements IMessage.Age
            Get
                [Age] = _Age
            End Get
        End Property

        <CategoryAttribute("Counters")> _
        Public ReadOnly Property [MsgCount]() As Long Implements IMessage.MsgCount
            Get
                [MsgCount] = _MsgCount
            End Get
        End Property

        <CategoryAttribute("Counters")> _
        Public ReadOnly Property [LastInterval]() As Long Implements IMessage.LastInterval
            Get
                [LastInterval] = _LastInterval
            End Get
        End Property

        <CategoryAttribute("Counters")> _
        Public ReadOnly Property [ReceivedAt]() As Long Implements IMessage.ReceivedAt
            Get
                [ReceivedAt] = _ReceivedAt
            End Get
        End Property

        Public ReadOnly Property [BusType]() As BUS_TYPE Implements IMessage.BusType
            Get
                BusType = BUS_TYPE.M1553
            End Get
        End Property

        <CategoryAttribute("Message")> _
        Public ReadOnly Property [Bus]() As BUS_HALF
            Get
                [Bus] = _Bus
            End Get
        End Property

        <CategoryAttribute("Message")> _
        Public ReadOnly Property [CommandStatus]() As MESSAGE_COMMAND_STATUS
            Get
                [CommandStatus] = _CommandStatus
            End Get
        End Property

        <CategoryAttribute("Message")> _
        Public ReadOnly Property [Parity]() As PARITY Implements IMessage.Parity
            Get
                [Parity] = _Parity
            End Get
        End Property

        <CategoryAttribute("Message")> _
        Public ReadOnly Property [ManchesterError]() As Boolean
            Get
                [ManchesterError] = _ManchesterError
            End Get
        End Property

        'DataItems
        <Browsable(False)> _
        Public Property DataItems() As DataItemCollection
            Get
                DataItems = _DataItems
            End Get
            Set(ByVal Value As DataItemCollection)
                _DataItems = Value
            End Set
        End Property
        <Browsable(False)> _
        Default Public ReadOnly Property Item(ByVal Index As Integer) As DataItem
            Get
                ' Any failure, such as a bad index or key, gives Nothing, so callers must check
                ' for it.
                Try
                    Item = _DataItems(Index)
                Catch e As System.Exception
                    Item = Nothing
                End Try
            End Get
        End Property
        <Browsable(False)> _
        Default Public ReadOnly Property Item(ByVal ID As String) As DataItem
            Get
                Try
                    Item = _DataItems(ID)
                Catch e As System.Exception
                    Item = Nothing
                End Try
            End Get
        End Property

        'DataWords
        <Browsable(False)> _
        Public ReadOnly Property [DataWords]() As DataWordCollection
            Get
                DataWords = _DataWords
            End Get
        End Property
        <Browsable(False)> _
        Public ReadOnly Property [DataWords](ByVal Index As Integer) As DataWord
            Get
                Try
                    DataWords = _DataWords(Index)
                Catch e As System.Exception
                    DataWords = Nothing
                End Try
            End Get
        End Property

#End Region

#Region " Declarations "
        Public MustOverride ReadOnly Property [IsModified]() As Boolean
#End Region

#Region " Methods "

        ''' <summary>
        ''' Also clears CommandStatus and resets every data item.
        ''' </summary>
        Public Sub ResetCounters() Implements IMessage.ResetCounters
            'Reset the message count variables
            _Age = 0
            _MsgCount = 0
            _LastInterval = 0
            _ReceivedAt = 0
            _CommandStatus = M1553.MESSAGE_COMMAND_STATUS.NO_COMMANDS

            'We must also pass this down to the DataItems
            _DataItems.Reset()
        End Sub

        ''' <summary>
        ''' Counters, comment and word names are left as they are.
        ''' </summary>
        Public Sub Reinitialise() Implements IMessage.Reinitialise

            'Clear the name and data items
            _Name = ""
            _Logged = False
            _DataItems.Clear()
        End Sub

        Public Overridable Sub Refresh() Implements IMessage.Refresh
            'Refresh the tx message being emulated
        End Sub

        Public Overridable Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams) Implements IMessage.Serialise
            'Serialise the message into XML
        End Sub

        Public Sub ResetTriggers() Implements IMessage.ResetTriggers
            'Reset all modified data item triggers
            Dim di As DataItem
            For Each di In _DataItems
                di.ResetTriggers()
            Next
        End Sub

        Friend MustOverride Sub SaveXML(ByRef xmlwr As XmlTextWriter)

        Friend MustOverride Sub LoadXML(ByRef xmlrd As XmlTextReader)

        ''' <summary>
        ''' A return of 0 means either that no word is named or that only word 0 is. For example,
        ''' names {"A", "", "B", ""} give 2.
        ''' </summary>
        Public Function GetLastDefinedWordIndex() As Integer
            'Finds last defined word and returns its index (or 0 if none defined)
            Dim i As Integer
            For i = _DataWords.WordNames.Length - 1 To 0 Step -1
                If _DataWords.WordNames(i) <> "" Then
                    Return i
                End If
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Data items are appended to any that already exist. The target's word-name array must be
        ''' at least as long as the source's. Counters are not copied.
        ''' </summary>
        Public Sub Copy(ByVal Source As BaseMessage)
            'Replace all of the current values with those templated on another message
            With Source
                Me._Name = .Name
                Me._Logged = .Logged
                Me._Comment = .Comment

                'Copy word names (if any)
                Dim i As Integer
                For i = 0 To .DataWords.WordNames.Length - 1
                    Me._DataWords.WordNames(i) = .DataWords.WordNames(i)
                Next

                'Need to create all of the data items
                Dim dio As DataItem
                Dim di As DataItem
                For Each di In .DataItems
                    dio = Me._DataItems.Add("")
                    dio.Copy(di)
                Next
            End With
        End Sub

        Public Overrides Function ToString() As String Implements IMessage.ToString
            ToString = Nothing
        End Function

        ''' <summary>
        ''' Bit 3 (8) means bad parity, bit 4 (16) a Manchester error and bit 5 (32) bus B. For
        ''' example, 40 gives bad parity on bus B with no Manchester error.
        ''' </summary>
        Protected Sub ExtractMessageStatus(ByVal message_status As Short, ByRef Parity As PARITY, ByRef ManchesterError As Boolean, ByRef Bus As BUS_HALF)
            If (message_status And 8) Then
                Parity = PARITY.BAD
            Else
                Parity = PARITY.GOOD
            End If
            If (message_status And 16) Then
                ManchesterError = True
            Else
                ManchesterError = False
            End If
            If (message_status And 32) Then
                Bus = BUS_HALF.B
            Else
                Bus = BUS_HALF.A
            End If
        End Sub

        Friend Function ExtractStatusWord(ByVal status As HW_DLLS.SOAR.AF_1553StatusWord) As M1553.StatusWord
            Dim tx_status As New M1553.StatusWord()
            With tx_status
                ._Clear = status.clear
                ._RT = status.rt
                ._BroadcastReceived = status.broadcast_received
                ._Busy = status.busy
                ._DBCAcceptance = status.dbc_acceptance
                ._Instrumentation = status.instrumentation
                ._MessageError = status.message_error
                ._Reserved1 = status.reserved1
                ._Reserved2 = status.reserved2
                ._Reserved3 = status.reserved3
                ._ServiceRequest = status.service_request
                ._SubSystemFlag = status.subsystem_flag
                ._TerminalFlag = status.terminal_flag
                ._Raw = status.raw

                ' This uses the same status bits as ExtractMessageStatus: 16 for a Manchester
                ' error and 8 for bad parity.
                If status.status And 16 Then
                    ._ManchesterError = True
                Else
                    ._ManchesterError = False
                End If

                If status.status And 8 Then
                    ._Parity = PARITY.BAD
                Else
                    ._Parity = PARITY.GOOD
                End If
            End With
            Return tx_status
        End Function

        Friend Function ExtractCommandWord(ByVal command As HW_DLLS.SOAR.AF_1553CommandWord) As M1553.CommandWord
            Dim tx_command As New M1553.CommandWord
            With tx_command
                ._DataWordCount = command.dataword_count
                ._RTNumber = command.rt
                ._SubAddress = command.subaddress
                ' A true txrx flag maps to TX flow.
                If command.txrx = True Then
                    ._Flow = FLOW_TYPE.TX
                Else
                    ._Flow = FLOW_TYPE.RX
                End If
                ._Raw = command.raw

                If command.status And 16 Then
                    ._ManchesterError = True
                Else
                    ._ManchesterError = False
                End If

                If command.status And 8 Then
                    ._Parity = PARITY.BAD
                Else
                    ._Parity = PARITY.GOOD
                End If
            End With
            Return tx_command
        End Function

        Friend Function ExtractDataWord(ByVal Data As HW_DLLS.SOAR.AF_1553DataWord, ByVal WordNumber As Integer) As M1553.DataWord
            'Creates a message DataWord object using the data in Data, then returns the object
            Dim tx_data As New M1553.DataWord(Me)
            With tx_data
                ._WordNumber = WordNumber
                ._Raw = Data.word

                If Data.status And 16 Then
                    ._ManchesterError = True
                Else
                    ._ManchesterError = False
                End If

                If Data.status And 8 Then
                    ._Parity = PARITY.BAD
                Else
                    ._Parity = PARITY.GOOD
                End If
            End With
            ExtractDataWord = tx_data
        End Function

        Friend Function GetDefaultMessageName() As String
            If TypeOf Me Is RxMessage Then
                Return "Rx Message"
            ElseIf TypeOf Me Is TxMessage Then
                Return "Tx Message"
            ElseIf TypeOf Me Is ModeMessage Then
                ' Unlike Name, this is upper-cased. Subclasses other than these three get Nothing.
                Return Replace(CType(Me, ModeMessage).ModeCode.ToString(), "_", " ").ToUpper()
            End If
        End Function

#End Region

    End Class

End Namespace
