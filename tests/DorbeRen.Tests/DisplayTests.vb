Imports System.Drawing
Imports DorbeRen
Imports DorbeRen.Display
Imports PgI = DorbeRen.Display.PageItem
Imports Act = DorbeRen.Display.Action
Imports DD = DorbeRen.Data

' Display pages, page items with bound sources, and button actions, saved and opened through the
' Package with the soar/convert stand-ins. Nothing here creates a window.
<Collection("HW")>
Public Class DisplayTests

  ''' <summary>
  ''' A429 labels are numbered in octal, so &amp;O203 is label 203. The same constant indexes the Rx
  ''' labels in Build, in Sources and in the trigger test, so they all reach one label.
  ''' </summary>
  Private Const LBL As Integer = &O203

  ' A429 Rx label 203 item "Alt" (16-bit unsigned), Tx channel with sets S1/S2, A717 Rx word
  ' (subframe 2, word 5) item "W5", 1553 bus monitor RT 3 SA 2 item "Spd", a bus controller set.
  Private Function Build() As HW
    Dim hw As New HW()
    ' The device stays open for the whole test. Finish closes it, so each test that calls Build
    ' calls Finish in its Finally block.
    Assert.Equal(0, hw.ActiveDevice.Open())
    ' The 32768 MSB weight on a 16-bit unsigned item gives an LSB of 1, which is why GetRange
    ' later reports 0 to 65535.
    hw.A429_RxChannels.Add("RX0", True).Labels(LBL).DataItems.Add("Alt", 1, 28, 0, 16, 32768, CONVERSION_TYPE.CV_UNSIGNED_BIN, 0, "ft", "", "", "")
    Dim tx As A429.TxChannel = hw.A429_TxChannels.Add("TX0")
    tx.Sets.Add("S1", 1)
    ' Sets(1), S2, is the target of the ChangeSet action and is deleted later to disable that
    ' action.
    tx.Sets.Add("S2", 1)
    hw.A717_RxChannels.Add("R717", True).Words(A717.SUBFRAME_TYPE.SUBFRAME_2, 5).DataItems.Add("W5")
    Dim ch As M1553.Channel = hw.M1553_Channels.Add("BM", True)
    ch.AllowBusControl = True
    ch(3)(2).DataItems.Add("Spd")
    ' BC1 becomes the set that the M1553 ChangeDataItem action writes through.
    ch.BusController.Sets.Add("BC1")
    Return hw
  End Function

  ' A429 item, A429 label, A717 item, 1553 item, 1553 mode-code data word (taken afresh after Open)
  Private Function Sources(ByVal hw As HW) As DD.BaseDataSource()
    ' The array order is what the tests index. Sources 0 and 1 go on items 2 and 7, sources 2 to 4
    ' go on item 6, and source 3 goes on the nested panel item.
    Dim rt As M1553.RT = hw.M1553_Channels(0)(3)
    Return New DD.BaseDataSource() {hw.A429_RxChannels(0).Labels(LBL).DataItems(0).Value, _
      hw.A429_RxChannels(0).Labels(LBL).Value, _
      hw.A717_RxChannels(0).Words(A717.SUBFRAME_TYPE.SUBFRAME_2, 5).DataItems(0).Value, _
      rt(2).DataItems(0).Value, _
      rt.ModeMessages(M1553.MODE_CODES.SYNCHRONISE_WITH_DATA).DataWords.WordValue(0)}
  End Function

  Private Shared Function TempFile() As String
    ' A new GUID per call gives each test its own package file, which Finish deletes.
    Return Path.Combine(Path.GetTempPath(), "disp_" & Guid.NewGuid().ToString("N") & ".xml")
  End Function

  Private Shared Sub Finish(ByVal hw As HW, ByVal file As String)
    ' StopTest(True) returns to idle even when the driver fails. An empty file name, as
    ' MoveCopyAndDelete passes, means there is nothing to delete.
    hw.StopTest(True)
    hw.ActiveDevice.Close()
    If file <> "" AndAlso IO.File.Exists(file) Then IO.File.Delete(file)
  End Sub

  Private Shared Function Names(ByVal items As IEnumerable) As String
    Dim s As String = ""
    For Each o As Object In items
      ' Each ToString gets a trailing ';', so order is asserted as one string. For example, three
      ' items give "b;a;c;", and no items give "".
      s &= o.ToString() & ";"
    Next
    Return s
  End Function

  <Fact>
  Public Sub PagesItemsAndBoundSourcesSaveAndOpen()
    Dim hw As HW = Build()
    Dim file As String = TempFile()
    Try
      Dim p As Page = hw.Package.PageGroups.Add("G1").Pages.Add("P1")
      p.BackColour = Color.Navy
      p.Font = New Font("Arial", 9, FontStyle.Italic)
      ' One item is made for each of the first eight CONTROL_TYPE values, I0 to I7 at (10t, 5+t).
      ' The panel cast below relies on value 3 being a panel.
      For t As Integer = 0 To 7
        Dim it As PgI.Base = p.PageItems.Add(CType(t, CONTROL_TYPE), "I" & t)
        it.Location = New Point(10 * t, 5 + t)
        it.ForeColour = Color.Red
      Next
      Dim s() As DD.BaseDataSource = Sources(hw)
      p.PageItems(2).BoundSources.Add(s(0))
      ' The second argument is the data source format, read back as DataSourceFormat after the
      ' round trip.
      p.PageItems(7).BoundSources.Add(s(1), 1)
      ' Item 6 gets three sources, checking that a source list keeps its order through Save and
      ' Open.
      For k As Integer = 2 To 4
        p.PageItems(6).BoundSources.Add(s(k))
      Next
      Dim pan As PgI.Panel = p.PageItems(3)
      Dim inner As PgI.Base = pan.PageItems.Add(CONTROL_TYPE.TEXTBOX, "In")
      inner.Location = New Point(10, 20)
      inner.BoundSources.Add(s(3))
      ' PageLocation adds the panel's own location. Panel I3 sits at (30, 8), so the inner item's
      ' (10, 20) becomes (40, 28).
      Assert.Equal(New Point(40, 28), inner.PageLocation)
      Assert.Same(p, inner.Page)

      Assert.Equal(0, hw.Package.Save(file))
      Assert.Equal(0, hw.Package.Open(file))
      Assert.Equal(1, hw.Package.PageGroups.Count)
      Assert.Equal("G1", hw.Package(0).Name)
      ' Open replaces the pages in memory, so p is read again from the package.
      p = hw.Package(0)(0)
      Assert.Equal("P1", p.Name)
      Assert.Equal(Color.Navy, p.BackColour)
      Assert.Equal(FontStyle.Italic, p.Font.Style)
      Assert.Equal(9.0F, p.Font.Size)
      Assert.Equal(8, p.PageItems.Count)
      For t As Integer = 0 To 7
        Dim it As PgI.Base = p.PageItems(t)
        Assert.Equal(CType(t, CONTROL_TYPE), it.ControlType)
        Assert.Equal("I" & t, it.Name)
        Assert.Equal(New Point(10 * t, 5 + t), it.Location)
        Assert.Equal(Color.Red, it.ForeColour)
        ' No item font was set, and after Open each item's Font equals the page's italic 9-point
        ' font.
        Assert.Equal(p.Font, it.Font)
      Next
      ' The sources are fetched again so the Same checks compare with the objects that exist after
      ' Open.
      s = Sources(hw)
      Assert.Same(s(0), p.PageItems(2).BoundSources(0).DataSource)
      Assert.Same(s(1), p.PageItems(7).BoundSources(0).DataSource)
      Assert.Equal(CByte(1), p.PageItems(7).BoundSources(0).DataSourceFormat)
      Assert.Equal(3, p.PageItems(6).BoundSources.Count)
      For k As Integer = 2 To 4
        Assert.Same(s(k), p.PageItems(6).BoundSources(k - 2).DataSource)
      Next
      inner = CType(p.PageItems(3), PgI.Panel).PageItems(0)
      Assert.Equal("In", inner.Name)
      Assert.Equal(New Point(40, 28), inner.PageLocation)
      Assert.Same(s(3), inner.BoundSources(0).DataSource)
    Finally
      Finish(hw, file)
    End Try
  End Sub

  <Fact>
  Public Sub MoveCopyAndDelete()
    Dim hw As HW = Build()
    Try
      Dim g1 As PageGroup = hw.Package.PageGroups.Add("A")
      Dim g2 As PageGroup = hw.Package.PageGroups.Add("B")
      Dim p As Page = g1.Pages.Add("P")
      Dim a As PgI.Base = p.PageItems.Add(CONTROL_TYPE.LABEL, "a")
      Dim b As PgI.Base = p.PageItems.Add(CONTROL_TYPE.TEXTBOX, "b")
      Dim c As PgI.Panel = p.PageItems.Add(CONTROL_TYPE.PANEL, "c")
      b.BoundSources.Add(Sources(hw)(0))
      c.PageItems.Add(CONTROL_TYPE.LED, "d").BoundSources.Add(Sources(hw)(2))
      ' DOWN swaps an item with the next one: a;b;c becomes b;a;c.
      a.Move(MOVE_DIRECTION.DOWN)
      Assert.Equal("b;a;c;", Names(p.PageItems))
      ' TOP gives c;b;a, then UP swaps a with b, giving c;a;b.
      c.Move(MOVE_DIRECTION.TOP)
      a.Move(MOVE_DIRECTION.UP)
      Assert.Equal("c;a;b;", Names(p.PageItems))
      ' b is already last, so this BOTTOM leaves c;a;b. Moving c to the bottom then gives a;b;c.
      b.Move(MOVE_DIRECTION.BOTTOM)
      c.Move(MOVE_DIRECTION.BOTTOM)
      Assert.Equal("a;b;c;", Names(p.PageItems))
      g2.Move(MOVE_DIRECTION.TOP)
      Assert.Equal("B;A;", Names(hw.Package.PageGroups))

      Dim q As Page = g2.Pages.Add("")
      ' A page created with an empty name takes the copied page's name. The copied items are
      ' renamed by type and position ("Label 1"), keep their bindings to the same data source
      ' objects, and the panel's nested LED is copied too.
      q.Copy(p)
      Assert.Equal("P", q.Name)
      Assert.Equal("Label 1;Textbox 2;Panel 3;", Names(q.PageItems))
      Assert.Same(Sources(hw)(0), q.PageItems(1).BoundSources(0).DataSource)
      Dim d As PgI.Base = CType(q.PageItems(2), PgI.Panel).PageItems(0)
      Assert.Equal(CONTROL_TYPE.LED, d.ControlType)
      Assert.Same(Sources(hw)(2), d.BoundSources(0).DataSource)
      ' The new page is added after P, and UP puts it first.
      g2.Pages.Add("Q2").Move(MOVE_DIRECTION.UP)
      Assert.Equal("Q2;P;", Names(g2.Pages))

      b.Delete()
      Assert.Equal("a;c;", Names(p.PageItems))
      ' Deleting q leaves only Q2 in g2, and deleting g1 removes group A from the package.
      q.Delete()
      Assert.Equal(1, g2.Pages.Count)
      g1.Delete()
      Assert.Equal("B;", Names(hw.Package.PageGroups))
    Finally
      Finish(hw, "")
    End Try
  End Sub

  Private Shared Function Texts(ByVal btn As PgI.Button) As String
    Dim s As String = ""
    For Each a As Act.Base In btn.Actions
      ' A disabled action gets "(off)" after its text, so enabled state is asserted in the same
      ' string as the descriptions.
      s &= a.ToString() & IIf(a.Enabled, "", "(off)") & ";"
    Next
    Return s
  End Function

  <Fact>
  Public Sub ButtonActionsCheckSaveOpenAndResolve()
    Dim hw As HW = Build()
    Dim file As String = TempFile()
    Try
      Dim g As PageGroup = hw.Package.PageGroups.Add("G")
      Dim p1 As Page = g.Pages.Add("Main")
      g.Pages.Add("Other")
      Dim tb As PgI.Base = p1.PageItems.Add(CONTROL_TYPE.TEXTBOX, "tb")
      Dim btn As PgI.Button = p1.PageItems.Add(CONTROL_TYPE.BUTTON, "btn")
      ' Sets(1) is S2, which is why the expected text names S2.
      CType(btn.Actions.Add(Display.ACTION_TYPE.CHANGE_SET), Act.ChangeSet).Set = hw.A429_TxChannels(0).Sets(1)
      CType(btn.Actions.Add(Display.ACTION_TYPE.GOTO_PAGE), Act.GotoPage).Page = g(1)
      CType(btn.Actions.Add(Display.ACTION_TYPE.EXECUTE), Act.Execute).Command = "report.bat A&B"
      Dim cp As Act.ChangePageItem = btn.Actions.Add(Display.ACTION_TYPE.CHANGE_PAGEITEM)
      cp.PageItemToChange = tb
      ' Show = False makes the text read "Hide Page Item".
      cp.Show = False
      btn.Actions.Add(Display.ACTION_TYPE.SET_LOGGING)
      Dim cd As Act.ChangeDataItem = btn.Actions.Add(Display.ACTION_TYPE.CHANGE_DATAITEM)
      cd.DataItem = hw.M1553_Channels(0)(3)(2).DataItems(0)
      cd.Set = hw.M1553_Channels(0).BusController.Sets(0)
      cd.Tag = "t"
      ' The value is shown in parentheses in the action text. The A717 action below is given no
      ' value and shows "()".
      cd.Value = "42"
      Dim w5 As A717.Word = hw.A717_RxChannels(0).Words(A717.SUBFRAME_TYPE.SUBFRAME_2, 5)
      CType(btn.Actions.Add(Display.ACTION_TYPE.CHANGE_DATAITEM), Act.ChangeDataItem).DataItem = w5.DataItems(0)
      ' Every target exists at this point, so CheckValidity leaves all seven actions enabled.
      btn.Actions.CheckValidity()
      btn.Text = ""
      Dim expect As String = "Make Active A429 Set: S2;Goto Page: Other;Execute: report.bat A&B;Hide Page Item: tb;" & _
        "Start Logging;Change M1553 Data Item: Spd (42);Change A717 Data Item: W5 ();"
      Assert.Equal(expect, Texts(btn))

      Assert.Equal(0, hw.Package.Save(file))
      Assert.Equal(0, hw.Package.Open(file))
      g = hw.Package(0)
      ' Index 1 is the button, because tb was added first.
      btn = g(0).PageItems(1)
      Assert.Equal(expect, Texts(btn))
      Assert.Equal("", btn.Text)
      Assert.Same(hw.A429_TxChannels(0).Sets(1), CType(btn(0), Act.ChangeSet).Set)
      Assert.Same(g(1), CType(btn(1), Act.GotoPage).Page)
      ' The ChangePageItem target is resolved to the reopened textbox.
      Assert.Same(g(0).PageItems(0), CType(btn(3), Act.ChangePageItem).PageItemToChange)
      cd = btn(5)
      Assert.Same(hw.M1553_Channels(0)(3)(2).DataItems(0), cd.DataItem)
      Assert.Same(hw.M1553_Channels(0).BusController.Sets(0), cd.Set)
      Assert.Equal("t", cd.Tag)
      Assert.Same(hw.A717_RxChannels(0).Words(A717.SUBFRAME_TYPE.SUBFRAME_2, 5).DataItems(0), CType(btn(6), Act.ChangeDataItem).DataItem)
      ' a copied page's button keeps every action's settings
      Dim pc As Page = g.Pages.Add("")
      ' The reopened Main page is copied into a new page, whose button gives the same texts.
      pc.Copy(g(0))
      Assert.Equal(expect, Texts(pc.PageItems(1)))

      ' targets that went away (or were never given) disable their actions
      hw.A429_TxChannels(0).Sets(1).Delete()
      ' Deleting Other makes the copied page g(1), and deleting tb makes the button PageItems(0),
      ' but btn still refers to the same button.
      g(1).Delete()
      CType(btn(2), Act.Execute).Command = ""
      g(0).PageItems(0).Delete()
      ' Only the four actions whose set, page, command or item is gone are disabled. With its set
      ' gone, the ChangeSet text also drops "A429".
      btn.Actions.CheckValidity()
      Assert.Equal("Make Active Set: Not Found(off);Goto Page: Not Found(off);Execute: Not Specified(off);" & _
        "Change Page Item: Not Specified(off);Start Logging;Change M1553 Data Item: Spd (42);Change A717 Data Item: W5 ();", Texts(btn))
    Finally
      Finish(hw, file)
    End Try
  End Sub

  <Fact>
  Public Sub DataItemConversionTriggersAndRange()
    Dim hw As HW = Build()
    ' This folder receives run.log and run.evt. Directory.Delete in Finally removes both.
    Dim folder As String = Path.Combine(Path.GetTempPath(), "disp_" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(folder)
    Try
      ' ConversionType resets the settings that the new type does not use
      Dim d As DD.BaseDataItem = hw.M1553_Channels(0)(3)(2).DataItems(0)
      d.ConversionType = CONVERSION_TYPE.CV_TWOSCOMP
      d.SignPos = 20
      d.MSBWeight = 90
      d.Precision = 3
      d.Units = "deg"
      d.EnumText = "A;B"
      Assert.Equal(20, d.SignPos)
      ' Switching from two's complement to unsigned clears SignPos, MSBWeight and EnumText but
      ' keeps Precision and Units.
      d.ConversionType = CONVERSION_TYPE.CV_UNSIGNED_BIN
      Assert.Equal(0, d.SignPos)
      Assert.Equal(0.0, d.MSBWeight)
      Assert.Equal(3, d.Precision)
      Assert.Equal("deg", d.Units)
      Assert.Equal("", d.EnumText)
      ' A sign position set under an unsigned type is ignored and stays 0.
      d.SignPos = 7
      Assert.Equal(0, d.SignPos)
      d.EnumText = "OFF;ON"
      ' Switching to enum clears Precision and Units and keeps EnumText. EnumText(i) picks the
      ' ';'-separated entry, and an index past the end gives "".
      d.ConversionType = CONVERSION_TYPE.CV_ENUM
      Assert.Equal(0, d.Precision)
      Assert.Equal("", d.Units)
      Assert.Equal("OFF;ON", d.EnumText)
      Assert.Equal("ON", d.EnumText(1))
      Assert.Equal("", d.EnumText(5))

      ' GetRange of the 16-bit unsigned item
      Dim di As A429.DataItem = hw.A429_RxChannels(0).Labels(LBL).DataItems(0)
      Dim mn, mx As Double, mns As String = "", mxs As String = ""
      ' GetRange fills its ByRef arguments. Sixteen unsigned bits with an LSB of 1 give 0 to
      ' 65535.
      di.GetRange(mn, mns, mx, mxs)
      Assert.Equal(0.0, mn)
      Assert.Equal(65535.0, mx)

      ' a trigger fires on the rising edge only
      Dim tr As New DD.Trigger(di, DD.Trigger.FORMAT_COMPARITOR.GREATER, 1000, "high")
      ' SetValue is True only when the comparison turns from false to true. 900 gives false, 1100
      ' rises, 1200 stays above, 900 falls, and 1100 rises again.
      Assert.Equal("False;True;False;False;True;", _
        tr.SetValue(900) & ";" & tr.SetValue(1100) & ";" & tr.SetValue(1200) & ";" & tr.SetValue(900) & ";" & tr.SetValue(1100) & ";")
      ' Reset clears the edge state, so the first logged value above 1000 counts as a rising edge.
      tr.Reset()
      di.Triggers.Add(tr)
      di.TriggersEnabled = True

      ' and marks an event when the looped word is decoded while logging
      Dim tx As A429.TxChannel = hw.A429_TxChannels(0)
      ' The transmit item puts label 203 in minor cycle 0 of S1, and SetValue places 1234 for the
      ' Alt item in it.
      Dim ti As A429.TransmitItem = tx.Sets(0).TransmitItems.Add(tx.Labels(LBL), A429.SDI_VALUES.SDI_01, A429.SSM_VALUES.SSM_11)
      tx.Sets(0).MinorCycles(0).SequenceItems.Add(ti)
      Assert.Equal(0, ti.SetValue(di, "1234"))
      hw.EventFileFolder = folder
      hw.LogFileName = Path.Combine(folder, "run.log")
      hw.LoggingEnabled = True
      Assert.Equal(0, hw.StartTest())
      hw.Refresh()
      hw.Refresh()
      Assert.Equal("1234", di.Value.DisplayValue)
      hw.StopTest(True)
      hw.LoggingEnabled = False
      Dim ev() As String = IO.File.ReadAllLines(Path.Combine(folder, "run.evt"))
      ' Exactly one event line is expected even though the word is decoded on each Refresh,
      ' because the value stays above 1000 after the first edge.
      Assert.Single(Array.FindAll(ev, Function(l As String) l.Contains(",Alt > 1000,high")))
    Finally
      Finish(hw, "")
      Directory.Delete(folder, True)
    End Try
  End Sub

End Class
