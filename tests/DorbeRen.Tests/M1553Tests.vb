Imports DorbeRen
Imports DorbeRen.M1553
Imports BC = DorbeRen.M1553.BusController
Imports RTE = DorbeRen.M1553.RTEmulator

' MIL-STD-1553 through HW with the soar/convert stand-ins: the bus controller's traffic and the
' emulated RT's answers are looped back to the bus monitor of the same channel.
<Collection("HW")>
Public Class M1553Tests

  Private Const U16 As CONVERSION_TYPE = CONVERSION_TYPE.CV_UNSIGNED_BIN

  ' Channel 0 (refreshable) with bus control and RT emulation; RT 5 emulated. Rx SA 3 carries
  ' "Speed" (word 0) and the double word "Dist" (words 1+2); Tx SA 4 carries "Temp" (word 0);
  ' mode code 16 (transmit vector word) carries "Vector". BC set "S1": BC->RT 5/3 (3 words),
  ' RT 5/4->BC (2 words), mode 16 from RT 5, in one minor cycle.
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
    r.ModeMessages(MODE_CODES.TRANSMIT_VECTOR_WORD).DataItems.Add("Vector", "V", 0, False, 16, 0, 16, 0, CONVERSION_TYPE.CV_HEX, 0, "", "", "", "")
    Dim s As BC.Set = ch.BusController.Sets.Add("S1", 1)
    Dim ti As BC.TransmitItem = s.TransmitItems.Add(Nothing, r(3), PARITY.GOOD, 3)
    s(0).SequenceItems.Add(ti, BUS_HALF.A)
    s(0).SequenceItems.Add(s.TransmitItems.Add(r.TxMessages(4), Nothing, PARITY.GOOD, 2), BUS_HALF.B)
    s(0).SequenceItems.Add(s.TransmitItems.Add(r.ModeMessages(MODE_CODES.TRANSMIT_VECTOR_WORD), Nothing, PARITY.GOOD))
    Assert.Equal(0, ti.SetValue(0, r(3)("S"), "1234", PARITY.GOOD))
    Assert.Equal(0, ti.SetValue(1, r(3)("D"), "305419896", PARITY.GOOD))
    Dim es As RTE.Set = r.EmulationSets.Add("E1")
    Assert.Equal(0, es.Messages(4).SetValue(0, r.TxMessages(4)("T"), "77", PARITY.GOOD))
    Assert.Equal(0, es.Messages(0).SetValue(0, r.ModeMessages(MODE_CODES.TRANSMIT_VECTOR_WORD)("V"), "ABCD", PARITY.GOOD))
    Return s
  End Function

  Private Sub Finish(ByVal hw As HW)
    hw.StopTest(True)
    hw.ActiveDevice.Close()
  End Sub

  <Fact>
  Public Sub BusMonitorDecodesBusControllerTraffic()
    Dim hw As HW = Nothing
    Build(hw)
    Try
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      Dim r As RT = hw.M1553_Channels(0)(5)
      Dim rx As RxMessage = r(3)
      Assert.True(rx.MsgCount >= 1)
      Assert.Equal(3, rx.DataWords.Count)
      Assert.Equal(1234, rx.DataWords(0).Raw)
      Assert.Equal(&H1234, rx.DataWords(1).Raw)
      Assert.Equal(&H5678, rx.DataWords(2).Raw)
      Assert.Equal("1234", rx("S").Value.DisplayValue)
      Assert.Equal(305419896.0, rx("D").Value.Value)
      Assert.Equal(RX_MESSAGE_TYPE.BC_TO_RT, rx.Type)
      Assert.Equal(STATUS_RESPONSE.PRESENT, rx.RxStatusResponse)
      Assert.Equal(5, rx.CommandWord.RTNumber)
      Assert.Equal(3, rx.CommandWord.SubAddress)
      Assert.Equal(BUS_HALF.A, rx.Bus)
      Dim tx As TxMessage = r.TxMessages(4)
      Assert.True(tx.MsgCount >= 1)
      Assert.Equal(TX_MESSAGE_TYPE.RT_TO_BC, tx.Type)
      Assert.Equal(BUS_HALF.B, tx.Bus)
      Assert.Equal("77", tx("T").Value.DisplayValue)
      Dim md As ModeMessage = r.ModeMessages(MODE_CODES.TRANSMIT_VECTOR_WORD)
      Assert.True(md.MsgCount >= 1)
      Assert.Equal("ABCD", md("V").Value.DisplayValue)
      Assert.Equal(RT_RESPONSE_STATUS.BUS_AB_RESPONDING, r.ResponseStatus)
      Assert.Equal(RT_COMMAND_STATUS.RXTX_COMMANDS, r.BusACommandStatus)
      Assert.Equal(RT_ERROR_STATUS.NO_ERRORS, r.ErrorStatus)
      Assert.Equal(0L, hw.M1553_Channels(0)(6).TxMessages(4).MsgCount)
    Finally
      Finish(hw)
    End Try
  End Sub

End Class
