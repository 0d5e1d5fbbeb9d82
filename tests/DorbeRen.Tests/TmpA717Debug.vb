Imports DorbeRen.A717
Public Class TmpA717DebugZ
  <Fact>
  Public Sub Dbg()
    Dim log As New System.Text.StringBuilder
    Dim hw As New DorbeRen.HW()
    Dim st As Integer = 0
    Try
      Dim rx As RxChannel = hw.A717_RxChannels(0)
      st = 1
      If rx Is Nothing Then rx = hw.A717_RxChannels.Add("", False, WORD_RATE.WR_64)
      st = 2
      rx(SUBFRAME_TYPE.SUBFRAME_1) = CShort(CInt("&H" & "247"))
      st = 3
      rx.WordRate = CByte(CType("1", Integer))
      rx.SyncPolicy = True
      st = 4
      Dim w As Word = rx.Words(CByte(CInt("65") \ 64), CInt("65") Mod 64)
      w.Name = "SF1W1" : w.Logged = True : w.Comment = "c"
      st = 5
      Dim tx As TxChannel = hw.A717_TxChannels(0)
      If tx Is Nothing Then tx = hw.A717_TxChannels.Add("", False, WORD_RATE.WR_64)
      st = 6
      Dim s As [Set] = tx.Sets.Add("S1")
      s.MakeActive()
      tx.Amplitude = CType("5", Byte)
      st = 7
      Dim w2 As Word = tx.Words(CByte(CInt("66") \ 64), CInt("66") Mod 64)
      Dim ti As TransmitItem = s.TransmitItems(w2)
      st = 8
      Dim o As Object = "0"
      Dim sq As SequenceItem = s(CType(o, SUBFRAME_TYPE))(CInt("2"))
      st = 9
      sq.TransmitItem = ti
      sq.SyncPattern = SYNC_PATTERN.SP_NONE
      Dim wc As Object = "0"
      ti.FunctionRef = wc
      st = 10
    Catch ex As Exception
      log.AppendLine(st & " " & ex.ToString())
    End Try
    Assert.True(False, st & vbLf & log.ToString())
  End Sub
End Class
