Imports System.Collections.Generic
Imports System.Linq
Imports DorbeRen
Imports DorbeRen.A429
Imports DorbeRen.DEVICE
Imports DorbeRen.LOGFILE
Imports Dev = DorbeRen.DEVICE.Device
Imports LogF = DorbeRen.LOGFILE.LogFile

' Devices, device functions, logging, event file, log files, playback and conversion through HW,
' with the soar/convert stand-ins (A429 Tx 0 loops to Rx 0).
<Collection("HW")>
Public Class DeviceLogFileTests
  Implements IDisposable

  ''' <summary>
  ''' Octal label 203, the same label the A429 tests use.
  ''' </summary>
  Private Const LBL As Integer = &O203
  ''' <summary>
  ''' xUnit creates a new test class instance for each test, so every test gets its own temporary
  ''' folder. Dispose removes it.
  ''' </summary>
  Private ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "dlf_" & Guid.NewGuid().ToString("N"))

  Public Sub Dispose() Implements IDisposable.Dispose
    ' The delete is recursive and only runs if a test actually created the folder through Build.
    If IO.Directory.Exists(Dir) Then IO.Directory.Delete(Dir, True)
  End Sub

  ' Opened card, Rx 0 (refreshable, label 203 logged, data item "Alt" bits 28..13) and Tx 0
  ' sending 1234 in that label from one set.
  Private Function Build(ByRef di As DataItem) As HW
    Dim hw As New HW()
    IO.Directory.CreateDirectory(Dir)
    Assert.Equal(0, hw.ActiveDevice.Open())
    Dim rx As RxChannel = hw.A429_RxChannels.Add("RX0", True)
    Dim tx As TxChannel = hw.A429_TxChannels.Add("TX0")
    rx.Labels(LBL).Logged = True
    ' Bits 28..13 with an MSB weight of 32768 give an LSB weight of 1, so the value 1234 displays
    ' as "1234".
    di = rx.Labels(LBL).DataItems.Add("Alt", 1, 28, 0, 16, 32768, CONVERSION_TYPE.CV_UNSIGNED_BIN, 0, "ft", "", "", "")
    Dim s As [Set] = tx.Sets.Add("S1", 1)
    Dim ti As TransmitItem = s.TransmitItems.Add(tx.Labels(LBL), SDI_VALUES.SDI_00, SSM_VALUES.SSM_11)
    s.MinorCycles(0).SequenceItems.Add(ti)
    ' The value is loaded before any test starts, so the first transmitted words already carry
    ' 1234.
    Assert.Equal(0, ti.SetValue(di, "1234"))
    Return hw
  End Function

  ' Runs a logged test of about 300 ms and returns the log's file name.
  Private Function RecordLog(ByVal hw As HW) As String
    ' A new log name is used on each call, so separate recordings never share a file.
    hw.LogFileName = IO.Path.Combine(Dir, Guid.NewGuid().ToString("N") & ".log")
    hw.LoggingEnabled = True
    Assert.Equal(0, hw.StartTest())
    Threading.Thread.Sleep(300)
    Assert.Equal(0, hw.StopTest())
    ' Logging is switched off after stopping, so later StartTest calls on this HW do not write to
    ' the same log.
    hw.LoggingEnabled = False
    Return hw.LogFileName
  End Function

  Private Shared Sub WaitFor(ByVal cond As Func(Of Boolean))
    Dim t As Date = Now.AddSeconds(10)
    ' Polls every 20 ms for up to 10 s. The condition is checked once more afterwards, so a
    ' timeout fails the test instead of passing silently.
    Do Until cond() OrElse Now > t
      Threading.Thread.Sleep(20)
    Loop
    Assert.True(cond())
  End Sub

  Private Function ReadAll(ByVal f As String) As String()
    ' ReadWrite sharing lets the file be read even if it is still open for writing elsewhere.
    Using r As New IO.StreamReader(New IO.FileStream(f, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
      ' Both line endings are accepted. A trailing newline produces an empty last element, so
      ' callers index lines instead of counting them.
      Return r.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.None)
    End Using
  End Function

  <Fact>
  Public Sub DevicesRefreshActiveAndExtendedCommand()
    Dim hw As New HW()
    Dim changed As New List(Of Dev)
    AddHandler hw.ActiveDeviceChanged, Sub(ByRef s As Object, ByRef dv As Dev) changed.Add(dv)
    Assert.Equal("USB 429/1553 (80507001)", hw.ActiveDevice.ToString())
    Assert.Equal(0, hw.Devices.Refresh("NODEVICE"))
    Assert.Equal("NODEVICE", hw.ActiveDevice.Serial)
    Assert.Equal(0, hw.Devices.Refresh())
    Assert.Equal("80507001", hw.ActiveDevice.Serial)
    Assert.Equal({"NODEVICE", "80507001"}, changed.Select(Function(x) x.Serial).ToArray())
    Dim d As Dev = hw.ActiveDevice
    ' a closed device refuses the command, and the caller is told
    Assert.Equal(&H80000004, d.ExtendedCommand(EXTENDED_COMMAND.EXT_CMD_SETTIMERRES, 1))
    Assert.Equal(0, d.Open())
    Try
      ' the open device is kept and stays active
      Assert.Equal(DEVICE_ERROR.DEVICE_ALREADY_OPEN, hw.Devices.Refresh("NODEVICE"))
      hw.Devices(0).Active = True
      Assert.Same(d, hw.ActiveDevice)
      Assert.Equal(0, d.ExtendedCommand(EXTENDED_COMMAND.EXT_CMD_SETTIMERRES, 1))
    Finally
      d.Close()
    End Try
  End Sub

  <Fact>
  Public Sub FunctionsAddLoadNudgeNotifyRemove()
    Dim di As DataItem = Nothing
    Dim hw As HW = Build(di)
    Dim fs As FunctionCollection = hw.Package.Functions
    Dim got As New List(Of Long)
    Try
      ' Sixteen functions fit, so the seventeenth Add returns Nothing.
      For i As Integer = 0 To 15
        Assert.NotNull(fs.Add("F" & i, &HFF, True))
      Next
      Assert.Null(fs.Add("F16", &HFF, True))
      Dim f As [Function] = fs(1)
      AddHandler f.FuncNotify, Sub(ByRef fn As [Function], ByVal idx As Integer, ByVal w As Long) got.Add(w)
      ' The blank middle entry is dropped, leaving two data words.
      Assert.Equal(0, f.LoadData(di, {"1", "", "2"}))
      Assert.Equal({16, 32}, f.Data)
      ' not loaded yet: the card has no data for it
      Assert.Equal(&H8000000B, f.Nudge())
      ' Notification is switched on at the collection level, so each Nudge raises FuncNotify.
      fs.SetNotify = True
      Assert.Equal(0, hw.StartTest())
      Assert.Equal(0, f.Nudge())
      Assert.Equal(0, f.Nudge())
      ' Each Nudge reported one data word in turn: 16 first, then 32.
      Assert.Equal({16L, 32L}, got.ToArray())
      fs.Remove(0)
      Assert.Equal(15, fs.Count)
      ' Removing index 0 shifts f down from index 1 to 0.
      Assert.Equal(0, f.Index)
      fs.Clear()
      Assert.Equal(0, fs.Count)
    Finally
      hw.StopTest(True)
      hw.ActiveDevice.Close()
    End Try
  End Sub

  <Fact>
  Public Sub LoggingEventsAndEventFile()
    Dim di As DataItem = Nothing
    Dim hw As HW = Build(di)
    Dim ev As New List(Of ACTION_EVENT)
    AddHandler hw.LoggingAction, Sub(a As ACTION_EVENT) ev.Add(a)
    hw.EventFileFolder = Dir
    hw.Package.Name = "EvPkg"
    Try
      ' not logging: the event file takes the package name
      hw.MarkEvent(3723004, "first")
      Dim f As String = IO.Directory.GetFiles(Dir, "EvPkg (*).evt")(0)
      Assert.Equal({"ZEUS Event Log", "EvPkg", "", "Time,Event,Description,Image", "01:02:03.004,Manual,first"}, ReadAll(f).Take(5).ToArray())
      ' logging: a trigger that fires writes its line to the file named after the log
      di.Triggers.Add(New DorbeRen.Data.Trigger(di, DorbeRen.Data.Trigger.FORMAT_COMPARITOR.GREATER, 1000, "High"))
      di.TriggersEnabled = True
      hw.LogFileName = IO.Path.Combine(Dir, "run1.log")
      hw.LoggingEnabled = True
      hw.LoggingEnabled = True
      Assert.Equal(0, hw.StartTest())
      Threading.Thread.Sleep(100)
      hw.Refresh()
      Assert.Equal("1234", di.Value.DisplayValue)
      hw.MarkEvent(1000, "manual", "pic.png")
      ' While logging, the event file takes the log's name with an .evt extension instead of the
      ' package name.
      Dim lines As String() = ReadAll(IO.Path.Combine(Dir, "run1.evt"))
      Assert.EndsWith(",Alt > 1000,High", lines(4))
      Assert.Equal("00:00:01.000,Manual,manual,pic.png", lines(5))
      hw.LoggingEnabled = False
      Assert.Equal({ACTION_EVENT.STARTED, ACTION_EVENT.STOPPED}, ev.ToArray())
      Assert.False(hw.LoggingEnabled)
    Finally
      hw.StopTest(True)
      hw.ActiveDevice.Close()
    End Try
  End Sub

  <Fact>
  Public Sub LogFileOpenNextMessageGotoClose()
    Dim di As DataItem = Nothing
    Dim hw As HW = Build(di)
    Dim f As [Function] = hw.Package.Functions.Add("F", 1, True)
    f.Data = {7}
    f.Logged = True
    Dim w7 As A717.Word = hw.A717_RxChannels.Add("R7", True).Words(A717.SUBFRAME_TYPE.SUBFRAME_1, 5)
    w7.Logged = True
    ' Adding a set to the A717 Tx channel makes words flow to R7, which the n7 > 0 check relies
    ' on.
    hw.A717_TxChannels.Add("T7").Sets.Add("S1")
    hw.LogFileName = IO.Path.Combine(Dir, "fn.log")
    hw.LoggingEnabled = True
    Assert.Equal(0, hw.StartTest())
    Threading.Thread.Sleep(150)
    ' One Nudge during the run should appear in the log as exactly one FuncStep.
    Assert.Equal(0, f.Nudge())
    Threading.Thread.Sleep(150)
    hw.StopTest()
    hw.ActiveDevice.Close()
    Dim lf As LogF = hw.LogFiles.Add(hw.LogFileName)
    Assert.Equal(LOG_STATUS.OPEN, lf.Open())
    Assert.True(lf.Length > 0)
    Assert.Equal(2, lf.A429TxChannelCount)
    Dim msg As IMessage = Nothing
    Dim n As Integer, n7 As Integer, steps As Integer, ret As Integer, t As Long = -1
    Do
      ret = lf.GetNextMessage(msg)
      If ret <> 0 Then Exit Do
      ' Message times must never go backwards while reading forward.
      Assert.True(lf.CurrentTime >= t)
      t = lf.CurrentTime
      If TypeOf msg Is FuncStep Then
        steps += 1
      ElseIf TypeOf msg Is A717.Word Then
        ' Reading the log hands back the live channel objects themselves, not copies.
        Assert.Same(w7, msg)
        n7 += 1
      Else
        ' only the logged label was recorded, and it is the channel's own object
        Assert.Same(hw.A429_RxChannels(0).Labels(LBL), msg)
        n += 1
      End If
    Loop
    ' The return code that ended the loop after the last message is pinned here.
    Assert.Equal(&H80000011, ret)
    Assert.True(n > 1)
    Assert.True(n7 > 0)
    Assert.Equal(1, steps)
    Assert.Equal(0, lf.Goto(0))
    Assert.Equal(0L, lf.CurrentTime)
    ' A Goto past the end fails and leaves the current time where it was, at 0.
    Assert.NotEqual(0, lf.Goto(lf.Length + 10000))
    Assert.Equal(0L, lf.CurrentTime)
    Assert.Equal(LOG_STATUS.CLOSED, lf.Close())
    ' Closing the file resets Length to 0.
    Assert.Equal(0, lf.Length)
    ' a file that is no log stays closed
    Assert.Equal(LOG_STATUS.CLOSED, hw.LogFiles.Add(IO.Path.Combine(Dir, "none.log")).Open())
  End Sub

  <Fact>
  Public Sub PlaybackStartPauseResumeStop()
    Dim di As DataItem = Nothing
    Dim hw As HW = Build(di)
    Dim lf As LogF = hw.LogFiles.Add(RecordLog(hw))
    hw.ActiveDevice.Close()
    Dim ev As New List(Of ACTION_EVENT)
    ' The test and the handler both touch ev, so both lock it.
    AddHandler hw.PlaybackAction, Sub(a As ACTION_EVENT, p As Long)
                                      SyncLock ev : ev.Add(a) : End SyncLock
                                    End Sub
    lf.PB_Interval = 20
    Assert.Equal(0, lf.StartPlayback(False, 50, 0))
    Assert.Equal(HW_STATE.PLAYBACK_RUNNING, hw.State)
    ' A second LogFile on the same file is refused with -1 while a playback is running.
    Assert.Equal(-1, hw.LogFiles.Add(lf.FileName).StartPlayback(False, 50, 0))
    WaitFor(Function() ev.Contains(ACTION_EVENT.TIMECHANGE))
    lf.PausePlayback()
    Assert.True(lf.PB_Paused)
    Threading.Thread.Sleep(50)
    ' While paused, Refresh shows the value recorded by RecordLog, 1234.
    hw.Refresh()
    Assert.Equal("1234", di.Value.DisplayValue)
    ' Calling StartPlayback on a paused playback resumes it and raises a second STARTED.
    Assert.Equal(0, lf.StartPlayback(False, 50, 0))
    Assert.Equal(0, lf.StopPlayback())
    Assert.Equal(HW_STATE.IDLE, hw.State)
    SyncLock ev
      ' TIMECHANGE and PROGRESS are filtered out because how many of them arrive depends on
      ' timing.
      Assert.Equal({ACTION_EVENT.STARTED, ACTION_EVENT.PAUSED, ACTION_EVENT.STARTED, ACTION_EVENT.STOPPED}, ev.Where(Function(a) a <> ACTION_EVENT.TIMECHANGE AndAlso a <> ACTION_EVENT.PROGRESS).ToArray())
      ev.Clear()
    End SyncLock
    ' a fast playback stops by itself at the end of the log
    Assert.Equal(0, lf.StartPlayback(False, 5000, 0))
    WaitFor(Function() ev.Contains(ACTION_EVENT.STOPPED))
    Assert.Equal(HW_STATE.IDLE, hw.State)
    ' an empty range (start on the end time) stops at its first tick
    lf.StartTime = 100 : lf.EndTime = 100
    ev.Clear()
    Assert.Equal(0, lf.StartPlayback(False, 5, 0))
    WaitFor(Function() ev.Contains(ACTION_EVENT.STOPPED))
    ' The first tick already moves past the end time of 100, so playback stops with the time at
    ' 105.
    Assert.Equal(105L, lf.CurrentTime)
  End Sub

  <Fact>
  Public Sub ConversionExportSampleStop()
    Dim di As DataItem = Nothing
    Dim hw As HW = Build(di)
    Dim lf As LogF = hw.LogFiles.Add(RecordLog(hw))
    hw.ActiveDevice.Close()
    Dim ev As New List(Of Long())
    AddHandler hw.ConvertAction, Sub(a As ACTION_EVENT, p As Long)
                                     SyncLock ev : ev.Add({a, p}) : End SyncLock
                                   End Sub
    ' Each event stores its action in e(0) and its parameter in e(1).
    Dim stopped As Func(Of Boolean) = Function() ev.Exists(Function(e) e(0) = ACTION_EVENT.STOPPED)
    Dim x As String = IO.Path.Combine(Dir, "exp.xml")
    lf.StartConversion(CV_TYPE.EXPORT, x, CV_PARAMS.INC_CHANNEL_NO)
    WaitFor(stopped)
    Assert.Equal(ACTION_EVENT.STARTED, CType(ev(0)(0), ACTION_EVENT))
    Assert.Contains(ev, Function(e) e(0) = ACTION_EVENT.PROGRESS)
    Assert.Equal(0L, ev(ev.Count - 1)(1))
    Dim doc As New Xml.XmlDocument()
    doc.Load(x)
    Assert.Equal("Exported", doc.DocumentElement.GetAttribute("Type"))
    Assert.True(doc.SelectSingleNode("/Log/Messages").ChildNodes.Count > 1)
    Assert.Equal(HW_STATE.IDLE, hw.State)
    ' names with markup characters are escaped in the exported definitions
    hw.A429_RxChannels(0).Labels(LBL).Name = "Alt & <Hdg>"
    hw.Package.Name = "Böing & Co"
    ev.Clear()
    lf.StartConversion(CV_TYPE.EXPORT, x, CV_PARAMS.INC_PACKAGE_DEF)
    WaitFor(stopped)
    doc.Load(x)
    ' The XPath finds the unescaped name, so the markup characters were written out as text, not
    ' as markup.
    Assert.NotNull(doc.SelectSingleNode("//*[@Name='Alt & <Hdg>']"))
    Assert.Equal("Böing & Co", doc.SelectSingleNode("/Log/Package").InnerText)
    ev.Clear()
    lf.StartConversion(CV_TYPE.SAMPLE, x, 0, 100)
    WaitFor(stopped)
    Assert.Equal(0L, ev(ev.Count - 1)(1))
    doc.Load(x)
    Assert.Equal("Sampled", doc.DocumentElement.GetAttribute("Type"))
    Assert.True(doc.SelectNodes("/Log/Sample").Count >= 3)
    Assert.NotNull(doc.SelectSingleNode("/Log/Sample[last()]/A429/CH[@FL='RX']/*"))
    ' a start past the end time gives an empty range: one sample, then a normal stop
    lf.StartTime = 100 : lf.EndTime = 50
    ev.Clear()
    lf.StartConversion(CV_TYPE.SAMPLE, x, 0, 100)
    WaitFor(stopped)
    Assert.Equal(0L, ev(ev.Count - 1)(1))
    doc.Load(x)
    Assert.Equal(1, doc.SelectNodes("/Log/Sample").Count)
    ' The times are reset so the following conversions use the whole log.
    lf.StartTime = 0 : lf.EndTime = 0
    ' a sample rate of 0 never moves: only StopConversion ends it, reported as -1
    ev.Clear()
    lf.StartConversion(CV_TYPE.SAMPLE, x, 0, 0)
    ' This second start hits the running conversion and is refused with HARDWARE_BUSY, as ev(1)
    ' shows; ev(0) is the first conversion's STARTED.
    lf.StartConversion(CV_TYPE.EXPORT, IO.Path.Combine(Dir, "busy.xml"), 0)
    lf.StopConversion()
    ' Two STOPPED events are expected: one from the busy refusal and one from StopConversion.
    WaitFor(Function() ev.FindAll(Function(e) e(0) = ACTION_EVENT.STOPPED).Count = 2)
    Assert.Equal(CLng(COMMONERR.HARDWARE_BUSY), ev(1)(1))
    Assert.Equal(-1L, ev(ev.Count - 1)(1))
    ' a file that cannot be written stops at once: STARTED (its handler slowed) comes first and
    ' the card is left free
    Dim order As New List(Of ACTION_EVENT)
    AddHandler hw.ConvertAction, Sub(a As ACTION_EVENT, p As Long)
                                     If a = ACTION_EVENT.STARTED Then Threading.Thread.Sleep(100)
                                     SyncLock order : order.Add(a) : End SyncLock
                                   End Sub
    ' An empty path cannot be written, so the conversion stops at once.
    lf.StartConversion(CV_TYPE.EXPORT, "", 0)
    WaitFor(Function() order.Count = 2)
    Assert.Equal({ACTION_EVENT.STARTED, ACTION_EVENT.STOPPED}, order.ToArray())
    Assert.Equal(CLng(COMMONERR.FILE_WRITE_ERROR), ev(ev.Count - 1)(1))
    Assert.Equal(HW_STATE.IDLE, hw.State)
    ev.Clear()
    hw.LogFiles.Add(IO.Path.Combine(Dir, "none.log")).StartConversion(CV_TYPE.EXPORT, x, 0)
    ' ev(0) is read without waiting, so the read error is reported before StartConversion returns.
    Assert.Equal(CLng(COMMONERR.FILE_READ_ERROR), ev(0)(1))
  End Sub

End Class
