Imports DorbeRen
Imports DorbeRen.A429

' ARINC 429 receive/transmit through HW, with the soar/convert stand-ins (Tx n loops to Rx n).
<Collection("HW")>
Public Class A429Tests

  Private Const LBL As Integer = &O203

  ' Rx channel 0 (refreshable) and Tx channel 0; label 203 carries an unsigned 16-bit field
  ' (bits 28..13, LSB 1) sent on SDI 01 with SSM 11 from set "S1" (one minor cycle).
  Private Function Build(ByRef hw As HW, ByRef di As DataItem, ByRef ti As TransmitItem) As [Set]
    hw = New HW()
    Assert.Equal(0, hw.ActiveDevice.Open())
    Dim rx As RxChannel = hw.A429_RxChannels.Add("RX0", True)
    Dim tx As TxChannel = hw.A429_TxChannels.Add("TX0")
    Dim rl As Label = rx.Labels(LBL)
    rl.Name = "ALT"
    rl.SSMName(SSM_VALUES.SSM_11) = "NORMAL"
    di = rl.DataItems.Add("Altitude", 1, 28, 0, 16, 32768, CONVERSION_TYPE.CV_UNSIGNED_BIN, 0, "ft", "", "", "")
    Dim s As [Set] = tx.Sets.Add("S1", 1)
    ti = s.TransmitItems.Add(tx.Labels(LBL), SDI_VALUES.SDI_01, SSM_VALUES.SSM_11)
    s.MinorCycles(0).SequenceItems.Add(ti)
    Return s
  End Function

  Private Sub Finish(ByVal hw As HW)
    hw.StopTest(True)
    hw.ActiveDevice.Close()
  End Sub

  <Fact>
  Public Sub ReceiveDecodesLoopedWord()
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Build(hw, di, ti)
    Try
      Dim rl As Label = hw.A429_RxChannels(0).Labels(LBL)
      rl.SDISpecified = True
      Assert.Equal(32768.0, di.MSBWeight)
      Dim s As [Set] = hw.A429_TxChannels(0).Sets(0)
      Dim ti0 As TransmitItem = s.TransmitItems.Add(hw.A429_TxChannels(0).Labels(LBL), SDI_VALUES.SDI_00)
      s.MinorCycles(0).SequenceItems.Add(ti0)
      Assert.Equal(0, ti0.SetValue(di, "55"))
      Assert.Equal(0, ti.SetValue(di, "1234"))
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      Assert.Equal(LABEL_STATUS.DATA_RECEIVED, rl.Status)
      Assert.True(rl.MsgCount >= 1)
      Assert.Equal(SDI_VALUES.SDI_01, rl.SDI)
      Assert.Equal(SSM_VALUES.SSM_11, rl.SSM)
      Assert.Equal(PARITY.GOOD, rl.Parity)
      Assert.Equal(CLng(ti.Raw), rl.Raw)
      Assert.Equal("1234", di.Value.DisplayValue)
      Assert.Equal(1234.0, di.Value.Value)
      Assert.Equal("NORMAL", rl.Value.DisplayValue(DataSource.DISPLAY_TYPE.SSM))
      ' SDI labels: SDI 00 and 01 have traffic (01 sent last), each data item slot decodes its own word
      Assert.True(rl.SDILabels(SDI_VALUES.SDI_01).MsgCount >= 1)
      Assert.Equal(0L, rl.SDILabels(SDI_VALUES.SDI_10).MsgCount)
      Assert.Equal("1234", di.Value(SDI_VALUES.SDI_01).DisplayValue)
      Assert.Equal(CLng(ti.Raw), di.Value(SDI_VALUES.SDI_01).Raw)
      Assert.Equal("55", di.Value(SDI_VALUES.SDI_00).DisplayValue)
      Assert.Equal(CLng(ti0.Raw), di.Value(SDI_VALUES.SDI_00).Raw)
      ' an SDI label's source reads through its label: not editable on receive, SSM range by name
      Dim sv As DataSource = rl.SDILabels(SDI_VALUES.SDI_01).Value
      Dim lo As Double, hi As Double, slo As String = "", shi As String = ""
      Assert.False(sv.Editable)
      sv.GetRange(lo, slo, hi, shi, DataSource.DISPLAY_TYPE.SSM)
      Assert.Equal("NORMAL", shi)
      ' a label with no traffic
      Assert.Equal(LABEL_STATUS.NO_DATA_RECEIVED, hw.A429_RxChannels(0).Labels(&O204).Status)
    Finally
      Finish(hw)
    End Try
  End Sub

  <Fact>
  Public Sub TransmitSetValueMakeActiveAndRevert()
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Dim s1 As [Set] = Build(hw, di, ti)
    Try
      Dim tx As TxChannel = hw.A429_TxChannels(0)
      Dim s2 As [Set] = tx.Sets.Add("S2", 1)
      Dim ti2 As TransmitItem = s2.TransmitItems.Add(tx.Labels(LBL), SDI_VALUES.SDI_01, SSM_VALUES.SSM_11)
      s2.MinorCycles(0).SequenceItems.Add(ti2)
      Assert.True(s1.Active)
      Assert.Equal(0, ti.SetValue(di, "1234"))
      Assert.Equal(0, ti2.SetValue(di, "4321"))
      s1.SaveValues()
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      Assert.Equal("1234", di.Value.DisplayValue)
      ' live update while running
      Assert.Equal(0, ti.SetValue(di, "777"))
      hw.Refresh()
      Assert.Equal("777", di.Value.DisplayValue)
      ' switch sets live
      Assert.Equal(0, s2.MakeActive())
      Assert.False(s1.Active)
      Assert.Same(s2, tx.ActiveSet)
      hw.Refresh()
      Assert.Equal("4321", di.Value.DisplayValue)
      ' revert set 1 to its saved value, then back to it
      s1.RevertToSaveValues()
      Assert.Equal(0, tx.MakeActiveSet(0))
      hw.Refresh()
      Assert.Equal("1234", di.Value.DisplayValue)
      ' the transmit label itself reads back what is sent
      tx.SetRefreshable(True)
      hw.Refresh()
      Assert.Equal(CLng(ti.Raw), tx.Labels(LBL).Raw)
    Finally
      Finish(hw)
    End Try
  End Sub

  <Fact>
  Public Sub PackageSaveOpenRoundTrip()
    Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "a429_" & Guid.NewGuid().ToString("N") & ".xml")
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Build(hw, di, ti)
    Try
      Dim rl As Label = hw.A429_RxChannels(0).Labels(LBL)
      rl.SDISpecified = True
      rl.SDILabels(SDI_VALUES.SDI_10).Name = "RIGHT"
      Dim s As [Set] = hw.A429_TxChannels(0).Sets(0)
      s.MinorCyclePeriod = 12.5
      ' a hidden data item and a blank sequence item are kept
      rl.DataItems.Add("Hidden", 2, 12, 0, 4, 8, CONVERSION_TYPE.CV_UNSIGNED_BIN, 0, "", "", "", "").Visible = False
      s.MinorCycles(0).SequenceItems.Add()
      ti.SetValue(di, "1234")
      s.SaveValues()
      Assert.Equal(0, hw.Package.Save(path))

      Dim hw2 As New HW()
      Assert.Equal(0, hw2.Package.Open(path))
      Assert.Equal(1, hw2.A429_RxChannels.Count)
      Assert.Equal(1, hw2.A429_TxChannels.Count)
      Dim rl2 As Label = hw2.A429_RxChannels(0).Labels(LBL)
      Assert.Equal("RX0", hw2.A429_RxChannels(0).Name)
      Assert.Equal("ALT", rl2.Name)
      Assert.Equal("NORMAL", rl2.SSMName(SSM_VALUES.SSM_11))
      Assert.True(rl2.SDISpecified)
      Assert.Equal("RIGHT", rl2.SDILabels(SDI_VALUES.SDI_10).Name)
      Dim di2 As DataItem = rl2.DataItems(0)
      Assert.Equal("Altitude", di2.Name)
      Assert.Equal(CONVERSION_TYPE.CV_UNSIGNED_BIN, di2.ConversionType)
      Assert.Equal(28, di2.MSBPos)
      Assert.Equal(16, di2.Length)
      Assert.Equal(32768.0, di2.MSBWeight)
      Assert.Equal("ft", di2.Units)
      Assert.False(rl2.DataItems(1).Visible)
      Dim s2 As [Set] = hw2.A429_TxChannels(0).Sets(0)
      Assert.Equal("S1", s2.Name)
      Assert.True(s2.Active)
      Assert.Equal(12.5, s2.MinorCyclePeriod)
      Assert.Equal(1, s2.MinorCycles.Count)
      Dim ti2 As TransmitItem = s2.MinorCycles(0).SequenceItems(0).TransmitItem
      Assert.Equal(LBL, ti2.Label.Number)
      Assert.Equal(SDI_VALUES.SDI_01, ti2.SDI)
      Assert.Equal(SSM_VALUES.SSM_11, ti2.SSM)
      Assert.Equal(ti.Raw, ti2.Raw)
      Assert.Null(s2.MinorCycles(0).SequenceItems(1).TransmitItem)
      Dim s3 As [Set] = hw2.A429_TxChannels(0).Sets.Add("S3")
      s3.Copy(s2)
      Assert.Null(s3.MinorCycles(0).SequenceItems(1).TransmitItem)
    Finally
      Finish(hw)
      System.IO.File.Delete(path)
    End Try
  End Sub

  <Fact>
  Public Sub LoggedFlagFiltersTheLog()
    Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "a429_" & Guid.NewGuid().ToString("N") & ".log")
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Dim s As [Set] = Build(hw, di, ti)
    Try
      Dim tx As TxChannel = hw.A429_TxChannels(0)
      s.MinorCycles(0).SequenceItems.Add(s.TransmitItems.Add(tx.Labels(&O204)))
      hw.A429_RxChannels(0).Labels(LBL).Logged = True
      hw.LogFileName = path
      hw.LoggingEnabled = True
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      Assert.Equal(LABEL_STATUS.DATA_RECEIVED, hw.A429_RxChannels(0).Labels(&O204).Status)
      Assert.Equal(0, hw.StopTest())
      Dim lf As DorbeRen.LOGFILE.LogFile = hw.LogFiles.Add(path)
      lf.Open()
      Dim m As IMessage = Nothing, got As New System.Collections.Generic.List(Of String)
      Do While lf.GetNextMessage(m) = 0
        If TypeOf m Is Label Then got.Add(CType(m, Label).Flow.ToString() & CType(m, Label).Number)
      Loop
      lf.Close()
      Assert.Contains("RX" & LBL, got)
      Assert.DoesNotContain("RX" & &O204, got)
      Assert.DoesNotContain("TX" & LBL, got)
    Finally
      Finish(hw)
      System.IO.File.Delete(path)
    End Try
  End Sub

  ' Rule: a label counts as received while its age is below the channel's threshold (0 = no limit).
  <Fact>
  Public Sub StatusThreshold()
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Dim s As [Set] = Build(hw, di, ti)
    Try
      s.MinorCyclePeriod = 10000
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      System.Threading.Thread.Sleep(100)
      Dim rx As RxChannel = hw.A429_RxChannels(0)
      Dim rl As Label = rx.Labels(LBL)
      For Each t As Integer In New Integer() {0, 50, 1000000}
        hw.SetFreshThreshold(t)
        hw.Refresh()
        Assert.True(rl.Age >= 50)
        Assert.Equal(If(t = 50, LABEL_STATUS.NO_DATA_RECEIVED, LABEL_STATUS.DATA_RECEIVED), rl.Status)
      Next
    Finally
      Finish(hw)
    End Try
  End Sub

  ' Rules: parity (set parity BAD reaches the receiver), set and minor-cycle limits,
  ' range and format errors of SetValue.
  <Fact>
  Public Sub ParityLimitsAndRangeErrors()
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Dim s As [Set] = Build(hw, di, ti)
    Try
      Dim tx As TxChannel = hw.A429_TxChannels(0)
      ' range error: value kept, range in LastErrorText
      Assert.Equal(0, ti.SetValue(di, "100"))
      Dim raw As UInteger = ti.Raw
      Assert.NotEqual(0, ti.SetValue(di, "70000"))
      Assert.Contains("65535", hw.LastErrorText)
      Assert.Equal(raw, ti.Raw)
      Assert.NotEqual(0, ti.SetValue(di, "abc"))
      Assert.Equal(raw, ti.Raw)
      ' an SSM change keeps the data and moves bits 30-31 only
      ti.SSM = SSM_VALUES.SSM_00
      Assert.Equal(raw And &H1FFFFFFFUI, ti.Raw And &H1FFFFFFFUI)
      Assert.Equal(0UI, (ti.Raw >> 29) And 3UI)
      ti.SSM = SSM_VALUES.SSM_11
      ' odd parity by default: the 32 bits have an odd number of ones
      Assert.Equal(1, BitCount(ti.Raw) Mod 2)
      ' set limit: 8 sets per channel
      For i As Integer = 2 To 8
        Assert.NotNull(tx.Sets.Add("S" & i))
      Next
      Assert.Null(tx.Sets.Add("S9"))
      ' minor cycle limit: 0.08 ms bit period * 40 = 3.2 ms per word, 15 fit in 50 ms
      Dim mc As MinorCycle = s.MinorCycles(0)
      For n As Integer = 1 To 15
        mc.SequenceItems.Add(s.TransmitItems.Add(tx.Labels(n)))
      Next
      Assert.Equal(3.2, ti.TransmitTime)
      Assert.True(mc.SequenceItems(14).TransmitValid)
      Assert.False(mc.SequenceItems(15).TransmitValid)
      ' the same label and SDI give the same transmit item
      Assert.Same(ti, s.TransmitItems.Add(tx.Labels(LBL), SDI_VALUES.SDI_01))
      ' bad parity set live reaches the receiver
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      Dim rl As Label = hw.A429_RxChannels(0).Labels(LBL)
      Assert.Equal(PARITY.GOOD, rl.Parity)
      Assert.Equal(0L, rl.MsgErrorCount)
      s.Parity = PARITY.BAD
      Assert.Equal(0, BitCount(ti.Raw) Mod 2)
      hw.Refresh()
      Assert.Equal(PARITY.BAD, rl.Parity)
      Assert.True(rl.MsgErrorCount >= 1)
      Assert.Equal("100", di.Value.DisplayValue)
      ' words past the minor cycle are not sent
      Assert.Equal(LABEL_STATUS.DATA_RECEIVED, hw.A429_RxChannels(0).Labels(14).Status)
      Assert.Equal(LABEL_STATUS.NO_DATA_RECEIVED, hw.A429_RxChannels(0).Labels(15).Status)
      ' a raw word given as an Integer with bit 31 set keeps its data bits
      Assert.Equal(0, ti.SetValue(&H80345600))
      Assert.Equal(&H345400UI, ti.Raw And &H1FFFFC00UI)
    Finally
      Finish(hw)
    End Try
  End Sub

  Private Shared Function BitCount(ByVal v As UInteger) As Integer
    Dim n As Integer = 0
    While v <> 0UI
      n += CInt(v And 1UI) : v >>= 1
    End While
    Return n
  End Function

End Class
