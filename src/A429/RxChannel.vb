' Models ARINC 429 receive channels and their per-SDI label entries on top of the hardware wrapper
' library. It also keeps a list of minor cycles for a set. RxChannelCollection owns the channels
' and forwards each word callback from the device to the channel at the matching list position. An
' SDILabelCollection is built for a Label and holds four SDILabel entries, one per SDI value 0 to
' 3. SDILabel.Refresh reads the latest word for its label number and SDI from the device and
' caches its age, count, raw value and status. State goes to and from XML through paired
' SaveXML/LoadXML methods, and several device calls are guarded by a check that the shared HW
' object is not IDLE.
Option Strict Off
Option Explicit On
Imports DorbeRen.HW_DLLS.SOAR, DorbeRen.HW_DLLS.CONVERT
Imports DorbeRen.HW_DLLS
Imports System.Xml

Namespace A429
''' <summary>
''' Ordered list of RxChannel objects that share one HW object. The list position is also the
''' channel index that word notifications use, and every bulk operation walks the list through
''' ChannelEnumerator.
''' </summary>
Public Class RxChannelCollection : Implements IEnumerable

    '--------------------------------------------------------------------------------
    ' Private data
    '--------------------------------------------------------------------------------
    Friend _HW As HW
    Private _ArrayList As ArrayList
    ''' <summary>
    ''' Holds the callback delegate while notification is on; the SetNotify getter reports on or off
    ''' from whether this is Nothing.
    ''' </summary>
    Private _A429WordRx As A429WordNotify

    '--------------------------------------------------------------------------------
    ' ReadOnly properties
    '--------------------------------------------------------------------------------
    Default Public ReadOnly Property Channel(ByVal Index As Integer) As RxChannel
        Get
            ' An index outside 0 to Count-1 returns Nothing instead of throwing;
            ' ChannelEnumerator.Current reads through this indexer.
            Try
                Channel = _ArrayList(Index)
            Catch Exc As Exception
                Channel = Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Count = _ArrayList.Count()
        End Get
    End Property

    '--------------------------------------------------------------------------------
    ' Read/Write properties
    '--------------------------------------------------------------------------------

    Public Property SetNotify() As Boolean
        Get
            SetNotify = IIf(_A429WordRx Is Nothing, False, True)
        End Get
        Set(ByVal Value As Boolean)
            ' Enabling stores the delegate in the field before registering it, so this collection
            ' keeps the callback object referenced for as long as notification is on.
            If Value Then
                _A429WordRx = AddressOf OnWordNotify
                WAF_A429RxNotify(_HW.ActiveDevice.Handle, _A429WordRx)
            Else
                ' Unregisters with the active device before the stored delegate is released, the
                ' reverse of the enabling order.
                WAF_A429RxNotify(_HW.ActiveDevice.Handle, Nothing)
                _A429WordRx = Nothing
            End If
        End Set
    End Property

    '--------------------------------------------------------------------------------
    ' Initialise class
    '--------------------------------------------------------------------------------
    Sub New(ByRef HW As HW)
        _ArrayList = New ArrayList
        ' The same HW object is handed to every channel that Add creates, so all channels share
        ' it.
        _HW = HW
    End Sub

    '--------------------------------------------------------------------------------
    ' Add a new A429 channel
    '--------------------------------------------------------------------------------
    Function Add(Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False) As RxChannel
        ' The new channel is appended, so its list position, which OnWordNotify uses to find it,
        ' equals the Count before the call. An empty name makes RxChannel.ToString build a name
        ' from the channel Number.
        Add = New RxChannel(_HW, Name, Refreshable)
        _ArrayList.Add(Add)
    End Function

    '--------------------------------------------------------------------------------
    ' Remove channel from collection
    '--------------------------------------------------------------------------------
    Sub Remove(ByRef Channel As RxChannel)
        ' Removes by reference and ignores a channel that is not in the list. Later channels shift
        ' down one position, which changes the index notifications map to them. Unlike Clear,
        ' neither Remove overload disposes the channel.
        _ArrayList.Remove(Channel)
    End Sub
    Sub Remove(ByVal Index As Integer)
        ' Throws when Index is outside 0 to Count-1, unlike the indexer, which returns Nothing.
        _ArrayList.RemoveAt(Index)
    End Sub


    '--------------------------------------------------------------------------------
    ' Interface to support "For Each" construct
    '--------------------------------------------------------------------------------
    Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Each For Each gets a fresh enumerator positioned before the first channel.
        GetEnumerator = New ChannelEnumerator(Me)
    End Function

    '--------------------------------------------------------------------------------
    ' Set logging for all labels
    '--------------------------------------------------------------------------------
    Sub SetLogging(ByVal Logging As Boolean)
        Dim Channel As RxChannel
        ' Applies the same flag to every channel in list order.
        For Each Channel In Me
            Channel.SetLogging(Logging)
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Refresh all channels
    '--------------------------------------------------------------------------------
    Sub Refresh()
        Dim Channel As RxChannel
        Dim Enable As Boolean
        ' Nothing is read from the device while the hardware is IDLE.
        If _HW.State = HW_STATE.IDLE Then
            Exit Sub
        End If
        ' Refresh may be off on the hardware object. It is switched on for this pass, and Enable
        ' records that this call did so, so that it is switched back off afterwards. If it was
        ' already on, it is left on.
        If Not _HW.RefreshEnabled Then
            _HW.RefreshEnabled = True
            Enable = True
        End If
        For Each Channel In Me
            Channel.Refresh()
        Next
        If Enable Then
            _HW.RefreshEnabled = False
        End If
    End Sub

    '--------------------------------------------------------------------------------
    ' Clear collection
    '--------------------------------------------------------------------------------
    Sub Clear()
        Dim Channel As RxChannel
        ' Each channel is taken out of the list before it is disposed, so the list never holds a
        ' disposed channel, and index 0 is always the next one to go.
        While _ArrayList.Count > 0
            Channel = _ArrayList(0)
            _ArrayList.RemoveAt(0)
            Channel.Dispose()
            Channel = Nothing
        End While
    End Sub

    '--------------------------------------------------------------------------------
    ' Reset counters
    '--------------------------------------------------------------------------------
    Sub ResetCounters()
        Dim Channel As RxChannel
        For Each Channel In Me
            Channel.ResetCounters()
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Reinitialise
    '--------------------------------------------------------------------------------
    Sub Reinitialise()
        Dim Channel As RxChannel
        For Each Channel In Me
            Channel.Reinitialise()
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Get index of channel
    '--------------------------------------------------------------------------------
    Function IndexOf(ByRef Channel As RxChannel) As Integer
        ' Returns -1 when the channel is not in the list.
        Return _ArrayList.IndexOf(Channel)
    End Function

    '--------------------------------------------------------------------------------
    ' Child enumerator class (inner class)
    '--------------------------------------------------------------------------------
    Protected Class ChannelEnumerator : Implements IEnumerator
        ''' <summary>
        ''' Starts at -1, before the first element, so MoveNext must be called before Current.
        ''' </summary>
        Private _Pos As Integer = -1
        Private _Channels As RxChannelCollection
        ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Reads through the default indexer, so an invalid position gives Nothing rather
                ' than an exception.
                Current = _Channels.Channel(_Pos)
            End Get
        End Property
        Sub New(ByVal Channels As RxChannelCollection)
            _Channels = Channels
        End Sub
        ''' <summary>
        ''' Count is read on every call, so adding or removing channels during a loop changes how
        ''' far it goes. With three channels, _Pos steps to 0, 1 and 2. On the fourth call 2 is not
        ''' below 2, and the function returns its default False.
        ''' </summary>
        Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _Pos < _Channels.Count - 1 Then
                _Pos = _Pos + 1
                MoveNext = True
            End If
        End Function
        Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub
    End Class

    '--------------------------------------------------------------------------------
    ' Override ToString
    '--------------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        ToString = "Rx Channels"
    End Function

    '--------------------------------------------------------------------------------
    ' Word notification
    '--------------------------------------------------------------------------------
    Private Sub OnWordNotify(ByVal Channel As Integer, ByVal Word As UInteger, ByVal Status As Integer)
        ' Channel is the list position of the target channel, and notifications for positions at
        ' or beyond Count are dropped. For example, with two channels a word for channel 2 is
        ' ignored.
        If Channel < _ArrayList.Count Then
            CType(_ArrayList(Channel), RxChannel).OnWordNotify(Word, Status)
        End If
    End Sub
End Class

''' <summary>
''' Receive-side channel: a BaseChannel with a fixed RX flow and a one-byte receive policy that is
''' sent to the device. Name, filter, policy, extended properties, comment and labels are persisted
''' to XML.
''' </summary>
Public Class RxChannel : Inherits BaseChannel

    '--------------------------------------------------------------------------------
    ' Private data
    '--------------------------------------------------------------------------------
    Private _Policy As Byte = &H7S

    '--------------------------------------------------------------------------------
    ' Channel flow
    '--------------------------------------------------------------------------------
    <System.ComponentModel.CategoryAttribute("General")> _
    Public ReadOnly Property Flow() As CHANNEL_FLOW
        Get
            Flow = CHANNEL_FLOW.RX
        End Get
    End Property

    '--------------------------------------------------------------------------------
    ' Read/write policy
    '--------------------------------------------------------------------------------
    Public Property Policy() As Byte
        Get
            Policy = _Policy
        End Get
        Set(ByVal Value As Byte)
            ' The value is stored even while IDLE, so LoadPolicy can send it later. When the
            ' hardware is active it is sent at once, with &H7 as the third argument, as LoadPolicy
            ' also passes.
            _Policy = Value
            If _HW.State <> HW_STATE.IDLE Then
                WAF_A429RxPolicy(_HW.GetActiveHandle(False), Me.Number, &H7S, _Policy)
            End If
        End Set
    End Property

    '--------------------------------------------------------------------------------
    ' Initialise class
    '--------------------------------------------------------------------------------
    Sub New(ByRef HW As HW, Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False)
        ' These fields belong to BaseChannel. The label collection gets this channel as its owner,
        ' together with the Refreshable flag.
        _HW = HW
        _Name = Name
        _LabelCollection = New LabelCollection(Me, Refreshable)
    End Sub

    '--------------------------------------------------------------------------------
    ' Load policy into the GIA
    '--------------------------------------------------------------------------------
    Function LoadPolicy() As Integer
        ' A channel numbered beyond what the active device provides is skipped and returns 0, so
        ' the caller cannot tell it from a device call that returned 0. For example, with a device
        ' of 4 receive channels, Number 4 returns 0 without any call.
        If Number >= _HW.ActiveDevice.A429RxChannelCount Then
            Return 0
        End If
        LoadPolicy = WAF_A429RxPolicy(_HW.ActiveDevice.Handle, Me.Number, &H7S, _Policy)
    End Function

    '--------------------------------------------------------------------------------
    ' Reinitialise
    '--------------------------------------------------------------------------------
    Overrides Sub Reinitialise()
        Dim Label As Label
        ' Labels are reset and the comment is cleared; the name and policy are kept.
        For Each Label In _LabelCollection
            Label.Reinitialise()
        Next
        _Comment = ""
    End Sub

    '--------------------------------------------------------------------------------
    ' Copy a channel
    '--------------------------------------------------------------------------------
    Sub Copy(ByVal Source As BaseChannel)
        Dim Label As Label
        With Source
            _Name = .Name
            _Comment = .Comment
        End With
        ' Name and comment come from any BaseChannel, but the policy only from another RxChannel.
        ' Copying from another channel type keeps this channel's own policy.
        If TypeOf (Source) Is RxChannel Then
            _Policy = CType(Source, RxChannel).Policy
        End If
        For Each Label In Source.Labels
            ' Labels are matched by label number, so each source label overwrites the label with
            ' the same number here. Labels the source lacks are left unchanged.
            _LabelCollection.Label(Label.Number).Copy(Label)
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Override ToString
    '--------------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        ' An unnamed channel shows a one-based number; for example, Number 0 gives "Rx Channel 1".
        ToString = IIf(_Name = "", "Rx Channel " & CStr(Me.Number + 1), _Name)
    End Function

    '--------------------------------------------------------------------------------
    ' Serialise a channel to XML file
    '--------------------------------------------------------------------------------
    Friend Overrides Sub SaveXML(ByRef xmlwr As XmlTextWriter)
        Dim Label As Label
        With xmlwr
            ' Writes one channel element whose attributes and child elements LoadXML reads back.
            ' The element stays open until the labels element inside it has been closed.
            .WriteStartElement("channel")
            .WriteAttributeString("type", "1")
            .WriteAttributeString("flow", CStr(CHANNEL_FLOW.RX))
            .WriteAttributeString("name", _Name)
            .WriteAttributeString("filtered", _Filtered)
            ' Policy is written only when it differs from the default &H7. On load, a missing
            ' policy element leaves _Policy at its current value, which is &H7 for a newly built
            ' channel.
            If _Policy <> &H7S Then
                .WriteElementString("policy", CStr(_Policy))
            End If
            ' Extended properties and comment follow the same rule: only values other than the
            ' default are written.
            If _ExtendedProperties <> 0 Then
                .WriteElementString("extendedproperties", CStr(_ExtendedProperties))
            End If
            If _Comment <> "" Then
                .WriteElementString("comment", _Comment)
            End If
            .WriteStartElement("labels")
            For Each Label In _LabelCollection
                Label.SaveXML(xmlwr)
            Next
            .WriteEndElement()
            .WriteEndElement()
        End With
    End Sub

    '--------------------------------------------------------------------------------
    ' Load channel from XML file
    '--------------------------------------------------------------------------------
    Friend Overrides Sub LoadXML(ByRef xmlrd As XmlTextReader)
        ' Expects the reader on the channel start element. The name is always replaced, and
        ' becomes empty when the attribute is missing, while filtered is overwritten only when the
        ' attribute has a value.
        With xmlrd
            _Name = .GetAttribute("name")
            If .GetAttribute("filtered") <> "" Then
                _Filtered = .GetAttribute("filtered")
            End If
            ' An empty channel element has no children. Otherwise the loop reads node by node
            ' until it reaches a node named channel, which is the closing tag.
            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                Do Until .LocalName = "channel"
                    Select Case .LocalName
                        Case "policy"
                            ' Under Option Strict Off the text converts implicitly to a Byte;
                            ' SaveXML writes it with CStr, for example "5".
                            _Policy = .ReadString
                        Case "extendedproperties"
                            _ExtendedProperties = CInt(.ReadString)
                        Case "comment"
                            _Comment = .ReadString
                        Case "labels"
                            If Not .IsEmptyElement And .IsStartElement Then
                                .Read()
                                Do Until .LocalName = "labels"
                                    Select Case .LocalName
                                        Case "label"
                                            ' The number attribute selects the label in this
                                            ' channel's collection, and that label's LoadXML is
                                            ' given the reader at its start element.
                                            _LabelCollection.Label(CInt(.GetAttribute("number"))).LoadXML(xmlrd)
                                    End Select
                                    ' The inner loop ends on the closing labels tag, and the outer
                                    ' loop's Read then moves past it.
                                    .Read()
                                Loop
                            End If
                    End Select
                    .Read()
                Loop
            End If
        End With
    End Sub

