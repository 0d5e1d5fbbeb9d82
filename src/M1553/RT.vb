' Models one numbered terminal on a channel. It owns receive, transmit and mode message
' collections, per-bus counters and summary statuses, and, except for number 31, emulation
' settings with a status word and a collection of sets. Refresh pulls the latest per-terminal
' counters from the hardware library and derives response, command and error statuses against the
' channel's thresholds. It then refreshes each message unless only terminal information is asked
' for. Emulation setters push changes to hardware only while the channel allows emulation and a
' test is running; otherwise they just record the value. SaveXML writes only non-default settings,
' and LoadXML reads them back into an instance the constructor has already filled with the message
' entries it looks up by index.
Imports DorbeRen.HW_DLLS

Namespace M1553
Public Class RT
    ''' <summary>
    ''' Taken from the channel in the constructor; every hardware call and state check in this class
    ''' goes through it.
    ''' </summary>
    Protected _HW As HW
    Friend _Channel As Channel
    Private _Number As Integer
    Private _Name As String
    Private _Refreshable As Boolean
    Private _RxMessageCollection As RxMessageCollection
    Private _TxMessageCollection As TxMessageCollection
    Private _ModeMessageCollection As ModeMessageCollection
    ''' <summary>
    ''' These four summary statuses keep their starting values until Refresh derives them, and
    ''' ResetCounters puts them back to the same values.
    ''' </summary>
    Private _ResponseStatus As RT_RESPONSE_STATUS = RT_RESPONSE_STATUS.BUS_AB_NOT_RESPONDING
    Private _BusACommandStatus As RT_COMMAND_STATUS = RT_COMMAND_STATUS.NO_COMMANDS
    Private _BusBCommandStatus As RT_COMMAND_STATUS = RT_COMMAND_STATUS.NO_COMMANDS
    Private _ErrorStatus As RT_ERROR_STATUS = RT_ERROR_STATUS.NO_ERRORS
    ''' <summary>
    ''' Filled field by field by Refresh through the Friend fields of BusInformation, and exposed
    ''' read-only through BusInfo.
    ''' </summary>
    Protected _BusAInfo As New BusInformation
    Protected _BusBInfo As New BusInformation
    ' Emulation ----------------------------------------------------
    Private _Emulated As Boolean = False
    ''' <summary>
    ''' A_AND_B is the default: IsModified, SaveXML and Reinitialise all treat it as the unmodified
    ''' value.
    ''' </summary>
    Private _EmulatedBusHalf As EMULATED_BUS_HALF = EMULATED_BUS_HALF.A_AND_B
    ''' <summary>
    ''' Stays Nothing for terminal number 31, because the constructor skips building it for that
    ''' number.
    ''' </summary>
    Private _EmulatedStatusWord As RTEmulator.StatusWord
    Private _EmulatedSetCollection As RTEmulator.SetCollection
    ''' <summary>
    ''' 30 is the default value that IsModified, SaveXML and Reinitialise compare against or
    ''' restore.
    ''' </summary>
    Private _EmulatedWrapAroundSA As Integer = 30
    Private _EmulatedWillAcceptDBC As Boolean = False

    Private _Comment As String

    ''' <summary>
    ''' Builds the three message collections, passing this terminal and the refreshable flag to
    ''' each. LoadXML and Copy later index these collections, so they must exist before either runs.
    ''' </summary>
    Friend Sub New(ByRef Channel As Channel, ByVal RTNumber As Integer, Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False)
        _HW = Channel._HW
        _Channel = Channel
        _Number = RTNumber
        _Name = Name
        _Refreshable = Refreshable
        _RxMessageCollection = New RxMessageCollection(Me, Refreshable)
        _TxMessageCollection = New TxMessageCollection(Me, Refreshable)
        _ModeMessageCollection = New ModeMessageCollection(Me, Refreshable)
        ' Number 31 gets no emulator objects. The Emulated setter exits early for 31, and Copy,
        ' IsModified and SaveXML test these fields for Nothing before using them.
        If _Number <> 31 Then
            _EmulatedStatusWord = New RTEmulator.StatusWord(Me)
            _EmulatedSetCollection = New RTEmulator.SetCollection(Me)
        End If
    End Sub

    ''' <summary>
    ''' Applies one logging flag to every message of all three kinds. Nothing at terminal level
    ''' records the choice, so messages added later keep their own setting.
    ''' </summary>
    Public Sub SetLogging(ByVal Logging As Boolean)
        For Each RxMessage As RxMessage In _RxMessageCollection
            RxMessage.Logged = Logging
        Next
        For Each TxMessage As TxMessage In _TxMessageCollection
            TxMessage.Logged = Logging
        Next
        For Each ModeMessage As ModeMessage In _ModeMessageCollection
            ModeMessage.Logged = Logging
        Next
    End Sub

