Imports DorbeRen
Imports DorbeRen.M1553
Imports BC = DorbeRen.M1553.BusController
Imports RTE = DorbeRen.M1553.RTEmulator

' MIL-STD-1553 through HW with the soar/convert stand-ins: the bus controller's traffic and the
' emulated RT's answers are looped back to the bus monitor of the same channel.
<Collection("HW")>
Public Class M1553Tests

  Private Const U16 As CONVERSION_TYPE = CONVERSION_TYPE.CV_UNSIGNED_BIN
  Private Const VEC As MODE_CODES = MODE_CODES.TRANSMIT_VECTOR_WORD

  ' Channel 0 (refreshable), bus control and RT emulation, RT 5 emulated. Rx SA 3: "S" word 0,
  ' double word "D" words 1+2; Tx SA 4: "T"; mode 16: "V" (hex). BC set S1, one minor cycle:
  ' BC->RT 5/3 (3 words, bus A), RT 5/4->BC (2 words, bus B), mode 16 from RT 5 (bus B).
  Private Function Build(ByRef hw As HW) As BC.Set
    hw = New HW()
    Assert.Equal(0, hw.ActiveDevice.Open())
    Dim ch As Channel = hw.M1553_Channels.Add("BUS", True)
    ch.AllowBusControl = True
    ch.AllowRTEmulation = True
    Dim r As RT = ch(5)
    r.Name = "NAV"
    r.Emulated = True
    r(3).DataItems.Add("Speed", "S", 0, False, 16, 0, 16, 0, U16, 0, "kt", "", "", "")
    r(3).DataItems.Add("Dist", "D", 1, True, 32, 0, 32, 0, U16, 0, "m", "", "", "")
    r.TxMessages(4).DataItems.Add("Temp", "T", 0, False, 16, 0, 16, 0, U16, 0, "C", "", "", "")
    r.ModeMessages(VEC).DataItems.Add("Vector", "V", 0, False, 16, 0, 16, 0, CONVERSION_TYPE.CV_HEX, 0, "", "", "", "")
    Dim s As BC.Set = ch.BusController.Sets.Add("S1", 1)
    Dim ti As BC.TransmitItem = s.TransmitItems.Add(Nothing, r(3), PARITY.GOOD, 3)
    s(0).SequenceItems.Add(ti, BUS_HALF.A)
    s(0).SequenceItems.Add(s.TransmitItems.Add(r.TxMessages(4), Nothing, PARITY.GOOD, 2), BUS_HALF.B)
    s(0).SequenceItems.Add(s.TransmitItems.Add(r.ModeMessages(VEC), Nothing, PARITY.GOOD))
    Assert.Equal(0, ti.SetValue(0, r(3)("S"), "1234", PARITY.GOOD))
    Assert.Equal(0, ti.SetValue(1, r(3)("D"), "305419896", PARITY.GOOD))
    Dim es As RTE.Set = r.EmulationSets.Add("E1")
    Assert.Equal(0, es.Messages(4).SetValue(0, r.TxMessages(4)("T"), "77", PARITY.GOOD))
    Assert.Equal(0, es.Messages(0).SetValue(0, r.ModeMessages(VEC)("V"), "ABCD", PARITY.GOOD))
    Return s
  End Function

  Private Function Shown(ByVal hw As HW, ByVal di As DataItem) As String
    hw.Refresh()
    Return di.Value.DisplayValue
  End Function

  Private Sub Finish(ByVal hw As HW)
    hw.StopTest(True)
    hw.ActiveDevice.Close()
  End Sub

  <Fact>
  Public Sub BusMonitorDecodesBusTraffic()
    Dim hw As HW = Nothing
    Build(hw)
    Try
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      Dim r As RT = hw.M1553_Channels(0)(5)
      Dim rx As RxMessage = r(3)
      Assert.True(rx.MsgCount >= 1)
      Assert.Equal(3, rx.DataWords.Count)
      Assert.Equal(&H5678, rx.DataWords(2).Raw)
      Assert.Equal("1234", rx("S").Value.DisplayValue)
      Assert.Equal(305419896.0, rx("D").Value.Value)
      Assert.Equal(RX_MESSAGE_TYPE.BC_TO_RT, rx.Type)
      Assert.Equal(STATUS_RESPONSE.PRESENT, rx.RxStatusResponse)
      Dim tx As TxMessage = r.TxMessages(4)
      Assert.Equal(TX_MESSAGE_TYPE.RT_TO_BC, tx.Type)
      Assert.Equal(BUS_HALF.B, tx.Bus)
      Assert.Equal("77", tx("T").Value.DisplayValue)
      Assert.Equal("ABCD", r.ModeMessages(VEC)("V").Value.DisplayValue)
      Assert.Equal(RT_RESPONSE_STATUS.BUS_AB_RESPONDING, r.ResponseStatus)
      Assert.Equal(RT_COMMAND_STATUS.RX_COMMANDS, r.BusACommandStatus)
      Assert.Equal(RT_COMMAND_STATUS.TX_COMMANDS, r.BusBCommandStatus)
      Assert.Equal(RT_ERROR_STATUS.NO_ERRORS, r.ErrorStatus)
      ' an MSB weight given at Add scales the word (LSB 0.5), and a copied channel keeps it
      Dim half As DataItem = rx.DataItems.Add("Half", "H", 0, False, 16, 0, 16, 16384, U16, 1, "", "", "", "")
      Assert.Equal("617.0", Shown(hw, half))
      hw.StopTest()
      Dim ch2 As Channel = hw.M1553_Channels.Add("B2")
      ch2.Copy(hw.M1553_Channels(0))
      Assert.Equal(16384.0, ch2(5)(3)(2).MSBWeight)
    Finally
      Finish(hw)
    End Try
  End Sub

  <Fact>
  Public Sub BusControllerSetValueAndMakeActive()
    Dim hw As HW = Nothing
    Dim s1 As BC.Set = Build(hw)
    Try
      Dim bus As BC.BusController = hw.M1553_Channels(0).BusController
      Dim speed As DataItem = hw.M1553_Channels(0)(5)(3)("S")
      Dim ti As BC.TransmitItem = s1.TransmitItems(0)
      Dim s2 As BC.Set = bus.Sets.Add("S2", 1)
      Dim ti2 As BC.TransmitItem = s2.TransmitItems.Add(Nothing, speed.Message, PARITY.GOOD, 1)
      s2(0).SequenceItems.Add(ti2)
      Assert.Equal(0, ti2.SetValue(0, speed, "999", PARITY.GOOD))
      Assert.Same(s1, bus.ActiveSet)
      Assert.Equal(0, hw.StartTest())
      Assert.Equal("1234", Shown(hw, speed))
      Assert.Equal(0, ti.SetValue(0, speed, "4321", PARITY.GOOD))
      Assert.Equal("4321", Shown(hw, speed))
      ' a value out of range leaves the word and says why
      Assert.NotEqual(0, ti.SetValue(0, speed, "70000", PARITY.GOOD))
      Assert.Contains("between", hw.LastErrorText)
      Assert.Equal(4321, ti(0).Raw)
      Assert.Equal(0, s2.MakeActive())
      Assert.False(s1.Active)
      Assert.Equal("999", Shown(hw, speed))
      Assert.Equal(0, bus.MakeActiveSet(0))
      Assert.Equal("4321", Shown(hw, speed))
    Finally
      Finish(hw)
    End Try
  End Sub

  <Fact>
  Public Sub RTEmulatorAnswersWithSetDataAndStatus()
    Dim hw As HW = Nothing
    Build(hw)
    Try
      Dim r As RT = hw.M1553_Channels(0)(5)
      Dim tx As TxMessage = r.TxMessages(4)
      Dim e2 As RTE.Set = r.EmulationSets.Add("E2")
      Assert.Equal(0, e2.Messages(4).SetValue(0, tx("T"), "88", PARITY.GOOD))
      r.EmulatedStatusWord.ServiceRequest = True
      Assert.Equal((5 << 11) Or &H100, r.EmulatedStatusWord.Raw)
      Assert.True(r.EmulationSets(0).Active)
      Assert.Equal(0, hw.StartTest())
      Assert.Equal("77", Shown(hw, tx("T")))
      Assert.True(tx.TxStatusWord.ServiceRequest)
      r.EmulatedStatusWord.Busy = True
      hw.Refresh()
      Assert.Equal((5 << 11) Or &H108, tx.TxStatusWord.Raw)
      r.EmulationSets(0).Messages(4).DataWords(0).Raw = 55
      Assert.Equal("55", Shown(hw, tx("T")))
      Assert.Equal(0, e2.MakeActive())
      Assert.Equal("88", Shown(hw, tx("T")))
    Finally
      Finish(hw)
    End Try
  End Sub

  <Fact>
  Public Sub SaveOpenRoundTrip()
    Dim hw As HW = Nothing
    Build(hw)
    Dim f As String = Path.Combine(Path.GetTempPath(), "m1553_" & Guid.NewGuid().ToString("N") & ".xml")
    Try
      Dim ch As Channel = hw.M1553_Channels(0)
      ch(5).EmulatedStatusWord.TerminalFlag = True
      ch(5)(3).DataWords.WordName(1) = "DistHi"
      ch.BusController.Sets.Add("S2", 2).MinorCyclePeriod = 40
      ' a hidden data item and a blank sequence item are kept
      ch(5).TxMessages(4)(0).Visible = False
      Dim used As Double = ch.BusController(0)(0).UsedPeriod
      ch.BusController(0)(0).SequenceItems.Add()
      Assert.Equal(used, ch.BusController(0)(0).UsedPeriod)
      ' with live changes not persisted, a saved word is written even when the live one is 0
      hw.PersistSetValueChangesOnSave = False
      ch.BusController(0).SaveValues() : ch(5).EmulationSets(0).SaveValues()
      Assert.Equal(0, ch.BusController(0).TransmitItems(0).SetValue(2, 0, PARITY.GOOD))
      Assert.Equal(0, hw.Package.Save(f))
      hw.ActiveDevice.Close()
      hw = New HW()
      Assert.Equal(0, hw.Package.Open(f))
      ch = hw.M1553_Channels(0)
      Dim r As RT = ch(5)
      Assert.True(ch.AllowBusControl And ch.AllowRTEmulation And r.Emulated)
      Assert.Equal("NAV", r.Name)
      Assert.True(r.EmulatedStatusWord.TerminalFlag)
      Assert.Equal("DistHi", r(3).DataWords.WordName(1))
      Assert.True(r(3)(1).DoubleWord)
      Assert.Equal("Temp", r.TxMessages(4)(0).Name)
      Assert.False(r.TxMessages(4)(0).Visible)
      Assert.Equal(CONVERSION_TYPE.CV_HEX, r.ModeMessages(VEC)(0).ConversionType)
      Dim s As BC.Set = ch.BusController(0)
      Assert.True(s.Active)
      Assert.Equal(40, ch.BusController(1).MinorCyclePeriod)
      Assert.Same(r(3), s.TransmitItems(0).Destination)
      Assert.Same(r.TxMessages(4), s.TransmitItems(1).Source)
      Assert.Equal(&H5678, s.TransmitItems(0)(2).Raw)
      Assert.Equal(BUS_HALF.B, s(0)(1).Bus)
      Assert.Same(s.TransmitItems(2), s(0)(2).TransmitItem)
      Assert.Null(s(0)(3).TransmitItem)
      Assert.Equal(77, r.EmulationSets(0).Messages(4).DataWords(0).Raw)
      Assert.Equal(&HABCD, r.EmulationSets(0).Messages(0).DataWords(VEC).Raw)
    Finally
      hw.ActiveDevice.Close()
      File.Delete(f)
    End Try
  End Sub

  ' Double words split high word first, both words checked before either is written; bad parity
  ' of data, status and command words reaches the monitor.
  <Fact>
  Public Sub DoubleWordsAndParity()
    Dim hw As HW = Nothing
    Dim s As BC.Set = Build(hw)
    Try
      Dim ch As Channel = hw.M1553_Channels(0)
      Dim r As RT = ch(5)
      Dim ti As BC.TransmitItem = s.TransmitItems(0)
      s.TransmitItems(1).Parity = PARITY.BAD
      r.EmulatedStatusWord.Parity = PARITY.BAD
      Assert.Equal(0, hw.StartTest())
      Assert.Equal(0, ti.SetDoubleValue(1, &HCAFEBABEUI, PARITY.BAD))
      Assert.Equal(-1, ti.SetDoubleValue(2, 1UI, PARITY.GOOD))
      Assert.Equal(-1, s.TransmitItems(1).SetValue(0, 1, PARITY.GOOD))
      hw.Refresh()
      Dim rx As RxMessage = r(3)
      Assert.Equal(&HCAFE, rx.DataWords(1).Raw)
      Assert.Equal(3405691582.0, rx("D").Value.Value)
      Assert.Equal(PARITY.BAD, rx.DataWords(2).Parity)
      Assert.Equal(PARITY.BAD, rx.Parity)
      Assert.Equal(PARITY.BAD, rx.StatusWord.Parity)
      ' a command word with bad parity is counted as malformed, not decoded
      Assert.Equal(0L, r.TxMessages(4).MsgCount)
      Assert.True(ch.GetProperty(PROPERTY_TYPE.COUNT_MALFORMED) > 0)
      Dim m As RTE.Message = r.EmulationSets(0).Messages(4)
      Assert.Equal(0, m.SetDoubleValue(0, &H10002UI, PARITY.GOOD))
      Assert.Equal(2, m.DataWords(1).Raw)
      Assert.Equal(-1, m.SetDoubleValue(31, 1UI, PARITY.GOOD))
    Finally
      Finish(hw)
    End Try
  End Sub

  ' Which source/destination pairs make a transmit item; mode codes below 16 carry no data
  ' word, 16 and up one; mode commands from the bus controller are monitored.
  <Fact>
  Public Sub ModeCodesAndTransmitItemRules()
    Dim hw As HW = Nothing
    Dim s As BC.Set = Build(hw)
    Try
      Dim r As RT = hw.M1553_Channels(0)(5)
      Dim items As BC.TransmitItemCollection = s.TransmitItems
      Assert.Null(items.Add(Nothing, Nothing, PARITY.GOOD, 1))
      Assert.Null(items.Add(Nothing, r.TxMessages(4), PARITY.GOOD, 2))
      Assert.Null(items.Add(r(3), Nothing, PARITY.GOOD, 2))
      Assert.Null(items.Add(r.TxMessages(4), r(7), PARITY.GOOD, 2))
      Assert.Same(items(0), items.Add(Nothing, r(3), PARITY.GOOD, 3))
      Assert.Equal(TRANSMIT_TYPE.RT_RT, items.Add(hw.M1553_Channels(0)(6).TxMessages(1), r(7), PARITY.GOOD, 2).Type)
      Dim sync As BC.TransmitItem = items.Add(Nothing, r.ModeMessages(MODE_CODES.SYNCHRONISE), PARITY.GOOD, 9)
      Assert.Equal(0, sync.WordCount)
      Dim syncd As BC.TransmitItem = items.Add(Nothing, r.ModeMessages(MODE_CODES.SYNCHRONISE_WITH_DATA), PARITY.GOOD)
      Assert.Equal(1, syncd.WordCount)
      Assert.Equal(0, syncd.SetValue(0, &H55AA, PARITY.GOOD))
      s(0).SequenceItems.Add(sync, BUS_HALF.A)
      s(0).SequenceItems.Add(syncd)
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      Dim m1 As ModeMessage = r.ModeMessages(MODE_CODES.SYNCHRONISE)
      Assert.True(m1.MsgCount >= 1)
      Assert.Equal(MODE_MESSAGE_TYPE.COMMAND_WITHOUT_DW, m1.Type)
      Dim m17 As ModeMessage = r.ModeMessages(MODE_CODES.SYNCHRONISE_WITH_DATA)
      Assert.Equal(MODE_MESSAGE_TYPE.COMMAND_WITH_DW, m17.Type)
      Assert.Equal(&H55AA, m17.DataWords(0).Raw)
      Assert.Equal(17, m17.CommandWord.DataWordCount)
      Assert.Equal(FLOW_TYPE.RX, m17.CommandWord.Flow)
    Finally
      Finish(hw)
    End Try
  End Sub

  ' The first set is active; MakeActive while idle only moves the flag; a running switch loads
  ' the idle hardware buffer, and updates go to the buffer each set really sits in.
  <Fact>
  Public Sub SetSwitchingRules()
    Dim hw As HW = Nothing
    Dim s1 As BC.Set = Build(hw)
    Try
      Dim ch As Channel = hw.M1553_Channels(0)
      Dim r As RT = ch(5)
      Dim speed As DataItem = r(3)("S")
      Dim temp As DataItem = r.TxMessages(4)("T")
      Dim s2 As BC.Set = ch.BusController.Sets.Add("S2", 1)
      Dim s3 As BC.Set = ch.BusController.Sets.Add("S3", 1)
      Dim ti3 As BC.TransmitItem = s3.TransmitItems.Add(Nothing, r(3), PARITY.GOOD, 1)
      s3(0).SequenceItems.Add(ti3)
      Dim s4 As BC.Set = ch.BusController.Sets.Add("S4", 1)
      s4(0).SequenceItems.Add(s4.TransmitItems.Add(Nothing, r(3), PARITY.GOOD, 1))
      Assert.Equal(0, s4.TransmitItems(0).SetValue(0, speed, "555", PARITY.GOOD))
      Assert.Equal(0, s2.MakeActive())
      Assert.Equal(0, s1.MakeActive())
      Assert.False(s2.Active)
      Dim e2 As RTE.Set = r.EmulationSets.Add("E2")
      Dim e3 As RTE.Set = r.EmulationSets.Add("E3")
      Assert.False(e3.Active)
      Assert.Equal(0, hw.StartTest())
      ch.RTEmulator.RTResponseTime = 12
      Assert.Equal(12.0, ch.RTEmulator.RTResponseTime)
      ' a set neither running nor last run changes in memory only
      Assert.Equal(0, ti3.SetValue(0, speed, "777", PARITY.GOOD))
      s2.MinorCyclePeriod = 30
      Assert.Equal(30, s2.MinorCyclePeriod)
      Assert.Equal("1234", Shown(hw, speed))
      Assert.Equal(0, s3.MakeActive())
      Assert.Equal("777", Shown(hw, speed))
      ' the set left behind keeps its buffer: updated there, switched back without a reload
      Assert.Equal(0, s1.TransmitItems(0).SetValue(0, speed, "1111", PARITY.GOOD))
      Assert.Equal("777", Shown(hw, speed))
      Assert.Equal(0, s1.MakeActive())
      Assert.Equal("1111", Shown(hw, speed))
      ' deleting a set before the one left behind: the set that moves into its number still loads
      s2.Delete()
      Assert.Equal(0, s4.MakeActive())
      Assert.Equal("555", Shown(hw, speed))
      Assert.Equal(0, s1.MakeActive())
      ' RT emulator: set 2 goes to hardware buffer 1, and live updates follow it there
      Assert.Equal(0, e3.MakeActive())
      Assert.Equal(0, e3.Messages(4).SetValue(0, temp, "42", PARITY.GOOD))
      Assert.Equal("42", Shown(hw, temp))
      e3.Delete()
      Assert.True(r.EmulationSets(0).Active)
      Assert.False(e2.Active)
    Finally
      Finish(hw)
    End Try
  End Sub

End Class
