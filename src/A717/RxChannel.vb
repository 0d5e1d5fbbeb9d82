' Manages A717 receive channels and the data sources and data-item lists tied to their words.
' RxChannelCollection holds RxChannel objects in insertion order and passes bulk operations
' (logging, refresh, counter reset, reinitialise, clear) to each one. Each RxChannel caches four
' barker codes, a word rate and a sync policy. It sends them to the device through
' WAF_A717RxChannelParams from SetParams or LoadChannel, and writes its settings and subframes to
' XML and reads them back. DataSource reads values, ranges and age from a Word or a DataItem, and
' DataItemCollection keeps data items in a Hashtable keyed by ID, with an ArrayList of IDs that
' sets their order.
Imports System.Xml
Imports DorbeRen.MessageCollection.MESSAGE_TYPE
Imports Utils.Win32.SerialPort
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports DorbeRen.MessageCollection.Message
Imports DorbeRen.Data

Namespace A717


    ''' <summary>
    ''' Ordered list of RxChannel objects that share one HW instance; the nested enumerator walks
    ''' the list through the indexer below.
    ''' </summary>
    Public Class RxChannelCollection
        Implements System.Collections.IEnumerable

        ' Properties
        '============
        Default Public ReadOnly Property [Channel](ByVal Index As Integer) As RxChannel
            Get
                ' The Try makes an out-of-range index, including the -1 an enumerator holds before
                ' its first MoveNext, return Nothing instead of throwing.
                Try
                    Return CType(_ArrayList(Index), RxChannel)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return _ArrayList.Count
            End Get
        End Property
        ' Methods
        '============
        Sub New(ByRef HW As HW)
            ' Every channel that Add creates gets this same HW reference, so all channels see one
            ' hardware state.
            _HW = HW
        End Sub
        ' // --------------------------------------------------------------------------------------------------------
        ' // PUBLIC CLASS METHODS
        ' // --------------------------------------------------------------------------------------------------------
        Public Function Add(Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False, Optional ByVal WordRate As WORD_RATE = WORD_RATE.WR_64) As RxChannel
            ' The new channel is appended at the end, so the order of Add calls sets the
            ' enumeration order.
            Dim NewChannel As New RxChannel(_HW, Name, Refreshable, WordRate)
            _ArrayList.Add(NewChannel)
            Return NewChannel
        End Function
        ''' <summary>
        ''' The channel is only taken out of the list and is not disposed, unlike in Clear;
        ''' ArrayList.Remove does nothing if the channel is not in the list.
        ''' </summary>
        Public Sub Remove(ByRef Channel As RxChannel)
            _ArrayList.Remove(Channel)
        End Sub
        ''' <summary>
        ''' ArrayList.RemoveAt throws ArgumentOutOfRangeException for an index below 0 or at or
        ''' above Count.
        ''' </summary>
        Public Sub Remove(ByVal Index As Integer)
            _ArrayList.RemoveAt(Index)
        End Sub
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' A new enumerator is built for each For Each, so separate loops over the collection
            ' never share a position.
            Return New ChannelEnumerator(Me)
        End Function
        Public Sub SetLogging(ByVal Logging As Boolean)
            Dim Channel As RxChannel
            For Each Channel In Me
                Channel.SetLogging(Logging)
            Next
        End Sub
        ''' <summary>
        ''' Refreshes every channel only while the hardware is not idle. RefreshEnabled is switched
        ''' on for the loop if it was off, and is switched back only when this method turned it on.
        ''' </summary>
        Public Sub Refresh()
            Dim Enabled As Boolean = False
            Dim c As RxChannel
            If _HW.State <> HW_STATE.IDLE Then
                If _HW.RefreshEnabled = False Then
                    _HW.RefreshEnabled = True
                    ' Enabled records that this call changed the flag. If RefreshEnabled was
                    ' already True, Enabled stays False and the flag is left on after the loop.
                    Enabled = True
                End If
                For Each c In Me
                    c.Refresh()
                Next
                If Enabled Then _HW.RefreshEnabled = False
            End If
        End Sub
        ''' <summary>
        ''' Empties the list and disposes each channel.
        ''' </summary>
        Public Sub Clear()
            Dim c As RxChannel
            While _ArrayList.Count > 0
                c = CType(_ArrayList(0), RxChannel)
                ' The channel leaves the list before Dispose runs, so the list never holds a
                ' disposed channel. Taking index 0 each time works because RemoveAt shifts the
                ' rest down.
                _ArrayList.RemoveAt(0)
                c.Dispose()
                c = Nothing
            End While
        End Sub
        Public Sub ResetCounters()
            Dim Channel As RxChannel
            For Each Channel In Me
                Channel.ResetCounters()
            Next
        End Sub
        Public Sub Reinitialise()
            Dim Channel As RxChannel
            For Each Channel In Me
                Channel.Reinitialise()
            Next
        End Sub
        ' /// --------------------------------------------------------------------------------------------------------
        ' /// HELPER FUNCTIONS
        Public Function IndexOf(ByRef Channel As RxChannel) As Integer
            ' Returns -1 when the channel is not in the list, as ArrayList.IndexOf does.
            Return _ArrayList.IndexOf(Channel)
        End Function
        '
        Public Overrides Function ToString() As String
            Return "Rx Channels"
        End Function
        ' // --------------------------------------------------------------------------------------------------------
        ' // PROTECTED CLASS CHANNEL ENUMERATOR
        ' // --------------------------------------------------------------------------------------------------------
        Protected Class ChannelEnumerator
            Implements System.Collections.IEnumerator
            ' // --------------------------------------------------------------------------------------------------------
            ' // PRIVATE "GLOBALS"
            ' // --------------------------------------------------------------------------------------------------------
            Private _Pos As Integer = -1
            ''' <summary>
            ''' The collection being walked. Its Count is read on every MoveNext, so the loop
            ''' follows the live list and not a snapshot.
            ''' </summary>
            Private _Channels As RxChannelCollection
            ' // --------------------------------------------------------------------------------------------------------
            ' // PROPERTIES
            ' // --------------------------------------------------------------------------------------------------------
            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    ' Goes through the collection's indexer, so an invalid position gives Nothing
                    ' instead of an exception.
                    Dim Channel As RxChannel = _Channels.Channel(_Pos)
                    Return Channel
                End Get
            End Property
            ' // --------------------------------------------------------------------------------------------------------
            ' // CONSTRUCTOR
            ' // --------------------------------------------------------------------------------------------------------
            Public Sub New(ByVal Channels As RxChannelCollection)
                MyBase.New()
                _Channels = Channels
            End Sub
            '
            ' // --------------------------------------------------------------------------------------------------------
            ' // IEnumerator Implementation
            ' // --------------------------------------------------------------------------------------------------------
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Moves forward only while a next element exists. With Count = 3 the position goes
                ' 0, 1, 2; then 2 < 2 is false and the loop ends. With Count = 0 the first call
                ' returns False.
                If _Pos < _Channels.Count - 1 Then
                    _Pos += 1
                    Return True
                Else
                    Return False
                End If
            End Function
            '
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub
        End Class
        '
        Private _ArrayList As New System.Collections.ArrayList
        Friend _HW As HW
    End Class
    '
    ' // --------------------------------------------------------------------------------------------------------
    ' // RX CHANNEL CLASS
    ' // --------------------------------------------------------------------------------------------------------
    '
    Public Class RxChannel
        Inherits BaseChannel
        '
        ' // --------------------------------------------------------------------------------------------------------
        ' // PRIVATE GLOBALS
        ' // --------------------------------------------------------------------------------------------------------
        Private _BarkerCodes() As Short = New Short(3) {}
        ''' <summary>
        ''' One barker code is kept per subframe in _BarkerCodes (indices 0 to 3), and this flag is
        ''' the sync policy sent to the device with them.
        ''' </summary>
        Private _SyncPolicy As Boolean = False
        '
        ' // PROPERTIES
        ' // --------------------------------------------------------------------------------------------------------

        <Category("General")> Public ReadOnly Property Flow() As CHANNEL_FLOW
            Get
                Return CHANNEL_FLOW.RX
            End Get
        End Property
        '
        <Category("General")> Default Public Property BarkerCode(ByVal SubFrame As SUBFRAME_TYPE) As Short
            Get
                ' The SUBFRAME_TYPE value is used directly as an index into the four-element
                ' array, so a value outside 0 to 3 throws IndexOutOfRangeException.
                Return Me._BarkerCodes(SubFrame)
            End Get
            Set(ByVal Value As Short)
                ' Codes is a copy of _BarkerCodes. The cached codes change only when SetParams
                ' accepts the new values.
                Dim Codes As Short() = CType(Me._BarkerCodes.Clone(), Short())
                Codes(SubFrame) = Value
                ' The current word rate and sync policy are passed unchanged, so only the one
                ' edited code differs from the cached settings.
                Me.SetParams(Codes, Me._WordRate, Me._SyncPolicy)
            End Set
        End Property
        Public ReadOnly Property BarkerCodes() As Object
            Get
                ' Returns the live array, typed as Object, and not a copy; Copy clones it before
                ' storing it, so two channels do not share one array.
                Return Me._BarkerCodes
            End Get
        End Property

        <Category("General")> Public Overrides Property WordRate() As WORD_RATE
            Get
                Return _WordRate
            End Get
            Set(ByVal Value As WORD_RATE)
                ' _BarkerCodes itself is passed here, so any clamping that SetParams does changes
                ' the cached array in place.
                SetParams(_BarkerCodes, Value, _SyncPolicy)
            End Set
        End Property
        <Category("General")> Public Property SyncPolicy() As Boolean
            Get
                Return _SyncPolicy
            End Get
            Set(ByVal Value As Boolean)
                ' The barker codes and word rate go through SetParams unchanged, so changing the
                ' policy also sends them to the device when it writes to hardware.
                SetParams(_BarkerCodes, _WordRate, Value)
            End Set
        End Property
        '
        ' // CONSTRUCTOR
        ' // --------------------------------------------------------------------------------------------------------
        Public Sub New(ByRef HW As HW, Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False, Optional ByVal WordRate As WORD_RATE = WORD_RATE.WR_64)
            ' The channel keeps the HW reference it is given; SetParams and LoadChannel use it for
            ' the device state and handle.
            _HW = HW
            _Name = Name
            _WordRate = WordRate
            ' The subframes are built with this channel as owner, and Refreshable is passed on to
            ' them.
            _SubFrameCollection = New SubFrameCollection(Me, Refreshable)
        End Sub
        ''' <summary>
        ''' Reinitialises every word in every subframe and clears the comment. Barker codes, word
        ''' rate and sync policy are left as they are.
        ''' </summary>
        Public Overrides Sub Reinitialise()
            Dim SubFrame As SubFrame
            Dim Word As Word
            For Each SubFrame In _SubFrameCollection
                For Each Word In SubFrame.Words
                    Word.Reinitialise()
                Next
            Next
            _Comment = ""
        End Sub
        ''' <summary>
        ''' Name and comment are copied from any BaseChannel. Word rate, barker codes and sync
        ''' policy are copied only when the source is also an RxChannel.
        ''' </summary>
        Public Sub Copy(ByVal Source As BaseChannel)
            Dim RxChan As RxChannel
            Dim SubFrame As SubFrame
            Dim Word As Word
            With Source
                _Name = .Name
                _Comment = .Comment
            End With
            If TypeOf Source Is RxChannel Then
                RxChan = CType(Source, RxChannel)
                SetWordRate(RxChan.WordRate)
                ' Cloning gives this channel its own array, so a later change on one channel does
                ' not show on the other.
                _BarkerCodes = CType(CType(RxChan.BarkerCodes, Short()).Clone(), Short())
                ' Barker codes and sync policy are assigned to the fields directly, not through
                ' SetParams.
                _SyncPolicy = RxChan.SyncPolicy
            End If
            For Each SubFrame In Source.SubFrames
                For Each Word In SubFrame.Words
                    ' Each source word is copied to the target word with the same subframe number
                    ' and word index, so both channels must hold matching subframe and word
                    ' layouts.
                    _SubFrameCollection(CType(SubFrame.Number, SUBFRAME_TYPE))(Word.Index).Copy(Word)
                Next
            Next
        End Sub
        '
        ' // --------------------------------------------------------------------------------------------------------
        ' // FUNCTIONS
        ' // --------------------------------------------------------------------------------------------------------

        Public Function SetParams(ByVal BarkerCodes As Short(), ByVal WordRate As WORD_RATE, ByVal SyncPolicy As Boolean, Optional ByVal Force As Boolean = False) As Integer

            ' ErrorCode starts at 0, so when the device is not written the function returns 0 and
            ' only the cached values change.
            Dim ErrorCode As Integer
            Dim SoarParams As HW_DLLS.SOAR.AF_A717RxParams
            Dim i As Integer

            ' Codes must fit in 12 bits. Any value above &HFFF (4095) is replaced with 0 in the
            ' caller's array: &H1234 becomes 0 and &H0FFF is kept. Negative Short values pass this
            ' check.
            For i = 0 To BarkerCodes.Length - 1
                If BarkerCodes(i) > &HFFF Then BarkerCodes(i) = 0
            Next
            ' An unknown word rate is cached and sent as WR_64.
            If WordRate = WORD_RATE.WR_UNKNOWN Then WordRate = WORD_RATE.WR_64
            ' The device is written only while a test is running or when Force is set. Otherwise
            ' only the fields change, and these cached values are what LoadChannel sends.
            If _HW.State = HW_STATE.TEST_RUNNING Or Force Then
                SoarParams = New HW_DLLS.SOAR.AF_A717RxParams
                ' Needs at least four codes; a shorter array throws IndexOutOfRangeException.
                ' Convert.ToUInt16 throws OverflowException for a negative code.
                SoarParams.barker_code1 = System.Convert.ToUInt16(BarkerCodes(0))
                SoarParams.barker_code2 = System.Convert.ToUInt16(BarkerCodes(1))
                SoarParams.barker_code3 = System.Convert.ToUInt16(BarkerCodes(2))
                SoarParams.barker_code4 = System.Convert.ToUInt16(BarkerCodes(3))
                SoarParams.word_rate = CByte(WordRate)
                SoarParams.sync_policy = SyncPolicy
                ' The channel's Number is the channel index the device call receives.
                ErrorCode = DorbeRen.HW_DLLS.SOAR.WAF_A717RxChannelParams(_HW.GetActiveHandle(False), Me.Number, SoarParams)
                ' On a nonzero code the method returns before the fields are updated, so the
                ' cached settings stay at the last accepted values. Clamping at the top has
                ' already changed the passed array.
                If ErrorCode <> 0 Then
                    Return ErrorCode
                End If
            End If
            ' The caller's array reference is stored, not a copy. The BarkerCode setter passes a
            ' fresh clone for this reason.
            _BarkerCodes = BarkerCodes
            Me.SetWordRate(WordRate)
            _SyncPolicy = SyncPolicy
            Return ErrorCode

        End Function
        ' // --------------------------------------------------------------------------------------------------------
        ' // DEVICE HELPER FUNCTIONS
        ' // --------------------------------------------------------------------------------------------------------
        Public Overrides Function ToString() As String
            ' With no name, a 1-based label is built from the 0-based Number: channel 0 shows as
            ' "Rx Channel 1".
            If _Name = "" Then
                Return "Rx Channel " & CStr(Number + 1)
            Else
                Return _Name
            End If
        End Function
        '
        ' // --------------------------------------------------------------------------------------------------------
        ' // INTERNAL CLASS INITIALISATION FUNCTIONS
        ' // --------------------------------------------------------------------------------------------------------
        Friend Function LoadChannel() As Integer
            ' Channels whose Number is not below the device's A717 Rx channel count are skipped
            ' with 0 (success). On a device with two Rx channels, Number 2 sends nothing.
            If Number >= _HW.ActiveDevice.A717RxChannelCount Then Return 0
            ' Sends the cached barker codes, word rate and sync policy without the checks
            ' SetParams makes, and returns the device call's error code unchanged.
            Dim SoarParams As HW_DLLS.SOAR.AF_A717RxParams = New HW_DLLS.SOAR.AF_A717RxParams
            SoarParams.barker_code1 = System.Convert.ToUInt16(_BarkerCodes(0))
            SoarParams.barker_code2 = System.Convert.ToUInt16(_BarkerCodes(1))
            SoarParams.barker_code3 = System.Convert.ToUInt16(_BarkerCodes(2))
            SoarParams.barker_code4 = System.Convert.ToUInt16(_BarkerCodes(3))
            SoarParams.word_rate = CByte(_WordRate)
            SoarParams.sync_policy = _SyncPolicy
            Return DorbeRen.HW_DLLS.SOAR.WAF_A717RxChannelParams(_HW.GetActiveHandle(False), Number, SoarParams)
        End Function

        '
        Friend Overrides Sub SaveXML(ByRef xmlwr As XmlTextWriter)

            ' Writes one channel element with fixed type "2" and flow "0". The optional child
            ' elements are written only when they differ from their defaults; LoadXML leaves a
            ' field unchanged when its element is missing.
            With xmlwr
                .WriteStartElement("channel")
                .WriteAttributeString("type", "2")
                .WriteAttributeString("flow", CStr(0))
                .WriteAttributeString("name", _Name)
                .WriteAttributeString("filtered", CStr(_Filtered))
                If _SyncPolicy Then
                    ' Written only when True, because False is the initial value of _SyncPolicy.
                    .WriteElementString("syncpolicy", CStr(_SyncPolicy))
                End If
                If _WordRate <> WORD_RATE.WR_64 Then
                    ' The word rate is written as its byte value and left out for WR_64, the
                    ' constructor's default.
                    .WriteElementString("wordrate", CStr(CByte(_WordRate)))
                End If
                If _ExtendedProperties <> 0 Then
                    .WriteElementString("extendedproperties", CStr(_ExtendedProperties))
                End If
                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If
                ' All four barker codes are always written, each with its index as "number" and
                ' its value as a decimal "value".
                .WriteStartElement("barkercodes")
                Dim Barker As Integer
                For Barker = 0 To 3
                    .WriteStartElement("barkercode")
                    .WriteAttributeString("number", CStr(Barker))
                    .WriteAttributeString("value", CStr(CInt(_BarkerCodes(Barker))))
                    .WriteEndElement()
                Next
                .WriteEndElement()
                .WriteStartElement("subframes")
                Dim SubFrame As SubFrame
                For Each SubFrame In _SubFrameCollection
                    ' Each subframe writes its own element inside the subframes element, with the
                    ' same writer.
                    SubFrame.SaveXML(xmlwr)
                Next
                .WriteEndElement()
                .WriteEndElement()
            End With

        End Sub
        '
        Friend Overrides Sub LoadXML(ByRef xmlrd As XmlTextReader)
            ' Expects the reader on the channel start element. The name and filtered attributes
            ' are read before the reader moves into the children.
            With xmlrd
                Dim Attribute As String
                Dim Element As String
                Dim Tag As String
                _Name = .GetAttribute("name")
                If .GetAttribute("filtered") <> "" Then
                    _Filtered = CBool(.GetAttribute("filtered"))
                End If
                ' For an empty element nothing more is read, so the fields keep their current
                ' values.
                If (Not .IsEmptyElement) And .IsStartElement Then
                    .Read()
                    ' Reads child nodes until the reader reaches a node named "channel", which is
                    ' the closing tag. Unknown elements are passed over by the Read at the end of
                    ' each loop pass.
                    While Not .LocalName = "channel"
                        Element = .LocalName
                        If Element = "syncpolicy" Then
                            ' ReadString takes the element's text, so "True" or "False" written by
                            ' SaveXML converts back through CBool.
                            _SyncPolicy = CBool(.ReadString)
                        ElseIf Element = "wordrate" Then
                            ' Parsed as Integer, then narrowed with CByte to the WORD_RATE value;
                            ' a number above 255 throws OverflowException. SetWordRate is used
                            ' here, not SetParams, so nothing is sent to the device.
                            SetWordRate(CType(CByte(CInt(.ReadString)), WORD_RATE))
                        ElseIf Element = "extendedproperties" Then
                            _ExtendedProperties = CInt(.ReadString)
                        ElseIf Element = "comment" Then
                            _Comment = .ReadString
                        ElseIf Element = "barkercodes" Then
                            If (Not .IsEmptyElement) And .IsStartElement Then
                                .Read()
                                While Not .LocalName = "barkercodes"
                                    Tag = .LocalName
                                    If Tag = "barkercode" Then
                                        ' The number attribute indexes the four-element array; a
                                        ' value outside 0 to 3 throws, and a value that does not
                                        ' fit a Short throws on CShort.
                                        _BarkerCodes(CInt(.GetAttribute("number"))) = CShort(.GetAttribute("value"))
                                    End If
                                    .Read()
                                End While
                            End If
                        ElseIf Element = "subframes" Then
                            If (Not .IsEmptyElement) And .IsStartElement Then
                                .Read()
                                While Not .LocalName = "subframes"
                                    Attribute = .LocalName
                                    If Attribute = "subframe" Then
                                        ' The subframe number picks the existing subframe, which
                                        ' then reads its own element from the same reader.
                                        _SubFrameCollection(CType(CByte(CInt(.GetAttribute("number"))), SUBFRAME_TYPE)).LoadXML(xmlrd)
                                    End If
                                    .Read()
                                End While
                            End If
                        End If
                        ' Moves past the element just handled, so each loop pass starts on the
                        ' next node.
                        .Read()
                    End While
                End If
            End With

        End Sub
    End Class
    ''' <summary>
    ''' Gives the display side a value for one A717 word or for one data item on a word. The
    ''' constructor that is called sets which case applies.
    ''' </summary>
    Public Class DataSource
        Inherits BaseDataSource
        '
        Public Overrides ReadOnly Property Editable() As Boolean
            Get
                ' Both constructors store a Word in _Message, so a data-item source is editable
                ' exactly when its parent word has TX flow.
                Dim Word As Word = CType(Me._Message, Word)
                Return Word.Flow = FLOW_TYPE.TX
            End Get
        End Property
        Public Enum DISPLAY_TYPE As Byte
            RAW = 0
            FOM = 1
        End Enum
        Public Overrides ReadOnly Property DataSourceType() As DATASOURCE_TYPE
            Get
                Return _DataSourceType
            End Get
        End Property

        ''' <summary>
        ''' A data item returns its cached _Value. A word returns Raw or the sync FOM only after at
        ''' least one message; with no message, or another format, the property ends without a
        ''' Return and yields 0.
        ''' </summary>
        Public Overrides ReadOnly Property Value(Optional ByVal Format As Byte = DISPLAY_TYPE.RAW) As Double
            Get
                Select Case _DataSourceType
                    Case DATASOURCE_TYPE.A717_DATAITEM
                        Return _Value
                    Case DATASOURCE_TYPE.A717_WORD
                        Dim Word As Word = CType(Me._Message, Word)
                        If Word.MsgCount > 0 Then
                            Select Case Format
                                Case DISPLAY_TYPE.RAW
                                    Return Word.Raw
                                Case DISPLAY_TYPE.FOM
                                    ' The FOM is converted to Byte and then returned as Double, so
                                    ' it lies in 0 to 5, the range GetRange reports.
                                    Return CByte(Word.SyncFOM)
                            End Select
                        End If
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Works like Value, but in the no-message case and for other formats it yields Nothing
        ''' instead of text.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayValue(Optional ByVal Format As Byte = DISPLAY_TYPE.RAW) As String
            Get
                Select Case _DataSourceType
                    Case DATASOURCE_TYPE.A717_DATAITEM
                        Return _DisplayValue
                    Case DATASOURCE_TYPE.A717_WORD
                        Dim Word As Word = CType(Me._Message, Word)
                        If Word.MsgCount > 0 Then
                            Select Case Format
                                Case DISPLAY_TYPE.RAW
                                    Return CStr(Word.Raw)
                                Case DISPLAY_TYPE.FOM
                                    Return Word.SyncFOM.ToString
                            End Select
                        End If
                End Select
            End Get
        End Property
        ''' <summary>
        ''' A word's Raw is returned even when no message has come in; any other source type gives
        ''' 0.
        ''' </summary>
        Public Overrides ReadOnly Property Raw() As Long
            Get
                Select Case _DataSourceType
                    Case DATASOURCE_TYPE.A717_DATAITEM
                        Return _Raw
                    Case DATASOURCE_TYPE.A717_WORD
                        Dim Word As Word = CType(Me._Message, Word)
                        Return Word.Raw
                    Case Else
                End Select
            End Get
        End Property
        '
        Public Sub New(ByRef di As DataItem)
            ' _Message is set to the item's parent word, so GetAge and Editable work through that
            ' word for data items too.
            _Message = di.Word
            _DataItem = di
            _DataSourceType = DATASOURCE_TYPE.A717_DATAITEM
        End Sub
        '
        Public Sub New(ByRef wd As Word)
            _Message = wd
            _DataSourceType = DATASOURCE_TYPE.A717_WORD
        End Sub
        '
        Public Overrides Function GetAge() As DATA_AGE
            Dim Word As Word = CType(Me._Message, Word)
            ' New data needs both DATA_RECEIVED status and at least one message. Otherwise any
            ' positive Age means old data, and an Age of 0 or less means no data.
            If (Word.Status = WORD_STATUS.DATA_RECEIVED) And (Word.MsgCount > 0) Then
                Return DATA_AGE.NEW_DATA
            ElseIf Word.Age > 0 Then
                Return DATA_AGE.OLD_DATA
            Else
                Return DATA_AGE.NO_DATA
            End If
        End Function
        '
        Public Overrides Function IsFormatableType(ByVal Format As Byte) As Boolean
            ' Only a word shown raw is formattable. Data items, FOM, and any other format or
            ' source type give False.
            Select Case _DataSourceType
                Case DATASOURCE_TYPE.A717_DATAITEM
                    Return False
                Case DATASOURCE_TYPE.A717_WORD
                    Select Case Format
                        Case DISPLAY_TYPE.RAW
                            Return True
                        Case DISPLAY_TYPE.FOM
                            Return False
                    End Select
            End Select
        End Function
        '
        Public Overrides Sub GetRange(ByRef MinValue As Double, ByRef MinDisplayValue As String, ByRef MaxValue As Double, ByRef MaxDisplayValue As String, Optional ByVal Format As Byte = DISPLAY_TYPE.RAW)
            ' Data items use their own range. A raw word spans 0 to &HFFF (4095), the 12-bit limit
            ' SetParams also applies to barker codes. FOM spans 0 to 5. For other formats the
            ' ByRef values are left unchanged.
            Select Case _DataSourceType
                Case DATASOURCE_TYPE.A717_DATAITEM
                    _DataItem.GetRange(MinValue, MinDisplayValue, MaxValue, MaxDisplayValue)
                Case DATASOURCE_TYPE.A717_WORD
                    Select Case Format
                        Case DISPLAY_TYPE.RAW
                            MinValue = 0
                            MinDisplayValue = "0"
                            MaxValue = &HFFF
                            MaxDisplayValue = "4095"
                        Case DISPLAY_TYPE.FOM
                            MinValue = 0
                            MinDisplayValue = "0"
                            MaxValue = 5
                            MaxDisplayValue = "5"
                    End Select
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Data items of one word, stored as ID to item in a Hashtable. The ArrayList keeps the IDs in
    ''' insertion order so items can be reached by index.
    ''' </summary>
    Public Class DataItemCollection
        Implements System.Collections.IEnumerable
        '
        ' // --------------------------------------------------------------------------------------------------------
        ' // MEMBERS
        ' // --------------------------------------------------------------------------------------------------------
        Private _ID As Integer = 0
        ''' <summary>
        ''' Every item this collection creates gets this word as its parent.
        ''' </summary>
        Private _Parent As Word
        '
        ' // --------------------------------------------------------------------------------------------------------
        ' // CLASS PROPERTIES
        ' // --------------------------------------------------------------------------------------------------------
        Default Public ReadOnly Property [DataItem](ByVal Index As Integer) As DataItem
            Get
                Try
                    ' Index to ID to item. A bad index is caught and gives Nothing, and the
                    ' enumerator depends on this behaviour.
                    Return CType(_HashTable(_ArrayList(Index)), A717.DataItem)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property
        Default Public ReadOnly Property [DataItem](ByVal ID As String) As DataItem
            Get
                Try
                    ' A missing ID gives Nothing from the Hashtable; a Nothing key throws inside
                    ' the Try and also gives Nothing.
                    Return CType(_HashTable(ID), A717.DataItem)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return _ArrayList.Count
            End Get
        End Property
        Public ReadOnly Property VisibleCount() As Integer
            Get
                Dim Count As Integer = 0
                Dim DataItem As DataItem
                ' Counts the items with Visible set; an empty collection gives 0.
                For Each DataItem In Me
                    If DataItem.Visible Then
                        Count += 1
                    End If
                Next
                Return Count
            End Get
        End Property
        Public ReadOnly Property HasTriggers() As Boolean
            Get
                Dim DataItem As DataItem
                For Each DataItem In Me
                    ' AndAlso stops Triggers from being read for items whose triggers are
                    ' disabled. The first item with enabled, non-empty triggers ends the scan.
                    If DataItem.TriggersEnabled AndAlso DataItem.Triggers.Count > 0 Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property
        '
        ' // --------------------------------------------------------------------------------------------------------
        ' // CONSTRUCTOR
        ' // --------------------------------------------------------------------------------------------------------
        '
        Public Sub New(ByRef Parent As Word)
            _Parent = Parent
        End Sub
        '
        ' // --------------------------------------------------------------------------------------------------------
        ' // COLLECTION HELPER FUNCTIONS
        ' // --------------------------------------------------------------------------------------------------------
        '
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New DataItemEnumerator(Me)
        End Function
        Public Sub Clear()
            ' Both stores are cleared together so IDs and items stay matched. The automatic ID
            ' counter is not reset.
            _HashTable.Clear()
            _ArrayList.Clear()
        End Sub
        Public Function Add(ByVal DataItem As DataItem) As DataItem
            ' // Adds a datapoint to the collection and returns it
            Dim dp As DataItem
            Try
                ' The Hashtable is added to first, so a duplicate ID throws before the ArrayList
                ' changes. The catch then returns Nothing and both stores stay consistent.
                _HashTable.Add(DataItem.ID, DataItem)
                _ArrayList.Add(DataItem.ID)
                dp = DataItem
            Catch ex As Exception
                dp = Nothing
            End Try
            Return dp
        End Function
        Public Function Add(Optional ByVal Name As String = "") As DataItem
            ' Automatic IDs are "#" plus a counter: "#0", "#1", and so on. The counter goes up
            ' even if the add fails, and IDs are not reused after removal.
            Dim NewDataItem As New DataItem(_Parent, "#" & CStr(_ID))
            _ID = _ID + 1
            NewDataItem.Name = Name
            Return Add(NewDataItem)
        End Function
        Public Function Add(ByVal Name As String, ByVal ID As Long, ByVal MSBPos As Integer, ByVal SignPos As Integer, ByVal Length As Integer, ByVal MSBWeight As Double, ByVal ConvType As CONVERSION_TYPE, ByVal Precision As Integer, ByVal Units As String, ByVal EnumText As String, ByVal PositivePrefix As String, ByVal NegativePrefix As String) As DataItem
            ' The numeric ID becomes its decimal string, so 42 becomes the key "42". An item whose
            ' ID already exists is rejected by Add and Nothing is returned.
            Dim NewDataItem As New DataItem(_Parent, CStr(ID))
            With NewDataItem
                .Name = Name
                .MSBPos = MSBPos
                .SignPos = SignPos
                .Length = Length
                .ConversionType = ConvType
                .MSBWeight = MSBWeight
                .Precision = Precision
                .Units = Units
                .EnumText = EnumText
                .PositivePrefix = PositivePrefix
                .NegativePrefix = NegativePrefix
            End With
            Return Add(NewDataItem)
        End Function
        Public Sub Remove(ByVal Index As Integer)
            ' The ID at that position is looked up before RemoveAt shifts the list, so both stores
            ' lose the same item.
            _HashTable.Remove(_ArrayList(Index))
            _ArrayList.RemoveAt(Index)
        End Sub
        Public Sub Remove(ByVal ID As String)
            _HashTable.Remove(ID)
            ' ArrayList.Remove takes out the first matching ID and does nothing if the ID is
            ' absent.
            _ArrayList.Remove(ID)
        End Sub
        Public Sub Remove(ByRef DataItem As DataItem)
            Remove(DataItem.Number)
        End Sub
        '
        ' // --------------------------------------------------------------------------------------------------------
        ' // SERIALIZATION FUNCTIONS
        ' // --------------------------------------------------------------------------------------------------------
        '
        Public Sub Serialise(ByRef xml As System.Text.StringBuilder, ByVal Indent As Integer)
            ' // optimisation only perform serialization if there are in fact datapoints
            If _ArrayList.Count > 0 Then
                Dim i As Integer
                ' Items are written in insertion order, each on its own line after Indent tabs.
                For i = 0 To _ArrayList.Count - 1
                    xml.Append(ControlChars.Tab, Indent)
                    _HashTable.Item(_ArrayList.Item(i)).Serialise(xml)
                    xml.Append(ControlChars.CrLf)
                Next
            End If
        End Sub
        Public Sub Reset()
            ' // optimisation only perform reset if there are in fact datapoints
            If _ArrayList.Count > 0 Then
                Dim i As Integer
                For i = 0 To _ArrayList.Count - 1
                    ' Each item is reset in insertion order through its ID; an empty collection
                    ' does nothing.
                    _HashTable.Item(_ArrayList.Item(i)).Reset()
                Next
            End If
        End Sub

        ' // HELPER FUNCTIONS
        Public Function IndexOf(ByRef di As DataItem) As Integer
            ' Searches by the item's ID, so it gives the position of any stored item with that ID,
            ' or -1.
            Return _ArrayList.IndexOf(di.ID)
        End Function
        ' // --------------------------------------------------------------------------------------------------------
        ' // PROTECTED CLASS DATAITEM ENUMERATOR
        ' // --------------------------------------------------------------------------------------------------------
        Protected Class DataItemEnumerator
            Implements System.Collections.IEnumerator

            ' // --------------------------------------------------------------------------------------------------------
            ' // PRIVATE "GLOBALS"
            ' // --------------------------------------------------------------------------------------------------------
            Private _Pos As Integer = -1
            Private _DataItems As DataItemCollection
            ' // --------------------------------------------------------------------------------------------------------
            ' // PROPERTIES
            ' // --------------------------------------------------------------------------------------------------------
            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    ' Reads through the collection's indexer, so a position of -1 before the first
                    ' MoveNext gives Nothing.
                    Dim di As DataItem = _DataItems.DataItem(_Pos)
                    Return di
                End Get
            End Property
            ' // --------------------------------------------------------------------------------------------------------
            ' // CONSTRUCTOR
            ' // --------------------------------------------------------------------------------------------------------
            Public Sub New(ByVal DataItems As DataItemCollection)
                MyBase.New()
                _DataItems = DataItems
            End Sub
            '
            ' // --------------------------------------------------------------------------------------------------------
            ' // IEnumerator Implementation
            ' // --------------------------------------------------------------------------------------------------------
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Same bounds rule as the channel enumerator: with Count = 2 positions 0 and 1 are
                ' visited, then MoveNext returns False.
                If _Pos < _DataItems.Count - 1 Then
                    _Pos += 1
                    Return True
                Else
                    Return False
                End If
            End Function
            '
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub
        End Class

        ''' <summary>
        ''' Holds IDs, not items, in insertion order. The indexer, enumerator, Serialise and Reset
        ''' all take their order from this list.
        ''' </summary>
        Friend _ArrayList As New System.Collections.ArrayList
        ''' <summary>
        ''' Maps each ID string to its DataItem; Add rejects a duplicate ID here, before the ID
        ''' reaches the order list.
        ''' </summary>
        Private _HashTable As New System.Collections.Hashtable

    End Class
End Namespace
