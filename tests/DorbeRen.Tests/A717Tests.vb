Imports DorbeRen
Imports DorbeRen.A717

' ARINC 717 receive/transmit through HW, with the soar/convert stand-ins (Tx n loops to Rx n).
<Collection("HW")>
Public Class A717Tests

  Private Const SF2 As SUBFRAME_TYPE = SUBFRAME_TYPE.SUBFRAME_2

  ' Rx channel 0 (refreshable) with word 2/5 "ALT" (12-bit unsigned, LSB 1); Tx channel 0 with
  ' set "S1" (active, made first) and "S2"; ti = S1's transmit item for word 2/5.
  Private Function Build(ByRef hw As HW, ByRef di As DataItem, ByRef ti As TransmitItem) As [Set]
    ' A fresh HW is built for every test, so no channel, set or device state carries over between
    ' tests.
    hw = New HW()
    Assert.Equal(0, hw.ActiveDevice.Open())
    ' True makes the Rx channel refreshable, which lets hw.Refresh update its words.
    Dim rx As RxChannel = hw.A717_RxChannels.Add("RX0", True)
    Dim tx As TxChannel = hw.A717_TxChannels.Add("TX0")
    rx.Words(SF2, 5).Name = "ALT"
    ' The field is 12 bits long with bit 12 at the top and an MSB weight of 2048, so the LSB
    ' weight is 2048 / 2^11 = 1. A raw value of 1234 therefore decodes as "1234".
    di = rx.Words(SF2, 5).DataItems.Add("Altitude", 1, 12, 0, 12, 2048, CONVERSION_TYPE.CV_UNSIGNED_BIN, 0, "ft", "", "", "")
    ' S1 is added first and the tests expect it to be active. S2 is added next and stays idle.
    Dim s As [Set] = tx.Sets.Add("S1")
    tx.Sets.Add("S2")
    ti = s.TransmitItems(tx.Words(SF2, 5))
    Return s
  End Function

  Private Sub Finish(ByVal hw As HW)
    ' The test is stopped before the device is closed. Because this runs from Finally blocks, the
    ' card is freed for the next test in the "HW" collection even after a failed assert.
    hw.StopTest(True)
    hw.ActiveDevice.Close()
  End Sub

  <Fact>
  Public Sub ReceiveDecodesLoopedWords()
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Build(hw, di, ti)
    Try
      Dim rx As RxChannel = hw.A717_RxChannels(0)
      rx.BarkerCode(SUBFRAME_TYPE.SUBFRAME_1) = &H247
      hw.A717_TxChannels(0).BarkerCode(SUBFRAME_TYPE.SUBFRAME_1) = &H247
      Assert.Equal(0, ti.SetValue(di, "1234"))
      Assert.Equal(0, hw.StartTest())
      hw.RefreshEnabled = True
      hw.Refresh()
      Dim w As Word = rx.Words(SF2, 5)
      Assert.Equal(WORD_STATUS.DATA_RECEIVED, w.Status)
      Assert.True(w.MsgCount >= 1)
      ' Raw and display value agree only because the data item's LSB weight is 1.
      Assert.Equal(1234, w.Raw)
      Assert.Equal("1234", di.Value.DisplayValue)
      Assert.Equal("1234", w(0).Value.DisplayValue)
      Assert.Equal(&H247, rx.SubFrames(SUBFRAME_TYPE.SUBFRAME_1)(0).Raw)
      Assert.Equal("Barker Code 1", rx.SubFrames(SUBFRAME_TYPE.SUBFRAME_1)(0).Name)
      ' BarkerCode is read back as a Short, hence the S suffix on the expected value.
      Assert.Equal(&H247S, rx.BarkerCode(SUBFRAME_TYPE.SUBFRAME_1))
    Finally
      Finish(hw)
    End Try
  End Sub

  <Fact>
  Public Sub TransmitSetValueSequenceMakeActiveAndRevert()
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Dim s1 As [Set] = Build(hw, di, ti)
    Try
      Dim tx As TxChannel = hw.A717_TxChannels(0)
      Dim rx As RxChannel = hw.A717_RxChannels(0)
      Dim s2 As [Set] = tx.Sets(1)
      Dim ti2 As TransmitItem = s2.TransmitItems(tx.Words(SF2, 5))
      Assert.True(s1.Active) : Assert.False(s2.Active)
      ' Item numbers run subframe by subframe: subframe 2 starts after subframe 1's 64 items, so
      ' word 5 of it is 64 + 5 = 69.
      Assert.Equal(69, ti.Number)                        ' subframe 2 word 5 at 64 words a subframe
      ' A sequence slot starts out pointing at the transmit item of its own word number.
      Assert.Same(ti, s1(SF2)(5).TransmitItem)
      ' slot 6 of subframe 2 also sends word 5
      s1(SF2)(6).TransmitItem = ti
      ' Each set holds its own value. Only the active S1 is sent, so 3210 stays hidden until S2 is
      ' made active.
      Assert.Equal(0, ti.SetValue(di, "1234"))
      Assert.Equal(0, ti2.SetValue(di, "3210"))
      Assert.Equal(1234S, ti.Raw)
      s1.SaveValues()
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      Assert.Equal("1234", di.Value.DisplayValue)
      ' Slot 6 now repeats word 5's item, so Rx word 6 receives 1234 as well.
      Assert.Equal(1234, rx.Words(SF2, 6).Raw)
      ' live update of the active set
      Assert.Equal(0, ti.SetValue(di, "777"))
      hw.Refresh()
      Assert.Equal("777", di.Value.DisplayValue)
      ' switch sets live
      Assert.Equal(0, s2.MakeActive())
      Assert.False(s1.Active)
      Assert.Same(s2, tx.ActiveSet)
      hw.Refresh()
      Assert.Equal("3210", di.Value.DisplayValue)
      ' S2's slot 6 still sends S2's own word-6 item, which was never set, so the receiver reads 0
      ' there.
      Assert.Equal(0, rx.Words(SF2, 6).Raw)
      ' revert the idle set 1 to its saved value, then switch back to it
      s1.RevertToSaveValues()
      ' Reverting works on the idle set too: 777 is replaced by the saved 1234 before S1 is sent
      ' again.
      Assert.Equal(1234S, ti.Raw)
      ' MakeActiveSet takes a set index, and index 0 is S1.
      Assert.Equal(0, tx.MakeActiveSet(0))
      hw.Refresh()
      Assert.Equal("1234", di.Value.DisplayValue)
      ' the transmit word reads back what is sent
      tx.SetRefreshable(True)
      hw.Refresh()
      Assert.Equal(1234, tx.Words(SF2, 5).Raw)
    Finally
      Finish(hw)
    End Try
  End Sub

  <Fact>
  Public Sub PackageSaveOpenRoundTrip()
    ' A GUID in the file name keeps repeated runs from colliding. The file is deleted in Finally.
    Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "a717_" & Guid.NewGuid().ToString("N") & ".xml")
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Dim s1 As [Set] = Build(hw, di, ti)
    Try
      Dim tx As TxChannel = hw.A717_TxChannels(0)
      hw.A717_RxChannels(0).BarkerCode(SUBFRAME_TYPE.SUBFRAME_3) = &HA47
      tx.WordRate = WORD_RATE.WR_128
      di.Visible = False
      ' ti is fetched again after the rate change resized the set. Word 5 of subframe 2 is now
      ' item 128 + 5 = 133.
      ti = s1.TransmitItems(tx.Words(SF2, 5))
      ti.SetValue(di, "1234")
      tx.Sets(1).TransmitItems(3).FunctionRef = 2
      tx.Sets(1).TransmitItems(3).SetValue(7)
      s1(SF2)(6).TransmitItem = ti
      s1(SF2)(6).SyncPattern = SYNC_PATTERN.SP_101
      ' S2 is made active before saving, so the reopened package must report S2 active and S1
      ' idle.
      tx.Sets(1).MakeActive()
      tx.Sets(1).Comment = "second"
      ' with live changes not persisted, the saved values are written even where the live one is 0
      hw.PersistSetValueChangesOnSave = False
      s1.SaveValues() : tx.Sets(1).SaveValues()
      Assert.Equal(0, ti.SetValue(0S))
      Assert.Equal(0, hw.Package.Save(path))

      Dim hw2 As New HW()
      Assert.Equal(0, hw2.Package.Open(path))
      Assert.Equal(1, hw2.A717_RxChannels.Count)
      Assert.Equal(1, hw2.A717_TxChannels.Count)
      Dim rx2 As RxChannel = hw2.A717_RxChannels(0)
      Assert.Equal("RX0", rx2.Name)
      Assert.Equal(&HA47S, rx2.BarkerCode(SUBFRAME_TYPE.SUBFRAME_3))
      Assert.Equal("ALT", rx2.Words(SF2, 5).Name)
      Dim di2 As DataItem = rx2.Words(SF2, 5)(0)
      Assert.Equal("Altitude", di2.Name)
      Assert.Equal(12, di2.MSBPos)
      Assert.Equal(2048.0, di2.MSBWeight)
      Assert.False(di2.Visible)
      Dim tx2 As TxChannel = hw2.A717_TxChannels(0)
      Assert.Equal(WORD_RATE.WR_128, tx2.WordRate)
      Assert.Equal(2, tx2.Sets.Count)
      Dim a As [Set] = tx2.Sets(0), b As [Set] = tx2.Sets(1)
      Assert.Equal("S1", a.Name) : Assert.Equal("S2", b.Name) : Assert.Equal("second", b.Comment)
      Assert.False(a.Active) : Assert.True(b.Active)
      Assert.Equal(512, a.TransmitItems.Count)
      Assert.Equal(1234S, a.TransmitItems(133).Raw)
      ' The slot keeps pointing at the very item it shares with slot 5 after the reload, not at a
      ' copy.
      Assert.Same(a.TransmitItems(133), a(SF2)(6).TransmitItem)
      Assert.Equal(SYNC_PATTERN.SP_101, a(SF2)(6).SyncPattern)
      ' Slot 7 was never changed, so it still maps to item 128 + 7 of its own word.
      Assert.Same(a.TransmitItems(7 + 128), a(SF2)(7).TransmitItem)
      Assert.Equal(7S, b.TransmitItems(3).Raw)
      Assert.Equal(2, b.TransmitItems(3).FunctionRef)
    Finally
      Finish(hw)
      System.IO.File.Delete(path)
    End Try
  End Sub

  <Fact>
  Public Sub WordRateResizesSetsAndKeepsBarkerCodes()
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Dim s1 As [Set] = Build(hw, di, ti)
    Try
      Dim tx As TxChannel = hw.A717_TxChannels(0)
      tx.BarkerCode(SUBFRAME_TYPE.SUBFRAME_4) = &HDB8
      tx.WordRate = WORD_RATE.WR_256
      Assert.Equal(256, tx.SubFrameSize)
      Assert.Equal(256, tx.SubFrames(SUBFRAME_TYPE.SUBFRAME_4).Words.Count)
      ' Four subframes of 256 words each give 1024 transmit items.
      Assert.Equal(1024, s1.TransmitItems.Count)
      Assert.Equal(256, s1(SUBFRAME_TYPE.SUBFRAME_4).SequenceItems.Count)
      ' Subframe 4 is the fourth block, so word 9 of it is item 3 × 256 + 9 = 777.
      Assert.Same(s1.TransmitItems(3 * 256 + 9), s1(SUBFRAME_TYPE.SUBFRAME_4)(9).TransmitItem)
      Assert.Same(tx.Words(SUBFRAME_TYPE.SUBFRAME_4, 9), s1.TransmitItems(3 * 256 + 9).Word)
      Assert.Equal(&HDB8S, tx.BarkerCode(SUBFRAME_TYPE.SUBFRAME_4))
      ' An index past the subframe's last slot (0..255) yields Nothing rather than an exception.
      Assert.Null(s1(SF2)(256))
      ' an unknown rate is stored as 64
      tx.WordRate = WORD_RATE.WR_UNKNOWN
      Assert.Equal(WORD_RATE.WR_64, tx.WordRate)
      ' Back at 64 words a subframe, the set shrinks to 4 × 64 = 256 items.
      Assert.Equal(256, s1.TransmitItems.Count)
      Assert.Equal(64, s1(SF2).SequenceItems.Count)
    Finally
      Finish(hw)
    End Try
  End Sub

  <Fact>
  Public Sub SetRulesRangeDeleteCopy()
    Dim hw As HW = Nothing, di As DataItem = Nothing, ti As TransmitItem = Nothing
    Dim s1 As [Set] = Build(hw, di, ti)
    Try
      Dim tx As TxChannel = hw.A717_TxChannels(0)
      Dim s2 As [Set] = tx.Sets(1)
      ' raw range 0..4095: outside is refused and the value kept
      Assert.Equal(0, ti.SetValue(4095S))
      Assert.Equal(-1, ti.SetValue(4096S))
      Assert.Equal(-1, ti.SetValue(-1S))
      Assert.Equal(4095S, ti.Raw)
      ' encode out of range: error and range text, value kept
      Assert.NotEqual(0, ti.SetValue(di, "5000"))
      Assert.Equal("Could not set transmit value. Value must be between 0 to 4095.", hw.LastErrorText)
      Assert.Equal(4095S, ti.Raw)
      ' identity of sets
      Assert.Equal("2,0,1", CType(s2, ISet).XMLRepresentation)
      Assert.Equal(BUS_TYPE.A717, s2.BusType)
      Assert.Same(tx, s2.Channel)
      ' copy: values and sequence follow by number
      s1(SF2)(6).TransmitItem = ti
      s1(SF2)(6).SyncPattern = SYNC_PATTERN.SP_LONG
      ' Copy overwrites the name as well, so the set added with an empty name becomes "S1".
      Dim s3 As [Set] = tx.Sets.Add("")
      s3.Copy(s1)
      Assert.Equal("S1", s3.Name)
      Assert.Equal(4095S, s3.TransmitItems(69).Raw)
      ' Copying maps slots by item number: the copy's slot 6 points at the copy's own item 69, not
      ' at S1's.
      Assert.Same(s3.TransmitItems(69), s3(SF2)(6).TransmitItem)
      Assert.Equal(SYNC_PATTERN.SP_LONG, s3(SF2)(6).SyncPattern)
      ' deleting the active set hands over to the first remaining one; numbers shift
      s1.Delete()
      Assert.Equal(2, tx.Sets.Count)
      Assert.True(s2.Active)
      Assert.Equal(0, s2.Number)
      Assert.Equal(1, s3.Number)
      ' copying the channel copies its sets
      Dim tx2 As TxChannel = hw.A717_TxChannels.Add("TX1")
      ' Copying a Tx channel brings over both remaining sets, their values, and which one is
      ' active.
      tx2.Copy(tx)
      Assert.Equal(2, tx2.Sets.Count)
      Assert.Equal(4095S, tx2.Sets(1).TransmitItems(69).Raw)
      Assert.True(tx2.Sets(0).Active)
      ' copying an Rx channel keeps its data items' MSB weight, and the copy's barker codes are its own
      Dim rx2 As RxChannel = hw.A717_RxChannels.Add("RX1")
      rx2.Copy(hw.A717_RxChannels(0))
      Assert.Equal(2048.0, rx2.Words(SF2, 5)(0).MSBWeight)
      ' Writing the copy's barker code must leave the source channel's code unchanged.
      rx2.BarkerCode(SF2) = &H123S
      Assert.NotEqual(&H123S, hw.A717_RxChannels(0).BarkerCode(SF2))
    Finally
      Finish(hw)
    End Try
  End Sub

End Class
