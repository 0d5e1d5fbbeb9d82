' Wraps a recorded bus log opened through the SOAR native calls, and uses it three ways: stepping
' through records, timed playback, and conversion to XML on a worker thread. Open gets the native
' handle, the log length and the channel count for each bus. Goto and GetNextMessage move the read
' position and map each decoded record onto message objects owned by the HW instance. Playback and
' both conversions need HW.State to be IDLE. Each one then makes this log active, calls Reset to
' rewind, computes _Duration from StartTime and EndTime, sets HW state and reports progress
' through HW.RaiseActionEvent.
Imports System.ComponentModel
Imports System.Threading
Imports DorbeRen.HW_DLLS
Imports DorbeRen.M1553

Namespace LOGFILE

    Public Class LogFile
        ''' <summary>
        ''' Owner of the channel, RT, label and word objects that decoded records are mapped onto.
        ''' Its State gates every playback and conversion request, and it raises every action event
        ''' this class reports.
        ''' </summary>
        Friend _HW As HW
        Private _Active As Boolean
        ''' <summary>
        ''' Filled by WAF_OpenLogFile and passed to every later SOAR call on this log; Close
        ''' releases it.
        ''' </summary>
        Private _Handle As AF_HANDLE
        Private _FileName As String
        ''' <summary>
        ''' Only Open sets OPEN and only Close sets CLOSED; callers detect a failed Open or Reset by
        ''' finding CLOSED here.
        ''' </summary>
        Private _Status As LOG_STATUS
        Private _Size As Long
        Private _Created As Date
        ''' <summary>
        ''' Log length from WAF_LogfileLength, in the same units as the time fields; CalcDuration
        ''' treats 0 as a log of unknown length.
        ''' </summary>
        Private _Length As Long
        Private _DeviceID As Integer
        ''' <summary>
        ''' Declared WithEvents so _PlaybackTimer_Elapsed handles its ticks; System.Timers.Timer
        ''' raises Elapsed on a thread-pool thread, not on the caller's thread.
        ''' </summary>
        Private WithEvents _PlaybackTimer As Timers.Timer
        ''' <summary>
        ''' Start and end of the range to play or convert; an _EndTime of 0 means no end bound.
        ''' _CurrentTime is moved only by Goto and GetNextMessage.
        ''' </summary>
        Private _StartTime As Long
        Private _CurrentTime As Long
        Private _EndTime As Long
        ''' <summary>
        ''' Computed by CalcDuration when playback or conversion starts, and used as the denominator
        ''' of every progress percentage.
        ''' </summary>
        Private _Duration As Long
        Private _M1553ChannelCount As Integer
        Private _A429RxChannelCount As Integer
        Private _A429TxChannelCount As Integer
        Private _A717RxChannelCount As Integer
        Private _A717TxChannelCount As Integer
        ''' <summary>
        ''' Last percentage reported; a PROGRESS event is raised only when the newly computed value
        ''' differs from it.
        ''' </summary>
        Private _CurPercentage As Integer
        ''' <summary>
        ''' Single record buffer that WAF_GetNextMessage overwrites on every call.
        ''' </summary>
        Private _GNM As SOAR.AF_GNM
        Private _CV_Thread As Threading.Thread
        Private _CV_Params As Integer
        ''' <summary>
        ''' Set by StopConversion on the caller's thread and polled once per loop pass by the worker
        ''' thread.
        ''' </summary>
        Private _CV_Stop As Boolean
        Private _CV_XMLFileName As String
        ''' <summary>
        ''' Step added to _CurrentTime between snapshots in ProcessSample, in log time units.
        ''' </summary>
        Private _SA_SampleRate As Integer
        ''' <summary>
        ''' Log time added on each timer tick, so speed is PB_Rate per PB_Interval. For example, a
        ''' rate of 200 with a 100 ms interval advances the log 200 units every 100 ms of wall time.
        ''' </summary>
        Private _PB_Rate As Integer
        ''' <summary>
        ''' True only from PausePlayback until the next StartPlayback, which then resumes at the
        ''' current position instead of restarting.
        ''' </summary>
        Private _PB_Paused As Boolean

        <CategoryAttribute("General")> _
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal Value As Boolean)
                ' Goes through SetActive, which silently ignores the change when another log is
                ' active and the hardware is not idle.
                SetActive(Value)
            End Set

        End Property

        <CategoryAttribute("General")> _
        Public ReadOnly Property Handle() As AF_HANDLE
            Get
                Return _Handle
            End Get
        End Property

        <CategoryAttribute("General")> _
        Public Property FileName() As String
            Get
                Return _FileName
            End Get
            Set(ByVal Value As String)
                ' The name can change only while the log is closed, so an open handle always
                ' belongs to the file named in _FileName.
                If _Status = LOG_STATUS.CLOSED Then
                    _FileName = Value
                End If
            End Set
        End Property

        <CategoryAttribute("General")> _
        Public ReadOnly Property Status() As LOG_STATUS
            Get
                Return _Status
            End Get
        End Property

        <CategoryAttribute("General")> _
        Public ReadOnly Property Size() As Long
            Get
                Return _Size
            End Get
        End Property

        <CategoryAttribute("General")> _
        Public ReadOnly Property Created() As Date
            Get
                Return _Created
            End Get
        End Property

        <CategoryAttribute("General")> _
        Public ReadOnly Property Length() As Integer
            Get
                Return _Length
            End Get
        End Property

        <CategoryAttribute("General")> _
        Public ReadOnly Property DeviceID() As Integer
            Get
                Return _DeviceID
            End Get
        End Property

        <CategoryAttribute("Playback")> _
        Public ReadOnly Property PB_Paused() As Boolean
            Get
                Return _PB_Paused
            End Get
        End Property

        <CategoryAttribute("Playback")> _
        Public Property PB_Rate() As Integer
            Get
                Return _PB_Rate
            End Get
            Set(ByVal Value As Integer)
                ' Zero and negative rates are ignored, so playback always moves forward.
                If Value > 0 Then
                    _PB_Rate = Value
                End If
            End Set
        End Property

        <CategoryAttribute("Playback")> _
        Public Property PB_Interval() As Integer
            Get
                ' Reads the timer's own interval in milliseconds; a new System.Timers.Timer starts
                ' at 100.
                Return _PlaybackTimer.Interval
            End Get
            Set(ByVal Value As Integer)
                If Value > 0 Then
                    _PlaybackTimer.Interval = Value
                End If
            End Set
        End Property

        <CategoryAttribute("Time")> _
        Public Property StartTime() As Long
            Get
                Return _StartTime
            End Get
            Set(ByVal Value As Long)
                ' Not checked against the log length here; CalcDuration returns 0 when the start
                ' lies beyond the length or the end.
                _StartTime = Value
            End Set
        End Property

        <CategoryAttribute("Time")> _
        Public ReadOnly Property CurrentTime() As Long
            Get
                Return _CurrentTime
            End Get
        End Property

        <CategoryAttribute("Time")> _
        Public Property EndTime() As Long
            Get
                Return _EndTime
            End Get
            Set(ByVal Value As Long)
                ' Zero removes the end bound, and playback, export and sampling then run to the
                ' end of the log.
                _EndTime = Value
            End Set
        End Property

        <CategoryAttribute("Channels")> _
        Public ReadOnly Property M1553ChannelCount() As Integer
            Get
                Return _M1553ChannelCount
            End Get
        End Property

        <CategoryAttribute("Channels")> _
        Public ReadOnly Property A429RxChannelCount() As Integer
            Get
                Return _A429RxChannelCount
            End Get
        End Property

        <CategoryAttribute("Channels")> _
        Public ReadOnly Property A429TxChannelCount() As Integer
            Get
                Return _A429TxChannelCount
            End Get
        End Property

        <CategoryAttribute("Channels")> _
        Public ReadOnly Property A717RxChannelCount() As Integer
            Get
                Return _A717RxChannelCount
            End Get
        End Property

        <CategoryAttribute("Channels")> _
        Public ReadOnly Property A717TxChannelCount() As Integer
            Get
                Return _A717TxChannelCount
            End Get
        End Property

        ''' <summary>
        ''' Does not open the file. The timer is created disabled, so nothing ticks until
        ''' StartPlayback enables it.
        ''' </summary>
        Friend Sub New(ByRef HW As HW, ByVal FileName As String)
            _HW = HW
            _FileName = FileName
            _PlaybackTimer = New Timers.Timer
        End Sub

#Region "LogFile Control Methods"

#Region "Control Methods"
        ''' <summary>
        ''' Opens the native log and reads its metadata. The result is the status after the attempt,
        ''' so failure shows as an unchanged status rather than an error code.
        ''' </summary>
        Public Function Open() As LOG_STATUS
            Dim Ret As Integer
            Dim lngLength As UInteger
            Dim flinfo As IO.FileInfo
            Dim i As Integer
            Dim a717Rx As SOAR.AF_A717RxParams
            Dim a717Tx As SOAR.AF_A717TxParams

            ' An empty name never reaches the native call; a new object therefore stays CLOSED.
            If _FileName = "" Then
                Return _Status
            End If

            Ret = SOAR.WAF_OpenLogFile(_Handle, _FileName)

            ' A nonzero native result leaves the status as it was.
            If Ret <> 0 Then
                Return _Status
            End If

            ' OPEN is set as soon as the native open succeeds; the queries that follow only fill
            ' in metadata.
            _Status = LOG_STATUS.OPEN

            SOAR.WAF_LogfileLength(_Handle, lngLength)
            _Length = System.Convert.ToInt64(lngLength)

            ' Size and Created come from the file system, while _Length comes from the log
            ' contents.
            flinfo = New IO.FileInfo(_FileName)
            _Size = flinfo.Length
            _Created = flinfo.CreationTime

            ' Channel counts for each bus come from the log's property arrays and bound the
            ' configuration loops below.
            SOAR.WAF_PropArraySize(_Handle, "M1553", _M1553ChannelCount)
            SOAR.WAF_PropArraySize(_Handle, "A429Rx", _A429RxChannelCount)
            SOAR.WAF_PropArraySize(_Handle, "A429Tx", _A429TxChannelCount)
            SOAR.WAF_PropArraySize(_Handle, "A717Rx", _A717RxChannelCount)
            SOAR.WAF_PropArraySize(_Handle, "A717Tx", _A717TxChannelCount)

            ' Each A717 receive channel gets zeroed barker codes, word rate 14 and sync_policy
            ' False. These parameters go through the handle from _HW.GetActiveHandle(False), not
            ' through _Handle.
            For i = 0 To _A717RxChannelCount - 1
                a717Rx.barker_code1 = System.Convert.ToUInt16(0)
                a717Rx.barker_code2 = System.Convert.ToUInt16(0)
                a717Rx.barker_code3 = System.Convert.ToUInt16(0)
                a717Rx.barker_code4 = System.Convert.ToUInt16(0)
                a717Rx.word_rate = 14
                a717Rx.sync_policy = False
                SOAR.WAF_A717RxChannelParams(_HW.GetActiveHandle(False), i, a717Rx)

            Next

            ' Each A717 transmit channel gets word rate 14, internal clock and amplitude 77,
            ' applied through the log's own handle.
            For i = 0 To _A717TxChannelCount - 1
                a717Tx.word_rate = 14
                a717Tx.external_clock = False
                a717Tx.amplitude = 77
                SOAR.WAF_A717TxChannelParams(_Handle, i, a717Tx)

            Next


            Return _Status

        End Function

        ''' <summary>
        ''' Releases the native handle and zeroes all metadata, so the properties read as they do
        ''' for an unopened log. FileName, StartTime, EndTime and the playback settings are kept.
        ''' </summary>
        Public Function Close() As LOG_STATUS
            Dim Ret As Integer

            SOAR.WAF_CloseHandle(_Handle)

            If Ret <> 0 Then
                Return _Status
            End If

            _Status = LOG_STATUS.CLOSED
            _Size = 0
            ' Nothing assigned to a Date gives Date.MinValue.
            _Created = Nothing
            _Length = 0
            _DeviceID = 0
            _CurrentTime = 0
            _M1553ChannelCount = 0
            _A429RxChannelCount = 0
            _A429TxChannelCount = 0
            _A717RxChannelCount = 0
            _A717TxChannelCount = 0

            Return _Status

        End Function

        ''' <summary>
        ''' Close followed by Open rewinds the native reader and rereads the metadata. StartPlayback
        ''' and both conversions call it, then check for CLOSED to detect a failed reopen.
        ''' </summary>
        Public Sub Reset()
            Close()
            Open()
        End Sub

#End Region

#Region "Status Methods"
        ''' <summary>
        ''' Seeks the native reader. It returns the native error unchanged and leaves _CurrentTime
        ''' alone on failure. Convert.ToUInt32 throws OverflowException for a negative time or one
        ''' above UInteger.MaxValue.
        ''' </summary>
        Public Function [Goto](ByVal Time As Long) As Integer
            Dim Ret As Integer
            Ret = SOAR.WAF_LogfileGoto(_Handle, System.Convert.ToUInt32(Time))
            If Ret <> 0 Then
                Return Ret
            End If
            _CurrentTime = Time
            Return 0

        End Function

        ''' <summary>
        ''' Reads the next record into _GNM and looks up the existing HW object for it by channel
        ''' and RT/subaddress, mode code, label or subframe/word index. Only malformed 1553 records
        ''' and function steps create new objects. It returns 0 on success, with Message Nothing for
        ''' unrecognised types, the native code on a read failure, and -1 when any lookup or
        ''' constructor raises an error.
        ''' </summary>
        Public Function GetNextMessage(ByRef Message As IMessage) As Integer
            Dim Ret As Integer
            On Error GoTo ErrHandler
            Ret = SOAR.WAF_GetNextMessage(_Handle, _GNM)

            If Ret <> 0 Then
                Message = Nothing
                Return Ret
            End If
            ' The position follows the record's timestamp, so an export loop can compare it
            ' against _EndTime.
            _CurrentTime = System.Convert.ToInt64(_GNM.time_ticks)

            Select Case _GNM.type
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_1553_RX
                    Message = _HW.M1553_Channels(_GNM.channel).RTs(_GNM.ms1553_rt).RxMessages(_GNM.ms1553_sa)
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_1553_TX
                    Message = _HW.M1553_Channels(_GNM.channel).RTs(_GNM.ms1553_rt).TxMessages(_GNM.ms1553_sa)
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_1553_MODE
                    Message = _HW.M1553_Channels(_GNM.channel).RTs(_GNM.ms1553_rt).ModeMessages(_GNM.ms1553_mode_code)
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_A429RX
                    Message = _HW.A429_RxChannels(_GNM.channel).Labels(_GNM.a429.label)
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_A429TX
                    Message = _HW.A429_TxChannels(_GNM.channel).Labels(_GNM.a429.label)
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_A717RX
                    Message = _HW.A717_RxChannels(_GNM.channel).SubFrames(_GNM.a717.subframe).Words(_GNM.a717.index)
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_A717TX
                    Message = _HW.A717_TxChannels(_GNM.channel).SubFrames(_GNM.a717.subframe).Words(_GNM.a717.index)
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_1553_UNKNOWN
                    Message = New M1553.MalformedMessage(_HW.M1553_Channels(_GNM.channel), _GNM.ms1553)
                Case SOAR.AF_GNM_TYPE.AF_GNM_TYPE_FUNCSTEP
                    Message = New DEVICE.FuncStep(System.Convert.ToInt64(_GNM.time_ticks), CByte(_GNM.funcno))
                Case Else
                    Message = Nothing
            End Select

            ' Refresh updates the shared object from the hardware layer. The same object comes
            ' back for later records on the same slot, so callers must use it before the next
            ' read.
            If Not (Message Is Nothing) AndAlso Message.Refreshable Then
                Message.Refresh()
            Else
                Ret = 0
            End If

            Return 0

' Reached through On Error, for example when a record's channel or index has no matching entry in
' the HW collections.
ErrHandler:

            Message = Nothing
            Return -1

        End Function

#End Region

#Region "Convertion Methods"

        ''' <summary>
        ''' Returns as soon as the worker thread starts, or at once on a busy or read failure; the
        ''' outcome always arrives as a CONVERT STOPPED event. SampleRate is used only for SAMPLE,
        ''' and other types do nothing.
        ''' </summary>
        Public Sub StartConversion(ByVal ConversionType As CV_TYPE, ByVal XMLFileName As String, ByVal Params As CV_PARAMS, Optional ByVal SampleRate As Integer = 0)
            Select Case ConversionType
                Case CV_TYPE.EXPORT
                    StartExport(XMLFileName, Params)
                Case CV_TYPE.SAMPLE
                    StartSample(XMLFileName, SampleRate, Params)

            End Select

        End Sub

        ''' <summary>
        ''' Does not wait for the worker. The worker sees the flag on its next loop check, finishes
        ''' the file and raises STOPPED with -1.
        ''' </summary>
        Public Sub StopConversion()
            _CV_Stop = True
        End Sub

