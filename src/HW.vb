' Drives one hardware bus-test session. It holds collections of devices, log files and 1553, ARINC
' 429 and ARINC 717 channels, and sequences calls to the hardware library across them. StartTest
' and ReconnectTest act only from IDLE and move to TEST_RUNNING; StopTest, DisconnectTest or a
' hardware error return the session to IDLE. GetActiveHandle picks the handle each call targets,
' switching to the active log file's handle during playback or conversion unless the device handle
' is forced. Logging and manual event marks share an event file that is opened on the first mark
' and closed whenever logging is switched, so its name follows the logging state; results reach
' callers as return codes, where 0 means success, and through the events declared below.
Imports System.IO
Imports Zeus_Data
Public Class HW

#Region "Event Definitions"

  ''' <summary>
  ''' ConvertAction and PlaybackAction are raised only through RaiseActionEvent, which passes its
  ''' Param along.
  ''' </summary>
  Public Delegate Sub ConvertActionEventHandler(ByVal Action As ACTION_EVENT, ByVal Param As Long)
  Public Event ConvertAction As ConvertActionEventHandler

  Public Delegate Sub PlaybackActionEventHandler(ByVal Action As ACTION_EVENT, ByVal Param As Long)
  Public Event PlaybackAction As PlaybackActionEventHandler

  ''' <summary>
  ''' Raised by OnActiveDeviceChanged with this object as sender.
  ''' </summary>
  Public Delegate Sub ActiveDeviceChangedEventHandler(ByRef sender As Object, ByRef activedevice As DorbeRen.DEVICE.Device)
  Public Event ActiveDeviceChanged As ActiveDeviceChangedEventHandler

  ''' <summary>
  ''' Raised by StartLogging and StopLogging only when the logging flag actually changes.
  ''' </summary>
  Public Delegate Sub LoggingActionEventHandler(ByVal Action As ACTION_EVENT)
  Public Event LoggingAction As LoggingActionEventHandler

  ''' <summary>
  ''' Raised by StartTest, ReconnectTest, StopTest, DisconnectTest and RaiseActionEvent.
  ''' </summary>
  Public Delegate Sub TestActionEventHandler(ByVal Action As ACTION_EVENT)
  Public Event TestAction As TestActionEventHandler

  ''' <summary>
  ''' Raised last in RaiseHardwareError, carrying the formatted error text rather than the raw code.
  ''' </summary>
  Public Delegate Sub HardwareErrorEventHandler(ByVal ErrorNo As String)
  Public Event HardwareError As HardwareErrorEventHandler

#End Region

#Region "Member Variables"

  ''' <summary>
  ''' Current session state, Friend so other classes in the assembly can read or set it. StartTest
  ''' and ReconnectTest act only in IDLE; StopTest and DisconnectTest act only in TEST_RUNNING.
  ''' </summary>
  Friend _State As HW_STATE = HW_STATE.IDLE
  ''' <summary>
  ''' Set by RaiseHardwareError, holding hex text when the reported code is numeric.
  ''' </summary>
  Friend _LastErrorText As String = ""
  ''' <summary>
  ''' Changed only after the matching library call succeeds, so it reflects what the hardware
  ''' accepted.
  ''' </summary>
  Private _RefreshEnabled As Boolean = False
  Private _LoggingEnabled As Boolean = False
  Private _LogFileName As String = ""

  ''' <summary>
  ''' OpenEventFile prefixes this folder and a backslash to every event file name.
  ''' </summary>
  Private _EventFileFolder As String = ""
  Private _EventFileName As String = ""
  ''' <summary>
  ''' The stream and writer are both Nothing when no event file is open; MarkEvent treats a Nothing
  ''' writer as the signal to open one.
  ''' </summary>
  Private _EventFile As FileStream = Nothing
  Private _EventFileWriter As StreamWriter = Nothing

  Private _Devices As DorbeRen.DEVICE.DeviceCollection
  Private _LogFiles As DorbeRen.LOGFILE.LogFileCollection
  Private _M1553Channels As DorbeRen.M1553.ChannelCollection
  Private _A429RxChannels As DorbeRen.A429.RxChannelCollection
  Private _A429TxChannels As DorbeRen.A429.TxChannelCollection
  Private _A717RxChannels As DorbeRen.A717.RxChannelCollection
  Private _A717TxChannels As DorbeRen.A717.TxChannelCollection
  ''' <summary>
  ''' Created at field initialisation with this object as owner, so it exists before the constructor
  ''' body runs.
  ''' </summary>
  Private _Package As DorbeRen.Package = New DorbeRen.Package(Me)
  Private _PersistSetValueChangesOnSave As Boolean = True

#End Region