End Class


''' <summary>
''' Fixed set of four SDILabel objects for one Label, stored at positions 0 to 3 so that an SDI
''' value is also its list index.
''' </summary>
Public Class SDILabelCollection : Implements IEnumerable

    '--------------------------------------------------------------------------------
    ' Private data
    '--------------------------------------------------------------------------------
    Private _Label As Label
    Private _ArrayList As ArrayList

    '--------------------------------------------------------------------------------
    ' ReadOnly properties
    '--------------------------------------------------------------------------------
    Default Public ReadOnly Property SDILabel(ByVal SDI As SDI_VALUES) As SDILabel
        Get
            Try
                ' The SDI value is used as the list index, so each of the four SDI values maps to
                ' its own entry; any other value returns Nothing.
                SDILabel = _ArrayList(SDI)
            Catch Exc As Exception
                SDILabel = Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Count = _ArrayList.Count()
        End Get
    End Property

    '--------------------------------------------------------------------------------
    ' Initialise class
    '--------------------------------------------------------------------------------
    Sub New(ByRef Label As Label, Optional ByVal Refreshable As Boolean = False)
        Dim SDILabel As SDILabel
        Dim SDI As Integer
        _ArrayList = New ArrayList
        _Label = Label
        ' Adds one entry per SDI value in order, which keeps each position equal to its SDI. When
        ' the channel's hardware is not IDLE, each entry is refreshed as it is created, so it
        ' starts with the device's latest word.
        For SDI = 0 To 3
            SDILabel = New SDILabel(_Label, SDI)
            _ArrayList.Add(SDILabel)
            If _Label._Channel._HW.State <> HW_STATE.IDLE Then
                SDILabel.Refresh()
            End If
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Interface to support "For Each" construct
    '--------------------------------------------------------------------------------
    Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = New LabelEnumerator(Me)
    End Function

    '--------------------------------------------------------------------------------
    ' SetLogging
    '--------------------------------------------------------------------------------
    Sub SetLogging(ByVal Logging As Boolean)
        Dim SDILabel As SDILabel
        For Each SDILabel In Me
            ' Goes through the Logged setter, so an entry whose device call fails keeps its old
            ' flag while the others change.
            SDILabel.Logged = Logging
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Reset counters
    '--------------------------------------------------------------------------------
    Sub ResetCounters()
        Dim SDILabel As SDILabel
        For Each SDILabel In Me
            SDILabel.ResetCounters()
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Reinitialise
    '--------------------------------------------------------------------------------
    Sub Reinitialise()
        Dim SDILabel As SDILabel
        For Each SDILabel In Me
            SDILabel.Reinitialise()
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Child enumerator class (inner class)
    '--------------------------------------------------------------------------------
    Protected Class LabelEnumerator : Implements IEnumerator
        Private _Pos As Integer = -1
        Private _Labels As SDILabelCollection
        ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' The integer position is passed as an SDI value; this works because the entries
                ' are stored in SDI order.
                Current = _Labels.SDILabel(_Pos)
            End Get
        End Property
        Sub New(ByVal Labels As SDILabelCollection)
            _Labels = Labels
        End Sub
        Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _Pos < _Labels.Count - 1 Then
                _Pos = _Pos + 1
                MoveNext = True
            End If
        End Function
        Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub
    End Class