#End Region

#Region "Playback Methods"


        ''' <summary>
        ''' Two paths. If playback is paused, it only re-enables the timer, and Rate is not applied.
        ''' Otherwise it needs an idle HW, rewinds through Reset, seeks to StartTime and starts the
        ''' timer. It returns -1 when busy or when the file will not open, and the Goto code when
        ''' the seek fails.
        ''' </summary>
        Public Function StartPlayback(ByVal Hardware As Boolean, ByVal Rate As Integer, ByVal IMG As Integer) As Integer

            Dim Ret As Integer

            Dim activeHandle As AF_HANDLE = _HW.GetActiveHandle(True)

            If _PB_Paused Then
                _PB_Paused = False
                _PlaybackTimer.Enabled = True
                _HW.RaiseActionEvent(ACTION_TYPE.PLAYBACK, ACTION_EVENT.STARTED, 0)
                Return 0
            Else
                ' A fresh start is refused unless the hardware is idle, so playback cannot overlap
                ' a conversion.
                If _HW.State <> HW_STATE.IDLE Then
                    Return -1
                End If
            End If

            ' SetActive runs before Reset so this log is active before it is reopened.
            SetActive(True)
            Reset()

            If _Status = LOG_STATUS.CLOSED Then
                Return -1
            End If

            ' Duration is fixed here for the whole run and drives both the progress values and the
            ' end check in the timer handler.
            _Duration = CalcDuration()

            ' On a failed seek the timer stays off and HW state stays IDLE.
            Ret = [Goto](_StartTime)
            If Ret <> 0 Then
                Return Ret
            End If

            _PB_Rate = Rate
            _PlaybackTimer.Enabled = True
            ' Timer ticks do nothing unless HW state is PLAYBACK_RUNNING, so this assignment is
            ' what lets each tick advance the log.
            _HW._State = HW_STATE.PLAYBACK_RUNNING

            _HW.RaiseActionEvent(ACTION_TYPE.PLAYBACK, ACTION_EVENT.STARTED, 0)

            Return 0
        End Function

        ''' <summary>
        ''' Acts only while running and not already paused. HW state stays PLAYBACK_RUNNING, so
        ''' StopPlayback still works and StartPlayback takes its resume path.
        ''' </summary>
        Public Function PausePlayback() As Integer
            If _HW.State = HW_STATE.PLAYBACK_RUNNING And Not _PB_Paused Then
                _PB_Paused = True
                _PlaybackTimer.Enabled = False
                _HW.RaiseActionEvent(ACTION_TYPE.PLAYBACK, ACTION_EVENT.PAUSED, 0)
            End If
        End Function

        ''' <summary>
        ''' Acts only in PLAYBACK_RUNNING, which includes the paused case, and it clears the pause.
        ''' The HW counters are reset before STOPPED is raised.
        ''' </summary>
        Public Function StopPlayback(Optional ByVal Force As Boolean = False) As Integer

            If _HW.State = HW_STATE.PLAYBACK_RUNNING Then

                _PlaybackTimer.Enabled = False
                _HW._State = HW_STATE.IDLE
                _PB_Paused = False
                _HW.ResetCounters()
                _HW.RaiseActionEvent(ACTION_TYPE.PLAYBACK, ACTION_EVENT.STOPPED, 0)
                Return 0
            End If

        End Function

