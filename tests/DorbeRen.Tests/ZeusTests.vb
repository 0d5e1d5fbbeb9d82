Imports System.Xml

' Version-1 package files: a root without a version attribute and flat Zeus_Data tables (ID, ParentID).
<Collection("HW")>
Public Class ZeusTests

  ''' <summary>
  ''' Builds one table row as an XML element named Table. Spec holds pipe-separated name=value
  ''' pairs, and each pair becomes a child element with its value XML-escaped. For example,
  ''' R("T","A=1|B=x&lt;y") gives
  ''' &lt;T&gt;&lt;A&gt;1&lt;/A&gt;&lt;B&gt;x&amp;lt;y&lt;/B&gt;&lt;/T&gt;. The split is at the
  ''' first "=", so "ConvForm=" yields an empty element. A pair with no "=" makes IndexOf return -1,
  ''' and Substring then throws.
  ''' </summary>
  Private Shared Function R(ByVal Table As String, ByVal Spec As String) As String
    Dim s As String = "<" & Table & ">"
    For Each f As String In Spec.Split("|"c)
      Dim i As Integer = f.IndexOf("="c)
      s &= "<" & f.Substring(0, i) & ">" & Security.SecurityElement.Escape(f.Substring(i + 1)) & "</" & f.Substring(0, i) & ">"
    Next
    Return s & "</" & Table & ">"
  End Function

  ''' <summary>
  ''' Builds a data-item row under Parent with fixed precision, MSB weight and units. Field supplies
  ''' the bit position, sign and length, so A429 items default to MSBPos 28 with a 16-bit field,
  ''' while callers override it for 1553 and 717 words.
  ''' </summary>
  Private Shared Function Item(ByVal Table As String, ByVal ID As Integer, ByVal Parent As Integer, ByVal Name As String, ByVal Conv As String, Optional ByVal Field As String = "MSBPos=28|Sign=0|FieldLength=16") As String
    Return R(Table, "ID=" & ID & "|ParentID=" & Parent & "|Name=" & Name & "|" & Field & "|Precision=0|MSBWeight=1024|ConvType=" & Conv & "|ConvForm=|Units=u")
  End Function

  ' A 1553 data item fills its 16-bit word.
  Private Const W16 As String = "MSBPos=16|Sign=0|FieldLength=16"

  ''' <summary>
  ''' Returns the package row plus the ARINC row that marks the file as A717 or A429.
  ''' Boolean.ToString gives "True", which is lowered to "true" to match the other boolean fields.
  ''' </summary>
  Private Shared Function Head(ByVal IsA717 As Boolean) As String
    Return R("M_PACKAGE", "ID=1|Name=V1|Created=2020-01-02T03:04:05|Modified=2020-01-03T00:00:00|Author=Al|Company=Co|Project=Pr|Description=De|MRUPage=Page1") & _
      R("M_ARINC429", "ID=1|IsA717=" & IsA717.ToString.ToLower)
  End Function

  ' A429 Rx/Tx channels with a Tx set, a 1553 RT with BC and RT emulator sets, a page group with items.
  Private Shared Function A429File(Optional ByVal Broken As String = "") As String
    ' Rows are linked only by IDs. The Tx channel's TransmissionDefID 21 is the ParentID of set
    ' 400. M_MILSTD1553's TransmissionDefID 20 and RTemDefID 30 parent BC set 410 and RT emulator
    ' definition 900. Minor items and page items point back at direction rows (301, 300) and 1553
    ' label rows (840, 841).
    Dim x As String = Head(False) & _
      R("M_A429_CHANNEL", "ID=10|ChannelNo=0|Flow=Rx|Name=RX1") & _
      R("M_A429_LABEL", "ID=100|ParentID=10|Octal=310|Name=LAT|Logged=true|Comment=c|SDISpecified=true|Name00=L0|Name01=L1|Name10=L2|Name11=L3|SSM=a;b;c;d") & _
      Item("M_A429_LABELITEM", 200, 100, "Lat", "unsigned binary") & R("M_A429_DIRECTION_RX", "ID=300|ParentID=200|SDI=00") & _
      R("M_A429_CHANNEL", "ID=11|ChannelNo=0|Flow=Tx|Name=TX1|FlowSpeed=High|Amplitude=1|TransSpeed=100|TransmissionDefID=21") & _
      R("M_A429_LABEL", "ID=101|ParentID=11|Octal=201|Name=ALT|Logged=false|Comment=|SDISpecified=false|SSM=") & _
      Item("M_A429_LABELITEM", 201, 101, "Alt", "unsigned binary") & R("M_A429_DIRECTION_RX", "ID=301|ParentID=201|SDI=00") & _
      R("M_BC_SET", "ID=400|ParentID=21|Name=S1|Active=true|InterwordGap=4|Parity=Odd|Period=100|Comment=|Index=0") & _
      R("M_BC_MINOR", "ID=500|ParentID=400|Name=M1|Index=0") & _
      R("M_BC_MINOR_ITEM", "ID=600|ParentID=500|Index=0|LabelID=101|SDI=00|SSM=11|Parity=Odd|Bus=A|WordCount=0") & _
      R("M_BC_MINOR_ITEM_DATA", "ID=700|ParentID=600|LabelDIReceiveID=301|Value=100|Parity=Odd") & _
      R("M_MILSTD1553", "ID=1|BusController=true|RTEmulator=true|TransmissionDefID=20|RTemDefID=30") & _
      R("M_1553_RT_INDEX", "ID=800|RTNumber=5|Name=RT5|Comment=c") & _
      R("M_1553_SUBADDR", "ID=810|ParentID=800|SubAddress=1|Flow=Rx|Name=RXM|Logged=true") & _
      R("M_1553_SUBADDR", "ID=811|ParentID=800|SubAddress=2|Flow=Tx|Name=TXM|Logged=false") & _
      R("M_1553_WORDITEM", "ID=820|ParentID=810|Index=0|Name=W0") & R("M_1553_WORDITEM", "ID=821|ParentID=811|Index=0|Name=W1") & _
      Item("M_1553_DATAITEM", 830, 820, "Speed", "unsigned binary", W16) & Item("M_1553_DATAITEM", 831, 821, "Temp", "unsigned binary", W16) & _
      R("M_1553_LABEL_RX", "ID=840|ParentID=830") & R("M_1553_LABEL_RX", "ID=841|ParentID=831") & _
      R("M_1553_XMIT_RT_DEFINITION", "ID=1|TransmissionDefID=20") & _
      R("M_BC_SET", "ID=410|ParentID=20|Name=BC1|Active=true|InterwordGap=10|Parity=Odd|Period=20|Comment=bc|Index=0") & _
      R("M_BC_MINOR", "ID=510|ParentID=410|Name=BM|Index=0") & _
      R("M_BC_MINOR_ITEM", "ID=610|ParentID=510|Index=0|Bus=A|WordCount=1|MsgDestinationID=810") & _
      R("M_BC_MINOR_ITEM_DATA", "ID=710|ParentID=610|WordDIReceiveID=840|Value=7|Parity=Odd") & _
      R("M_RTEMDEF", "ID=900|ParentID=30|RTID=800|BusEmulation=2|Status=0|WrapAroundSA=30|WillAcceptDBC=false") & _
      R("M_RTEMSET", "ID=910|ParentID=900|Name=E1|Comment=e|Active=true|Index=0") & _
      R("M_RTEMMESSAGE", "ID=920|ParentID=910|MsgID=811") & _
      R("M_RTEMMESSAGEITEM", "ID=930|ParentID=920|WordDIReceiveID=841|Value=5|Parity=Even") & _
      R("M_DISPLAYDEF", "ID=1") & R("M_PAGEGROUP", "ID=1000|ParentID=1|Name=G1|Comment=g|Index=0") & _
      R("M_PAGE", "ID=1100|ParentID=1000|Name=Page1|Colour=White|PICaptionColour=Black|PICaptionFont=Arial, 8pt|Comment=p|Index=0")
    ' Shared tail for every page item, appended straight after the Action value, so it must start
    ' with "|" to end that field. The empty Comment and the semicolon lists for Colour and
    ' Position are kept as written.
    Dim PI As String = "|Font=Arial, 8pt|Comment=|Enabled=true|Locked=false|Visible=true|Colour=Black;White|Position=10;20;30;40|Border=true|HeaderVisible=false"
    ' The button's Action holds three semicolon-separated calls, which CheckA429File expects to
    ' load as three actions. The textboxes bind one A429 receive item and one 1553 receive item.
    x &= R("M_PAGEITEM", "ID=1200|ParentID=1100|Index=0|ControlType=textbox|Name=T1|Label=Lat|LabelDIReceiveID=300|Action=" & PI) & _
      R("M_PAGEITEM", "ID=1201|ParentID=1100|Index=1|ControlType=textbox|Name=T2|Label=Spd|WordDIReceiveID=840|Action=" & PI) & _
      R("M_PAGEITEM", "ID=1202|ParentID=1100|Index=2|ControlType=button|Name=B1|Label=Go|Action=ChangeSet(21,400);GotoPage(1000,1100);Execute(""x"")" & PI)
    ' Broken is inserted after all valid rows but inside the root, so a test can add exactly one
    ' faulty row.
    Return "<zeus>" & x & Broken & "</zeus>"
  End Function

  ''' <summary>
  ''' Builds an A717 package with one Rx and one Tx channel using 12-bit fields. Set 400 hangs off
  ''' the Tx channel through TransmissionDefID 21, and its minor item sits at Index 2 and sends
  ''' label 101.
  ''' </summary>
  Private Shared Function A717File(Optional ByVal Broken As String = "") As String
    Return "<zeus>" & Head(True) & _
      R("M_A429_CHANNEL", "ID=10|ChannelNo=0|Flow=Rx|Name=R717|Extended=247;5B8;A47;DB8;1;True") & _
      R("M_A429_LABEL", "ID=100|ParentID=10|Octal=65|Name=SF1W1|Logged=true|Comment=c") & _
      Item("M_A429_LABELITEM", 200, 100, "Alt", "unsigned binary", "MSBPos=12|Sign=0|FieldLength=12") & _
      R("M_A429_CHANNEL", "ID=11|ChannelNo=0|Flow=Tx|Name=T717|TransmissionDefID=21") & _
      R("M_A429_LABEL", "ID=101|ParentID=11|Octal=66|Name=SF1W2|Logged=false|Comment=") & _
      Item("M_A429_LABELITEM", 201, 101, "Hdg", "unsigned binary", "MSBPos=12|Sign=0|FieldLength=12") & R("M_A429_DIRECTION_RX", "ID=301|ParentID=201|SDI=00") & _
      R("M_BC_SET", "ID=400|ParentID=21|Name=S1|Active=true|InterwordGap=5|Index=0") & R("M_BC_MINOR", "ID=500|ParentID=400|Name=SF1|Index=0") & _
      R("M_BC_MINOR_ITEM", "ID=600|ParentID=500|Index=2|LabelID=101|Bus=NONE|WordCount=0") & _
      R("M_BC_MINOR_ITEM_DATA", "ID=700|ParentID=600|LabelDIReceiveID=301|Value=3") & Broken & "</zeus>"
  End Function

  ''' <summary>
  ''' Each call gets a distinct temp path from a GUID in "N" form (32 hex digits). The caller must
  ''' delete the file.
  ''' </summary>
  Private Shared Function Write(ByVal Text As String) As String
    Dim f As String = Path.Combine(Path.GetTempPath(), "zeus_" & Guid.NewGuid.ToString("N") & ".xml")
    File.WriteAllText(f, Text)
    Return f
  End Function

  ''' <summary>
  ''' Asserts that the structure built by A429File survived a load. The save test calls it after
  ''' reopening each written file. Labels are looked up by their octal text, the RT by number 5, and
  ''' messages by subaddress: 1 for Rx, 2 for Tx.
  ''' </summary>
  Private Shared Sub CheckA429File(ByVal hw As DorbeRen.HW)
    Dim p As DorbeRen.Package = hw.Package
    Assert.Equal("V1", p.Name)
    Dim lbl = hw.A429_RxChannels(0).Labels("310")
    Assert.Equal("RX1", hw.A429_RxChannels(0).Name)
    Assert.Equal("LAT", lbl.Name)
    Assert.Equal(1, lbl.DataItems.Count)
    Dim tx = hw.A429_TxChannels(0)
    Assert.Equal(1, tx.Sets.Count)
    Assert.Equal("S1", tx.Sets(0).Name)
    Assert.Equal(1, tx.Sets(0).MinorCycles.Count)
    Assert.Equal(1, tx.Sets(0).TransmitItems.Count)
    Dim rt = hw.M1553_Channels(0)(5)
    Assert.Equal("RT5", rt.Name)
    Assert.Equal("RXM", rt(1).Name)
    Assert.Equal("TXM", rt.TxMessages(2).Name)
    Assert.Equal(1, rt(1).DataItems.Count)
    Assert.Equal("BC1", hw.M1553_Channels(0).BusController.Sets(0).Name)
    Assert.True(rt.Emulated)
    Assert.Equal(1, rt.EmulationSets.Count)
    ' in the RT emulator too, odd parity is the good one
    Assert.Equal(DorbeRen.PARITY.BAD, rt.EmulationSets(0).Messages(2).DataWords(0).Parity)
    Assert.Equal(1, p.PageGroups.Count)
    Assert.Equal("Page1", p.PageGroups(0).Pages(0).Name)
    Assert.Equal(3, p.PageGroups(0).Pages(0).PageItems.Count)
    ' The third page item must load as a Button whose Action string split into its three calls.
    Assert.Equal(3, CType(p.PageGroups(0).Pages(0).PageItems(2), DorbeRen.Display.PageItem.Button).Actions.Count)
  End Sub

  <Fact>
  Public Sub OpenVersion1A717()
    Dim f As String = Write(A717File())
    Try
      Dim hw As New DorbeRen.HW()
      ' Open returns 0 on success. Any other value is a PACKAGE_ERROR code, as the broken-table
      ' test shows.
      Assert.Equal(0, hw.Package.Open(f))
      Dim w = hw.A717_RxChannels(0).Words(1, 1)
      Assert.Equal("R717", hw.A717_RxChannels(0).Name)
      Assert.Equal("SF1W1", w.Name)
      Assert.Equal(1, w.DataItems.Count)
      Dim tx = hw.A717_TxChannels(0)
      Dim st = tx.Sets(0)
      Assert.Equal("S1", st.Name)
      ' Transmit items are keyed by the Tx channel's word object.
      Dim ti = st.TransmitItems(tx.Words(1, 2))
      Assert.NotNull(ti)
      ' The same item must be reachable through subframe 1, slot 2, which matches the minor item's
      ' Index=2.
      Assert.Same(ti, st(DorbeRen.A717.SUBFRAME_TYPE.SUBFRAME_1)(2).TransmitItem)
      hw.Package.Close()
    Finally
      File.Delete(f)
    End Try
  End Sub

  ' A table that references a missing row gives the load error of its part; an unreadable table fails the load.
  <Fact>
  Public Sub BrokenTableReturnsLoadError()
    ' Each case adds one faulty row and pairs it with the expected code. The faults are a minor
    ' item naming label 999, an RT emulator naming RT 999, a page colour "nocolour", a non-numeric
    ' octal in the A717 file and a non-numeric ID.
    Dim Cases(,) As Object = { _
      {A429File(R("M_BC_MINOR_ITEM", "ID=601|ParentID=500|Index=1|LabelID=999|Bus=A|WordCount=0")), DorbeRen.Package.PACKAGE_ERROR.A429_DEF_LOAD_ERROR}, _
      {A429File(R("M_RTEMDEF", "ID=901|ParentID=30|RTID=999|BusEmulation=3|Status=0")), DorbeRen.Package.PACKAGE_ERROR.M1553_DEF_LOAD_ERROR}, _
      {A429File(R("M_PAGEGROUP", "ID=1001|ParentID=1|Name=G2|Comment=|Index=1") & R("M_PAGE", "ID=1101|ParentID=1001|Name=P2|Colour=nocolour|Index=0")), DorbeRen.Package.PACKAGE_ERROR.DISPLAY_DEF_LOAD_ERROR}, _
      {A717File(R("M_A429_LABEL", "ID=101|ParentID=10|Octal=x|Name=W|Comment=")), DorbeRen.Package.PACKAGE_ERROR.A717_DEF_LOAD_ERROR}, _
      {A429File(R("M_BC_SET", "ID=x")), DorbeRen.Package.PACKAGE_ERROR.UNEXPECTED_LOAD_ERROR}}
    ' One HW is reused, so each failed Open must start from whatever the previous failure left
    ' behind.
    Dim hw As New DorbeRen.HW()
    For i As Integer = 0 To Cases.GetUpperBound(0)
      Dim f As String = Write(CStr(Cases(i, 0)))
      Try
        ' The expected code is stored boxed in the Object array, so it is converted to Integer to
        ' compare with Open's result.
        Assert.Equal(CInt(Cases(i, 1)), hw.Package.Open(f))
        ' A failed load must leave no file name recorded.
        Assert.Equal("", hw.Package.FileName)
      Finally
        File.Delete(f)
      End Try
    Next
  End Sub

  <Fact>
  Public Sub SaveVersion1WritesBackAndReopens()
    Dim f As String = Write(A429File())
    Dim f1 As String = f & ".v1"
    Dim f2 As String = f & ".v2"
    Try
      Dim hw As New DorbeRen.HW()
      Assert.Equal(0, hw.Package.Open(f))
      ' Author is changed before saving, so the reopen checks prove edited values are written and
      ' not just copied from the source file.
      hw.Package.Author = "Bo"
      ' With UseLatestFormat False the file is written in the version-1 form, whose root has no
      ' version attribute. GetAttribute returns "" when the attribute is absent.
      Assert.Equal(0, hw.Package.Save(f1, UseLatestFormat:=False))
      ' The default save writes the newer format, which is marked by version "2.0" on the root.
      Assert.Equal(0, hw.Package.Save(f2))
      Dim d As New XmlDocument()
      d.Load(f1)
      Assert.Equal("", d.DocumentElement.GetAttribute("version"))
      d.Load(f2)
      Assert.Equal("2.0", d.DocumentElement.GetAttribute("version"))
      For Each g As String In {f1, f2}
        ' Both formats are reopened into the same HW and must yield the same model.
        Assert.Equal(0, hw.Package.Open(g))
        Assert.Equal("Bo", hw.Package.Author)
        CheckA429File(hw)
      Next
      hw.Package.Close()
    Finally
      ' File.Delete does not throw for a missing path, so cleanup still works if a save never
      ' created its file.
      For Each g As String In {f, f1, f2}
        File.Delete(g)
      Next
    End Try
  End Sub

End Class