#Region "Properties -----------------------------------------------------------"
    <System.ComponentModel.Category("General")> _
    Public ReadOnly Property Channel() As Channel
        Get
            Return _Channel
        End Get
    End Property

    <System.ComponentModel.Category("General")> _
    Public ReadOnly Property Number() As Integer
        Get
            Return _Number
        End Get
    End Property

    <System.ComponentModel.Category("General")> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ' for display tree filter facility
    Private _Filtered As Boolean = False
    Public Property Filtered() As Boolean
        Get
            Return _Filtered
        End Get
        Set(ByVal Value As Boolean)
            _Filtered = Value
        End Set
    End Property

    <System.ComponentModel.Category("General")> _
    Public Property Refreshable() As Boolean
        Get
            Return _Refreshable
        End Get
        Set(ByVal value As Boolean)
            _Refreshable = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    ReadOnly Property RxMessages() As RxMessageCollection
        Get
            Return _RxMessageCollection
        End Get
    End Property

    ''' <summary>
    ''' Default property, so indexing the terminal directly, as rt(i), returns receive message i.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Default ReadOnly Property Item(ByVal Index As Integer) As RxMessage
        Get
            Return _RxMessageCollection(Index)
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    ReadOnly Property TxMessages() As TxMessageCollection
        Get
            Return _TxMessageCollection
        End Get
    End Property

    ''' <summary>
    ''' Overload by index, reaching a single transmit message without going through the collection
    ''' property.
    ''' </summary>
    ReadOnly Property TxMessages(ByVal Index As Integer) As TxMessage
        Get
            Return _TxMessageCollection(Index)
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    ReadOnly Property ModeMessages() As ModeMessageCollection
        Get
            Return _ModeMessageCollection
        End Get
    End Property

    ReadOnly Property ModeMessages(ByVal Index As MODE_CODES) As ModeMessage
        Get
            Return _ModeMessageCollection(Index)
        End Get
    End Property
    ' Summary counts ------------------------------------------------------------------
    <System.ComponentModel.Category("Status")> _
    ReadOnly Property ResponseStatus() As RT_RESPONSE_STATUS
        Get
            Return _ResponseStatus
        End Get
    End Property

    <System.ComponentModel.Category("Status")> _
    ReadOnly Property BusACommandStatus() As RT_COMMAND_STATUS
        Get
            Return _BusACommandStatus
        End Get
    End Property

    <System.ComponentModel.Category("Status")> _
    ReadOnly Property BusBCommandStatus() As RT_COMMAND_STATUS
        Get
            Return _BusBCommandStatus
        End Get
    End Property

    <System.ComponentModel.Category("Status")> _
    ReadOnly Property ErrorStatus() As RT_ERROR_STATUS
        Get
            Return _ErrorStatus
        End Get
    End Property

    ''' <summary>
    ''' Any value other than BUS_HALF.A returns the bus B block.
    ''' </summary>
    ReadOnly Property BusInfo(ByVal Bus As BUS_HALF) As BusInformation
        Get
            If Bus = BUS_HALF.A Then
                Return _BusAInfo
            Else
                Return _BusBInfo
            End If
        End Get
    End Property

    ' Emulation ------------------------------------------------------------------------
    <System.ComponentModel.Category("Emulation")> _
    Public Property Emulated() As Boolean
        Get
            Return _Emulated
        End Get
        Set(ByVal Value As Boolean)
            ' Terminal 31 has no emulator, so a request for it is ignored silently and the flag
            ' stays False.
            If _Number = 31 Then Exit Property
            ' Hardware is only touched during a running test with emulation allowed; in any other
            ' state the flag is just stored, to be used later. Both operands of And are evaluated.
            If _Channel.AllowRTEmulation And _HW.State = HW_STATE.TEST_RUNNING Then
                Dim RetVal As Integer
                If Value = True Then
                    ' The stored bus half picks which of the two enable flags is passed. For
                    ' example, B sends False for bus A and True for bus B.
                    Select Case _EmulatedBusHalf
                        Case EMULATED_BUS_HALF.A
                            RetVal = SOAR.WAF_1553RTEnable(_HW.GetActiveHandle(True), _Channel.Number, _Number, True, False)
                        Case EMULATED_BUS_HALF.B
                            RetVal = SOAR.WAF_1553RTEnable(_HW.GetActiveHandle(True), _Channel.Number, _Number, False, True)
                        Case EMULATED_BUS_HALF.A_AND_B
                            RetVal = SOAR.WAF_1553RTEnable(_HW.GetActiveHandle(True), _Channel.Number, _Number, True, True)
                    End Select
                Else
                    ' Turning emulation off passes False for both buses, whatever bus half is
                    ' stored.
                    RetVal = SOAR.WAF_1553RTEnable(_HW.GetActiveHandle(True), _Channel.Number, _Number, False, False)
                End If
                ' A non-zero return leaves the flag unchanged, so the property keeps matching what
                ' the hardware last accepted. The error code itself is discarded.
                If RetVal = 0 Then
                    _Emulated = Value
                End If
            Else
                _Emulated = Value
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Emulation")> _
    Public Property EmulatedBusHalf() As EMULATED_BUS_HALF
        Get
            Return _EmulatedBusHalf
        End Get
        Set(ByVal Value As EMULATED_BUS_HALF)
            ' Hardware is reprogrammed only when this terminal is already emulated in a running
            ' test. Otherwise the new half is just stored and applied the next time Emulated is
            ' set True.
            If _Channel.AllowRTEmulation And _Emulated And _
              _HW.State = HW_STATE.TEST_RUNNING Then
                Dim RetVal As Integer
                Select Case Value
                    Case EMULATED_BUS_HALF.A
                        RetVal = SOAR.WAF_1553RTEnable(_HW.GetActiveHandle(True), _Channel.Number, _Number, True, False)
                    Case EMULATED_BUS_HALF.B
                        RetVal = SOAR.WAF_1553RTEnable(_HW.GetActiveHandle(True), _Channel.Number, _Number, False, True)
                    Case EMULATED_BUS_HALF.A_AND_B
                        RetVal = SOAR.WAF_1553RTEnable(_HW.GetActiveHandle(True), _Channel.Number, _Number, True, True)
                End Select
                ' On a failed call the property exits before storing, so the old bus half is kept.
                If RetVal <> 0 Then
                    Exit Property
                End If
            End If
            _EmulatedBusHalf = Value
        End Set
    End Property

    <System.ComponentModel.Category("Emulation")> _
    ReadOnly Property EmulatedStatusWord() As RTEmulator.StatusWord
        Get
            Return _EmulatedStatusWord
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    ReadOnly Property EmulationSets() As RTEmulator.SetCollection
        Get
            Return _EmulatedSetCollection
        End Get
    End Property

    ReadOnly Property EmulationSet(ByVal Index As Integer) As RTEmulator.Set
        Get
            Return _EmulatedSetCollection(Index)
        End Get
    End Property

    <System.ComponentModel.Category("Emulation")> _
    Public Property EmulatedWrapAroundSA() As Integer
        Get
            Return _EmulatedWrapAroundSA
        End Get
        Set(ByVal Value As Integer)
            ' Both emulation parameters go through SetParams together. If the hardware rejects
            ' them, neither field changes and the returned code is discarded.
            SetParams(Value, _EmulatedWillAcceptDBC)
        End Set
    End Property

    <System.ComponentModel.Category("Emulation")> _
    Public Property EmulatedWillAcceptDBC() As Boolean
        Get
            Return _EmulatedWillAcceptDBC
        End Get
        Set(ByVal Value As Boolean)
            SetParams(_EmulatedWrapAroundSA, Value)
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    ReadOnly Property ActiveEmulationSet() As RTEmulator.Set
        Get
            Dim TempSet As RTEmulator.Set
            ' Returns the first set marked Active, or Nothing if no set is active.
            For Each TempSet In _EmulatedSetCollection
                If TempSet.Active Then Return TempSet
            Next
            Return Nothing
        End Get
    End Property

    <System.ComponentModel.Category("General")> _
    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal value As String)
            _Comment = value
        End Set
    End Property

    ''' <summary>
    ''' True if any terminal-level setting differs from its default or any message reports itself
    ''' modified. SaveXML uses this to skip terminals with nothing worth saving.
    ''' </summary>
    Public ReadOnly Property IsModified() As Boolean
        Get
            ' AndAlso binds tighter than Or, so each Nothing test guards only its own member. For
            ' terminal 31 the two emulator terms are False instead of failing.
            If _Name <> "" Or _Comment <> "" Or _Emulated = True Or _
             _EmulatedBusHalf <> EMULATED_BUS_HALF.A_AND_B Or _
             _EmulatedWrapAroundSA <> 30 Or _
             _EmulatedWillAcceptDBC = True Or _
             (Not (_EmulatedStatusWord Is Nothing)) AndAlso (Not _EmulatedStatusWord.Clear) Or _
             (Not (_EmulatedSetCollection Is Nothing)) AndAlso _EmulatedSetCollection.Count > 0 Then
                Return True
            End If
            ' Messages are checked only after every terminal-level setting matched its default,
            ' and the check stops at the first modified one.
            For Each RxMessage As RxMessage In _RxMessageCollection
                If RxMessage.IsModified Then Return True
            Next
            For Each TxMessage As TxMessage In _TxMessageCollection
                If TxMessage.IsModified Then Return True
            Next
            For Each ModeMessage As ModeMessage In _ModeMessageCollection
                If ModeMessage.IsModified Then Return True
            Next
            Return False
        End Get
    End Property
#End Region

#Region "Methods  -------------------------------------------------------------"

    ''' <summary>
    ''' Per-bus counters and ages, all written by the enclosing terminal's Refresh through the
    ''' Friend fields. Outside callers only see read-only properties.
    ''' </summary>
    Public Class BusInformation
        Friend _RxCommandWordCount As Long
        Friend _TxCommandWordCount As Long
        Friend _RxCommandWordAge As Long
        Friend _TxCommandWordAge As Long
        Friend _ClearStatusResponseCount As Long
        Friend _ClearStatusResponseAge As Long
        Friend _ErrorStatusResponseCount As Long
        Friend _ErrorStatusResponseAge As Long

        <System.ComponentModel.Category("Counts")> _
        ReadOnly Property RxCommandWordCount() As Long
            Get
                Return _RxCommandWordCount
            End Get
        End Property

        <System.ComponentModel.Category("Counts")> _
        ReadOnly Property TxCommandWordCount() As Long
            Get
                Return _TxCommandWordCount
            End Get
        End Property

        <System.ComponentModel.Category("Ages")> _
        ReadOnly Property RxCommandWordAge() As Long
            Get
                Return _RxCommandWordAge
            End Get
        End Property

        <System.ComponentModel.Category("Ages")> _
        ReadOnly Property TxCommandWordAge() As Long
            Get
                Return _TxCommandWordAge
            End Get
        End Property

        <System.ComponentModel.Category("Counts")> _
        ReadOnly Property ClearStatusResponseCount() As Long
            Get
                Return _ClearStatusResponseCount
            End Get
        End Property

        <System.ComponentModel.Category("Ages")> _
        ReadOnly Property ClearStatusResponseAge() As Long
            Get
                Return _ClearStatusResponseAge
            End Get
        End Property

        <System.ComponentModel.Category("Counts")> _
        ReadOnly Property ErrorStatusResponseCount() As Long
            Get
                Return _ErrorStatusResponseCount
            End Get
        End Property

        <System.ComponentModel.Category("Ages")> _
        ReadOnly Property ErrorStatusResponseAge() As Long
            Get
                Return _ErrorStatusResponseAge
            End Get
        End Property

        ''' <summary>
        ''' Assigning Nothing to a Long stores 0, so this zeroes all eight values.
        ''' </summary>
        Public Sub ResetCounters()
            _RxCommandWordCount = Nothing
            _TxCommandWordCount = Nothing
            _RxCommandWordAge = Nothing
            _TxCommandWordAge = Nothing
            _ClearStatusResponseCount = Nothing
            _ClearStatusResponseAge = Nothing
            _ErrorStatusResponseCount = Nothing
            _ErrorStatusResponseAge = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Reads the latest terminal information from hardware and recomputes the three summary
    ''' statuses. Each message is then refreshed too, unless RTInfoOnly is True.
    ''' </summary>
    Public Sub Refresh(Optional ByVal RTInfoOnly As Boolean = False)
        Dim AutoEnableRefresh As Boolean = False
        ' Does nothing at all when the terminal is not refreshable or the hardware state is IDLE,
        ' so the previous counters and statuses remain.
        If _Refreshable And Not (_HW.State = HW_STATE.IDLE) Then
            ' Refresh is switched on only for the duration of this call when it was off.
            ' AutoEnableRefresh records that, so it is switched back off on both the error exit
            ' and the normal exit.
            If Not _HW.RefreshEnabled Then
                _HW.RefreshEnabled = True
                AutoEnableRefresh = True
            End If
            Dim SOARinfo As SOAR.AF_1553RTInfo
            ' One call fills a single structure holding both buses' counts and ages for this
            ' terminal number on this channel.
            Dim RetVal As Integer = SOAR.WAF_1553BMLatestRTInfo(_HW.GetActiveHandle(False), _Channel.Number, _Number, SOARinfo)
            ' On failure the numeric code is raised as a hardware error, and the method exits
            ' before any counter or status changes.
            If RetVal <> 0 Then
                _HW.RaiseHardwareError(CStr(RetVal))
                If AutoEnableRefresh Then
                    _HW.RefreshEnabled = False
                End If
                Exit Sub
            End If

            ' Counters
            _BusAInfo._RxCommandWordAge = CType(SOARinfo.a_rx_cmd_age, Long)
            _BusAInfo._ClearStatusResponseAge = CType(SOARinfo.a_status_clear_age, Long)
            _BusAInfo._ErrorStatusResponseAge = CType(SOARinfo.a_status_error_age, Long)
            _BusAInfo._TxCommandWordAge = CType(SOARinfo.a_tx_cmd_age, Long)
            _BusAInfo._RxCommandWordCount = CType(SOARinfo.a_rx_cmd_count, Long)
            _BusAInfo._ClearStatusResponseCount = CType(SOARinfo.a_status_clear_count, Long)
            _BusAInfo._ErrorStatusResponseCount = CType(SOARinfo.a_status_error_count, Long)
            _BusAInfo._TxCommandWordCount = CType(SOARinfo.a_tx_cmd_count, Long)

            _BusBInfo._RxCommandWordAge = CType(SOARinfo.b_rx_cmd_age, Long)
            _BusBInfo._ClearStatusResponseAge = CType(SOARinfo.b_status_clear_age, Long)
            _BusBInfo._ErrorStatusResponseAge = CType(SOARinfo.b_status_error_age, Long)
            _BusBInfo._TxCommandWordAge = CType(SOARinfo.b_tx_cmd_age, Long)
            _BusBInfo._RxCommandWordCount = CType(SOARinfo.b_rx_cmd_count, Long)
            _BusBInfo._ClearStatusResponseCount = CType(SOARinfo.b_status_clear_count, Long)
            _BusBInfo._ErrorStatusResponseCount = CType(SOARinfo.b_status_error_count, Long)
            _BusBInfo._TxCommandWordCount = CType(SOARinfo.b_tx_cmd_count, Long)

            ' Calculated data
            Dim ClosestAbStatusAgeBusA As Long = 999999999999999999
            Dim ClosestAbStatusAgeBusB As Long = 999999999999999999

            If _BusAInfo.ClearStatusResponseCount > 0 Then
                If ClosestAbStatusAgeBusA > _BusAInfo.ClearStatusResponseAge Then
                    ClosestAbStatusAgeBusA = _BusAInfo.ClearStatusResponseAge
                End If
            End If
            If _BusAInfo.ErrorStatusResponseCount > 0 Then
                If ClosestAbStatusAgeBusA > _BusAInfo.ErrorStatusResponseAge Then
                    ClosestAbStatusAgeBusA = _BusAInfo.ErrorStatusResponseAge
                End If
            End If
            If _BusBInfo.ClearStatusResponseCount > 0 Then
                If ClosestAbStatusAgeBusB > _BusBInfo.ClearStatusResponseAge Then
                    ClosestAbStatusAgeBusB = _BusBInfo.ClearStatusResponseAge
                End If
            End If
            If _BusBInfo.ErrorStatusResponseCount > 0 Then
                If ClosestAbStatusAgeBusB > _BusBInfo.ErrorStatusResponseAge Then
                    ClosestAbStatusAgeBusB = _BusBInfo.ErrorStatusResponseAge
                End If
            End If
            ' A zero threshold disables the age test; otherwise the most recent response must be
            ' strictly younger than the threshold. Bus A responding sets BUS_B_NOT_RESPONDING as
            ' an interim value that the bus B test below refines.
            If (_BusAInfo._ClearStatusResponseCount + _BusAInfo._ErrorStatusResponseCount) > 0 And _
               (_Channel.StatusResponseThreshold = 0 Or _Channel.StatusResponseThreshold > ClosestAbStatusAgeBusA) Then
                _ResponseStatus = RT_RESPONSE_STATUS.BUS_B_NOT_RESPONDING
            Else
                _ResponseStatus = RT_RESPONSE_STATUS.BUS_AB_NOT_RESPONDING
            End If
            ' Combines with the bus A result: both responding gives BUS_AB_RESPONDING, and only B
            ' responding gives BUS_A_NOT_RESPONDING. If B fails, the value from the bus A step
            ' stands. Example: threshold 1000 with A age 400 and B age 1500 leaves
            ' BUS_B_NOT_RESPONDING.
            If (_BusBInfo._ClearStatusResponseCount + _BusBInfo._ErrorStatusResponseCount) > 0 And _
               (_Channel.StatusResponseThreshold = 0 Or _Channel.StatusResponseThreshold > ClosestAbStatusAgeBusB) Then
                If _ResponseStatus = RT_RESPONSE_STATUS.BUS_B_NOT_RESPONDING Then
                    _ResponseStatus = RT_RESPONSE_STATUS.BUS_AB_RESPONDING
                Else
                    _ResponseStatus = RT_RESPONSE_STATUS.BUS_A_NOT_RESPONDING
                End If
            End If

            ' The same two-step pattern per bus: the receive test sets RX_COMMANDS or NO_COMMANDS,
            ' and a recent transmit then upgrades that to RXTX_COMMANDS or sets TX_COMMANDS. A
            ' zero CommandStatusThreshold counts any past command as recent.
            If _BusAInfo._RxCommandWordCount > 0 And _
               (_Channel.CommandStatusThreshold = 0 Or _Channel.CommandStatusThreshold > _BusAInfo._RxCommandWordAge) Then
                _BusACommandStatus = RT_COMMAND_STATUS.RX_COMMANDS
            Else
                _BusACommandStatus = RT_COMMAND_STATUS.NO_COMMANDS
            End If
            If _BusAInfo._TxCommandWordCount > 0 And _
               (_Channel.CommandStatusThreshold = 0 Or _Channel.CommandStatusThreshold > _BusAInfo._TxCommandWordAge) Then
                If _BusACommandStatus = RT_COMMAND_STATUS.RX_COMMANDS Then
                    _BusACommandStatus = RT_COMMAND_STATUS.RXTX_COMMANDS
                Else
                    _BusACommandStatus = RT_COMMAND_STATUS.TX_COMMANDS
                End If
            End If
            ' Bus B is judged on its own counters and ages; the result does not depend on bus A.
            If _BusBInfo._RxCommandWordCount > 0 And _
               (_Channel.CommandStatusThreshold = 0 Or _Channel.CommandStatusThreshold > _BusBInfo._RxCommandWordAge) Then
                _BusBCommandStatus = RT_COMMAND_STATUS.RX_COMMANDS
            Else
                _BusBCommandStatus = RT_COMMAND_STATUS.NO_COMMANDS
            End If
            If _BusBInfo._TxCommandWordCount > 0 And _
               (_Channel.CommandStatusThreshold = 0 Or _Channel.CommandStatusThreshold > _BusBInfo._TxCommandWordAge) Then
                If _BusBCommandStatus = RT_COMMAND_STATUS.RX_COMMANDS Then
                    _BusBCommandStatus = RT_COMMAND_STATUS.RXTX_COMMANDS
                Else
                    _BusBCommandStatus = RT_COMMAND_STATUS.TX_COMMANDS
                End If
            End If

            ' Error status starts from bus A alone, then bus B upgrades it to BUS_AB_ERRORS or
            ' sets BUS_B_ERRORS. Only error responses with a nonzero count and an age below
            ' ErrorStatusThreshold count, and a zero threshold disables the age test.
            If _BusAInfo._ErrorStatusResponseCount > 0 And _
               (_Channel.ErrorStatusThreshold = 0 Or _Channel.ErrorStatusThreshold > _BusAInfo._ErrorStatusResponseAge) Then
                _ErrorStatus = RT_ERROR_STATUS.BUS_A_ERRORS
            Else
                _ErrorStatus = RT_ERROR_STATUS.NO_ERRORS
            End If
            If _BusBInfo._ErrorStatusResponseCount > 0 And _
               (_Channel.ErrorStatusThreshold = 0 Or _Channel.ErrorStatusThreshold > _BusBInfo._ErrorStatusResponseAge) Then
                If _ErrorStatus = RT_ERROR_STATUS.BUS_A_ERRORS Then
                    _ErrorStatus = RT_ERROR_STATUS.BUS_AB_ERRORS
                Else
                    _ErrorStatus = RT_ERROR_STATUS.BUS_B_ERRORS
                End If
            End If
            ' Messages ------------------------------------------------------------------------------------------------------------------------------------
            If Not RTInfoOnly Then
                For Each RxMessage As RxMessage In _RxMessageCollection
                    RxMessage.Refresh()
                Next
                For Each TxMessage As TxMessage In _TxMessageCollection
                    TxMessage.Refresh()
                Next
                For Each ModeMessage As ModeMessage In _ModeMessageCollection
                    ModeMessage.Refresh()
                Next
            End If
            ' Restores the refresh-disabled state only if this call was the one that enabled it.
            If AutoEnableRefresh Then
                _HW.RefreshEnabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Zeroes every message's counters, puts the summary statuses back to their starting values,
    ''' and zeroes both bus counter blocks. Emulation settings and names are not touched.
    ''' </summary>
    Public Sub ResetCounters()
        For Each RxMessage As RxMessage In _RxMessageCollection
            RxMessage.ResetCounters()
        Next
        For Each TxMessage As TxMessage In _TxMessageCollection
            TxMessage.ResetCounters()
        Next
        For Each ModeMessage As ModeMessage In _ModeMessageCollection
            ModeMessage.ResetCounters()
        Next
        _ResponseStatus = RT_RESPONSE_STATUS.BUS_AB_NOT_RESPONDING
        _BusACommandStatus = RT_COMMAND_STATUS.NO_COMMANDS
        _BusBCommandStatus = RT_COMMAND_STATUS.NO_COMMANDS
        _ErrorStatus = RT_ERROR_STATUS.NO_ERRORS
        _BusAInfo.ResetCounters()
        _BusBInfo.ResetCounters()
    End Sub

    ''' <summary>
    ''' Returns the terminal to its default, unmodified configuration, so that IsModified becomes
    ''' False apart from anything the messages keep. Counters are left alone; ResetCounters handles
    ''' those.
    ''' </summary>
    Public Sub Reinitialise()
        ' No Name
        _Name = ""
        ' No Comment
        _Comment = ""
        For Each RxMessage As RxMessage In _RxMessageCollection
            RxMessage.Reinitialise()
        Next
        For Each TxMessage As TxMessage In _TxMessageCollection
            TxMessage.Reinitialise()
        Next
        For Each ModeMessage As ModeMessage In _ModeMessageCollection
            ModeMessage.Reinitialise()
        Next
        ' Reset Emulation
        _Emulated = False
        _EmulatedBusHalf = EMULATED_BUS_HALF.A_AND_B
        ' Fresh emulator objects are built here rather than cleared, so the previous status word
        ' and sets are dropped. This also happens for number 31.
        _EmulatedStatusWord = New RTEmulator.StatusWord(Me)
        _EmulatedSetCollection = New RTEmulator.SetCollection(Me)
        _EmulatedWrapAroundSA = 30
        _EmulatedWillAcceptDBC = False
    End Sub

    ''' <summary>
    ''' Sends the wrap-around subaddress and DBC acceptance to hardware during a running test with
    ''' emulation allowed. A non-zero code is returned and both fields stay unchanged. On success,
    ''' or when no hardware call is made, both fields are stored and the function returns the
    ''' Integer default of 0.
    ''' </summary>
    Public Function SetParams(ByVal WrapAroundSA As Integer, ByVal WillAcceptDBC As Boolean) As Integer
        If _Channel.AllowRTEmulation And _HW.State = HW_STATE.TEST_RUNNING Then
            Dim RetVal As Integer = SOAR.WAF_1553RTParams(_HW.GetActiveHandle(False), _Channel.Number, _Number, WrapAroundSA, WillAcceptDBC)
            If RetVal <> 0 Then Return RetVal
        End If
        _EmulatedWrapAroundSA = WrapAroundSA
        _EmulatedWillAcceptDBC = WillAcceptDBC
    End Function

    ''' <summary>
    ''' Clears all three message collections; the emulation settings, name and comment are kept.
    ''' </summary>
    Public Sub Clear()
        _RxMessageCollection.Clear()
        _TxMessageCollection.Clear()
        _ModeMessageCollection.Clear()
    End Sub

    ''' <summary>
    ''' The number is always two digits. Example: number 5 named "Nav" gives "05 Nav", and with an
    ''' empty name just "05".
    ''' </summary>
    Public Overrides Function ToString() As String
        If _Name = "" Then
            Return Format(_Number, "00")
        End If
        Return (Format(_Number, "00") + " " + _Name)
    End Function