#End Region

#End Region

#Region "Private Methods"

#Region "Control Methods"

        ''' <summary>
        ''' Clears _Active on the log HW reports as active, which may be this one, before setting
        ''' this log's flag. When an active log exists and HW is not idle, the whole request is
        ''' ignored.
        ''' </summary>
        Private Sub SetActive(ByVal Value As Boolean)
            Dim activeLog As LogFile

            activeLog = _HW.ActiveLogFile
            If Not activeLog Is Nothing Then
                If _HW.State <> HW_STATE.IDLE Then
                    Exit Sub
                End If
                activeLog._Active = False
            End If
            _Active = Value
        End Sub

#End Region

#Region "Status Methods"

        ''' <summary>
        ''' Branch order matters. Take Length 60000 and Start 10000. With End 0 the result is 50000,
        ''' and with End 80000 it is also 50000 because the end is clamped to the length. With End
        ''' 30000 it is 20000. With Start 70000, or Start above a nonzero End, it is 0. When both
        ''' Length and End are 0, the fixed one-day value is returned whatever Start is.
        ''' </summary>
        Private Function CalcDuration() As Long
            If (_StartTime > _Length And _Length <> 0) Or (_StartTime > _EndTime And _EndTime <> 0) Then
                Return 0

            ElseIf _EndTime > Length And _Length <> 0 Then
                Return _Length - _StartTime

            ElseIf _EndTime = 0 Then
                If _Length = 0 Then
                    Return 86400000 ' 1 Day
                Else
                    Return _Length - _StartTime
                End If

            Else
                Return _EndTime - _StartTime
            End If
        End Function

#End Region

#Region "Convertion Methods"

        ''' <summary>
        ''' The parameters are stored in fields before the busy check because the worker thread
        ''' reads them from there. A busy or unreadable log ends the request with a STOPPED event
        ''' instead of a return code.
        ''' </summary>
        Private Sub StartExport(ByVal XMLFileName As String, ByVal Params As CV_PARAMS)

            _CV_Params = Params
            _CV_Stop = False
            _CV_XMLFileName = XMLFileName

            If _HW._State <> HW_STATE.IDLE Then
                _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, COMMONERR.HARDWARE_BUSY)
                Exit Sub
            End If

            SetActive(True)
            ' Reset rewinds the reader so the export starts from a fresh native position.
            Reset()

            If _Status = LOG_STATUS.CLOSED Then
                _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, COMMONERR.FILE_READ_ERROR)
                Exit Sub
            End If

            _Duration = CalcDuration()

            'Spawn a thread to Export the LogFile
            _CV_Thread = New Thread(AddressOf ProcessExport)
            ' The worker runs below normal priority, so it yields to the calling thread while it
            ' reads the whole range.
            _CV_Thread.Priority = ThreadPriority.BelowNormal
            ' State is set on the calling thread before Start, so a second request made straight
            ' afterwards already sees the hardware as busy.
            _HW._State = HW_STATE.CONVERSION_RUNNING
            _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STARTED, 0)
            _CV_Thread.Start()

        End Sub

        ''' <summary>
        ''' Same sequence as StartExport, except that the sample step is also stored for
        ''' ProcessSample.
        ''' </summary>
        Private Sub StartSample(ByVal XMLFileName As String, ByVal SampleRate As Integer, ByVal Params As CV_PARAMS)

            _CV_Params = Params
            _CV_Stop = False
            _CV_XMLFileName = XMLFileName
            _SA_SampleRate = SampleRate

            If _HW._State <> HW_STATE.IDLE Then
                _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, COMMONERR.HARDWARE_BUSY)
                Exit Sub
            End If

            SetActive(True)
            Reset()

            If _Status = LOG_STATUS.CLOSED Then
                _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, COMMONERR.FILE_READ_ERROR)
                Exit Sub
            End If

            _Duration = CalcDuration()

            'Spawn a thread to Sample the LogFile
            _CV_Thread = New Thread(AddressOf ProcessSample)
            _CV_Thread.Priority = ThreadPriority.BelowNormal
            _HW._State = HW_STATE.CONVERSION_RUNNING
            _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STARTED, 0)
            _CV_Thread.Start()

        End Sub

        ''' <summary>
        ''' Walks the log one record at a time from StartTime and serialises each chosen message
        ''' into a Messages element. A header with the file metadata comes first. Output is built in
        ''' a StringBuilder and written to the stream in chunks. When the loop ends, HW goes back to
        ''' IDLE and a STOPPED event carries -1 for a user stop, SUCCESS for end of file, or the
        ''' native code.
        ''' </summary>
        Private Sub ProcessExport()

            Dim filestream As IO.FileStream
            Dim Ret As Integer
            Dim gnm As IMessage
            Dim serialParams As SerialisationParams
            Dim sw As IO.StreamWriter
            Dim state As Integer
            ' The builder is flushed once it passes 1999500 characters, just under its initial
            ' capacity of 2000000, so it rarely has to grow. A single large message can still push
            ' it past.
            Dim sb As New Text.StringBuilder(2000000)

            Try
                ' FileMode.Create overwrites any existing file, and FileShare.None keeps it locked
                ' until the worker closes it.
                filestream = New IO.FileStream(_CV_XMLFileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 2000000, True)
                sw = New IO.StreamWriter(filestream, New System.Text.UTF8Encoding(), 2000000)
            Catch ex As Exception
                ' When the file cannot be created, the worker restores IDLE and reports
                ' FILE_WRITE_ERROR without writing anything.
                _HW._State = HW_STATE.IDLE
                _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, COMMONERR.FILE_WRITE_ERROR)
                Exit Sub
            End Try

            sw.Write("<?xml version='1.0' encoding='utf-8'?>" + vbCrLf)
            sw.Write("<Log  Type='Exported'>" + vbCrLf)
            sw.Write(vbTab + "<CreationDate>" + Format(Now, "dd MM yyyy HH:mm") + "</CreationDate>" + vbCrLf)

            ' CV_PARAMS values are combined bit flags; a nonzero And result is treated as True.
            If _CV_Params And CV_PARAMS.INC_PACKAGE_DEF Then
                ' SecurityElement.Escape replaces XML special characters, so names containing & or
                ' < cannot break the document.
                sw.Write(vbTab + "<Package>" + System.Security.SecurityElement.Escape(_HW.Package.Name) + "</Package>" + vbCrLf)
            End If

            sw.Write(vbTab + "<FileName>" + System.Security.SecurityElement.Escape(_FileName) + "</FileName>" + vbCrLf)
            sw.Write(vbTab & "<FileSize>" & _Size & "</FileSize>" & vbCrLf)
            sw.Write(vbTab + "<FileLength>" + Helper.ConvertMilliseconds(_Length) + "</FileLength>" + vbCrLf)
            sw.Write(vbTab + "<StartTime>" + Helper.ConvertMilliseconds(_StartTime) + "</StartTime>" + vbCrLf)
            sw.Write(vbTab + "<EndTime>" + Helper.ConvertMilliseconds(_EndTime) + "</EndTime>" + vbCrLf)
            sw.Write(vbTab + "<Duration>" + Helper.ConvertMilliseconds(_Duration) + "</Duration>" + vbCrLf)
            sw.Write(vbCrLf)

            sw.Write(vbTab + "<Messages>" + vbCrLf)

            ' Indent 2 places each message one level inside Messages; the time is written with
            ' each message because export follows record order.
            serialParams.Indent = 2

            serialParams.IncludeTime = True
            serialParams.IncludeSDI = True
            If _CV_Params And CV_PARAMS.INC_PACKAGE_DEF Then
                serialParams.IncludePackageDef = True
            End If
            If _CV_Params And CV_PARAMS.INC_MSG_NO Then
                serialParams.IncludeMessageNo = True
            End If
            If _CV_Params And CV_PARAMS.INC_CHANNEL_NO Then
                serialParams.IncludeChannelNo = True
            End If
            If _CV_Params And CV_PARAMS.INC_COUNT Then
                serialParams.IncludeCount = True
            End If

            ' When the seek fails the loop is skipped and Ret keeps its initial 0, so the final
            ' event reports 0 and the file has an empty Messages element.
            If [Goto](_StartTime) = 0 Then
                ' Ends when the stop flag is set, when a read fails (END_OF_FILE is the normal
                ' end), or when the position reaches a nonzero EndTime. The condition is checked
                ' before each read, so the first record at or past EndTime is still written.
                Do While (_CurrentTime < _EndTime Or _EndTime = 0) And Not _CV_Stop

                    Ret = GetNextMessage(gnm)

                    If Ret <> 0 Then
                        Exit Do
                    End If

                    ' Records that map to nothing are skipped, and so are non-refreshable
                    ' messages, except malformed 1553 records.
                    If Not (gnm Is Nothing OrElse (Not gnm.Refreshable And Not TypeOf (gnm) Is MalformedMessage)) Then
                        ' VB applies And before OrElse, so this reads (Params And INC_MODE_CODES)
                        ' OrElse "not a ModeMessage", and a nonzero flag result counts as True.
                        ' Mode messages pass only when INC_MODE_CODES is set. The next line treats
                        ' malformed messages the same way with the INC_MALFORMED_DATA flag.
                        If _CV_Params And CV_PARAMS.INC_MODE_CODES OrElse Not TypeOf (gnm) Is ModeMessage Then
                            If _CV_Params And CV_PARAMS.INC_MALFORMED_DATA OrElse Not TypeOf (gnm) Is MalformedMessage Then

                                ' The timestamp goes into serialParams.Time divided by 1000,
                                ' matching the millisecond conversion used for the header times.
                                serialParams.Time = _CurrentTime / 1000
                                'Parameter contained in Message Type
                                If Not gnm.BusType = BUS_TYPE.NONE Then
                                    ' Messages whose BusType is NONE are written without using up
                                    ' a message number.
                                    serialParams.MessageNo += 1
                                End If
                                gnm.Serialise(sb, serialParams)

                                ' For example, Duration 50000 with 12500 elapsed gives 100 / 50000
                                ' * 12500 = 25, rounded to Integer. Unlike the sample and playback
                                ' paths, the value is not capped at 100 here.
                                state = If(_Duration = 0, 100, 100 / _Duration * (CurrentTime - _StartTime))
                                If _CurPercentage <> state Then
                                    _CurPercentage = state
                                    _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.PROGRESS, _CurPercentage)
                                End If

                                If sb.Length > 1999500 Then
                                    sw.Write(sb)
                                    sb = New Text.StringBuilder(2000000)
                                End If

                            End If
                        End If
                    End If

                Loop

            End If

            ' Whatever is left in the builder is written before the closing tags, so the last
            ' partial chunk is not lost.
            sw.Write(sb)

            sw.Write(vbTab + "</Messages>" + vbCrLf)
            sw.Write("</Log>" + vbCrLf)

            ' Closing the StreamWriter flushes it and closes the underlying FileStream.
            sw.Close()
            filestream.Close()

            ' IDLE is restored before the final event, so handlers of STOPPED can start another
            ' run straight away.
            _HW._State = HW_STATE.IDLE

            If _CV_Stop Then
                _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, -1)
            Else
                ' End of file is the normal way a range without an end bound finishes, so it is
                ' reported as SUCCESS.
                If Ret = COMMONERR.END_OF_FILE Then
                    _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, COMMONERR.SUCCESS)
                Else
                    _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, Ret)
                End If
            End If

            ' Counters are reset after STOPPED is raised, so handlers can still read the totals
            ' for the finished run.
            _HW.ResetCounters()

        End Sub

        ''' <summary>
        ''' Instead of following records, takes snapshots. It seeks forward by the sample step,
        ''' calls HW.Refresh so every message object holds its latest value, then writes one Sample
        ''' element. The element lists every M1553, A429 and A717 slot whose MsgCount is above zero,
        ''' grouped by bus and channel. The header, chunked writing and final events work as in
        ''' ProcessExport.
        ''' </summary>
        Private Sub ProcessSample()
            Dim filestream As IO.FileStream
            Dim state As Integer
            Dim Ret As Integer
            Dim serialParams As SerialisationParams
            Dim sw As IO.StreamWriter
            Dim sb As New Text.StringBuilder(2000000)

            Try
                filestream = New IO.FileStream(_CV_XMLFileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 2000000, True)
                sw = New IO.StreamWriter(filestream, New System.Text.UTF8Encoding(), 2000000)
            Catch ex As Exception
                _HW._State = HW_STATE.IDLE
                _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, COMMONERR.FILE_WRITE_ERROR)
                Exit Sub
            End Try

            sw.Write("<?xml version='1.0' encoding='utf-8'?>" + vbCrLf)
            sw.Write("<Log Type='Sampled'>" + vbCrLf)
            sw.Write(vbTab + "<CreationDate>" + Format(Now, "dd MM yyyy HH:mm") + "</CreationDate>" + vbCrLf)

            If _CV_Params And CV_PARAMS.INC_PACKAGE_DEF Then
                sw.Write(vbTab + "<Package>" + System.Security.SecurityElement.Escape(_HW.Package.Name) + "</Package>" + vbCrLf)
            End If

            sw.Write(vbTab + "<FileName>" + System.Security.SecurityElement.Escape(_FileName) + "</FileName>" + vbCrLf)
            sw.Write(vbTab & "<FileSize>" & _Size & "</FileSize>" & vbCrLf)
            sw.Write(vbTab + "<FileLength>" + Helper.ConvertMilliseconds(_Length) + "</FileLength>" + vbCrLf)
            sw.Write(vbTab + "<StartTime>" + Helper.ConvertMilliseconds(_StartTime) + "</StartTime>" + vbCrLf)
            sw.Write(vbTab + "<EndTime>" + Helper.ConvertMilliseconds(_EndTime) + "</EndTime>" + vbCrLf)
            sw.Write(vbTab + "<Duration>" + Helper.ConvertMilliseconds(_Duration) + "</Duration>" + vbCrLf)
            sw.Write(vbTab & "<SampleRate>" & _SA_SampleRate & "</SampleRate>" & vbCrLf)
            sw.Write(vbCrLf)

            ' Indent 4 places slot entries inside Sample, bus and CH elements; the time goes once
            ' in each Sample's T attribute instead of on every message.
            serialParams.Indent = 4

            serialParams.IncludeTime = False
            If _CV_Params And CV_PARAMS.INC_PACKAGE_DEF Then
                serialParams.IncludePackageDef = True
            End If
            If _CV_Params And CV_PARAMS.INC_COUNT Then
                serialParams.IncludeCount = True
            End If

            ' A failed first seek leaves Ret nonzero, so the loop exits on its first check and the
            ' failure code is reported.
            Ret = [Goto](_StartTime)
            _HW.Refresh()

            ' Both bounds are inclusive, and with Or the larger one wins. With Start 0, End 0,
            ' Length 60000 and a step of 1000, snapshots are taken at 0, 1000 and so on up to
            ' 60000, unless a seek fails first. A step of 0 never moves the position, so only
            ' StopConversion or a failed seek ends the loop.
            Do While (_CurrentTime <= (_EndTime) Or _CurrentTime <= (_Duration + _StartTime)) And Not _CV_Stop

                If Ret <> 0 Then
                    Exit Do
                End If

                serialParams.Time = _CurrentTime / 1000

                sb.Append(vbTab)
                sb.AppendFormat("<Sample T='{0}'>", Helper.ConvertMilliseconds(_CurrentTime))
                sb.Append(vbCrLf)

                ' The bus element is written only when the hardware has channels of that type; a
                ' CH element is still written for a channel with no counted messages.
                If _HW.M1553_Channels.Count > 0 Then
                    sb.Append(vbTab, 2)
                    sb.Append("<M1553>")
                    sb.Append(vbCrLf)
                End If

                For Each Channel As M1553.Channel In _HW.M1553_Channels
                    sb.Append(vbTab, 3)
                    sb.AppendFormat("<CH C='{0}'>", Channel.Number)
                    sb.Append(vbCrLf)
                    For Each RT As M1553.RT In Channel.RTs
                        For Each msg As M1553.RxMessage In RT.RxMessages
                            If msg.MsgCount > 0 Then
                                msg.Serialise(sb, serialParams)
                            End If
                        Next
                        For Each msg As M1553.TxMessage In RT.TxMessages
                            If msg.MsgCount > 0 Then
                                msg.Serialise(sb, serialParams)
                            End If
                        Next
                        ' Mode code messages are included only when INC_MODE_CODES is set, which
                        ' matches the export filter.
                        If _CV_Params And CV_PARAMS.INC_MODE_CODES Then
                            For Each msg As M1553.ModeMessage In RT.ModeMessages
                                If msg.MsgCount > 0 Then
                                    msg.Serialise(sb, serialParams)
                                End If
                            Next
                        End If
                    Next
                    sb.Append(vbTab, 3)
                    sb.Append("</CH>")
                    sb.Append(vbCrLf)
                Next

                If _HW.M1553_Channels.Count > 0 Then
                    sb.Append(vbTab, 2)
                    sb.Append("</M1553>")
                    sb.Append(vbCrLf)
                End If

                If _HW.A429_RxChannels.Count > 0 Or _HW.A429_TxChannels.Count > 0 Then
                    sb.Append(vbTab, 2)
                    sb.Append("<A429>")
                    sb.Append(vbCrLf)
                End If

                For Each Channel As A429.RxChannel In _HW.A429_RxChannels

                    sb.Append(vbTab, 3)
                    sb.AppendFormat("<CH C='{0}' FL='RX'>", Channel.Number)
                    sb.Append(vbCrLf)

                    For Each Label As A429.Label In Channel.Labels
                        If Label.MsgCount > 0 Then
                            ' A label with SDI specified is written as its four SDI sub-labels,
                            ' each only if it has counts of its own. Otherwise the label is
                            ' written as a whole.
                            If Label.SDISpecified Then
                                If Label.SDILabels(0).MsgCount > 0 Then
                                    Label.SDILabels(0).Serialise(sb, serialParams)
                                End If
                                If Label.SDILabels(1).MsgCount > 0 Then
                                    Label.SDILabels(1).Serialise(sb, serialParams)
                                End If
                                If Label.SDILabels(2).MsgCount > 0 Then
                                    Label.SDILabels(2).Serialise(sb, serialParams)
                                End If
                                If Label.SDILabels(3).MsgCount > 0 Then
                                    Label.SDILabels(3).Serialise(sb, serialParams)
                                End If
                            Else
                                Label.Serialise(sb, serialParams)
                            End If
                        End If
                    Next
                    sb.Append(vbTab, 3)
                    sb.Append("</CH>")
                    sb.Append(vbCrLf)
                Next

                For Each Channel As A429.TxChannel In _HW.A429_TxChannels

                    sb.Append(vbTab, 3)
                    sb.AppendFormat("<CH C='{0}' FL='TX'>", Channel.Number)
                    sb.Append(vbCrLf)

                    For Each Label As A429.Label In Channel.Labels
                        If Label.MsgCount > 0 Then
                            If Label.SDISpecified Then
                                If Label.SDILabels(0).MsgCount > 0 Then
                                    Label.SDILabels(0).Serialise(sb, serialParams)
                                End If
                                If Label.SDILabels(1).MsgCount > 0 Then
                                    Label.SDILabels(1).Serialise(sb, serialParams)
                                End If
                                If Label.SDILabels(2).MsgCount > 0 Then
                                    Label.SDILabels(2).Serialise(sb, serialParams)
                                End If
                                If Label.SDILabels(3).MsgCount > 0 Then
                                    Label.SDILabels(3).Serialise(sb, serialParams)
                                End If
                            Else
                                Label.Serialise(sb, serialParams)
                            End If
                        End If

                    Next
                    sb.Append(vbTab, 3)
                    sb.Append("</CH>")
                    sb.Append(vbCrLf)
                Next

                If _HW.A429_RxChannels.Count > 0 Or _HW.A429_TxChannels.Count > 0 Then
                    sb.Append(vbTab, 2)
                    sb.Append("</A429>")
                    sb.Append(vbCrLf)
                End If

                ' A717 channels are written as every counted word of every subframe, receive
                ' channels first and then transmit.
                If _HW.A717_RxChannels.Count > 0 Or _HW.A717_TxChannels.Count > 0 Then
                    sb.Append(vbTab, 2)
                    sb.Append("<A717>")
                    sb.Append(vbCrLf)
                End If

                For Each Channel As A717.RxChannel In _HW.A717_RxChannels
                    sb.Append(vbTab, 3)
                    sb.AppendFormat("<CH C='{0}' FL='RX'>", Channel.Number)
                    sb.Append(vbCrLf)
                    For Each SubFrame As A717.SubFrame In Channel.SubFrames
                        For Each msg As A717.Word In SubFrame.Words
                            If msg.MsgCount > 0 Then
                                msg.Serialise(sb, serialParams)
                            End If
                        Next
                    Next
                    sb.Append(vbTab, 3)
                    sb.Append("</CH>")
                    sb.Append(vbCrLf)
                Next

                For Each Channel As A717.TxChannel In _HW.A717_TxChannels
                    sb.Append(vbTab, 3)
                    sb.AppendFormat("<CH C='{0}' FL='TX'>", Channel.Number)
                    sb.Append(vbCrLf)
                    For Each SubFrame As A717.SubFrame In Channel.SubFrames
                        For Each msg As A717.Word In SubFrame.Words
                            If msg.MsgCount > 0 Then
                                msg.Serialise(sb, serialParams)
                            End If
                        Next
                    Next
                    sb.Append(vbTab, 3)
                    sb.Append("</CH>")
                    sb.Append(vbCrLf)
                Next

                If _HW.A717_RxChannels.Count > 0 Or _HW.A717_TxChannels.Count > 0 Then
                    sb.Append(vbTab, 2)
                    sb.Append("</A717>")
                    sb.Append(vbCrLf)
                End If

                sb.Append(vbTab)
                sb.Append("</Sample>")
                sb.Append(vbCrLf)

                ' The bound can extend past Start + Duration up to EndTime, so the percentage is
                ' capped at 100 before it is reported.
                state = If(_Duration = 0, 100, 100 / _Duration * (CurrentTime - _StartTime))
                If _CurPercentage <> state Then

                    If state > 100 Then
                        _CurPercentage = 100
                    Else
                        _CurPercentage = state
                    End If

                    _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.PROGRESS, _CurPercentage)

                End If

                If sb.Length > 1999500 Then
                    sw.Write(sb)
                    sb = New Text.StringBuilder(2000000)
                End If

                ' Each step is measured from the actual current position. A failed seek, typically
                ' END_OF_FILE, ends the loop and is reported as SUCCESS below.
                Ret = [Goto](_CurrentTime + _SA_SampleRate)
                If Ret <> 0 Then
                    Exit Do
                End If
                ' Refreshing after each successful seek makes the next snapshot show the data up
                ' to the new position.
                _HW.Refresh()
            Loop

            sw.Write(sb)
            ' Sample output has no Messages wrapper, so only the Log element is closed.
            sw.Write("</Log>" + vbCrLf)

            sw.Close()
            filestream.Close()

            _HW._State = HW_STATE.IDLE

            If _CV_Stop Then
                _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, -1)
            Else
                If Ret = COMMONERR.END_OF_FILE Then
                    _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, COMMONERR.SUCCESS)
                Else
                    _HW.RaiseActionEvent(ACTION_TYPE.CONVERT, ACTION_EVENT.STOPPED, Ret)
                End If
            End If

            _HW.ResetCounters()

        End Sub