#Region "Properties"

  Public ReadOnly Property LastErrorText() As String
    Get
      Return _LastErrorText
    End Get
  End Property

  Public ReadOnly Property State() As HW_STATE
    Get
      Return _State
    End Get
  End Property

  Public Property RefreshEnabled() As Boolean
    Get
      Return _RefreshEnabled
    End Get
    Set(ByVal Value As Boolean)
      ' Turning refresh on calls WAF_LatestBegin and turning it off calls WAF_LatestEnd. The
      ' handle is not forced, so during playback or conversion these calls target the active log
      ' file. On a nonzero return the flag keeps its old value and no error is raised, so callers
      ' must read the property back to learn the outcome.
      Dim SOARRetVal As Int32

      If Value = True Then
        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_LatestBegin(GetActiveHandle)
      Else
        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_LatestEnd(GetActiveHandle)
      End If

      If SOARRetVal = 0 Then
        _RefreshEnabled = Value
      End If

    End Set
  End Property

  Public Property LoggingEnabled() As Boolean
    Get
      Return _LoggingEnabled
    End Get
    Set(ByVal Value As Boolean)

      ' The flag changes inside StartLogging and StopLogging, and only if their hardware calls
      ' succeed while a test runs. Their return codes are dropped here, and setting the current
      ' value again does nothing.
      If Value = True Then
        StartLogging()
      Else
        StopLogging()
      End If

    End Set
  End Property

  Public ReadOnly Property Devices() As DorbeRen.DEVICE.DeviceCollection
    Get
      Return _Devices
    End Get
  End Property

  ''' <summary>
  ''' Default indexer: hw(i) gives the same result as hw.Devices(i).
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal Index As Integer) As DorbeRen.DEVICE.Device
    Get
      Return _Devices(Index)
    End Get
  End Property

  Public ReadOnly Property ActiveDevice() As DorbeRen.DEVICE.Device
    Get
      ' Returns Nothing instead of dereferencing a missing collection.
      If _Devices IsNot Nothing Then
        Return _Devices.ActiveDevice
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property LogFiles() As DorbeRen.LOGFILE.LogFileCollection
    Get
      Return _LogFiles
    End Get
  End Property

  Public ReadOnly Property LogFiles(ByVal Index) As DorbeRen.LOGFILE.LogFile
    Get
      Return _LogFiles(Index)
    End Get
  End Property

  Public ReadOnly Property ActiveLogFile() As DorbeRen.LOGFILE.LogFile
    Get
      If _LogFiles IsNot Nothing Then
        Return _LogFiles.ActiveLogFile
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property M1553_Channels() As DorbeRen.M1553.ChannelCollection
    Get
      Return _M1553Channels
    End Get
  End Property

  Public ReadOnly Property M1553_Channels(ByVal Index As Integer) As DorbeRen.M1553.Channel
    Get
      Return _M1553Channels(Index)
    End Get
  End Property

  Public ReadOnly Property A429_RxChannels() As DorbeRen.A429.RxChannelCollection
    Get
      Return _A429RxChannels
    End Get
  End Property

  Public ReadOnly Property A429_RxChannels(ByVal Index As Integer) As DorbeRen.A429.RxChannel
    Get
      Return _A429RxChannels(Index)
    End Get
  End Property

  Public ReadOnly Property A429_TxChannels() As DorbeRen.A429.TxChannelCollection
    Get
      Return _A429TxChannels
    End Get
  End Property

  Public ReadOnly Property A429_TxChannels(ByVal Index As Integer) As DorbeRen.A429.TxChannel
    Get
      Return _A429TxChannels(Index)
    End Get
  End Property

  Public ReadOnly Property A717_RxChannels() As DorbeRen.A717.RxChannelCollection
    Get
      Return _A717RxChannels
    End Get
  End Property

  Public ReadOnly Property A717_RxChannels(ByVal Index As Integer) As DorbeRen.A717.RxChannel
    Get
      Return _A717RxChannels(Index)
    End Get
  End Property

  Public ReadOnly Property A717_TxChannels() As DorbeRen.A717.TxChannelCollection
    Get
      Return _A717TxChannels
    End Get
  End Property

  Public ReadOnly Property A717_TxChannels(ByVal Index As Integer) As DorbeRen.A717.TxChannel
    Get
      Return _A717TxChannels(Index)
    End Get
  End Property

  Public Property LogFileName() As String
    Get
      Return _LogFileName
    End Get
    Set(ByVal Value As String)
      _LogFileName = Value
    End Set
  End Property

  Public Property EventFileName() As String
    Get
      Return _EventFileName
    End Get
    Set(ByVal Value As String)
      _EventFileName = Value
    End Set
  End Property

  Public Property EventFileFolder() As String
    Get
      Return _EventFileFolder
    End Get
    Set(ByVal Value As String)
      _EventFileFolder = Value
    End Set
  End Property

  Public ReadOnly Property Package() As DorbeRen.Package
    Get
      Return _Package
    End Get
  End Property

  Public Property PersistSetValueChangesOnSave() As Boolean
    Get
      Return _PersistSetValueChangesOnSave
    End Get
    Set(ByVal Value As Boolean)
      _PersistSetValueChangesOnSave = Value
    End Set
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Each collection is given this object as its owner.
  ''' </summary>
  Public Sub New()

    _Devices = New DorbeRen.DEVICE.DeviceCollection(Me)
    _LogFiles = New DorbeRen.LOGFILE.LogFileCollection(Me)
    _M1553Channels = New DorbeRen.M1553.ChannelCollection(Me)
    _A429RxChannels = New DorbeRen.A429.RxChannelCollection(Me)
    _A429TxChannels = New DorbeRen.A429.TxChannelCollection(Me)
    _A717RxChannels = New DorbeRen.A717.RxChannelCollection(Me)
    _A717TxChannels = New DorbeRen.A717.TxChannelCollection(Me)

  End Sub

#Region "Local Functions"

  ''' <summary>
  ''' Returns 0 on success, -1 if not IDLE, or the first nonzero code. On any failure the state
  ''' stays IDLE and no TestAction is raised, and nothing already sent to earlier channels is
  ''' undone.
  ''' </summary>
  Public Function StartTest() As Int32

    Dim SOARRetVal As Int32 = -1

    If _State <> HW_STATE.IDLE Then Return SOARRetVal

    ' Every channel is disabled first, then only the configured ones are re-enabled, before any
    ' configuration is loaded into them.
    SOARRetVal = EnableChannels()
    If SOARRetVal <> 0 Then Return SOARRetVal

    'Load Sets
    For Each TxChannel As DorbeRen.A429.TxChannel In _A429TxChannels
      SOARRetVal = TxChannel.LoadSets
      If SOARRetVal <> 0 Then Return SOARRetVal
    Next

    For Each RxChannel As DorbeRen.A429.RxChannel In _A429RxChannels
      SOARRetVal = RxChannel.LoadPolicy
      If SOARRetVal <> 0 Then Return SOARRetVal
    Next

    For Each TxChannel As DorbeRen.A717.TxChannel In _A717TxChannels
      SOARRetVal = TxChannel.LoadSets
      If SOARRetVal <> 0 Then Return SOARRetVal
    Next

    For Each RxChannel As DorbeRen.A717.RxChannel In _A717RxChannels
      SOARRetVal = RxChannel.LoadChannel
      If SOARRetVal <> 0 Then Return SOARRetVal
    Next

    ' Its return code is not checked, so a failed extended command does not stop the start.
    SetExtendedCommands()

    ' Each 1553 channel either loads its bus controller or has BC mode explicitly disabled, then
    ' likewise either loads RT emulation or has all RTs disabled.
    For Each Channel As DorbeRen.M1553.Channel In _M1553Channels
      If Channel.AllowBusControl = True Then
        SOARRetVal = Channel.BusController.LoadBusController
      Else
        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_1553BCEnable(GetActiveHandle(True), Channel.Number, False, 0)
      End If
      ' Besides 0, the code -2147483642 is also accepted and the loop continues; any other value
      ' aborts the start.
      If SOARRetVal <> 0 And SOARRetVal <> -2147483642 Then Return SOARRetVal

      If Channel.AllowRTEmulation = True Then
        SOARRetVal = Channel.RTEmulator.LoadRTEmulator
      Else
        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_1553RTDisableAll(GetActiveHandle(True), Channel.Number)
      End If
      If SOARRetVal <> 0 And SOARRetVal <> -2147483642 Then Return SOARRetVal
    Next

    SOARRetVal = _Package.Functions.LoadFunctions
    If SOARRetVal <> 0 Then Return SOARRetVal

    ' Passes the log file name and logging flag, so logging that was switched on while IDLE starts
    ' together with the test.
    SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_StartTest(GetActiveHandle(True), _LogFileName, _LoggingEnabled)
    If SOARRetVal <> 0 Then Return SOARRetVal

    ' Log filters are applied after the hardware test has started.
    If _LoggingEnabled = True Then
      SetupLogging()
    End If

    _State = HW_STATE.TEST_RUNNING

    RaiseEvent TestAction(ACTION_EVENT.STARTED)

    Return SOARRetVal

  End Function

  ''' <summary>
  ''' Returns 0 when not IDLE (StartTest returns -1) and also when the hardware reports nothing to
  ''' reconnect. In that case the state stays IDLE and no event fires, so callers must check State
  ''' to tell the cases apart. No channel configuration is loaded here.
  ''' </summary>
  Public Function ReconnectTest() As Int32

    Dim SOARRetVal As Int32 = 0
    Dim ReconnectStatus As Boolean = False

    If _State <> HW_STATE.IDLE Then Return SOARRetVal

    SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_ReconnectTest(GetActiveHandle(True), ReconnectStatus)
    If SOARRetVal <> 0 Then Return SOARRetVal

    If ReconnectStatus = True Then

      If _LoggingEnabled = True Then
        SetupLogging()
      End If

      _State = HW_STATE.TEST_RUNNING

      RaiseEvent TestAction(ACTION_EVENT.STARTED)

    End If

    Return SOARRetVal

  End Function

  ''' <summary>
  ''' Queries the hardware only while this object is IDLE; in any other state it returns False
  ''' without a call. The query's return code is ignored.
  ''' </summary>
  Public Function TestRunStatus() As Boolean

    Dim TestRunning As Boolean = False

    If _State = HW_STATE.IDLE Then
      DorbeRen.HW_DLLS.SOAR.WAF_TestRunStatus(GetActiveHandle(True), TestRunning)
    End If

    Return TestRunning

  End Function


  ''' <summary>
  ''' Returns -1 when no test is running. With Force set, a failed stop still resets counters, moves
  ''' to IDLE and raises STOPPED, but the failure code is still returned; RaiseHardwareError uses
  ''' this to leave TEST_RUNNING whatever the hardware reports.
  ''' </summary>
  Public Function StopTest(Optional ByVal Force As Boolean = False) As Int32

    Dim SOARRetVal As Int32 = -1

    If _State = HW_STATE.TEST_RUNNING Then
      SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_StopTest(GetActiveHandle(True))

      If SOARRetVal <> 0 And Force = False Then Return SOARRetVal

      ' Counters are cleared after a successful or forced stop and before the state change and
      ' event, so listeners see zeroed counters.
      ResetCounters()

      _State = HW_STATE.IDLE

      RaiseEvent TestAction(ACTION_EVENT.STOPPED)

    End If

    Return SOARRetVal

  End Function

  ''' <summary>
  ''' Follows the same sequence as StopTest using the library's disconnect call but has no force
  ''' option, so a failed disconnect leaves the state at TEST_RUNNING.
  ''' </summary>
  Public Function DisconnectTest() As Int32

    Dim SOARRetVal As Int32 = -1

    If _State = HW_STATE.TEST_RUNNING Then
      SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_DisconnectTest(GetActiveHandle(True))

      If SOARRetVal <> 0 Then Return SOARRetVal

      ResetCounters()

      _State = HW_STATE.IDLE

      RaiseEvent TestAction(ACTION_EVENT.STOPPED)

    End If

    Return SOARRetVal

  End Function

  ''' <summary>
  ''' Pulls fresh values into every channel while any non-IDLE state is active. If latest-value mode
  ''' was off, it is switched on for this pass only and switched off afterwards; if it was already
  ''' on, it is left on. If switching it on fails, Refreshed is still True, so the setter is still
  ''' called with False at the end.
  ''' </summary>
  Public Sub Refresh()

    Dim Refreshed As Boolean = False

    If _State <> HW_STATE.IDLE Then

      If RefreshEnabled = False Then
        RefreshEnabled = True
        Refreshed = True
      End If

      For Each Channel As DorbeRen.M1553.Channel In _M1553Channels
        Channel.Refresh(False)
      Next

      For Each RxChannel As DorbeRen.A429.RxChannel In _A429RxChannels
        RxChannel.Refresh()
      Next

      For Each TxChannel As DorbeRen.A429.TxChannel In _A429TxChannels
        TxChannel.Refresh()
      Next

      For Each RxChannel As DorbeRen.A717.RxChannel In _A717RxChannels
        RxChannel.Refresh()
      Next

      For Each TxChannel As DorbeRen.A717.TxChannel In _A717TxChannels
        TxChannel.Refresh()
      Next

      If Refreshed = True Then
        RefreshEnabled = False
      End If

    End If

  End Sub

  ''' <summary>
  ''' Called by StopTest and DisconnectTest once the hardware has stopped.
  ''' </summary>
  Public Sub ResetCounters()

    For Each Channel As DorbeRen.M1553.Channel In _M1553Channels
      Channel.ResetCounters()
    Next

    For Each RxChannel As DorbeRen.A429.RxChannel In _A429RxChannels
      RxChannel.ResetCounters()
    Next
    For Each TxChannel As DorbeRen.A429.TxChannel In _A429TxChannels
      TxChannel.ResetCounters()
    Next

    For Each RxChannel As DorbeRen.A717.RxChannel In _A717RxChannels
      RxChannel.ResetCounters()
    Next
    For Each TxChannel As DorbeRen.A717.TxChannel In _A717TxChannels
      TxChannel.ResetCounters()
    Next

  End Sub

  ''' <summary>
  ''' Clears the log file name and reinitialises every channel; devices, log files, state and the
  ''' event file are not touched.
  ''' </summary>
  Public Sub Reinitialise()

    _LogFileName = ""

    For Each Channel As DorbeRen.M1553.Channel In _M1553Channels
      Channel.Reinitialise()
    Next

    For Each RxChannel As DorbeRen.A429.RxChannel In _A429RxChannels
      RxChannel.Reinitialise()
    Next

    For Each TxChannel As DorbeRen.A429.TxChannel In _A429TxChannels
      TxChannel.Reinitialise()
    Next

    For Each RxChannel As DorbeRen.A717.RxChannel In _A717RxChannels
      RxChannel.Reinitialise()
    Next

    For Each TxChannel As DorbeRen.A717.TxChannel In _A717TxChannels
      TxChannel.Reinitialise()
    Next

  End Sub

#End Region

  ''' <summary>
  ''' With ForceDeviceHandle, or in any state other than playback or conversion, this returns the
  ''' active device's handle. With no active device, the handle field is set to 99999999 and that
  ''' value is passed on as is. Example: during PLAYBACK_RUNNING, GetActiveHandle() returns the log
  ''' file handle but GetActiveHandle(True) returns the device handle, which is why the test,
  ''' logging and channel-enable calls force it.
  ''' </summary>
  Public Function GetActiveHandle(Optional ByVal ForceDeviceHandle As Boolean = False) As AF_HANDLE

    Dim TempHandle As AF_HANDLE

    TempHandle = Nothing

    If _Devices.ActiveDevice Is Nothing Then
      TempHandle.handle = Convert.ToUInt32(99999999)
    Else
      TempHandle = _Devices.ActiveDevice.Handle
    End If

    If ForceDeviceHandle = True Then
      Return TempHandle
    End If

    Select Case _State

      Case HW_STATE.PLAYBACK_RUNNING
        ' Requires an active log file whenever the state is playback or conversion.
        TempHandle = _LogFiles.ActiveLogFile.Handle

      Case HW_STATE.CONVERSION_RUNNING
        TempHandle = _LogFiles.ActiveLogFile.Handle

    End Select

    Return TempHandle

  End Function

  ''' <summary>
  ''' Sets the hardware log filters on the device handle from each item's Logged flag. On each
  ''' channel it first applies the default filter to the whole channel, then one call per configured
  ''' item overrides it. Per-call codes are stored but not checked, and the function ends without a
  ''' Return, so StartLogging receives 0.
  ''' </summary>
  Public Function SetupLogging() As Int32

    Dim LoggingHandle As AF_HANDLE = GetActiveHandle(True)

    ' These structures are reused across iterations, and only their key fields are rewritten
    ' before each call.
    Dim M1553RTModeCode As New HW_DLLS.SOAR.AF_1553Msg_Mode
    Dim M1553RTRx As HW_DLLS.SOAR.AF_1553Msg_Receive_Mod
    Dim M1553RTTx As HW_DLLS.SOAR.AF_1553Msg_Transmit_Mod
    Dim A429RxWord As New HW_DLLS.SOAR.AF_A429Word
    Dim A717Word As New HW_DLLS.SOAR.AF_A717Word

    Dim SOARRetVal As Int32

    For Each Channel As M1553.Channel In _M1553Channels
      DorbeRen.HW_DLLS.SOAR.WAF_1553BMLogFilterAll(LoggingHandle, Channel.Number, DorbeRen.HW_DLLS.SOAR.AF_LOG.AF_LOG_DEFAULT)

      For Each RT As DorbeRen.M1553.RT In Channel.RTs

        For Each RxMsg As DorbeRen.M1553.RxMessage In RT.RxMessages
          M1553RTRx.rt = RT.Number
          M1553RTRx.subaddress = RxMsg.SubAddress

          SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_1553BMLogFilterMessage_Receive(LoggingHandle, Channel.Number, M1553RTRx, RxMsg.Logged)
        Next

        For Each TxMsg As DorbeRen.M1553.TxMessage In RT.TxMessages
          M1553RTTx.rt = RT.Number
          M1553RTTx.subaddress = TxMsg.SubAddress
          SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_1553BMLogFilterMessage_Transmit(LoggingHandle, Channel.Number, M1553RTTx, TxMsg.Logged)
        Next

        For Each ModeMsg As DorbeRen.M1553.ModeMessage In RT.ModeMessages
          M1553RTModeCode.rt = RT.Number
          M1553RTModeCode.mode_code = ModeMsg.ModeCode
          ' Each mode code is filtered twice, once for each direction value, with the same Logged
          ' flag.
          M1553RTModeCode.direction = True
          SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_1553BMLogFilterMessage_Mode(LoggingHandle, Channel.Number, M1553RTModeCode, ModeMsg.Logged)
          M1553RTModeCode.direction = False
          SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_1553BMLogFilterMessage_Mode(LoggingHandle, Channel.Number, M1553RTModeCode, ModeMsg.Logged)

        Next

      Next

    Next

    For Each Channel As A429.RxChannel In _A429RxChannels
      DorbeRen.HW_DLLS.SOAR.WAF_A429RxLogFilterAll(LoggingHandle, Channel.Number, DorbeRen.HW_DLLS.SOAR.AF_LOG.AF_LOG_DEFAULT)

      For Each Label As DorbeRen.A429.Label In Channel.Labels
        A429RxWord.label = Label.Number
        ' Every label, receive and transmit alike, is filtered with the same fixed sdi value; only
        ' the label number varies.
        A429RxWord.sdi = 4

        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_A429RxLogFilterWord(LoggingHandle, Channel.Number, A429RxWord, Label.Logged)
      Next

    Next

    For Each Channel As A429.TxChannel In _A429TxChannels

      DorbeRen.HW_DLLS.SOAR.WAF_A429TxLogFilterAll(LoggingHandle, Channel.Number, DorbeRen.HW_DLLS.SOAR.AF_LOG.AF_LOG_DEFAULT)

      For Each Label As DorbeRen.A429.Label In Channel.Labels
        ' The receive word structure is reused for transmit labels.
        A429RxWord.label = Label.Number
        A429RxWord.sdi = 4

        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_A429TxLogFilterWord(LoggingHandle, Channel.Number, A429RxWord, Label.Logged)
      Next

    Next

    For Each Channel As A717.RxChannel In _A717RxChannels
      DorbeRen.HW_DLLS.SOAR.WAF_A717RxLogFilterAll(LoggingHandle, Channel.Number, DorbeRen.HW_DLLS.SOAR.AF_LOG.AF_LOG_DEFAULT)

      For Each SubFrame As DorbeRen.A717.SubFrame In Channel.SubFrames

        For Each Word As DorbeRen.A717.Word In SubFrame.Words
          ' Convert.ToUInt16 throws OverflowException for a subframe or word number outside 0 to
          ' 65535.
          A717Word.subframe = Convert.ToUInt16(SubFrame.Number)
          A717Word.index = Convert.ToUInt16(Word.Number)

          SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_A717RxLogFilterWord(LoggingHandle, Channel.Number, A717Word, Word.Logged)
        Next
      Next
    Next

    For Each Channel As A717.TxChannel In _A717TxChannels

      DorbeRen.HW_DLLS.SOAR.WAF_A717TxLogFilterAll(LoggingHandle, Channel.Number, DorbeRen.HW_DLLS.SOAR.AF_LOG.AF_LOG_DEFAULT)

      For Each SubFrame As DorbeRen.A717.SubFrame In Channel.SubFrames

        For Each Word As DorbeRen.A717.Word In SubFrame.Words
          A717Word.subframe = Convert.ToUInt16(SubFrame.Number)
          A717Word.index = Convert.ToUInt16(Word.Number)

          SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_A717TxLogFilterWord(LoggingHandle, Channel.Number, A717Word, Word.Logged)
        Next
      Next
    Next

  End Function

  ''' <summary>
  ''' Snapshots transmit-side values: A429 and A717 Tx channels, plus the 1553 bus controller and RT
  ''' emulator only on channels that allow them. Receive channels are not included.
  ''' RevertToSaveValues walks the same set in the same order.
  ''' </summary>
  Public Sub SaveValues()

    For Each TxChannel As DorbeRen.A429.TxChannel In _A429TxChannels
      TxChannel.SaveValues()
    Next

    For Each TxChannel As DorbeRen.A717.TxChannel In _A717TxChannels
      TxChannel.SaveValues()
    Next

    For Each Channel As DorbeRen.M1553.Channel In _M1553Channels
      If Channel.AllowBusControl Then
        Channel.BusController.SaveValues()
      End If

      If Channel.AllowRTEmulation Then
        Channel.RTEmulator.SaveValues()
      End If
    Next


  End Sub

  Public Sub RevertToSaveValues()

    For Each TxChannel As DorbeRen.A429.TxChannel In _A429TxChannels
      TxChannel.RevertToSaveValues()
    Next

    For Each TxChannel As DorbeRen.A717.TxChannel In _A717TxChannels
      TxChannel.RevertToSaveValues()
    Next

    For Each Channel As DorbeRen.M1553.Channel In _M1553Channels
      If Channel.AllowBusControl Then
        Channel.BusController.RevertToSaveValues()
      End If

      If Channel.AllowRTEmulation Then
        Channel.RTEmulator.RevertToSaveValues()
      End If
    Next


  End Sub

  ''' <summary>
  ''' Applies one value to every channel of all five kinds. The property name differs by kind
  ''' (label, word or command status), but the value is the same.
  ''' </summary>
  Public Sub SetFreshThreshold(ByVal Threshold As Int32)

    For Each Channel As DorbeRen.A429.RxChannel In _A429RxChannels
      Channel.LabelStatusThreshold = Threshold
    Next

    For Each Channel As DorbeRen.A429.TxChannel In _A429TxChannels
      Channel.LabelStatusThreshold = Threshold
    Next

    For Each Channel As DorbeRen.A717.RxChannel In _A717RxChannels
      Channel.WordStatusThreshold = Threshold
    Next

    For Each Channel As DorbeRen.A717.TxChannel In _A717TxChannels
      Channel.WordStatusThreshold = Threshold
    Next

    For Each Channel As DorbeRen.M1553.Channel In _M1553Channels
      Channel.CommandStatusThreshold = Threshold
    Next

  End Sub

  ''' <summary>
  ''' Records a user-marked event with the event type fixed to "Manual", through the Friend overload
  ''' below.
  ''' </summary>
  Public Sub MarkEvent(ByVal Time As Int64, ByVal Description As String, Optional ByVal Image As String = "")

    MarkEvent(Time, "Manual", Description, Image)

  End Sub

  ''' <summary>
  ''' A string whose Val is nonzero is stored as hex text, so "255" becomes "FF"; a string Val reads
  ''' as 0, such as one starting with letters, is stored unchanged. The method then disables
  ''' latest-value mode, force-stops a running test and stops playback. For the user-abort-playback
  ''' warning it returns at that point, leaving the device open and raising no event; otherwise it
  ''' closes the active device and raises HardwareError.
  ''' </summary>
  Friend Sub RaiseHardwareError(ByVal ErrorNo As String)

    If Val(ErrorNo) <> 0 Then
      _LastErrorText = Hex(ErrorNo)
    Else
      _LastErrorText = ErrorNo
    End If


    If _RefreshEnabled = True Then
      RefreshEnabled = False
    End If

    If _State = HW_STATE.TEST_RUNNING Then
      StopTest(True)
    End If

    If _State = HW_STATE.PLAYBACK_RUNNING Then
      _LogFiles.ActiveLogFile.StopPlayback(True)
      ' ErrorNo is compared as a string with the library's error constant.
      If ErrorNo = DorbeRen.HW_DLLS.SOAR.Errors.AF_WRN_USER_ABORT_PLAYBACK Then
        Exit Sub
      End If
    End If

    If _Devices.ActiveDevice IsNot Nothing Then
      _Devices.ActiveDevice.Close(True)
    End If

    RaiseEvent HardwareError(_LastErrorText)

  End Sub

  ''' <summary>
  ''' Routes a notification to the matching event. The TEST case drops Param because TestAction has
  ''' none, and any other type raises nothing.
  ''' </summary>
  Friend Sub RaiseActionEvent(ByVal Type As ACTION_TYPE, ByVal [Event] As ACTION_EVENT, Optional ByVal Param As Integer = 0)

    Select Case Type
      Case ACTION_TYPE.TEST

        RaiseEvent TestAction([Event])

      Case ACTION_TYPE.PLAYBACK

        RaiseEvent PlaybackAction([Event], Param)

      Case ACTION_TYPE.CONVERT

        RaiseEvent ConvertAction([Event], Param)

    End Select

  End Sub

  Friend Sub OnActiveDeviceChanged(ByRef device As DorbeRen.DEVICE.Device)

    RaiseEvent ActiveDeviceChanged(Me, device)

  End Sub

