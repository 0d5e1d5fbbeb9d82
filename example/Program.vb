Imports DorbeRen

' Runs the library as a host would: Example PACKAGE [LOGFILE]
Module Program

  ''' <summary>
  ''' Set by OnConvert when the conversion reports STOPPED; Main blocks on it after starting the
  ''' export.
  ''' </summary>
  Private _Converted As New System.Threading.ManualResetEvent(False)

  ''' <summary>
  ''' Returns 2 when no package is given, 1 on any device, package, start or log-file failure, and 0
  ''' otherwise.
  ''' </summary>
  Function Main(ByVal args() As String) As Integer
    If args.Length < 1 Then
      Console.WriteLine("usage: Example PACKAGE [LOGFILE]")
      Return 2
    End If
    Dim hw As New HW()
    ' OrElse keeps Open from being called when there is no active device; any nonzero Open result
    ' counts as failure.
    If hw.ActiveDevice Is Nothing OrElse hw.ActiveDevice.Open() <> 0 Then
      Console.WriteLine("no device")
      Return 1
    End If
    Dim ret As Integer = hw.Package.Open(args(0))
    If ret <> 0 Then
      Console.WriteLine("package error " & ret & " " & hw.LastErrorText)
      Return 1
    End If
    For Each c As A429.RxChannel In hw.A429_RxChannels : c.SetRefreshable(True) : Next
    For Each c As A717.RxChannel In hw.A717_RxChannels : c.SetRefreshable(True) : Next
    For Each c As M1553.Channel In hw.M1553_Channels : c.SetRefreshable(True) : Next
    If args.Length > 1 Then
      hw.LogFileName = args(1)
      hw.LoggingEnabled = True
    End If
    hw.RefreshEnabled = True
    If hw.StartTest() <> 0 Then
      Console.WriteLine("start failed " & hw.LastErrorText)
      Return 1
    End If
    ' Three refreshes, 200 ms apart, give the running test about 600 ms before the values are
    ' printed.
    For i As Integer = 1 To 3
      System.Threading.Thread.Sleep(200)
      hw.Refresh()
    Next

    For Each c As A429.RxChannel In hw.A429_RxChannels
      For Each l As A429.Label In c.Labels
        ' Only labels that have received at least one message are printed.
        If l.MsgCount > 0 Then Print("A429 " & c.Name & " " & l.Octal & " " & l.Name, l.DataItems)
      Next
    Next
    For Each c As A717.RxChannel In hw.A717_RxChannels
      For Each sf As A717.SubFrame In c.SubFrames
        For Each w As A717.Word In sf.Words
          ' Subframes are printed 1-based, so Number 0 prints as "sf1".
          If w.DataItems.Count > 0 Then Print("A717 " & c.Name & " sf" & (sf.Number + 1) & " word " & w.Number & " " & w.Name, w.DataItems)
        Next
      Next
    Next
    For Each c As M1553.Channel In hw.M1553_Channels
      For Each rt As M1553.RT In c.RTs
        For Each m As M1553.BaseMessage In rt.RxMessages : Print1553(c, rt, m) : Next
        For Each m As M1553.BaseMessage In rt.TxMessages : Print1553(c, rt, m) : Next
      Next
    Next
    hw.StopTest()

    If args.Length > 1 Then
      Dim log As LOGFILE.LogFile = hw.LogFiles.Add(args(1))
      If log.Open() <> LOGFILE.LOG_STATUS.OPEN Then
        Console.WriteLine("log file error")
        Return 1
      End If
      ' The handler is attached before StartConversion so that the STOPPED action cannot arrive
      ' unheard.
      AddHandler hw.ConvertAction, AddressOf OnConvert
      ' The export sits beside the log with an .xml extension, for example "run.log" gives
      ' "run.xml".
      Dim xml As String = IO.Path.ChangeExtension(args(1), ".xml")
      log.StartConversion(LOGFILE.CV_TYPE.EXPORT, xml, LOGFILE.CV_PARAMS.INC_PACKAGE_DEF Or LOGFILE.CV_PARAMS.INC_CHANNEL_NO)
      ' Waits at most 30 seconds; on timeout the log is still closed and "exported" is still
      ' printed.
      _Converted.WaitOne(30000)
      log.Close()
      Console.WriteLine("exported " & xml)
    End If
    hw.ActiveDevice.Close()
    Return 0
  End Function

  Private Sub Print1553(ByVal c As M1553.Channel, ByVal rt As M1553.RT, ByVal m As M1553.BaseMessage)
    If m.MsgCount > 0 Then Print("1553 " & c.Name & " RT" & rt.Number & " " & m.Name, m.DataItems)
  End Sub

  Private Sub Print(ByVal title As String, ByVal items As System.Collections.IEnumerable)
    Console.WriteLine(title)
    For Each di As Object In items
      ' Late-bound: each item must expose Name, Value.DisplayValue and Units.
      Console.WriteLine("  " & di.Name & " = " & di.Value.DisplayValue & " " & di.Units)
    Next
  End Sub

  ''' <summary>
  ''' Param is not used; only the STOPPED action matters.
  ''' </summary>
  Private Sub OnConvert(ByVal Action As ACTION_EVENT, ByVal Param As Long)
    If Action = ACTION_EVENT.STOPPED Then _Converted.Set()
  End Sub

End Module