End Class

''' <summary>
''' One label number and SDI pair on a channel. It takes its identity from its parent Label and
''' caches the latest word and counters read from the device.
''' </summary>
Public Class SDILabel : Inherits BaseLabel

    '--------------------------------------------------------------------------------
    ' Private data
    '--------------------------------------------------------------------------------
    Private _Label As Label

    '--------------------------------------------------------------------------------
    ' Enabled or disable logging for label
    '--------------------------------------------------------------------------------
    <System.ComponentModel.CategoryAttribute("General")> _
    Public Overrides Property Logged() As Boolean
        Get
            Logged = _Logged
        End Get
        Set(ByVal Value As Boolean)
            ' The flag changes only when SetLogging returns 0. That happens on success and also
            ' when the hardware is IDLE, in which case no device call is made.
            If Me.SetLogging(Value) = 0 Then
                _Logged = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Label() As Label
        Get
            Label = _Label
        End Get
    End Property

    '--------------------------------------------------------------------------------
    ' Initialise class
    '--------------------------------------------------------------------------------
    Sub New(ByRef Label As Label, ByVal SDI As SDI_VALUES, Optional ByVal Name As String = "")
        ' Channel, hardware, flow and number are all taken from the parent label.
        _Label = Label
        _Channel = Label._Channel
        _HW = Label._Channel._HW
        _Flow = Label.Flow
        _Number = Label.Number
        _SDI = SDI
        _Name = Name

        With Me
            ' The raw word is built up from zero: first the label number, then the parity, then
            ' the SDI, with each call returning the updated word.
            _Value = New DataSource(Me)
            ' --- default label number
            ._Raw = WCV_SetLabel(0, ._Number)
            ' --- default parity
            ._Raw = WCV_SetParity(._Raw, ._Parity)
            ' --- default SDI
            ._Raw = WCV_SetSDI(._Raw, ._SDI)
        End With
    End Sub

    '--------------------------------------------------------------------------------
    ' Refresh the label from the GIA
    '--------------------------------------------------------------------------------
    Overrides Sub Refresh()
        Dim Trigger As Boolean = False
        Dim Handle As AF_HANDLE
        Dim Rtn As Integer
        Dim Word As AF_A429Word
        Dim AgeMS As Integer
        ' The device is asked for the latest word that matches the label number and SDI placed in
        ' Word; Word's other fields are read back after the call.
        Handle = _HW.GetActiveHandle(False)
        Word.label = _Number
        Word.sdi = _SDI
        With Word
            If _Flow = FLOW_TYPE.RX Then
                Rtn = WAF_A429RxLatestWord(Handle, _Channel.Number, Word)
            Else
                Rtn = WAF_A429TxLatestWord(Handle, _Channel.Number, Word)
            End If
            ' Only zero and AF_ERROR_NO_DATA count as success. Any other return is raised as a
            ' hardware error and the cached fields keep their previous values. With AF_ERROR_NO_DATA
            ' the fields are still copied from Word.
            If (Rtn <> 0) And (Rtn <> HW_DLLS.SOAR.AF_ERROR.AF_ERROR_NO_DATA) Then
                _HW.RaiseHardwareError(CStr(Rtn))
                Exit Sub
            End If
            _Age = CLng(.age)
            _MsgCount = CLng(.count)
            _LastInterval = CLng(.last_interval)
            _ReceivedAt = CLng(.received_at)
            _Raw = CLng(.raw)
            ' With a positive count, the status is DATA_RECEIVED when the channel's threshold is
            ' 0, which means no age limit, or when the age is below the threshold. For example,
            ' with threshold 500, count 3 and age 200 the label counts as received. Age 600, or a
            ' count of 0, gives NO_DATA_RECEIVED.
            AgeMS = _Channel.LabelStatusThreshold
            If (_MsgCount > 0) And ((AgeMS = 0) Or (AgeMS > _Age)) Then
                _Status = LABEL_STATUS.DATA_RECEIVED
            Else
                _Status = LABEL_STATUS.NO_DATA_RECEIVED
            End If
            ' Parity, speed and the two error flags are unpacked from the status field; the SSM
            ' comes from Word directly.
            ExtractWordStatus(Word.status, _Parity, _Speed, _BitCountError, _EncodingError)
            _SSM = CType(.ssm, SSM_VALUES)
        End With
    End Sub

    '--------------------------------------------------------------------------------
    ' Serialise an A429 label to XML.
    '--------------------------------------------------------------------------------
    Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams)
        ' Hex text of the cached raw value, normalised to exactly eight digits before it is
        ' written.
        Dim Hex As String = Microsoft.VisualBasic.Hex(_Raw)

        xml.Append(vbTab, params.Indent)
        ' Writes one LB element; params decides whether the optional N, T and C attributes are
        ' included.
        xml.AppendFormat("<LB")
        ' --- message number
        If params.IncludeMessageNo Then
            xml.AppendFormat(" N='{0}'", params.MessageNo)
        End If
        ' --- time
        If params.IncludeTime Then
            ' Time is written with three decimals; for example, 1.5 becomes 1.500.
            xml.AppendFormat(" T='{0}'", Format(params.Time, "0.000"))
        End If
        ' --- channel number
        If params.IncludeChannelNo Then
            xml.AppendFormat(" C='{0}'", _Channel.Number)
        End If
        ' --- flag label as not received and exit
        If _MsgCount = 0 Then
            ' A label never received is written as a self-closing element with only the F flag: no
            ' value attributes and no data items.
            xml.Append(" F='NO_DATA'/>")
            xml.Append(vbCrLf)
            Exit Sub
        End If
        ' --- octal label preferred
        xml.AppendFormat(" OCT='{0}'", Octal.PadLeft(3, "0"c))
        ' --- SDI
        xml.AppendFormat(" SDI='{0}'", SDI.ToString().Substring(4))
        ' --- SSM
        xml.AppendFormat(" SSM='{0}'", SSM.ToString().Substring(4))
        ' --- count
        If params.IncludeCount Then
            xml.AppendFormat(" O='{0}'", _MsgCount)
        End If
        ' --- parity
        If _Parity = PARITY.BAD Then
            ' Parity, encoding and bit count attributes appear only when something is wrong, so
            ' their absence means good parity and no error.
            xml.Append(" P='BAD'")
        End If
        ' --- encoding error
        If _EncodingError Then
            xml.Append(" EE='1'")
        End If
        ' --- bit count error
        If _BitCountError Then
            xml.Append(" CE='1'")
        End If
        ' --- name
        If params.IncludePackageDef And _Name <> "" Then
            ' Both names are escaped for XML and joined as the label name, then " > ", then this
            ' entry's name. They are written only when package definitions are requested and this
            ' entry has a name.
            xml.AppendFormat(" Name='{0} > {1}'", System.Security.SecurityElement.Escape(_Label.Name), System.Security.SecurityElement.Escape(_Name))
        End If
        ' --- hex value decoded as one 32 bit word ensure the output is 4 bytes
        If Hex.Length > 8 Then
            ' Keeps the low eight digits when the text is longer, so a 10-digit string keeps its
            ' last 8. Shorter text is zero-padded, so 1A2 becomes 000001A2.
            Hex = Hex.Substring(Hex.Length - 8)
        ElseIf Hex.Length < 8 Then
            Hex = Hex.PadLeft(8, "0"c)
        End If
        xml.AppendFormat(" R='{0}'", Hex)
        ' With package definitions and at least one data item, the element gets a body and an
        ' explicit closing tag at the original indent. The body holds the parent label's data
        ' items, serialised for this SDI one tab deeper. Otherwise the element is self-closing.
        If params.IncludePackageDef And (_Label.DataItems.Count > 0) Then
            xml.Append(">")
            xml.Append(vbCrLf)
            _Label.DataItems.Serialise(xml, params.Indent + 1, _SDI)
            xml.Append(vbTab, params.Indent)
            xml.Append("</LB>")
        Else
            xml.Append("/>")
        End If
        xml.Append(vbCrLf)
    End Sub

    '--------------------------------------------------------------------------------
    ' Reset Triggers
    '--------------------------------------------------------------------------------
    Public Overrides Sub ResetTriggers()
    End Sub

    '--------------------------------------------------------------------------------
    ' Override ToString
    '--------------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        If _Name = "" Then
            ' The label number is shown as three octal digits, then the SDI enum name from its
            ' fifth character on. For example, number 10 is octal 12 and prints as 012.
            ToString = Format(Int(Oct(_Number)), "000") & "/" & Mid(_SDI.ToString(), 5)
        Else
            ToString = Format(Int(Oct(_Number)), "000") & "/" & Mid(_SDI.ToString(), 5) & " " & _Name
        End If
    End Function

    '--------------------------------------------------------------------------------
    ' Set/reset logging for this label
    '--------------------------------------------------------------------------------
    Private Function SetLogging(ByVal Logging As Boolean) As Integer
        Dim Handle As AF_HANDLE
        Dim Rtn As Integer
        Dim Word As AF_A429Word
        ' While IDLE no device call is made and the function returns its default 0, so Logged
        ' still changes.
        If _HW.State <> HW_STATE.IDLE Then
            Handle = _HW.GetActiveHandle(False)
            Word.label = _Number
            Word.sdi = _SDI
            If _Flow = FLOW_TYPE.RX Then
                ' Turns the log filter for this label and SDI on or off on the channel, choosing
                ' the Rx or Tx call by flow.
                Rtn = WAF_A429RxLogFilterWord(Handle, _Channel.Number, Word, Logging)
            Else
                Rtn = WAF_A429TxLogFilterWord(Handle, _Channel.Number, Word, Logging)
            End If
            ' A non-zero return goes back to the Logged setter, which then leaves the flag
            ' unchanged.
            If Rtn <> 0 Then
                Return Rtn
            End If
        End If
    End Function

    Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
        With xmlwr
            ' Only entries that have a name or have logging on are written. Others are left out
            ' and keep their defaults on load.
            If _Name <> "" Or _Logged Then
                .WriteStartElement("sdi")
                .WriteAttributeString("number", CByte(_SDI))
                .WriteAttributeString("name", _Name)
                ' The logged element is written only when true; LoadXML leaves _Logged as it is
                ' when the element is missing.
                If _Logged Then .WriteElementString("logged", _Logged)
                .WriteEndElement()
            End If
        End With
    End Sub
    Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
        With xmlrd
            ' The name is always replaced, and then the children are read up to the closing sdi
            ' tag.
            _Name = .GetAttribute("name")
            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                Do Until .LocalName = "sdi"
                    Select Case .LocalName
                        Case "logged"
                            ' The text converts implicitly to Boolean under Option Strict Off. It
                            ' is assigned to the field directly, so no device call is made on
                            ' load.
                            _Logged = .ReadString
                    End Select
                    .Read()
                Loop
            End If
        End With
    End Sub