#End Region

#Region "Playback Methods"

        ''' <summary>
        ''' Runs on a timer thread for each tick. Because the timer is disabled while paused and
        ''' this handler checks for PLAYBACK_RUNNING, a tick that arrives after a stop does nothing.
        ''' </summary>
        Private Sub _PlaybackTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _PlaybackTimer.Elapsed
            Dim Ret As Integer
            Dim state As Integer

            If _HW.State = HW_STATE.PLAYBACK_RUNNING Then
                ' The seek is surrounded by WAF_LatestBegin and WAF_LatestEnd on the same handle.
                SOAR.WAF_LatestBegin(_Handle)
                Ret = [Goto](_CurrentTime + _PB_Rate)
                SOAR.WAF_LatestEnd(_Handle)

                ' Any seek failure, including running past the end of the log, stops playback
                ' through the normal stop path.
                If Ret <> COMMONERR.SUCCESS Then
                    StopPlayback(False)
                    Exit Sub
                End If

                ' With Start 10000, Duration 50000 and position 35000, this gives 100 / 50000 *
                ' 25000 = 50; values above 100 are capped.
                state = If(_Duration = 0, 100, 100 / _Duration * (_CurrentTime - _StartTime))
                If _CurPercentage <> state Then
                    If state > 100 Then
                        _CurPercentage = 100
                    Else
                        _CurPercentage = state
                    End If
                    _HW.RaiseActionEvent(ACTION_TYPE.PLAYBACK, ACTION_EVENT.PROGRESS, _CurPercentage)

                End If

                ' With a nonzero EndTime, playback stops once the position passes it. Otherwise it
                ' stops once it passes Start + Duration: for Start 10000 and Length 60000 that is
                ' after 60000.
                If (_CurrentTime > (_EndTime) And (_EndTime <> 0)) Or (_CurrentTime > (_Duration + _StartTime) And _EndTime = 0) Then
                    StopPlayback(False)
                Else
                    ' TIMECHANGE carries the new position as its value, so listeners can follow
                    ' playback tick by tick.
                    _HW.RaiseActionEvent(ACTION_TYPE.PLAYBACK, ACTION_EVENT.TIMECHANGE, _CurrentTime)
                End If
            End If

        End Sub

#End Region

#End Region

    End Class

End Namespace