#Region "Private Methods"

  ''' <summary>
  ''' While a test runs, this sets the log filters and tells the hardware to log to _LogFileName; a
  ''' failure returns its code with the flag unchanged. When IDLE, only the flag is set, and
  ''' StartTest later passes it to the hardware. Closing the event file makes the next mark open a
  ''' file named after the log file. Returns 0 otherwise.
  ''' </summary>
  Private Function StartLogging() As Int32

    If _LoggingEnabled = False Then

      If _State = HW_STATE.TEST_RUNNING Then
        Dim SOARRetVal As Int32

        SOARRetVal = SetupLogging()
        If SOARRetVal <> 0 Then Return SOARRetVal

        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_LogControl(GetActiveHandle(True), _LogFileName, True)
        If SOARRetVal <> 0 Then Return SOARRetVal

      End If

      _LoggingEnabled = True

      CloseEventFile()

      RaiseEvent LoggingAction(ACTION_EVENT.STARTED)

    End If

  End Function

  ''' <summary>
  ''' Mirrors StartLogging: it stops hardware logging only while a test runs and keeps the flag on
  ''' if that fails. It also closes the event file, so later marks go to a new timestamped file.
  ''' </summary>
  Private Function StopLogging() As Int32

    If _LoggingEnabled = True Then

      If _State = HW_STATE.TEST_RUNNING Then
        Dim SOARRetVal As Int32

        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_LogControl(GetActiveHandle(True), "", False)
        If SOARRetVal <> 0 Then Return SOARRetVal

      End If

      _LoggingEnabled = False
      CloseEventFile()

      RaiseEvent LoggingAction(ACTION_EVENT.STOPPED)

    End If

  End Function

  ''' <summary>
  ''' Returns 0 or the first failing code other than -2147483642. Each of the five disable loops
  ''' counts channel numbers up from 0 until the library first returns nonzero, so it is not limited
  ''' to configured channels. Example: a device with 1553 channels 0 and 1 gets disable calls for 0,
  ''' 1 and 2, and the nonzero result for 2 ends the loop. The enable loops that follow cover only
  ''' channels in this object's collections.
  ''' </summary>
  Private Function EnableChannels() As Int32

    Dim ChannelCount As Int32
    Dim ChannelEnabled As Int32
    Dim LoggingHandle As AF_HANDLE = GetActiveHandle(True)
    Dim Set_Number As Int32 = 0

    ChannelEnabled = 0
    ChannelCount = 0

    While (ChannelEnabled = 0)
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_1553BMEnable(LoggingHandle, ChannelCount, False)
      ChannelCount = ChannelCount + 1
    End While

    ChannelEnabled = 0
    ChannelCount = 0

    While (ChannelEnabled = 0)
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A429RxEnable(LoggingHandle, ChannelCount, False)
      ChannelCount = ChannelCount + 1
    End While


    ChannelEnabled = 0
    ChannelCount = 0

    While (ChannelEnabled = 0)
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A429TxEnable(LoggingHandle, ChannelCount, False, 0)
      ChannelCount = ChannelCount + 1
    End While


    ChannelEnabled = 0
    ChannelCount = 0

    While (ChannelEnabled = 0)
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A717RxEnable(LoggingHandle, ChannelCount, False)
      ChannelCount = ChannelCount + 1
    End While


    ChannelEnabled = 0
    ChannelCount = 0

    While (ChannelEnabled = 0)
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A717TxEnable(LoggingHandle, ChannelCount, False, 0)
      ChannelCount = ChannelCount + 1
    End While


    For Each Channel As DorbeRen.M1553.Channel In _M1553Channels
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_1553BMEnable(LoggingHandle, Channel.Number, True)
      If ChannelEnabled <> 0 And ChannelEnabled <> -2147483642 Then Return ChannelEnabled
    Next

    For Each Channel As DorbeRen.A429.RxChannel In _A429RxChannels
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A429RxEnable(LoggingHandle, Channel.Number, True)
      If ChannelEnabled <> 0 And ChannelEnabled <> -2147483642 Then Return ChannelEnabled
    Next

    For Each Channel As DorbeRen.A429.TxChannel In _A429TxChannels
      ' A Tx channel with no active set is enabled with set number 0.
      If Channel.ActiveSet Is Nothing Then
        Set_Number = 0
      Else
        Set_Number = Channel.ActiveSet.Number
      End If
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A429TxEnable(LoggingHandle, Channel.Number, True, Set_Number)
      If ChannelEnabled <> 0 And ChannelEnabled <> -2147483642 Then Return ChannelEnabled
    Next

    For Each Channel As DorbeRen.A717.RxChannel In _A717RxChannels
      ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A717RxEnable(LoggingHandle, Channel.Number, True)
      If ChannelEnabled <> 0 And ChannelEnabled <> -2147483642 Then Return ChannelEnabled
    Next

    ' A717 Tx channels follow their own Enabled flag, and a disabled one is sent an explicit
    ' disable.
    For Each Channel As DorbeRen.A717.TxChannel In _A717TxChannels
      If Channel.Enabled = True Then
        ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A717TxEnable(LoggingHandle, Channel.Number, True, 0)
        If ChannelEnabled <> 0 And ChannelEnabled <> -2147483642 Then Return ChannelEnabled
      Else
        ChannelEnabled = DorbeRen.HW_DLLS.SOAR.WAF_A717TxEnable(LoggingHandle, Channel.Number, False, 0)
        If ChannelEnabled <> 0 And ChannelEnabled <> -2147483642 Then Return ChannelEnabled
      End If
    Next

  End Function

  ''' <summary>
  ''' Sends device-specific configuration chosen by the active device's Name; any other name sends
  ''' nothing and returns 0. Each USB command is three bytes whose last byte is 0 or 1, taken from a
  ''' bit of the first 1553 channel's ExtendedProperties. Example: on "USB 429/1553" with
  ''' ExtendedProperties = 2, a listed serial's first command carries 0 and the second command
  ''' carries 1. The first nonzero code is returned.
  ''' </summary>
  Private Function SetExtendedCommands() As Int32

    Dim SOARRetVal As Int32
    Dim CommandBuffer As Byte()
    Dim CommandBuffer2 As Byte()

    Select Case ActiveDevice.Name

      Case "BCDC"

        CommandBuffer = New Byte(2) {}
        CommandBuffer(0) = 240
        CommandBuffer(1) = 240
        ' Only the first 1553 channel's ExtendedProperties is consulted. Bit value 1 selects byte
        ' 1; otherwise, or with no 1553 channel, 0.
        If _M1553Channels.Count > 0 AndAlso (_M1553Channels(0).ExtendedProperties And 1) <> 0 Then
          CommandBuffer(2) = 1
        Else
          CommandBuffer(2) = 0
        End If
        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_USB_WriteLocked(ActiveDevice.Handle, CommandBuffer, 3)
        If SOARRetVal <> 0 Then Return SOARRetVal

      Case "USB 429/1553"

        ' Both commands for this device need at least one 1553 channel; without one, nothing is
        ' sent.
        CommandBuffer2 = New Byte(2) {}

        If _M1553Channels.Count > 0 Then
          ' Only these serial numbers receive the first command, which is sent before the second.
          If ActiveDevice.Serial = "80507001" Or ActiveDevice.Serial = "80507002" Or ActiveDevice.Serial = "093601" Then

            CommandBuffer2(0) = 240
            CommandBuffer2(1) = 240
            If (_M1553Channels(0).ExtendedProperties And 1) <> 0 Then
              CommandBuffer2(2) = 1
            Else
              CommandBuffer2(2) = 0
            End If
            SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_USB_WriteLocked(ActiveDevice.Handle, CommandBuffer2, 3)
            If SOARRetVal <> 0 Then Return SOARRetVal

          End If


          ' The buffer is rewritten in place for the second command, and its last byte comes from
          ' bit value 2 instead of 1.
          CommandBuffer2(0) = 240
          CommandBuffer2(1) = 6
          If (_M1553Channels(0).ExtendedProperties And 2) <> 0 Then
            CommandBuffer2(2) = 1
          Else
            CommandBuffer2(2) = 0
          End If
          SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_USB_WriteLocked(ActiveDevice.Handle, CommandBuffer2, 3)
          If SOARRetVal <> 0 Then Return SOARRetVal
        End If

      Case "USB 429-2/2", "USB A429-2/2"

        'Hispeed override
        Dim RxChannel As DorbeRen.A429.RxChannel
        Dim TxChannel As DorbeRen.A429.TxChannel

        ' High speed is set only where bit value 1 is on; nothing is sent to the other channels.
        For Each RxChannel In _A429RxChannels
          If (RxChannel.ExtendedProperties And 1) <> 0 Then
            SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_EXT_SetARINCRxHiSpeed(ActiveDevice.Handle, RxChannel.Number, 1)
            If SOARRetVal <> 0 Then Return SOARRetVal
          End If
        Next

        For Each TxChannel In _A429TxChannels
          If (TxChannel.ExtendedProperties And 1) <> 0 Then
            SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_EXT_SetARINCTxHiSpeed(ActiveDevice.Handle, TxChannel.Number, 1)
            If SOARRetVal <> 0 Then Return SOARRetVal
          End If
        Next

        ' Sent for every device of this kind, using values held on the device object.
        SOARRetVal = DorbeRen.HW_DLLS.SOAR.WAF_EXT_SetTimerResolution(ActiveDevice.Handle, ActiveDevice.A429_MCP_GRANULARITY, ActiveDevice.A429_TICKDIVIDE)
        If SOARRetVal <> 0 Then Return SOARRetVal


    End Select

    Return SOARRetVal

  End Function

  ''' <summary>
  ''' Appends one comma-separated line, opening the file first if none is open. Example: event
  ''' "Manual", description "Gear down" and no image give the converted time followed by
  ''' ",Manual,Gear down", and an image adds a fourth field. Fields are not quoted, so a comma
  ''' inside a description adds columns. The flush after each line keeps the file current for
  ''' readers, since it is opened with FileShare.Read.
  ''' </summary>
  Friend Sub MarkEvent(ByVal Time As Int64, ByVal [Event] As String, ByVal Description As String, ByVal Image As String)

    Dim EventString As String = ""

    If _EventFileWriter Is Nothing Then
      OpenEventFile()
    End If

    EventString = Helper.ConvertMilliseconds(Time) & "," & [Event] & "," & Description

    If Image <> "" Then
      EventString = EventString & "," & Image
    End If

    _EventFileWriter.WriteLine(EventString)
    _EventFileWriter.Flush()

  End Sub

  ''' <summary>
  ''' With logging on, the name is the log file's name without its folder, with every ".log" removed
  ''' and ".evt" appended, so "C:\data\run1.log" gives "run1.evt". Otherwise it is the package name
  ''' followed by a bracketed yyyyMMddHHmmss timestamp. FileMode.Create overwrites an existing file
  ''' of that name, and the header ends with the column titles that MarkEvent lines follow.
  ''' </summary>
  Private Sub OpenEventFile()

    Dim EventFileName As String

    If _LoggingEnabled = True Then
      Dim FInfo As New IO.FileInfo(_LogFileName)
      EventFileName = FInfo.Name.Replace(".log", "") & ".evt"
    Else
      EventFileName = _Package.Name & " (" & Format(Now, "yyyyMMddHHmmss") & ")" & ".evt"
    End If

    EventFileName = _EventFileFolder & "\" & EventFileName

    _EventFile = New FileStream(EventFileName, FileMode.Create, FileAccess.Write, FileShare.Read)
    _EventFileWriter = New StreamWriter(_EventFile)

    _EventFileWriter.WriteLine("ZEUS Event Log")
    _EventFileWriter.WriteLine(_Package.Name)
    _EventFileWriter.WriteLine("")
    _EventFileWriter.WriteLine("Time,Event,Description,Image")
    _EventFileWriter.Flush()

  End Sub

  ''' <summary>
  ''' Each close is guarded, so it may be called with no file open. Clearing both references makes
  ''' the next MarkEvent open a fresh file.
  ''' </summary>
  Private Sub CloseEventFile()

    If _EventFileWriter IsNot Nothing Then
      _EventFileWriter.Close()
    End If

    If _EventFile IsNot Nothing Then
      _EventFile.Close()
    End If

    _EventFileName = ""

    _EventFile = Nothing
    _EventFileWriter = Nothing

  End Sub

#End Region

#End Region

End Class
