' Models one ARINC 429 label on a receive or transmit channel, holding its settings (name,
' comment, SSM names, SDI sub-labels, data items) and the latest readings from the hardware.
' Refresh fetches the newest word for the label number through the SOAR library, updates the
' counters, status, parity, SSM and SDI, refreshes any SDI labels, then decodes the raw word into
' every data item through RefreshDataItems. Serialise writes the current reading as an RXLB or
' TXLB element, while SaveXML and LoadXML store and restore only the settings, under a label
' element. The SDI label collection exists only while SDISpecified is true, so code that indexes
' it must set that first, as Copy and LoadXML do.
Option Explicit On
Option Strict On

Imports DorbeRen.HW_DLLS

Namespace A429
  Public Class Label
    Inherits BaseLabel

    '****************************************************************************************
    'PROPERTIES
    '****************************************************************************************
    <System.ComponentModel.Category("Label")> _
    Public Property SDISpecified() As Boolean
      Get
        Return _SDISpecified
      End Get
      Set(ByVal newval As Boolean)
        ' Turning SDI on creates the collection only if none exists, so setting true twice keeps
        ' the existing SDI labels and their settings; turning it off discards them.
        If newval Then
          If (_SDILabelCollection Is Nothing) Then
            _SDILabelCollection = New SDILabelCollection(Me, _Refreshable)
          End If
        Else
          _SDILabelCollection = Nothing
        End If
        _SDISpecified = newval
      End Set
    End Property
    Private _SDISpecified As Boolean = False
    <System.ComponentModel.Category("Label")> _
    Public Property EquipmentID() As Integer
      Get
        Return _EquipmentID
      End Get
      Set(ByVal newval As Integer)
        _EquipmentID = newval
      End Set
    End Property
    Private _EquipmentID As Integer = 0
    <System.ComponentModel.Category("Label")> _
    Public Overrides Property Logged() As Boolean
      Get
        Return _Logged
      End Get
      Set(ByVal newval As Boolean)
        ' SetLogging returns 0 both when the hardware is idle and when the filter call succeeds,
        ' so the flag is stored in those cases and left unchanged when the library reports an
        ' error.
        If (SetLogging(newval) = 0) Then _Logged = newval
      End Set
    End Property
    <System.ComponentModel.Category("General")> _
    Public Property Comment() As String
      Get
        Return _Comment
      End Get
      Set(ByVal Comment As String)
        _Comment = Comment
      End Set
    End Property
    Private _Comment As String = ""
    <System.ComponentModel.Category("General")> _
    Public ReadOnly Property SSMName() As String()
      Get
        Return _SSMName
      End Get
    End Property
    <System.ComponentModel.Category("General")> _
    Public Property SSMName(ByVal SSM As SSM_VALUES) As String
      Get
        ' SSM_ANY has no slot in the four-entry name array, so reads return Nothing and writes are
        ' ignored for it.
        If SSM = SSM_VALUES.SSM_ANY Then Return Nothing
        Return _SSMName(CInt(SSM))
      End Get
      Set(ByVal Name As String)
        If SSM <> SSM_VALUES.SSM_ANY Then _SSMName(CInt(SSM)) = Name
      End Set
    End Property
    Private _SSMName(0 To 3) As String

    <System.ComponentModel.BrowsableAttribute(False)> _
  Public Property DataItems() As DataItemCollection
      Get
        Return _DataItems
      End Get
      Set(ByVal Collection As DataItemCollection)
        _DataItems = Collection
      End Set
    End Property
    Public ReadOnly Property DataItems(ByVal Index As Integer) As DataItem
      Get
        ' Any failed lookup, such as an index out of range, gives Nothing rather than an
        ' exception.
        Try
          Return _DataItems(Index)
        Catch ex As Exception
          Return Nothing
        End Try
      End Get
    End Property
    Public ReadOnly Property DataItems(ByVal ID As String) As DataItem
      Get
        Try
          Return _DataItems(ID)
        Catch ex As Exception
          Return Nothing
        End Try
      End Get
    End Property
    Private _DataItems As New DataItemCollection(Me)

    <System.ComponentModel.BrowsableAttribute(False)> _
  Public Property SDILabels() As SDILabelCollection
      Get
        Return _SDILabelCollection
      End Get
      Set(ByVal Collection As SDILabelCollection)
        _SDILabelCollection = Collection
      End Set
    End Property
    Public ReadOnly Property SDILabels(ByVal Index As Integer) As SDILabel
      Get
        Try
          ' The integer is cast straight to SDI_VALUES, so it must match one of that enum's values
          ' to find a label.
          Return _SDILabelCollection(CType(Index, SDI_VALUES))
        Catch ex As Exception
          Return Nothing
        End Try
      End Get
    End Property
    Private _SDILabelCollection As SDILabelCollection

    <System.ComponentModel.Category("Counters")> _
    Public ReadOnly Property MsgErrorCount() As Long
      Get
        Return _MsgErrorCount
      End Get
    End Property
    Private _MsgErrorCount As Long

    '****************************************************************************************
    ' IS MODIFIED
    '****************************************************************************************
    Public ReadOnly Property IsModified() As Boolean
      Get
        ' A label counts as modified when any user setting differs from its default; SSM names
        ' that SSMIsSet treats as placeholders do not count. SaveXML uses this test to skip labels
        ' that hold nothing worth saving.
        If (_Name <> "") Or (_Comment <> "") Or _SDISpecified Or _DataItems.Count > 0 _
        Or SSMIsSet(SSM_VALUES.SSM_00) Or SSMIsSet(SSM_VALUES.SSM_01) Or SSMIsSet(SSM_VALUES.SSM_10) Or SSMIsSet(SSM_VALUES.SSM_11) Then _
          Return True
      End Get
    End Property

    '****************************************************************************************
    'CONSTRUCTOR
    '****************************************************************************************
    Public Sub New(ByRef Channel As BaseChannel, _
                   ByVal LabelNumber As Integer, _
                   Optional ByVal Name As String = "", _
                   Optional ByVal Refreshable As Boolean = False)

      _HW = Channel._HW
      _Channel = Channel
      ' The direction is chosen by the exact runtime type name of the channel: only that
      ' receive-channel type gives RX, and any other channel type is treated as TX.
      If Channel.GetType.ToString = "DorbeRen.A429.RxChannel" Then
        _Flow = FLOW_TYPE.RX
      Else
        _Flow = FLOW_TYPE.TX
      End If
      _Number = LabelNumber
      _Name = Name
      _Refreshable = Refreshable
      _Value = New DataSource(Me)

      ' The raw word starts from zero, and only the label number and parity bits are written into
      ' it, so a new label already has a valid raw value before the first Refresh.
      Dim Word As UInteger
      Word = CONVERT.WCV_SetLabel(Word, _Number)
      Word = CONVERT.WCV_SetParity(Word, CType(_Parity, Integer))
      _Raw = CLng(Word)
    End Sub

    '****************************************************************************************
    ' REINITIALISE
    '****************************************************************************************
    Public Overloads Sub Reinitialise()
      MyBase.Reinitialise()
      _SSMName(0) = ""
      _SSMName(1) = ""
      _SSMName(2) = ""
      _SSMName(3) = ""
      _SDISpecified = False
      _SDILabelCollection = Nothing
      _DataItems.Clear()
    End Sub

    Public Overloads Sub ResetCounters()
      MyBase.ResetCounters()
      _MsgErrorCount = 0
      If Not (_SDILabelCollection Is Nothing) Then
        For Each SDILab As SDILabel In _SDILabelCollection
          SDILab.ResetCounters()
        Next
      End If
      _DataItems.Reset()
    End Sub

    '****************************************************************************************
    ' REFRESH
    '****************************************************************************************
    Public Overrides Sub Refresh()
      'Has the label got data to refresh...
      Select Case _HW.State
        ' Skips the refresh when the channel index is outside the range the active device or log
        ' file provides, for example channel 4 on a device reporting 4 receive channels.
        Case HW_STATE.TEST_RUNNING
          If (_Flow = FLOW_TYPE.RX) And (_Channel.Number >= _HW.ActiveDevice.A429RxChannelCount) Then Exit Sub
          If (_Flow = FLOW_TYPE.TX) And (_Channel.Number >= _HW.ActiveDevice.A429TxChannelCount) Then Exit Sub
        Case HW_STATE.PLAYBACK_RUNNING, HW_STATE.CONVERSION_RUNNING
          If (_Flow = FLOW_TYPE.RX) And (_Channel.Number >= _HW.ActiveLogFile.A429RxChannelCount) Then Exit Sub
          If (_Flow = FLOW_TYPE.TX) And (_Channel.Number >= _HW.ActiveLogFile.A429TxChannelCount) Then Exit Sub
        Case HW_STATE.IDLE
          If (_Channel.Number < 0) Then Exit Sub
      End Select

      ' Nothing is read while idle, because there is no active handle to query. If refreshing was
      ' off globally, it is switched on for this read only and switched back off on every exit
      ' path below.
      If (_Refreshable) And Not (_HW.State = HW_STATE.IDLE) Then
        Dim Handle As AF_HANDLE = _HW.GetActiveHandle(False)
        Dim ENABLE_RESET As Boolean = False
        If Not _HW.RefreshEnabled Then
          _HW.RefreshEnabled = True
          ENABLE_RESET = True
        End If

        'Get label data from the collection...
        Dim Word As SOAR.AF_A429Word
        Word.label = _Number
        ' The request uses the label number with the SDI set to SDI_ANY; the SDI actually found is
        ' taken from the returned raw word further down.
        Word.sdi = CInt(SDI_VALUES.SDI_ANY)
        Dim RetVal As Integer
        If (_Flow = FLOW_TYPE.RX) Then
          RetVal = SOAR.WAF_A429RxLatestWord(Handle, _Channel.Number, Word)
        Else
          RetVal = SOAR.WAF_A429TxLatestWord(Handle, _Channel.Number, Word)
        End If

        ' A no-data result is not an error; the zeroed or unchanged word fields are still recorded
        ' below. Any other non-zero code restores the refresh flag before raising the hardware
        ' error.
        If ((RetVal <> 0) And (RetVal <> HW_DLLS.SOAR.AF_ERROR.AF_ERROR_NO_DATA)) Then
          If ENABLE_RESET Then _HW.RefreshEnabled = False
          _HW.RaiseHardwareError(CStr(RetVal))
          Exit Sub
        End If

        'Record new values...
        _Age = CLng(Word.age)
        _MsgCount = CLng(Word.count)
        _LastInterval = CLng(Word.last_interval)
        _ReceivedAt = CLng(Word.received_at)
        If (TypeOf _Channel Is TxChannel) Then
          If CType(_Channel, TxChannel).ActiveSet IsNot Nothing Then
            If CType(_Channel, TxChannel).ActiveSet.HardwareControlledParity Then
              ' With hardware-controlled parity on a transmit channel, bit 31 picks the parity to
              ' recompute: when it is set, even parity is applied and status bit 0 is set; when it
              ' is clear, odd parity is applied and status bit 0 is cleared, e.g. status 3 becomes
              ' 2.
              If (Word.raw And &H80000000) <> 0 Then
                Word.raw = CONVERT.WCV_CalcEvenParity(Word.raw)
                Word.status = Word.status Or 1
              Else
                Word.raw = CONVERT.WCV_CalcOddParity(Word.raw)
                If (Word.status And 1) <> 0 Then Word.status = Word.status Xor 1
              End If
            End If
          End If
        End If
        _Raw = CLng(Word.raw)

        'INTERFACE LABEL ONLY...
        If (_MsgCount > 0) Then
          ' The error count is read through a property path built from the direction, channel and
          ' label, e.g. A429RX(2)\Label(13)\Total Errors for receive channel 2, label 13; the
          ' Object variable carries the value out of the call.
          Dim ERR_CNTR As Object = _MsgErrorCount
          SOAR.WAF_PropValue(Handle, "A429" & _Flow.ToString & "(" & CStr(_Channel.Number) & ")\Label(" & CStr(_Number) & ")\Total Errors", SOAR.AF_PROP.AF_PROP_VALUE_ABSOLUTE, ERR_CNTR, 0)
          _MsgErrorCount = CLng(ERR_CNTR)
        Else
          _MsgErrorCount = 0
        End If

        'LABEL STATUS PERIOD...
        Dim INTL As Integer = _Channel.LabelStatusThreshold
        ' A threshold of 0 means there is no age limit. Otherwise the label counts as received
        ' only while the age of its last word is below the threshold, e.g. threshold 500 with age
        ' 200 gives DATA_RECEIVED, and age 600 gives NO_DATA_RECEIVED.
        If (_MsgCount > 0) And ((INTL = 0) Or (INTL > _Age)) Then
          _Status = LABEL_STATUS.DATA_RECEIVED
        Else
          _Status = LABEL_STATUS.NO_DATA_RECEIVED
        End If

        ' The status bits from the word set the parity, speed and error flags, so the parity bit
        ' adjusted above for transmit labels reaches _Parity through this call.
        ExtractWordStatus(Word.status, _Parity, _Speed, _BitCountError, _EncodingError)

        'SDILabelCollection...
        If _SDISpecified Then
          'Get data that has changed for the SDI labels...
          For Each SDILab As SDILabel In _SDILabelCollection
            SDILab.Refresh()
          Next
        End If
        _SSM = CType(Word.ssm, SSM_VALUES)
        ' The SDI is taken from the two bits just above the 8-bit label field, e.g. a raw word of
        ' &H300 gives 3.
        _SDI = CType((_Raw >> 8) And CLng(3), SDI_VALUES)

        'Refresh DATA Items...
        If (_MsgCount > 0) Then Me.RefreshDataItems()

        'Reset...
        If ENABLE_RESET Then
          _HW.RefreshEnabled = False
        End If
      End If
    End Sub

    Public Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams)

      ' Holds the raw word as hexadecimal text; it is trimmed or padded to eight digits further
      ' down.
      Dim OctalRaw As String = New String(CType(Hex(_Raw), Char()))
      Dim SDI As SDI_VALUES = _SDI
      xml.Append(CChar(vbTab), params.Indent)
      If _Flow = FLOW_TYPE.RX Then xml.Append("<RXLB") Else xml.Append("<TXLB")
      If params.IncludeMessageNo = True Then
        xml.AppendFormat(" N='{0}'", params.MessageNo)
      End If
      If params.IncludeTime = True Then
        xml.AppendFormat(" T='{0}'", Format(params.Time, "0.000"))
      End If
      If params.IncludeChannelNo = True Then
        xml.AppendFormat(" C='{0}'", _Channel.Number)
      End If

      ' A label that has never received a word is written as a closed element marked NO_DATA, with
      ' none of the value attributes.
      If _MsgCount = 0 Then
        xml.Append(" F='NO_DATA'/>")
        xml.Append(vbNewLine)
        Exit Sub
      End If

      xml.AppendFormat(" OCT='{0}'", Octal.PadLeft(3, "0"c))
      ' The first four characters of the enum name are dropped, so SDI_ANY is written as ANY and
      ' SSM_00 as 00.
      xml.AppendFormat(" SDI='{0}'", SDI.ToString.Substring(4))
      xml.AppendFormat(" SSM='{0}'", SSM.ToString.Substring(4))
      If (params.IncludeCount = True) Then
        xml.AppendFormat(" O='{0}'", _MsgCount)
      End If
      If _Parity = PARITY.BAD Then xml.Append(" P='BAD'")
      If _EncodingError Then xml.Append(" EE='1'")
      If _BitCountError Then xml.Append(" CE='1'")

      'NAME...
      If params.IncludePackageDef And _Name <> "" Then
        If params.IncludeSDI = True And _SDISpecified = True Then
          ' When SDI labels are in use, the name of the SDI label matching the current SDI is
          ' appended after the label name; both names are escaped for XML.
          xml.AppendFormat(" Name='{0} > {1}'", System.Security.SecurityElement.Escape(_Name), System.Security.SecurityElement.Escape(_SDILabelCollection(SDI).Name))
        Else
          xml.AppendFormat(" Name='{0}'", System.Security.SecurityElement.Escape(_Name))
        End If
      End If

      'RAW (HEX)...
      If OctalRaw.Length > 8 Then
        ' Keeps only the last eight hex digits, or pads on the left with zeros, e.g. &H1A2 is
        ' written as 000001A2.
        OctalRaw = OctalRaw.Substring(OctalRaw.Length - 8)
      ElseIf OctalRaw.Length < 8 Then
        OctalRaw = OctalRaw.PadLeft(8, "0"c)
      End If
      xml.AppendFormat(" R='{0}'", OctalRaw)

      'DATA ITEMS...
      If params.IncludePackageDef And _DataItems.Count > 0 Then
        xml.Append(">")
        xml.Append(vbNewLine)
        If _SDISpecified Then
          ' With SDI labels in use, the data items are written for the SDI found in the current
          ' word; otherwise they are written from the shared SDI_ANY slot.
          _DataItems.Serialise(xml, params.Indent + 1, SDI)
        Else
          _DataItems.Serialise(xml, params.Indent + 1, CType(SDI_VALUES.SDI_ANY, SDI_VALUES))
        End If
        xml.Append(CChar(vbTab), params.Indent)
        If _Flow = FLOW_TYPE.RX Then xml.Append("</RXLB>") Else xml.Append("</TXLB>")
      Else
        xml.Append("/>")
      End If
      xml.Append(vbNewLine)

    End Sub

    Public Overrides Sub ResetTriggers()
      ' Asks each data item to reset its own triggers.
      For Each DataItem As DataItem In _DataItems
        DataItem.ResetTriggers()
      Next
    End Sub

    '****************************************************************************************
    'LABEL VALUE...
    '****************************************************************************************
    Public Function GetValue(ByVal MSBPos As Integer, _
                             ByVal SignPos As Integer, _
                             ByVal Length As Integer, _
                             ByVal MSBWeight As Integer, _
                             ByVal ConversionType As CONVERSION_TYPE, _
                             ByVal Precision As Integer) As Double
      ' Builds a one-off conversion from the given field layout with a plain minus sign for
      ' negatives and decodes the current raw word. The decoder's return code is not acted on; the
      ' text it produces is converted straight to a Double.
      Dim Conversion As CONVERT.CV_CONVERSION
      Conversion.msb_pos = MSBPos
      Conversion.length = Length
      Conversion.msb_weight = MSBWeight
      Conversion.sign_pos = SignPos
      Conversion.precision = Precision
      Conversion.positive = ""
      Conversion.negative = "-"

      Dim Value As String
      Dim RetVal As Integer = CONVERT.WCV_Decode(ConversionType, Conversion, Value, _Raw)
      If RetVal <> 0 Then RetVal = 0 'ERROR
      Return CDbl(Value)
    End Function

    Public Sub Copy(ByVal Source As Label)
      With Source
        _Name = .Name
        _Comment = .Comment
        ' Goes through the property rather than the field so the SDI collection is created or
        ' dropped before the per-SDI logging flags are copied into it.
        SDISpecified = .SDISpecified
        _EquipmentID = .EquipmentID
        _SSMName = .SSMName

        If _SDISpecified Then
          For Each SDILab As SDILabel In Source.SDILabels
            _SDILabelCollection(SDILab.SDI).Logged = SDILab.Logged
          Next
        End If
        ' Existing data items are discarded, and each source item is recreated as a blank new item
        ' and then filled by its own Copy.
        _DataItems.Clear()
        Dim NewDataItem As DataItem
        For Each OldDataItem As DataItem In Source.DataItems
          NewDataItem = _DataItems.Add("")
          NewDataItem.Copy(OldDataItem)
        Next
      End With
    End Sub

    Public Overrides Function ToString() As String
      ' The label number is shown as three octal digits, e.g. 10 becomes 012 and 205 becomes 315.
      If _Name = "" Then Return Format(Int(Oct(_Number)), "000")
      Return Format(Int(Oct(_Number)), "000") & " " & _Name
    End Function

    '****************************************************************************************
    ' INTERNAL LABELOGGING CONTROL
    '****************************************************************************************
    Private Function SetLogging(ByVal Logging As Boolean) As Integer
      'Is the hardware active...
      If _HW.State <> HW_STATE.IDLE Then
        'Create the framework variables...
        Dim Handle As AF_HANDLE = _HW.GetActiveHandle(False)

        'Set the SDI...
        Dim Word As SOAR.AF_A429Word
        ' Logging is filtered by label number with the SDI set to SDI_ANY, for the direction of
        ' this label's channel.
        Word.label = _Number
        Word.sdi = CInt(SDI_VALUES.SDI_ANY)

        'Set logging for the label...
        Dim RetVal As Integer
        If (_Flow = FLOW_TYPE.RX) Then
          RetVal = SOAR.WAF_A429RxLogFilterWord(Handle, _Channel.Number, Word, Logging)
        Else
          RetVal = SOAR.WAF_A429TxLogFilterWord(Handle, _Channel.Number, Word, CInt(Logging))
        End If
        If (RetVal <> 0) Then Return RetVal
      End If
    End Function

    '****************************************************************************************
    ' REFRESH DATA ITEMS
    '****************************************************************************************
    Private Sub RefreshDataItems()
      Dim RetVal As Integer

      Dim Conv As CONVERT.CV_CONVERSION
      ' The conversion struct is reused, so every field is set again for each data item before
      ' decoding.
      For Each DataItem As DataItem In _DataItems
        Conv.msb_pos = DataItem.MSBPos
        Conv.length = DataItem.Length
        Conv.msb_weight = DataItem.MSBWeight
        Conv.sign_pos = DataItem.SignPos
        Conv.enum_text = DataItem.EnumText
        Conv.precision = DataItem.Precision
        Conv.positive = DataItem.PositivePrefix
        Conv.negative = DataItem.NegativePrefix
        ' The SDI_ANY slot caches the last raw word it decoded, so a data item is decoded again
        ' only when the raw word has changed. A failed decode leaves the text !ERROR! in place of
        ' a value.
        If (_Raw <> DataItem._Value(CInt(SDI_VALUES.SDI_ANY))._Raw) Then
          With DataItem
            ._Value(CInt(SDI_VALUES.SDI_ANY))._Raw = _Raw
            RetVal = CONVERT.WCV_Decode(DataItem.ConversionType, Conv, ._Value(CInt(SDI_VALUES.SDI_ANY))._DisplayValue, _Raw)
            If (RetVal <> 0) Then
              ._Value(CInt(SDI_VALUES.SDI_ANY))._DisplayValue = "!ERROR!"
            End If
            ' Triggers are checked only when logging is on, the item has triggers enabled and at
            ' least one trigger is defined, and only after a new word has been decoded.
            If _HW.LoggingEnabled Then
              If DataItem.TriggersEnabled Then
                If DataItem.Triggers.Count > 0 Then
                  .CheckTriggers(._Value(CInt(SDI_VALUES.SDI_ANY))._Value, _ReceivedAt, _HW)
                End If
              End If
            End If
          End With
        End If
        ' Each SDI label also has its own slot in the data item, indexed by its SDI, and is
        ' decoded only when that SDI label's raw word has changed; no triggers are checked for
        ' these slots.
        If _SDISpecified Then
          For Each SDILabel As SDILabel In _SDILabelCollection
            If SDILabel.Raw <> DataItem._Value(CInt(SDILabel.SDI)).Raw Then
              With DataItem
                ._Value(CInt(SDILabel.SDI))._Raw = SDILabel.Raw
                RetVal = CONVERT.WCV_Decode(DataItem.ConversionType, Conv, ._Value(CInt(SDILabel.SDI))._DisplayValue, SDILabel.Raw)
                If (RetVal <> 0) Then
                  ._Value(CInt(SDILabel.SDI))._DisplayValue = "!ERROR!"
                End If
              End With
            End If
          Next
        End If
      Next

    End Sub

    '****************************************************************************************
    ' INTERAL SSM SET CHECK
    '****************************************************************************************
    Private Function SSMIsSet(ByVal ssm As SSM_VALUES) As Boolean
      ' A name counts as unset when it is empty, the literal <not set>, or the enum name without
      ' its first four characters, e.g. 00 for SSM_00.
      If (_SSMName(CInt(ssm)) = "") Or (_SSMName(CInt(ssm)) = Mid(ssm.ToString, 5)) Or (_SSMName(CInt(ssm)) = "<not set>") Then Return False
      SSMIsSet = True
    End Function

    '****************************************************************************************
    'XML RELATED PROCEDURES
    '****************************************************************************************
    Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
      With xmlwr
        ' Only modified labels are written; settings at their defaults are left out and come back
        ' from the defaults on load.
        If IsModified Then
          .WriteStartElement("label")
          .WriteAttributeString("number", CStr(_Number))
          .WriteAttributeString("name", _Name)
          ' The logged element is written only when logging is on, so a false value is never
          ' stored.
          If _Logged = True Then .WriteElementString("logged", CStr(_Logged))
          If _Comment <> "" Then .WriteElementString("comment", _Comment)
          If (SSMIsSet(SSM_VALUES.SSM_00) Or SSMIsSet(SSM_VALUES.SSM_01) Or SSMIsSet(SSM_VALUES.SSM_10) Or SSMIsSet(SSM_VALUES.SSM_11)) Then
            .WriteStartElement("ssms")
            ' Each SSM slot is written with its index as the number, which LoadXML uses directly
            ' as the array index.
            For I As Integer = 0 To 3
              If SSMIsSet(CType(I, SSM_VALUES)) Then
                .WriteStartElement("ssm")
                .WriteAttributeString("number", CStr(I))
                .WriteAttributeString("name", _SSMName(I))
                .WriteEndElement()
              End If
            Next
            .WriteEndElement()
          End If

          'Write out settings for each of the SDILabels...
          If _SDISpecified Then
            .WriteStartElement("sdis")
            For Each SDILabel As SDILabel In _SDILabelCollection
              SDILabel.SaveXML(xmlwr)
            Next
            .WriteEndElement()
          End If

          'Write out the settings for the DataItems...
          If _DataItems.Count > 0 Then
            .WriteStartElement("dataitems")
            For Each Dataitem As DataItem In _DataItems
              Dataitem.SaveXML(xmlwr)
            Next
            .WriteEndElement()
          End If
          .WriteEndElement()
        End If
      End With
    End Sub

    Friend Overrides Sub LoadXML(ByRef xmlrd As Xml.XmlTextReader)
      With xmlrd
        ' Reads child elements until it reaches an element named label, which should be the
        ' closing tag of this element; each nested block below ends in the same way on its own
        ' closing tag name.
        _Name = .GetAttribute("name")
        If (.IsEmptyElement = False) And (xmlrd.IsStartElement) Then
          xmlrd.Read()
          Do Until xmlrd.LocalName = "label"

            Select xmlrd.LocalName
              'LOGGED...
              Case "logged"
                _Logged = CBool(xmlrd.ReadString)

              'COMMENT...
              Case "comment"
                _Comment = xmlrd.ReadString()

                'SSMS...
              Case "ssms"
                If (.IsEmptyElement = False) And (xmlrd.IsStartElement) Then
                  xmlrd.Read()
                  Do Until xmlrd.LocalName = "ssms"
                    Select xmlrd.LocalName
                      Case "ssm"
                        _SSMName(CInt(.GetAttribute("number"))) = .GetAttribute("name")
                    End Select
                    xmlrd.Read()
                  Loop
                End If

                'SDILABELS...
              Case "sdis"
                ' Going through the property creates the SDI collection before the sdi entries
                ' below index into it.
                SDISpecified = True
                If (.IsEmptyElement = False) And (xmlrd.IsStartElement) Then
                  xmlrd.Read()
                  Do Until xmlrd.LocalName = "sdis"
                    Select xmlrd.LocalName
                      Case "sdi"
                        Dim SDILab As SDILabel
                        ' The number attribute is converted to a Byte and then to SDI_VALUES to
                        ' select an existing SDI label, which then reads its own child elements.
                        SDILab = _SDILabelCollection(CType(CByte(.GetAttribute("number")), SDI_VALUES))
                        SDILab.LoadXML(xmlrd)
                    End Select
                    xmlrd.Read()
                  Loop
                End If

                'DATAITEMS...
              Case "dataitems"
                If (.IsEmptyElement = False) And (xmlrd.IsStartElement) Then
                  xmlrd.Read()
                  Do Until xmlrd.LocalName = "dataitems"
                    Select xmlrd.LocalName
                      Case "dataitem"
                        Dim NewDataItem As DataItem
                        ' Each stored data item is added under its name attribute and then fills
                        ' itself from its child elements.
                        NewDataItem = _DataItems.Add(.GetAttribute("name"))
                        NewDataItem.LoadXML(xmlrd)
                    End Select
                    xmlrd.Read()
                  Loop
                End If
            End Select
            xmlrd.Read()
          Loop
        End If
      End With
    End Sub

  End Class
End Namespace