#End Region

#Region "Methods for Emulated Sets"
    ''' <summary>
    ''' Returns the set's non-zero code when activation fails. An index at or above the count makes
    ''' no call, and both that case and success return the Integer default of 0.
    ''' </summary>
    Public Function MakeActiveSet(ByVal Index As Integer) As Integer
        If Index < _EmulatedSetCollection.Count Then
            Dim RetVal As Integer = _EmulatedSetCollection(Index).MakeActive()
            If RetVal <> 0 Then Return RetVal
        End If
    End Function
#End Region

    ''' <summary>
    ''' Copies configuration from another terminal into this one. Emulation sets are appended to the
    ''' existing collection rather than replacing it. Messages are matched by subaddress or mode
    ''' code into entries this terminal already holds.
    ''' </summary>
    Public Sub Copy(ByVal Source As RT)
        With Source
            _Name = .Name
            _Emulated = .Emulated
            _EmulatedBusHalf = .EmulatedBusHalf
            ' The status word is transferred through its raw value, and only when both terminals
            ' have one, so copying to or from number 31 skips it.
            If Not (_EmulatedStatusWord Is Nothing) AndAlso Not (.EmulatedStatusWord Is Nothing) Then
                _EmulatedStatusWord.LoadRawStatusWord(.EmulatedStatusWord.Raw)
            End If
            _EmulatedWrapAroundSA = .EmulatedWrapAroundSA
            _EmulatedWillAcceptDBC = .EmulatedWillAcceptDBC
            _Comment = .Comment
            If Not .EmulationSets Is Nothing And Not _EmulatedSetCollection Is Nothing Then
                For Each EmulationSet As RTEmulator.Set In .EmulationSets
                    Dim NewSet As RTEmulator.Set
                    NewSet = _EmulatedSetCollection.Add("")
                    NewSet.Copy(EmulationSet)
                Next
            End If
            For Each RxMessage As RxMessage In _
              Source.RxMessages
                _RxMessageCollection(RxMessage.SubAddress).Copy(RxMessage)
            Next
            For Each TxMessage As TxMessage In Source.TxMessages
                _TxMessageCollection(TxMessage.SubAddress).Copy(TxMessage)
            Next
            For Each ModeMessage As ModeMessage In Source.ModeMessages
                _ModeMessageCollection(ModeMessage.ModeCode).Copy(ModeMessage)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Writes nothing for an unmodified terminal, so a file only holds terminals that differ from
    ''' defaults. Defaults are omitted element by element, and LoadXML leaves an omitted value as it
    ''' already is.
    ''' </summary>
    Friend Sub SaveXML(ByRef xmlwr As Xml.XmlTextWriter)
        With xmlwr
            If Not IsModified Then Exit Sub
            .WriteStartElement("rt")
            ' The number, name and filtered attributes are always written for a saved terminal.
            ' LoadXML reads name and filtered but not number.
            .WriteAttributeString("number", _Number)
            .WriteAttributeString("name", _Name)
            .WriteAttributeString("filtered", _Filtered)
            If _Emulated Then
                .WriteElementString("emulated", _Emulated)
            End If
            If _EmulatedBusHalf <> EMULATED_BUS_HALF.A_AND_B Then
                .WriteElementString("emulatedbushalf", _EmulatedBusHalf)
            End If
            If _EmulatedWrapAroundSA <> 30 Then
                .WriteElementString("emulatedwraparoundsa", _EmulatedWrapAroundSA)
            End If
            If _EmulatedWillAcceptDBC Then
                .WriteElementString("emulatedwillacceptdbc", _EmulatedWillAcceptDBC)
            End If
            ' The raw status word is written only when an emulator exists and the value differs
            ' from Nothing.
            If Not (_EmulatedStatusWord Is Nothing) AndAlso _EmulatedStatusWord.Raw <> Nothing Then
                .WriteElementString("emulatedstatusword", _EmulatedStatusWord.Raw)
            End If
            If _Comment <> "" Then
                .WriteElementString("comment", _Comment)
            End If
            ' The three message sections are always written, even if empty. Each message's own
            ' SaveXML decides whether to emit anything.
            .WriteStartElement("rxmessages")
            For Each RxMessage As RxMessage In _RxMessageCollection
                RxMessage.SaveXML(xmlwr)
            Next
            .WriteEndElement()
            .WriteStartElement("txmessages")
            For Each TxMessage As TxMessage In _TxMessageCollection
                TxMessage.SaveXML(xmlwr)
            Next
            .WriteEndElement()
            .WriteStartElement("modemessages")
            For Each ModeMessage As ModeMessage In _ModeMessageCollection
                ModeMessage.SaveXML(xmlwr)
            Next
            .WriteEndElement()
            ' The sets element appears only when at least one set exists.
            If Not (_EmulatedSetCollection Is Nothing) Then
                If _EmulatedSetCollection.Count > 0 Then
                    .WriteStartElement("sets")
                    For Each EmulationSet As RTEmulator.Set In _EmulatedSetCollection
                        EmulationSet.SaveXML(xmlwr)
                    Next
                    .WriteEndElement()
                End If
            End If
            .WriteEndElement()
        End With
    End Sub

    ''' <summary>
    ''' Expects the reader on the start of an rt element. It walks child elements until it reaches a
    ''' node named rt again, which is taken as the end tag. Settings not present in the file keep
    ''' their current values, so calling Reinitialise first gives a faithful load.
    ''' </summary>
    Friend Sub LoadXML(ByRef xmlrd As Xml.XmlTextReader)
        Dim TempMessage As BaseMessage
        Dim TempSet As RTEmulator.Set
        With xmlrd
            _Name = .GetAttribute("name")
            If .GetAttribute("filtered") <> "" Then
                _Filtered = CType(.GetAttribute("filtered"), Boolean)
            End If
            ' A self-closing rt element has no children, so the loop is skipped and only the
            ' attributes apply.
            If (Not .IsEmptyElement) And xmlrd.IsStartElement Then
                .Read()
                While .LocalName <> "rt"
                    Select Case .LocalName
                        Case "emulated"
                            ' ReadString returns the element's text and leaves the reader on the
                            ' end tag, which the Read at the bottom of the loop then steps past.
                            _Emulated = CType(xmlrd.ReadString(), Boolean)
                        Case "emulatedbushalf"
                            _EmulatedBusHalf = CType(xmlrd.ReadString(), EMULATED_BUS_HALF)
                        Case "emulatedwraparoundsa"
                            _EmulatedWrapAroundSA = CType(xmlrd.ReadString(), Integer)
                        Case "emulatedwillacceptdbc"
                            _EmulatedWillAcceptDBC = CType(xmlrd.ReadString(), Boolean)
                        Case "emulatedstatusword"
                            ' Assumes an emulator status word exists; files saved from terminal 31
                            ' never contain this element, because SaveXML skips it when the
                            ' emulator is Nothing.
                            _EmulatedStatusWord.LoadRawStatusWord(CType(xmlrd.ReadString(), Integer))
                        Case "comment"
                            _Comment = xmlrd.ReadString()
                        Case "rxmessages"
                            ' Each section uses the same pattern: step inside, handle message
                            ' elements until the section's own end tag, then let the outer Read
                            ' move past it. Other element names are stepped over.
                            If (Not .IsEmptyElement) And xmlrd.IsStartElement Then
                                .Read()
                                While .LocalName <> "rxmessages"
                                    Select Case .LocalName
                                        Case "message"
                                            ' The subaddress attribute picks an existing entry.
                                            ' Loading fills that entry in place rather than adding
                                            ' a new one.
                                            TempMessage = _RxMessageCollection( _
                                                CType(.GetAttribute("subaddress"), Integer) _
                                            )
                                            TempMessage.LoadXML(xmlrd)
                                    End Select
                                    .Read()
                                End While
                            End If
                        Case "txmessages"
                            If (Not .IsEmptyElement) And xmlrd.IsStartElement Then
                                .Read()
                                While .LocalName <> "txmessages"
                                    Select Case .LocalName
                                        Case "message"
                                            TempMessage = _TxMessageCollection( _
                                                            CType(.GetAttribute("subaddress"), Integer) _
                                                     )
                                            TempMessage.LoadXML(xmlrd)
                                    End Select
                                    .Read()
                                End While
                            End If
                        Case "modemessages"
                            If (Not .IsEmptyElement) And xmlrd.IsStartElement Then
                                .Read()
                                While .LocalName <> "modemessages"
                                    Select Case .LocalName
                                        Case "message"
                                            ' Mode messages are located by converting the modecode
                                            ' attribute to MODE_CODES.
                                            TempMessage = _ModeMessageCollection(CType(.GetAttribute("modecode"), MODE_CODES))
                                            TempMessage.LoadXML(xmlrd)
                                    End Select
                                    .Read()
                                End While
                            End If
                        Case "sets"
                            If (Not .IsEmptyElement) And xmlrd.IsStartElement Then
                                .Read()
                                While .LocalName <> "sets"
                                    Select Case .LocalName
                                        Case "set"
                                            ' Each saved set is appended under its saved name, so
                                            ' loading into a terminal that already has sets adds
                                            ' to them.
                                            TempSet = _EmulatedSetCollection.Add( _
                                                .GetAttribute("name") _
                                            )
                                            TempSet.LoadXML(xmlrd)
                                    End Select
                                    .Read()
                                End While
                            End If
                    End Select
                    ' Advances past the element just handled, or its end tag, before the rt
                    ' end-tag check.
                    .Read()
                End While
            End If
        End With
    End Sub

End Class

End Namespace