End Class

''' <summary>
''' Ordered list of MinorCycle objects belonging to one Set; each minor cycle is created with that
''' Set.
''' </summary>
Public Class MinorCycleCollection : Implements IEnumerable

    '--------------------------------------------------------------------------------
    ' Private data
    '--------------------------------------------------------------------------------
    Friend _Set As [Set]
    Friend _ArrayList As ArrayList

    '--------------------------------------------------------------------------------
    ' ReadOnly properties
    '--------------------------------------------------------------------------------
    Default Public ReadOnly Property MinorCycle(ByVal Index As Integer) As MinorCycle
        Get
            Try
                MinorCycle = _ArrayList(Index)
            Catch Exc As Exception
                MinorCycle = Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Count = _ArrayList.Count()
        End Get
    End Property

    '--------------------------------------------------------------------------------
    ' Initialise class
    '--------------------------------------------------------------------------------
    Sub New(ByRef [Set] As [Set], Optional ByVal MinorCycleCount As Integer = 0)
        Dim MC As Integer
        _ArrayList = New ArrayList
        _Set = [Set]
        ' Creates MinorCycleCount cycles numbered from 1; for example, 3 gives Minor Cycle 1 to
        ' Minor Cycle 3, and 0 or less creates none.
        For MC = 1 To MinorCycleCount
            Add("Minor Cycle " & CStr(MC))
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Add a new minor cycle to the set
    '--------------------------------------------------------------------------------
    Function Add(Optional ByVal Name As String = "") As MinorCycle
        ' Appended at the end, with the set passed to the constructor as its owner.
        Add = New MinorCycle(_Set, Name)
        _ArrayList.Add(Add)
    End Function

    '--------------------------------------------------------------------------------
    ' Remove minor cycle from set
    '--------------------------------------------------------------------------------
    Sub Remove(ByRef MinorCycle As MinorCycle)
        _ArrayList.Remove(MinorCycle)
    End Sub
    Sub Remove(ByVal Index As Integer)
        _ArrayList.RemoveAt(Index)
    End Sub

    '--------------------------------------------------------------------------------
    ' Interface to support "For Each" construct
    '--------------------------------------------------------------------------------
    Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = New SetEnumerator(Me)
    End Function
    Protected Class SetEnumerator : Implements IEnumerator
        Private _Pos As Integer = -1
        Private _MinorCycles As MinorCycleCollection
        ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Uses the default indexer, so an invalid position yields Nothing.
                Current = _MinorCycles(_Pos)
            End Get
        End Property
        Sub New(ByVal MinorCycles As MinorCycleCollection)
            _MinorCycles = MinorCycles
        End Sub
        Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Count is read on every call, so changing the list during a loop changes how far it
            ' goes. Once _Pos reaches Count-1, the function returns its default False.
            If _Pos < _MinorCycles.Count - 1 Then
                _Pos = _Pos + 1
                MoveNext = True
            End If
        End Function
        Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub
    End Class

    '--------------------------------------------------------------------------------
    ' Clear all minor cycles
    '--------------------------------------------------------------------------------
    Sub Clear()
        ' Replaces the list with a new empty one instead of removing entries. The cycles are not
        ' disposed, and code that still holds the old list keeps seeing its entries.
        _ArrayList = New ArrayList
    End Sub

    '--------------------------------------------------------------------------------
    ' Get index of minor cycle
    '--------------------------------------------------------------------------------
    Function IndexOf(ByRef mc As MinorCycle) As Integer
        ' Returns -1 when the minor cycle is not in the list.
        Return _ArrayList.IndexOf(mc)
    End Function

End Class
End Namespace
