' Models one ARINC 717 transmit channel as four subframes plus a collection of transmit sets, and
' drives it through the SOAR and CONVERT hardware libraries while the hardware state is
' TEST_RUNNING. TxChannel owns the subframes and the SetCollection. It pushes word rate, clock and
' amplitude with WAF_A717TxChannelParams and loads the active set with LoadSets. Each set holds a
' TransmitItemCollection with one TransmitItem per word, and TransmitItem.SetValue writes single
' words into a hardware set chosen from the collection's _CurrentHWSet and _LastActiveSet.
' Channel, subframe, set and item state round-trips through matching SaveXML/LoadXML pairs, which
' write and read only non-default values.
Imports System.ComponentModel
Imports DorbeRen.Zeus_Data

Namespace A717
    ''' <summary>
    ''' Transmit channel whose setters defer to SetParams so that clamping and the hardware update
    ''' live in one place; outside a running test, changes are only stored.
    ''' </summary>
    Public Class TxChannel
        Inherits BaseChannel

        Private _State As PARK_STATE = PARK_STATE.NORMAL
        Private _ExternalClock As Boolean = False
        ''' <summary>
        ''' 0.5 / 0.0065 is about 76.92, which VB rounds to 77 when storing it in a Byte; SaveXML
        ''' treats 77 as the default and omits it, and Reinitialise restores the same value.
        ''' </summary>
        Private _Amplitude As Byte = 0.5 / 0.0065
        Private _BitPeriod As Double
        Private _Enabled As Boolean = True

        ''' <summary>
        ''' Owns every set of this channel and tracks which one is active; BarkerCode, LoadSets and
        ''' the XML and snapshot methods all go through it, and Reinitialise replaces it with a
        ''' fresh, empty collection.
        ''' </summary>
        Private _SetCollection As SetCollection

        <CategoryAttribute("General")> _
        Public ReadOnly Property Flow() As CHANNEL_FLOW
            Get
                Return CHANNEL_FLOW.TX
            End Get
        End Property

        ''' <summary>
        ''' Reads or writes the raw value of word 0 of the given subframe in the active set, which
        ''' SubFrameCollection names "Barker Code N" by default; with no active set the getter
        ''' returns 0 and the setter does nothing.
        ''' </summary>
        <CategoryAttribute("General")> _
        Default Public Property BarkerCode(ByVal SubFrame As SUBFRAME_TYPE) As Short
            Get
                If _SetCollection.ActiveSet Is Nothing = False Then
                    Return _SetCollection.ActiveSet(SubFrame)(0).TransmitItem.Raw
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Short)
                If _SetCollection.ActiveSet Is Nothing = False Then
                    _SetCollection.ActiveSet(SubFrame)(0).TransmitItem.Raw = value
                End If
            End Set
        End Property

        <CategoryAttribute("General")> _
        Public ReadOnly Property State() As PARK_STATE
            Get
                Return _State
            End Get
        End Property

        ''' <summary>
        ''' Setting the rate keeps the current clock and amplitude and goes through SetParams, so
        ''' WR_UNKNOWN becomes WR_64 and a running test gets the new parameters at once.
        ''' </summary>
        <CategoryAttribute("General")> _
        Public Overrides Property WordRate() As WORD_RATE
            Get
                Return _WordRate
            End Get
            Set(ByVal Value As WORD_RATE)
                SetParams(Value, _ExternalClock, _Amplitude, False)
            End Set
        End Property

        <CategoryAttribute("General")> _
        Property ExternalClock() As Boolean
            Get
                Return _ExternalClock
            End Get
            Set(ByVal Value As Boolean)
                SetParams(_WordRate, Value, _Amplitude, False)
            End Set
        End Property

        ''' <summary>
        ''' Values set here are clamped by SetParams to 40..100, so assigning 10 stores 40 and
        ''' assigning 200 stores 100.
        ''' </summary>
        <CategoryAttribute("General")> _
        Property Amplitude() As Byte
            Get
                Return _Amplitude
            End Get
            Set(ByVal Value As Byte)
                SetParams(_WordRate, _ExternalClock, Value, False)
            End Set
        End Property

        ''' <summary>
        ''' Linear in the stored amplitude: the default 77 gives 0.0325 * 77 + 3.25 = 5.7525, and
        ''' the clamped range 40..100 maps to 4.55..6.5.
        ''' </summary>
        <CategoryAttribute("General")> _
        ReadOnly Property HarvardBiphaseAmplitude() As Double
            Get
                Return (0.0325 * _Amplitude) + 3.25
            End Get
        End Property

        ''' <summary>
        ''' Twice the Harvard biphase figure for the same amplitude: 77 gives 11.505, and 40..100
        ''' maps to 9.1..13.
        ''' </summary>
        <CategoryAttribute("General")> _
        ReadOnly Property BipolarRZAmplitude() As Double
            Get
                Return (0.065 * _Amplitude) + 6.5
            End Get
        End Property

        <CategoryAttribute("General")> _
        ReadOnly Property BitPeriod() As Double
            Get
                ' Treats the numeric value of the word-rate enum as a frequency in twelfths of a
                ' MHz; an underlying value of 6 gives 0.5 MHz and a period of 2, and a value of 0
                ' would divide by zero.
                Dim Denom As Double = CByte(_WordRate) / 12 'in MHz
                Return 1 / Denom
            End Get
        End Property


        <BrowsableAttribute(False)> _
        ReadOnly Property Sets() As SetCollection
            Get
                Return _SetCollection
            End Get
        End Property

        <BrowsableAttribute(False)> _
        ReadOnly Property Sets(ByVal Index As Integer) As [Set]
            Get
                Return _SetCollection(Index)
            End Get
        End Property


        <BrowsableAttribute(False)> _
        ReadOnly Property ActiveSet() As [Set]
            Get
                Return _SetCollection.ActiveSet
            End Get
        End Property


        ''' <summary>
        ''' Setting the flag always stores it, but the hardware is only touched while a test runs;
        ''' enabling reloads the sets before turning output on, so the channel starts with current
        ''' data.
        ''' </summary>
        <BrowsableAttribute(False)> _
        Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
                If _HW.State = HW_STATE.TEST_RUNNING Then
                    If Value = True Then
                        LoadSets()
                        HW_DLLS.SOAR.WAF_A717TxEnable(_HW.GetActiveHandle, Number, True, 0)
                    Else
                        HW_DLLS.SOAR.WAF_A717TxEnable(_HW.GetActiveHandle, Number, False, 0)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' _HW is assigned before the collections are built because TransmitItem reads its set's
        ''' channel _HW when constructed, and the word rate must be in place before anything sizes
        ''' itself from the channel.
        ''' </summary>
        Sub New(ByRef HW As HW, _
                Optional ByVal Name As String = "", _
                Optional ByVal Refreshable As Boolean = False, _
                Optional ByVal WordRate As WORD_RATE = WORD_RATE.WR_64)
            MyBase.New()
            _HW = HW
            _Name = Name
            _WordRate = WordRate
            ' Subframes are created before the set collection because
            ' TransmitItemCollection.Resize looks up channel words by subframe and index.
            _SubFrameCollection = New SubFrameCollection(DirectCast(Me, BaseChannel), Refreshable)
            _SetCollection = New SetCollection(Me)
        End Sub

        ''' <summary>
        ''' Pushes channel parameters, then loads only the active set into hardware set 0 and forces
        ''' output to it; returns 0 when nothing can be loaded, otherwise the ForceSet error code,
        ''' or 0 on success.
        ''' </summary>
        Function LoadSets() As Integer
            Dim Handle As AF_HANDLE = _HW.GetActiveHandle(True)
            Dim ErrCode As Integer

            ' The channel count check skips channels this device does not have; LoadChannel relies
            ' on ActiveDevice being non-null, which this check ensures.
            If (_HW.ActiveDevice Is Nothing) OrElse (_SetCollection.ActiveSet Is Nothing) OrElse (Number >= _HW.ActiveDevice.A717TxChannelCount) Then
                Return 0
            End If

            ' Resetting these fields restarts set tracking: no set counts as last active, and
            ' hardware set 0 is the one about to be written.
            _SetCollection._LastActiveSet = -1
            _SetCollection._CurrentHWSet = 0
            Dim HWSet As Integer = _SetCollection._CurrentHWSet

            LoadChannel()
            Dim Set_ As [Set] = ActiveSet

            'We only need to set the last active set because all other opertations
            'would have been done in real time.
            If _Enabled = True AndAlso (Set_ Is Nothing = False) Then
                'for each set only update once it has been made active by user.
                Set_.LoadSet()
                ' After the set's words are written into hardware set HWSet (0), output is
                ' switched to it; on failure _CurrentHWSet stays 0.
                ErrCode = HW_DLLS.SOAR.WAF_A717TxForceSet(_HW.GetActiveHandle, Number, HWSet)
                If ErrCode <> 0 Then
                    Return ErrCode
                End If
                ' With _CurrentHWSet at 1, TransmitItem.SetValue sends edits for the active set to
                ' Abs(1 - 1) = 0, the hardware set now being output.
                _SetCollection._CurrentHWSet = 1
            End If

        End Function

        ''' <summary>
        ''' Thin wrapper returning the set's MakeActive error code; an Index the collection cannot
        ''' resolve surfaces from that call, not here.
        ''' </summary>
        Function MakeActiveSet(ByVal Index As Integer) As Integer
            Dim ErrCode As Integer
            ErrCode = _SetCollection(Index).MakeActive
            If ErrCode <> 0 Then
                Return ErrCode
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Validates and stores channel parameters and, when a test is running or Force is set,
        ''' sends them to the hardware; returns the library error code or 0.
        ''' </summary>
        Function SetParams(ByVal WordRate As WORD_RATE, _
                           ByVal ExternalClock As Boolean, _
                           ByVal Amplitude As Byte, _
                           Optional ByVal Force As Boolean = False) As Integer

            ' Amplitude is held to 40..100 before use, so both the hardware and the stored field
            ' only ever see clamped values.
            If Amplitude > 100 Then
                Amplitude = 100
            End If

            If Amplitude < 40 Then
                Amplitude = 40
            End If

            If WordRate = WORD_RATE.WR_UNKNOWN Then
                WordRate = WORD_RATE.WR_64
            End If
            ' The word rate is stored before the hardware call, while clock and amplitude are
            ' stored only after it, so a failed call leaves the new rate in place but keeps the
            ' old clock and amplitude.
            SetWordRate(WordRate)

            If (_HW.State = HW_STATE.TEST_RUNNING) Or (Force = True) Then
                Dim Params As New HW_DLLS.SOAR.AF_A717TxParams
                Params.word_rate = CByte(WordRate)
                Params.external_clock = ExternalClock
                Params.amplitude = Amplitude
                Dim ErrCode As Integer = HW_DLLS.SOAR.WAF_A717TxChannelParams(_HW.GetActiveHandle, Number, Params)
                If ErrCode <> 0 Then
                    Return ErrCode
                End If
            End If

            _ExternalClock = ExternalClock
            _Amplitude = Amplitude

        End Function

        ''' <summary>
        ''' Name and comment are taken from any channel type; rate, clock, amplitude, enabled flag
        ''' and sets only from another TxChannel, and nothing is sent to hardware.
        ''' </summary>
        Sub Copy(ByVal Source As BaseChannel)

            With Source
                _Name = .Name
                _Comment = .Comment
            End With
            If TypeOf Source Is TxChannel Then
                With DirectCast(Source, TxChannel)
                    Me.SetWordRate(.WordRate)
                    _ExternalClock = .ExternalClock
                    _Amplitude = .Amplitude
                    _BitPeriod = .BitPeriod
                    _Enabled = .Enabled
                    ' Each source set is appended as a new set, so existing sets on this channel
                    ' are kept rather than replaced.
                    For Each Set_ As [Set] In .Sets
                        Dim NewSet As [Set] = Me._SetCollection.Add("")
                        NewSet.Copy(Set_)
                    Next
                End With
            End If

            ' Words are matched by subframe number and word index, so the destination must have at
            ' least as many words per subframe as the source.
            For Each SubFrame As SubFrame In Source.SubFrames
                For Each Word As Word In SubFrame.Words
                    _SubFrameCollection(SubFrame.Number)(Word.Index).Copy(Word)
                Next
            Next

        End Sub

        ''' <summary>
        ''' Clears word data, comment, clock and amplitude and drops all sets; name, word rate and
        ''' the enabled flag are left as they were.
        ''' </summary>
        Public Overrides Sub Reinitialise()
            For Each SubFrame As SubFrame In _SubFrameCollection
                For Each Word As Word In SubFrame.Words
                    Word.Reinitialise()
                Next
            Next
            _Comment = ""
            _ExternalClock = False
            _Amplitude = 0.5 / 0.0065
            _SetCollection = New SetCollection(Me)
        End Sub

        ''' <summary>
        ''' Snapshots every set's current raw values so RevertToSaveValues can restore them; what
        ''' SaveXML writes depends on this snapshot when PersistSetValueChangesOnSave is off.
        ''' </summary>
        Sub SaveValues()
            For Each Set_ As [Set] In _SetCollection
                Set_.SaveValues()
            Next
        End Sub

        ''' <summary>
        ''' Restores through each item's SetValue, so during a running test the restored values also
        ''' reach the hardware where the set is active or last active.
        ''' </summary>
        Sub RevertToSaveValues()
            For Each Set_ As [Set] In _SetCollection
                Set_.RevertToSaveValues()
            Next
        End Sub

        ''' <summary>
        ''' Changes the output state only during a running test; State remembers the request only
        ''' when the library accepts it, so it reflects the last successful call.
        ''' </summary>
        Sub Park(ByVal State As PARK_STATE)
            Dim ErrCode As Integer

            If _HW.State <> HW_STATE.TEST_RUNNING Then Exit Sub

            ErrCode = HW_DLLS.SOAR.WAF_A717TxSetOutput(_HW.GetActiveHandle(False), Number, State)
            If ErrCode = 0 Then
                _State = State
            End If

        End Sub

        Overrides Function ToString() As String
            ' Falls back to a 1-based label built from the zero-based number, so channel 0 shows
            ' as "Tx Channel 1".
            If _Name = "" Then Return "Tx Channel " & (Number + 1).ToString
            Return _Name
        End Function

        Overrides Sub Dispose()
            'Nullify overridden methods which use member fields
            Me._SetCollection = Nothing
        End Sub

        ''' <summary>
        ''' Sends the stored word rate, clock and amplitude without SetParams' clamping or
        ''' hardware-state check; a channel number beyond the device's count returns 0 without a
        ''' call.
        ''' </summary>
        Friend Function LoadChannel() As Integer
            Dim ErrCode As Integer

            If Number >= _HW.ActiveDevice.A717TxChannelCount Then
                Return 0
            End If

            Dim Params As New HW_DLLS.SOAR.AF_A717TxParams
            Params.word_rate = _WordRate
            Params.external_clock = _ExternalClock
            Params.amplitude = _Amplitude
            ErrCode = HW_DLLS.SOAR.WAF_A717TxChannelParams(_HW.GetActiveHandle, Number, Params)
            Return ErrCode

        End Function

        ''' <summary>
        ''' Writes only values that differ from their defaults (WR_64, internal clock, amplitude 77,
        ''' enabled, no extended properties, empty comment), so LoadXML keeps the field defaults for
        ''' anything absent.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As Xml.XmlTextWriter)
            With xmlwr
                .WriteStartElement("channel")  'Write the start tag.
                .WriteAttributeString("type", "2")  'specifies the type of channel.  2 is Tx 717
                .WriteAttributeString("flow", CStr(1))
                .WriteAttributeString("name", _Name)
                .WriteAttributeString("filtered", CStr(_Filtered))
                If _WordRate <> WORD_RATE.WR_64 Then
                    .WriteElementString("wordrate", CStr(_WordRate))
                End If
                If _ExternalClock = True Then
                    .WriteElementString("externalclock", CStr(_ExternalClock))
                End If
                If _Amplitude <> 77 Then
                    .WriteElementString("amplitude", CStr(_Amplitude))
                End If
                If _Enabled <> True Then
                    .WriteElementString("enabled", CStr(_Enabled))
                End If
                If _ExtendedProperties <> 0 Then
                    .WriteElementString("extendedproperties", CStr(_ExtendedProperties))
                End If
                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If
                ' Subframes are written before sets, each inside its own wrapper element, the same
                ' nesting LoadXML walks.
                .WriteStartElement("subframes")
                For Each SubFrame As SubFrame In _SubFrameCollection
                    SubFrame.SaveXML(xmlwr)
                Next
                .WriteEndElement()
                .WriteStartElement("sets")
                For Each Set_ As [Set] In _SetCollection
                    Set_.SaveXML(xmlwr)
                Next
                .WriteEndElement()
                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Reads the channel's name and filter attributes, then walks child elements until the
        ''' reader reaches a node named "channel", which is taken as the closing tag.
        ''' </summary>
        Friend Overrides Sub LoadXML(ByRef xmlrd As Xml.XmlTextReader)
            With xmlrd
                _Name = .GetAttribute("name")
                If .GetAttribute("filtered") <> "" Then _Filtered = CBool(.GetAttribute("filtered"))
                If .IsEmptyElement = False And .IsStartElement = True Then
                    .Read()
                    ' Any element not listed below is skipped by the Read at the end of each pass,
                    ' so unknown elements do not stop loading.
                    Do While .LocalName <> "channel"  'end of channel
                        Select Case .LocalName
                            Case "wordrate"
                                ' The word rate goes through SetWordRate, but clock, amplitude and
                                ' the enabled flag are assigned to their fields directly, so
                                ' SetParams' clamping and hardware push do not run here.
                                SetWordRate(CInt(.ReadString))
                            Case "externalclock"
                                _ExternalClock = CBool(.ReadString)
                            Case "amplitude"
                                _Amplitude = CInt(.ReadString)
                            Case "enabled"
                                _Enabled = CBool(.ReadString)
                            Case "extendedproperties"
                                _ExtendedProperties = .ReadString
                            Case "comment"
                                _Comment = .ReadString
                            Case "subframes"
                                If .IsEmptyElement = False And .IsStartElement = True Then
                                    .Read()
                                    Do While .LocalName <> "subframes"  'end of subframes
                                        Select Case .LocalName
                                            Case "subframe"
                                                ' Subframes are picked by their "number" attribute,
                                                ' not by order, and loaded into the existing
                                                ' subframe objects.
                                                _SubFrameCollection(CInt(xmlrd.GetAttribute("number"))).LoadXML(xmlrd)
                                        End Select
                                        .Read()
                                    Loop
                                End If
                            Case "sets"
                                If .IsEmptyElement = False And .IsStartElement = True Then
                                    .Read()
                                    Do While .LocalName <> "sets" 'end of sets
                                        Select Case .LocalName
                                            Case "set"
                                                ' Sets are appended by name, so loading into a
                                                ' channel that already has sets adds to them.
                                                Dim Set_ As [Set] = _SetCollection.Add(xmlrd.GetAttribute("name"))
                                                Set_.LoadXML(xmlrd)
                                        End Select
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
    ''' Holds one TransmitItem per word of the set's channel, ordered subframe by subframe, with
    ''' lookup by Word reference or by position.
    ''' </summary>
    Public Class TransmitItemCollection
        Implements Collections.IEnumerable

        Friend _Set As [Set]
        Private _TransmitItems As New ArrayList


        ''' <summary>
        ''' Linear search by object identity, not by word number; returns Nothing when the word is
        ''' not in this set.
        ''' </summary>
        Default ReadOnly Property TransmitItem(ByVal Word As Word) As TransmitItem
            Get
                For Each TxItem As TransmitItem In _TransmitItems
                    If TxItem.Word Is Word Then
                        Return TxItem
                    End If
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Out-of-range positions return Nothing instead of throwing, since the ArrayList exception
        ''' is caught.
        ''' </summary>
        Default ReadOnly Property TransmitItem(ByVal Index As Integer) As TransmitItem
            Get
                Try
                    Return DirectCast(_TransmitItems.Item(Index), TransmitItem)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property


        ReadOnly Property Count() As Integer
            Get
                Return _TransmitItems.Count
            End Get
        End Property

        Sub New(ByRef [Set] As [Set])
            _Set = [Set]
            Resize()
        End Sub

        ''' <summary>
        ''' Rebuilds every item from scratch, so any raw values and function references held by the
        ''' old items are lost.
        ''' </summary>
        Sub Resize()
            Dim RawVal As Integer = 0
            _TransmitItems.Clear()
            For mSubFrame As Integer = 0 To 3
                For mWord As Integer = 0 To (_Set.Channel.SubFrameSize - 1)
                    ' Items are numbered consecutively across subframes; with a subframe size of
                    ' 64, subframe 1 word 0 gets number 64 and the last item is 255. This number
                    ' is the word index sent to the hardware.
                    _TransmitItems.Add(New TransmitItem(_Set, _Set.Channel.Words(mSubFrame, mWord), RawVal))
                    RawVal += 1
                Next
            Next
        End Sub


        Public Function GetEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return New SetEnumerator(Me)
        End Function


        ''' <summary>
        ''' Same identity search as the Word indexer despite the name: it returns the matching item
        ''' or Nothing, not a Boolean.
        ''' </summary>
        Function Contains(ByRef Word As Word) As TransmitItem
            For Each TxItem As TransmitItem In _TransmitItems
                If TxItem.Word Is Word Then
                    Return TxItem
                End If
            Next
            Return Nothing
        End Function

        Sub SaveValues()
            For Each TxItem As TransmitItem In _TransmitItems
                TxItem.SaveValue()
            Next
        End Sub

        Sub RevertToSaveValues()
            For Each TxItem As TransmitItem In _TransmitItems
                TxItem.RevertToSaveValue()
            Next
        End Sub

        Function IndexOf(ByRef TransmitItem As TransmitItem) As Integer
            Return _TransmitItems.IndexOf(TransmitItem)
        End Function

        ''' <summary>
        ''' Enumerates through the Integer indexer from 0 to Count - 1, so items come back in
        ''' hardware-number order.
        ''' </summary>
        Protected Class SetEnumerator
            Implements Collections.IEnumerator

            Private _Pos As Integer = -1
            Private _TransmitItems As TransmitItemCollection

            ReadOnly Property Current() As Object Implements Collections.IEnumerator.Current
                Get
                    Return _TransmitItems(_Pos)
                End Get
            End Property

            Sub New(ByVal TransmitItems As TransmitItemCollection)
                _TransmitItems = TransmitItems
            End Sub

            Function MoveNext() As Boolean Implements Collections.IEnumerator.MoveNext
                If _Pos < _TransmitItems.Count - 1 Then
                    _Pos += 1
                    Return True
                Else
                    Return False
                End If
            End Function

            Sub Reset() Implements Collections.IEnumerator.Reset
                _Pos = -1
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' One word's transmit value within a set: a 12-bit raw value, a function reference and a saved
    ''' copy used for reverting and, optionally, for XML.
    ''' </summary>
    Public Class TransmitItem

        Friend _Set As [Set]
        Private _Number As Integer
        Private _HW As HW

        Private _Word As Word
        Private _FunctionRef As Byte = 0
        Private _Raw As Short = 0
        Private _SavedRaw As Short

        ReadOnly Property Name() As String
            Get
                Return Format(_Word.Number, "000") & " " & _Word.Name
            End Get
        End Property

        ''' <summary>
        ''' Each case returns 1000 / (16 * n), where n is the number noted beside it; WR_64 (4)
        ''' gives 1000 / 64 = 15.625. A rate not listed falls through and returns 0.
        ''' </summary>
        ReadOnly Property TransmitTime() As Double
            Get
                Select Case _Set.Channel.WordRate
                    Case WORD_RATE.WR_32   '2
                        Return (1000 / (32 / 2 * 2))
                    Case WORD_RATE.WR_64   '4
                        Return (1000 / (32 / 2 * 4))
                    Case WORD_RATE.WR_96   '6
                        Return (1000 / (32 / 2 * 6))
                    Case WORD_RATE.WR_128  '8
                        Return (1000 / (32 / 2 * 8))
                    Case WORD_RATE.WR_192  '12
                        Return (1000 / (32 / 2 * 12))
                    Case WORD_RATE.WR_256  '16
                        Return (1000 / (32 / 2 * 16))
                    Case WORD_RATE.WR_384  '24
                        Return (1000 / (32 / 2 * 24))
                    Case WORD_RATE.WR_512  '32
                        Return (1000 / (32 / 2 * 32))
                    Case WORD_RATE.WR_768  '48
                        Return (1000 / (32 / 2 * 48))
                    Case WORD_RATE.WR_1024 '64
                        Return (1000 / (32 / 2 * 64))
                    Case WORD_RATE.WR_1536 '96
                        Return (1000 / (32 / 2 * 96))
                    Case WORD_RATE.WR_2048 '128
                        Return (1000 / (32 / 2 * 128))
                    Case WORD_RATE.WR_3072 '192
                        Return (1000 / (32 / 2 * 192))
                    Case WORD_RATE.WR_4096 '256
                        Return (1000 / (32 / 2 * 256))
                End Select
            End Get
        End Property

        Public ReadOnly Property Word() As Word
            Get
                Return _Word
            End Get
        End Property

        ''' <summary>
        ''' Exposed as Integer but stored in a Byte, so assigning a value outside 0..255 throws an
        ''' overflow exception.
        ''' </summary>
        Property FunctionRef() As Integer
            Get
                Return _FunctionRef
            End Get
            Set(ByVal Value As Integer)
                _FunctionRef = Value
            End Set
        End Property

        Property Raw() As Short
            Get
                Return _Raw
            End Get
            Set(ByVal Value As Short)
                SetValue(Value)
            End Set
        End Property

        ReadOnly Property Number() As Integer
            Get
                Return _Number
            End Get
        End Property

        ReadOnly Property [Set]() As [Set]
            Get
                Return _Set
            End Get
        End Property

        ''' <summary>
        ''' The word is kept only when its channel number matches this set's channel; otherwise
        ''' _Word stays Nothing, and Name would then fail.
        ''' </summary>
        Sub New(ByRef [Set] As [Set], ByRef Word As Word, ByVal Number As Integer)
            _Set = [Set]
            _HW = _Set._TxChannel._HW
            _Number = Number
            If Word.Channel.Number = _Set._TxChannel.Number Then
                _Word = Word
            Else
                _Word = Nothing
            End If
        End Sub

        Sub New(ByRef [Set] As [Set])
            _Set = [Set]
            _HW = _Set._TxChannel._HW
        End Sub

        ''' <summary>
        ''' Accepts only 12-bit values (0..4095); anything else returns -1 and changes nothing. The
        ''' value is always stored locally, and only reaches hardware in a running test.
        ''' </summary>
        Function SetValue(ByVal RawValue As Short) As Integer
            Dim HWSet As Integer
            Dim ErrCode As Integer

            If RawValue < 0 Or RawValue > 4095 Then Return -1

            _Raw = RawValue
            If _HW.State = HW_STATE.TEST_RUNNING Then
                If _Set.Active = True Then
                    ' For the active set, writes go to the hardware set other than _CurrentHWSet:
                    ' 1 gives 0 and 0 gives 1.
                    HWSet = Math.Abs(_Set._TxChannel.Sets._CurrentHWSet - 1)
                ElseIf _Set.Number <> _Set._TxChannel.Sets._LastActiveSet Then
                    Exit Function
                Else
                    HWSet = _Set._TxChannel.Sets._CurrentHWSet
                End If
                Dim Word As New HW_DLLS.SOAR.AF_A717Word
                Word.raw = RawValue
                Word.func_ref = _FunctionRef
                ' The final True flag is passed to the library with each single-word update; a
                ' nonzero result is returned, and success returns 0.
                ErrCode = HW_DLLS.SOAR.WAF_A717TxUpdateWord(_HW.GetActiveHandle(False), _
                                                            _Set._TxChannel.Number, _
                                                            HWSet, _
                                                            _Number, _
                                                            Word, _
                                                            True)
                If ErrCode <> 0 Then Return ErrCode
            End If

        End Function

        ''' <summary>
        ''' Converts an engineering value string to a raw word using the data item's bit layout and
        ''' conversion type, then stores it through the raw SetValue.
        ''' </summary>
        Function SetValue(ByRef DataItem As DataItem, ByVal Value As String) As Integer
            Dim CVParams As New HW_DLLS.CONVERT.CV_CONVERSION
            Dim ErrCode As Integer
            Dim Max As String
            Dim Min As String
            ' Encoding starts from the current raw value, so the converter can build on the
            ' existing bits.
            Dim RawVal As UInteger = _Raw

            CVParams.msb_pos = DataItem.MSBPos
            CVParams.length = DataItem.Length
            CVParams.msb_weight = DataItem.MSBWeight
            CVParams.sign_pos = DataItem.SignPos
            CVParams.enum_text = DataItem.EnumText
            CVParams.precision = DataItem.Precision
            CVParams.positive = DataItem.PositivePrefix
            CVParams.negative = DataItem.NegativePrefix
            ErrCode = HW_DLLS.CONVERT.WCV_Encode(DataItem.ConversionType, _
                                                 CVParams, _
                                                 Value, _
                                                 RawVal)
            ' On an encoding failure the converter's valid range is put into _LastErrorText for
            ' the caller to show, and the encode error code is returned.
            If ErrCode <> 0 Then
                HW_DLLS.CONVERT.WCV_GetRange(DataItem.ConversionType, _
                                             CVParams, _
                                             Min, _
                                             Max)
                _HW._LastErrorText = _
                    "Could not set transmit value. Value must be between " & Min & " to " & Max & "."
                Return ErrCode
            End If
            ' Results above 4095 are still rejected here with -1, although the encoder accepted
            ' them.
            ErrCode = SetValue(CType(RawVal, Short))
            If ErrCode <> 0 Then
                Return ErrCode
            End If
        End Function

        Sub SaveValue()
            _SavedRaw = _Raw
        End Sub

        Sub RevertToSaveValue()
            SetValue(_SavedRaw)
        End Sub

        ''' <summary>
        ''' Skips items whose function reference and chosen raw value are both 0, keeping the file
        ''' small; such items load back with their constructed defaults.
        ''' </summary>
        Friend Sub SaveXML(ByRef xmlwr As Xml.XmlTextWriter)
            ' PersistSetValueChangesOnSave selects the live raw value or the SaveValues snapshot,
            ' both here and when writing the attribute below.
            If _FunctionRef <> 0 OrElse If(_HW.PersistSetValueChangesOnSave, _Raw, _SavedRaw) <> 0 Then
                With xmlwr
                    .WriteStartElement("ti")
                    .WriteAttributeString("n", CStr(_Number))
                    ' Writes either the live value or the last saved one. In both cases the
                    ' attribute is skipped when the value written would be 0.
                    If _HW.PersistSetValueChangesOnSave = True Then
                        If _Raw <> 0 Then
                            .WriteAttributeString("raw", _Raw.ToString)
                        End If
                    Else
                        If _SavedRaw <> 0 Then
                            .WriteAttributeString("raw", _SavedRaw.ToString)
                        End If
                    End If
                    If _FunctionRef <> 0 Then
                        .WriteAttributeString("functionref", CStr(_FunctionRef))
                    End If
                    .WriteEndElement()
                End With
            End If
        End Sub

        ''' <summary>
        ''' Assigns the fields directly, bypassing SetValue's range check and hardware write, and
        ''' leaves _SavedRaw untouched.
        ''' </summary>
        Friend Sub LoadXML(ByRef xmlrd As Xml.XmlTextReader)
            With xmlrd
                _Raw = CShort(.GetAttribute("raw"))
                _FunctionRef = CByte(.GetAttribute("functionref"))
            End With
        End Sub
    End Class

    ''' <summary>
    ''' A fixed set of four subframes for one channel, indexed by SUBFRAME_TYPE and enumerated in
    ''' index order.
    ''' </summary>
    Public Class SubFrameCollection
        Implements Collections.IEnumerable

        Friend _Channel As BaseChannel
        ''' <summary>
        ''' Declared with upper bound 3, so the array always holds exactly four subframes.
        ''' </summary>
        Friend _SubFrames(3) As SubFrame


        ''' <summary>
        ''' Indexes that are out of range return Nothing instead of throwing.
        ''' </summary>
        Default ReadOnly Property SubFrame(ByVal Index As SUBFRAME_TYPE) As SubFrame
            Get
                Try
                    Return _SubFrames(Index)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        ReadOnly Property Count() As Integer
            Get
                Return _SubFrames.Length
            End Get
        End Property


        Sub New(ByRef Channel As BaseChannel, _
                Optional ByVal Refreshable As Boolean = False)
            _Channel = Channel
            Dim I As Integer
            For I = 0 To 3
                _SubFrames(I) = New SubFrame(_Channel, I, Refreshable)
                ' Word 0 of each subframe gets a default "Barker Code N" name (N from 1 to 4) only
                ' when it has no name yet.
                If _SubFrames(I)(0).Name = "" Then
                    _SubFrames(I)(0).Name = "Barker Code " & CStr(I + 1)
                End If
            Next
        End Sub

        Public Function GetEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return New SetEnumerator(Me)
        End Function

        ''' <summary>
        ''' Compares references, so an equal-looking subframe from another collection returns -1.
        ''' </summary>
        Function IndexOf(ByRef sf As SubFrame) As Integer
            For I As Integer = 0 To _SubFrames.Length - 1
                If sf Is _SubFrames(I) Then
                    Return I
                End If
            Next
            Return -1
        End Function

        Protected Class SetEnumerator
            Implements Collections.IEnumerator

            Private _Pos As Integer = -1
            Private _SubFrames As SubFrameCollection

            ReadOnly Property Current() As Object Implements Collections.IEnumerator.Current
                Get
                    Return _SubFrames(_Pos)
                End Get
            End Property

            Sub New(ByVal SubFrames As SubFrameCollection)
                _SubFrames = SubFrames
            End Sub

            Function MoveNext() As Boolean Implements Collections.IEnumerator.MoveNext
                If _Pos < _SubFrames.Count - 1 Then
                    _Pos += 1
                    Return True
                Else
                    Return False
                End If
            End Function

            Sub Reset() Implements Collections.IEnumerator.Reset
                _Pos = -1
            End Sub
        End Class

    End Class
End Namespace
