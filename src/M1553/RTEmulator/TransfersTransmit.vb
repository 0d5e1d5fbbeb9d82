' Holds the transmit data of emulated 1553 remote terminals and pushes it to the SOAR hardware
' interface. RTEmulator.LoadRTEmulator walks the channel's RTs. For each emulated RT it enables
' the chosen bus halves, sets params and the status word, loads the active set into hardware set 0
' and then sets the RT's _CurrentHWSet to 1. Every Set owns a MessageCollection of 31 Messages,
' and each Message owns a DataWordCollection. DataWord.Raw, Parity, Update and RevertToSaveValue
' all go through Message.SetValue, which stores the value locally and, during a running test, also
' writes it into one of two hardware sets chosen from _CurrentHWSet. SaveValue/RevertToSaveValue
' keep a snapshot, and SaveXML/LoadXML persist only words that differ from their defaults.
Imports DorbeRen.HW_DLLS
Imports System.Xml
Imports DorbeRen.M1553


Namespace M1553.RTEmulator

    Public Class RTEmulator
        Private _Channel As Channel
        Private _Enabled As Boolean = True
        ''' <summary>
        ''' Cached response time. The setter sends it to WAF_1553RTResponseTime during a running
        ''' test, and LoadRTEmulator sends it again at each load when the emulator is enabled.
        ''' </summary>
        Private _RTResponseTime As Double = 10

        Public ReadOnly Property Channel() As Channel
            Get
                Return _Channel
            End Get
        End Property

        Public Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
                ' Changing Enabled during a running test reloads the whole emulator configuration
                ' at once; at any other time the new value only takes effect at the next
                ' LoadRTEmulator call.
                If _Channel._HW.State = HW_STATE.TEST_RUNNING Then LoadRTEmulator()
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property RTResponseTime() As Double
            Get
                Return _RTResponseTime
            End Get
            Set(Value As Double)

                ' During a running test the hardware is updated first, and a nonzero error code
                ' returns before the cache changes, so the cache keeps the last value the hardware
                ' accepted. Outside a test only the cache changes, and LoadRTEmulator applies it
                ' later.
                If _Channel._HW.State = HW_STATE.TEST_RUNNING Then
                    If SOAR.WAF_1553RTResponseTime(_Channel._HW.GetActiveHandle(True), _Channel.Number, Value) <> 0 Then Return
                End If
                _RTResponseTime = Value
            End Set
        End Property

        ''' <summary>
        ''' Only stores references; no hardware call is made until LoadRTEmulator runs.
        ''' </summary>
        Public Sub New(ByRef Channel As Channel, ByVal Enabled As Boolean)
            _Channel = Channel
            _Enabled = Enabled
        End Sub

        ''' <summary>
        ''' Takes a snapshot of every emulation set of every RT on the channel; an RT whose
        ''' EmulationSets is Nothing is skipped.
        ''' </summary>
        Public Sub SaveValues()
            For Each RT As RT In _Channel.RTs
                If RT.EmulationSets Is Nothing Then Continue For
                For Each [Set] As [Set] In RT.EmulationSets
                    [Set].SaveValues()
                Next
            Next
        End Sub

        ''' <summary>
        ''' Counterpart of SaveValues, handing the restore to each set; the same Nothing check skips
        ''' RTs without sets.
        ''' </summary>
        Public Sub RevertToSaveValues()
            For Each RT As RT In _Channel.RTs
                If RT.EmulationSets Is Nothing Then Continue For
                For Each [Set] As [Set] In RT.EmulationSets
                    [Set].RevertToSaveValues()
                Next
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return "RT Emulator"
        End Function

        ''' <summary>
        ''' Returns the error code of the first failing status-checked SOAR call, which leaves the
        ''' remaining RTs unconfigured. When the loop completes, the function ends without a Return
        ''' and so yields 0.
        ''' </summary>
        Friend Function LoadRTEmulator() As Integer
            Dim SOARHandle As AF_HANDLE = _Channel._HW.GetActiveHandle(True)
            Dim ErrorCode As Integer
            Dim RTStatusWord As SOAR.AF_1553StatusWord

            'Set RT Response time
            If _Enabled Then ErrorCode = SOAR.WAF_1553RTResponseTime(SOARHandle, _Channel.Number, _Channel.RTEmulator.RTResponseTime)

            For Each RT As RT In _Channel.RTs
                'This sets the active set to the initial set, & current to the first set so that the ActiveEmulationSet function can return the right value
                If Not RT.EmulationSets Is Nothing Then
                    ' Reset for every RT that has sets, emulated or not, so Message.SetValue
                    ' starts from a known state: -1 stands for no last active set, and hardware
                    ' set 0 is current.
                    RT.EmulationSets._LastActiveSet = -1
                    RT.EmulationSets._CurrentHWSet = 0
                End If

                If RT.Emulated And _Enabled Then
                    ' Captured right after the reset, so this is 0: the active set is loaded into
                    ' hardware set 0 below.
                    Dim CurrentSetNumber As Integer = RT.EmulationSets._CurrentHWSet

                    'Enable the RT for the selected bus half(s)
                    Select Case RT.EmulatedBusHalf
                        ' A maps to (True, False), B to (False, True) and A_AND_B to (True, True)
                        ' in the two bus-half arguments of WAF_1553RTEnable.
                        Case EMULATED_BUS_HALF.A : ErrorCode = SOAR.WAF_1553RTEnable(SOARHandle, _Channel.Number, RT.Number, True, False)
                        Case EMULATED_BUS_HALF.B : ErrorCode = SOAR.WAF_1553RTEnable(SOARHandle, _Channel.Number, RT.Number, False, True)
                        Case EMULATED_BUS_HALF.A_AND_B : ErrorCode = SOAR.WAF_1553RTEnable(SOARHandle, _Channel.Number, RT.Number, True, True)
                    End Select
                    ' A nonzero Integer converts to True here, so any error code aborts the whole
                    ' load.
                    If ErrorCode Then Return ErrorCode

                    'Enable RT Params
                    ErrorCode = SOAR.WAF_1553RTParams(SOARHandle, _Channel.Number, RT.Number, RT.EmulatedWrapAroundSA, RT.EmulatedWillAcceptDBC)
                    If ErrorCode Then Return ErrorCode

                    'Set RT Status
                    With RT.EmulatedStatusWord
                        ' Only instrumentation, service request, busy, subsystem flag and terminal
                        ' flag come from the RT's settings; message error, broadcast received, DBC
                        ' acceptance and the reserved fields are always sent as 0.
                        RTStatusWord.rt = RT.Number
                        RTStatusWord.message_error = 0
                        RTStatusWord.instrumentation = CInt(.Instrumentation)
                        RTStatusWord.service_request = CInt(.ServiceRequest)
                        RTStatusWord.reserved1 = 0
                        RTStatusWord.reserved2 = 0
                        RTStatusWord.reserved3 = 0
                        RTStatusWord.broadcast_received = 0
                        RTStatusWord.busy = CInt(.Busy)
                        RTStatusWord.subsystem_flag = CInt(.SubSystemFlag)
                        RTStatusWord.dbc_acceptance = 0
                        RTStatusWord.terminal_flag = CInt(.TerminalFlag)
                        ' BAD parity maps to status 8, the same value the data-word writers below
                        ' use for bad parity.
                        If .Parity = PARITY.BAD Then RTStatusWord.status = 8 Else RTStatusWord.status = 0
                    End With
                    ErrorCode = SOAR.WAF_1553RTStatus(SOARHandle, _Channel.Number, RTStatusWord)
                    If ErrorCode Then Return ErrorCode

                    'Set RT Active Set
                    Dim RTActiveSet As [Set] = RT.ActiveEmulationSet
                    ' After LoadSet, the hardware is pointed at set 0 and _CurrentHWSet becomes 1.
                    ' Message.SetValue then writes the active set to Abs(1 - 1) = 0, the set the
                    ' hardware is using, and writes the last active set to 1. When the RT has no
                    ' active set, _CurrentHWSet stays 0.
                    If RTActiveSet IsNot Nothing Then
                        RTActiveSet.LoadSet()
                        ErrorCode = SOAR.WAF_1553RTSet(SOARHandle, _Channel.Number, RT.Number, CurrentSetNumber)
                        If ErrorCode Then Return ErrorCode
                        RT.EmulationSets._CurrentHWSet = 1
                    End If
                Else
                    ' Reached for RTs that are not emulated, or for every RT when the emulator is
                    ' disabled; both bus halves are switched off for that RT.
                    SOAR.WAF_1553RTEnable(SOARHandle, _Channel.Number, RT.Number, False, False)
                End If
            Next
        End Function

    End Class

    ''' <summary>
    ''' Fixed collection built once per Set. Position equals message number, and message 0 is the
    ''' mode-code message.
    ''' </summary>
    Public Class MessageCollection
        Implements System.Collections.IEnumerable

        Friend _Set As [Set]
        Private _ArrayList As New ArrayList

        Default Public ReadOnly Property Message(ByVal Index As Integer) As Message
            Get
                ' An out-of-range index returns Nothing instead of throwing, because the ArrayList
                ' exception is caught.
                Try
                    Return _ArrayList(Index)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Count = _ArrayList.Count
            End Get
        End Property

        Public Sub New(ByRef [Set] As [Set])
            _Set = [Set]
            ' 0 To 30 inclusive gives 31 messages, numbered 0 to 30.
            For i As Integer = 0 To 30 '31 messages
                _ArrayList.Add(New Message(_Set, i))
            Next
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New MessageEnumerator(Me)
        End Function

        ''' <summary>
        ''' Because messages are added in number order, the result equals the message number, or -1
        ''' when the object is not in this collection; Message does not override Equals, so matching
        ''' is by reference.
        ''' </summary>
        Public Function IndexOf(ByRef Message As Message)
            Return _ArrayList.IndexOf(Message)
        End Function

        ''' <summary>
        ''' Reads through the collection's indexer, so reading Current before the first MoveNext
        ''' (_Pos = -1) yields Nothing instead of throwing.
        ''' </summary>
        Protected Class MessageEnumerator
            Implements System.Collections.IEnumerator

            Private _Pos As Integer = -1
            Private _Messages As MessageCollection

            Public Sub New(ByVal Messages As MessageCollection)
                _Messages = Messages
            End Sub

            Public Function MoveNext() As Boolean _
        Implements System.Collections.IEnumerator.MoveNext
                ' Compares against Count on every call, so iteration stops after position Count -
                ' 1, which is 30 for a full collection.
                If _Pos < _Messages.Count - 1 Then
                    _Pos += 1
                    Return True
                End If
                Return False
            End Function

            Public ReadOnly Property Current() As Object _
                        Implements System.Collections.IEnumerator.Current
                Get
                    Current = _Messages.Message(_Pos)
                End Get
            End Property

            Public Sub Reset() _
                    Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' One message of a Set. Message 0 holds two mode-code words and every other message holds 32
    ''' data words; its SetValue overloads are the single write path for the words' values.
    ''' </summary>
    Public Class Message
        Friend _Set As [Set]
        Private _Number As Integer
        Private _DataWordCollection As DataWordCollection

        ''' <summary>Gets the message Number.</summary>
        ''' <value>A 32-bit Integer value containing the message number.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property Number() As Integer
            Get
                Return _Number
            End Get
        End Property

        ''' <summary>Gets the message Set.</summary>
        ''' <value>The message Set.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property [Set]() As [Set]
            Get
                Return _Set
            End Get
        End Property

        ''' <summary>Gets the message RT.</summary>
        ''' <value>The message RT.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property RT() As RT
            Get
                ' Goes through the set's _RT field, so the set must be linked to an RT before this
                ' is read.
                Return _Set._RT
            End Get
        End Property

        ''' <summary>Returns a COLLECTION object containing all datawords in the Message.</summary>
        ''' <value>A COLLECTION object containing all datawords in this Message.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property DataWords() As DataWordCollection
            Get
                Return _DataWordCollection
            End Get
        End Property

        ''' <summary>Retrieves an indivdual DataWord in the DataWords collection object by its number.</summary>
        ''' <param name="Index">A 32-bit Integer value indicating the number of the dataword to return.</param>
        ''' <value>A DataWord object.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property DataWords(ByVal Index As Integer) As DataWord
            Get
                ' Out-of-range indexes return Nothing.
                Try
                    Return _DataWordCollection(Index)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>Retrieves an indivdual DataWord in the DataWords collection object by its mode-code value.</summary>
        ''' <param name="ModeCode">A MODE_CODES value indicating the mode-code number of the dataword to return.</param>
        ''' <value>A DataWord object.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property DataWords(ByVal ModeCode As MODE_CODES) As DataWord
            Get
                ' Linear search by mode code. In a non-mode-code message every word carries
                ' DYNAMIC_BUS_CONTROL, so asking for that code returns word 0.
                For Each DataWord As DataWord In _DataWordCollection
                    If DataWord.ModeCode = ModeCode Then Return DataWord
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>Gets whether the message has been modified.</summary>
        ''' <value>A Boolean value indicating whether the message has been modified.</value>
        ''' <remarks>If any of the datawords in the message were modified, this value wil be TRUE. This Property is read-only.</remarks>
        Public ReadOnly Property IsModified() As Boolean
            Get
                ' When no word is modified, the loop ends and the property returns the Boolean
                ' default, False.
                For Each DataWord As DataWord In _DataWordCollection
                    If DataWord.IsModified Then Return True
                Next
            End Get
        End Property

        ''' <summary>Gets the TxMessage associated with the Message.</summary>
        ''' <value>The TxMessage associated with the message.</value>
        Public ReadOnly Property TxMessage() As TxMessage
            Get
                ' Message 0 has no matching TxMessage; other messages look up RT.TxMessages by
                ' their own number.
                If _Number = 0 Then Return Nothing
                Return _Set.RT.TxMessages(_Number)
            End Get
        End Property

        Friend Sub New(ByRef [Set] As [Set], ByVal MessageNumber As Integer)
            _Number = MessageNumber
            _Set = [Set]
            ' The flag makes the collection build the two mode-code words instead of 32 plain
            ' words.
            If _Number = 0 Then
                _DataWordCollection = New DataWordCollection(Me, True)
            Else
                _DataWordCollection = New DataWordCollection(Me)
            End If
        End Sub

        ''' <summary>
        ''' Base write path. The value and parity are always stored locally first, and an index
        ''' without a word returns -1. The hardware is written only when the channel allows
        ''' emulation, the RT is emulated and a test is running; every other path returns 0.
        ''' </summary>
        Public Function SetValue(ByVal Index As Integer, ByVal RawValue As UInt16, ByVal Parity As PARITY) As Integer
            Dim RT As RT = _Set._RT
            Dim Channel As Channel = RT._Channel
            Dim DataWord As DataWord = _DataWordCollection(Index)
            If DataWord Is Nothing Then Return -1
            DataWord._Raw = RawValue
            DataWord._Parity = Parity

            If Channel.AllowRTEmulation And RT.Emulated And Channel._HW.State = HW_STATE.TEST_RUNNING Then
                Dim HWSet As Integer
                ' With _CurrentHWSet = 1 after a load, the active set writes to Abs(1 - 1) = 0 and
                ' the last active set writes to 1. Any other set returns here with only the local
                ' copy changed.
                If _Set.Active Then
                    HWSet = Math.Abs(_Set._RT.EmulationSets._CurrentHWSet - 1)
                ElseIf _Set.Number = _Set._RT.EmulationSets._LastActiveSet Then
                    HWSet = _Set._RT.EmulationSets._CurrentHWSet
                Else
                    Exit Function
                End If

                Dim XmtWord As SOAR.AF_1553DataWord
                ' XmtWord is a fresh local structure, so status stays 0 unless parity is BAD.
                If DataWord.Parity = PARITY.BAD Then XmtWord.status = 8
                XmtWord.word = DataWord._Raw
                ' Mode-code words go to the channel's mode-code subaddress with the word's
                ' ModeCode value as hardware index. Other messages use the message number as
                ' subaddress and the word position as index.
                If DataWord.Message.Number = 0 Then
                    'If the msg number is 0, then we need to force the lower 5 bits of the hw index to be the mode-code
                    Index = DataWord.ModeCode
                    SOAR.WAF_1553RTUpdateWord(Channel._HW.GetActiveHandle(True), Channel.Number, _Set._RT.Number, HWSet, Channel.ModeCodeSubAddress, Index, XmtWord)
                Else
                    SOAR.WAF_1553RTUpdateWord(Channel._HW.GetActiveHandle(True), Channel.Number, _Set._RT.Number, HWSet, _Number, Index, XmtWord)
                End If
            End If
        End Function

        ''' <summary>
        ''' Splits a 32-bit value across two adjacent words: for &amp;H12345678, word Index gets
        ''' &amp;H1234 and word Index + 1 gets &amp;H5678, both with the same parity. Both words are
        ''' checked before either is changed, so Index 31 of a 32-word message returns -1 with
        ''' nothing altered.
        ''' </summary>
        Public Function SetDoubleValue(ByVal Index As Integer, ByVal RawValue As UInt32, ByVal Parity As PARITY) As Integer
            Dim RT As RT = _Set._RT
            Dim Channel As Channel = RT._Channel

            ' Widening to Int64 makes the shift and mask below operate on a non-negative value.
            Dim DW64BitValue As Int64 = CType(RawValue, Int64)

            Dim DataWord1 As DataWord = _DataWordCollection(Index)

            If DataWord1 Is Nothing Then Return -1
            Dim DataWord2 As DataWord = _DataWordCollection(Index + 1)
            If DataWord2 Is Nothing Then Return -1

            DataWord1._Raw = CType(DW64BitValue >> 16, UInt16)
            DataWord1._Parity = Parity

            DataWord2._Raw = CType(DW64BitValue And 65535, UInt16)
            DataWord2._Parity = Parity

            If Channel.AllowRTEmulation And RT.Emulated And Channel._HW.State = HW_STATE.TEST_RUNNING Then
                Dim HWSet As Integer
                ' Same hardware-set choice as the single-word SetValue; sets other than the active
                ' or last active one stay local only.
                If _Set.Active Then
                    HWSet = Math.Abs(_Set._RT.EmulationSets._CurrentHWSet - 1)
                ElseIf _Set.Number = _Set._RT.EmulationSets._LastActiveSet Then
                    HWSet = _Set._RT.EmulationSets._CurrentHWSet
                Else
                    Exit Function
                End If

                Dim XmtWord1, XmtWord2 As SOAR.AF_1553DataWord

                XmtWord1.word = DataWord1._Raw
                If DataWord1.Parity = PARITY.BAD Then XmtWord1.status = 8 Else XmtWord1.status = 0

                XmtWord2.word = DataWord2._Raw
                If DataWord2.Parity = PARITY.BAD Then XmtWord2.status = 8 Else XmtWord2.status = 0

                ' One call updates both hardware words, and a nonzero result is returned to the
                ' caller.
                Dim ErrorCode As Integer = SOAR.WAF_1553RTUpdateDoubleWord(Channel._HW.GetActiveHandle(True), Channel.Number, _Set._RT.Number, HWSet, _Number, Index, XmtWord1, XmtWord2)
                If ErrorCode Then Return ErrorCode
            End If
        End Function

        ''' <summary>
        ''' Encodes a text value for a DataItem into raw bits with the CONVERT library and stores
        ''' them in one word, or two for a double-word item. The hardware update follows the same
        ''' conditions and set choice as the raw overloads.
        ''' </summary>
        Public Function SetValue(ByVal Index As Integer, ByRef DataItem As DataItem, ByVal Value As String, ByVal Parity As PARITY) As Integer
            Dim RT As RT = _Set._RT
            Dim Channel As Channel = RT._Channel


            Dim ConvertStruct As CONVERT.CV_CONVERSION
            Dim DataWord As DataWord = _DataWordCollection(Index)  'The index here relates to the position of the dataitem in the collection.  not the idnex of the HW message
            If DataWord Is Nothing Then Return -1

            'Convert the value and store the DataWord in the message
            ConvertStruct.msb_pos = DataItem.MSBPos
            ' The conversion structure is filled entirely from the DataItem's layout, scaling and
            ' text settings.
            ConvertStruct.length = DataItem.Length
            ConvertStruct.msb_weight = DataItem.MSBWeight
            ConvertStruct.sign_pos = DataItem.SignPos
            ConvertStruct.enum_text = DataItem.EnumText
            ConvertStruct.precision = DataItem.Precision
            ConvertStruct.positive = DataItem.PositivePrefix
            ConvertStruct.negative = DataItem.NegativePrefix

            Dim ErrorCode As Integer
            Dim RawValue As UInt32
            ' The encoder is seeded with the words' current content. For words &H1234 and &H5678
            ' the seed is &H12345678, with the first word in the high half.
            If DataItem.DoubleWord Then
                Dim DataWord2 As DataWord = _DataWordCollection(Index + 1)
                If DataWord2 Is Nothing Then Return -1
                RawValue = System.Convert.ToInt32(DataWord.Raw) << 16 Or System.Convert.ToInt32(DataWord2.Raw)
            Else
                RawValue = System.Convert.ToInt32(DataWord.Raw)
            End If

            ErrorCode = CONVERT.WCV_Encode(DataItem.ConversionType, ConvertStruct, Value, RawValue)
            ' On failure the valid range is fetched into the HW's _LastErrorText and the error is
            ' returned before any word is changed.
            If ErrorCode Then
                Dim Min, Max As String
                CONVERT.WCV_GetRange(DataItem.ConversionType, ConvertStruct, Min, Max)
                Channel._HW._LastErrorText = "Could not set transmit value. Value must be between " & Min & " to " & Max & "."
                Return ErrorCode
            End If

            If DataItem.DoubleWord Then
                ' Same split as SetDoubleValue: the high 16 bits go to word Index and the low 16
                ' bits to word Index + 1.
                DataWord._Raw = System.Convert.ToInt64(RawValue) >> 16
                DataWord._Parity = Parity

                Dim DataWord2 As DataWord = _DataWordCollection(Index + 1)
                DataWord2._Raw = System.Convert.ToInt64(RawValue) And &HFFFFL
                DataWord2._Parity = Parity

                'Sort out the RT emulation
                If Channel.AllowRTEmulation And RT.Emulated And Channel._HW.State = HW_STATE.TEST_RUNNING Then
                    Dim XmtWord1, XmtWord2 As SOAR.AF_1553DataWord

                    XmtWord1.word = DataWord._Raw
                    If DataWord.Parity = PARITY.BAD Then XmtWord1.status = 8 Else XmtWord1.status = 0

                    XmtWord2.word = DataWord2._Raw
                    If DataWord2.Parity = PARITY.BAD Then XmtWord2.status = 8 Else XmtWord2.status = 0

                    Dim [Set] As Integer
                    ' Local words are already updated at this point, so exiting here only skips
                    ' the hardware write.
                    If _Set.Active Then
                        [Set] = Math.Abs(_Set._RT.EmulationSets._CurrentHWSet - 1)
                    ElseIf _Set.Number = _Set._RT.EmulationSets._LastActiveSet Then
                        [Set] = _Set._RT.EmulationSets._CurrentHWSet
                    Else
                        Exit Function
                    End If
                    ErrorCode = SOAR.WAF_1553RTUpdateDoubleWord(Channel._HW.GetActiveHandle(False), Channel.Number, _Set._RT.Number, [Set], _Number, Index, XmtWord1, XmtWord2)
                    If ErrorCode Then Return ErrorCode
                End If
            Else
                ' The single-word case goes through the base overload; Convert.ToUInt16 throws
                ' OverflowException if the encoded value exceeds 65535.
                ErrorCode = SetValue(Index, System.Convert.ToUInt16(RawValue), Parity)
                If ErrorCode Then Return ErrorCode
            End If
        End Function

        ''' <summary>
        ''' Used by DataWord.Raw, whose value is an Integer. Convert.ToUInt16 throws
        ''' OverflowException for negative values or values above 65535.
        ''' </summary>
        Public Function SetValue(ByVal Index As Integer, ByVal RawValue As Integer, ByVal Parity As PARITY) As Integer
            Dim ErrorCode As Integer = SetValue(Index, System.Convert.ToUInt16(RawValue), Parity)
            If ErrorCode Then Return ErrorCode
        End Function

        ''' <summary>Saves the current value ot the raw (parity & value) implementation</summary>
        ''' <remarks>Calling this method replaces any value previously saved with SaveValues for this message.</remarks>
        Public Sub SaveValue()
            ' Covers every word, including both mode-code words of message 0.
            For Each DataWord As DataWord In _DataWordCollection
                DataWord.SaveValue()
            Next
        End Sub

        ''' <summary>Restores the message to the value saved by SaveValues </summary>
        Public Sub RevertToSaveValue()
            ' Restoring goes through SetValue, so during a running test the restored values reach
            ' the hardware too.
            For Each DataWord As DataWord In _DataWordCollection
                DataWord.RevertToSaveValue()
            Next
        End Sub

        ''' <summary>Returns the message name, if there is no message name then the message number.</summary>
        Public Overrides Function ToString() As String
            ' Message 5 gives "05" when its TxMessage has no name, or "05 " followed by the name
            ' otherwise.
            If _Number = 0 Then Return "Mode Codes"
            Dim TxMsg As TxMessage = _Set.RT.TxMessages(_Number)
            If TxMsg.Name = "" Then Return Format(_Number, "00")
            Return Format(_Number, "00") & " " & TxMsg.Name
        End Function

        Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
            With xmlwr
                ' Unmodified messages write no element at all; inside a written message each word
                ' again writes itself only if modified.
                If Me.IsModified Then
                    .WriteStartElement("message")
                    .WriteAttributeString("number", _Number)
                    For Each DataWord As DataWord In _DataWordCollection
                        DataWord.SaveXML(xmlwr)
                    Next
                    .WriteEndElement()
                End If
            End With
        End Sub

        ''' <summary>
        ''' Expects the reader on a message start element and reads until it reaches the closing
        ''' element named "message"; an empty element reads nothing.
        ''' </summary>
        Friend Sub LoadXML(ByRef xmlrd As XmlTextReader)
            Dim DataWord As DataWord
            With xmlrd
                If Not .IsEmptyElement And .IsStartElement Then
                    .Read()
                    While .LocalName <> "message"
                        Select Case .LocalName
                            Case "dataword"
                                ' A modecode attribute selects the word through the MODE_CODES
                                ' indexer; otherwise the number attribute selects it by position.
                                If .GetAttribute("modecode") IsNot Nothing Then
                                    DataWord = _DataWordCollection(CType(CInt(.GetAttribute("modecode")), MODE_CODES))
                                    DataWord._ModeCode = CType(CInt(.GetAttribute("modecode")), MODE_CODES)
                                Else
                                    DataWord = _DataWordCollection(CInt(.GetAttribute("number")))
                                End If
                                ' Parity is set before Raw, and both go through the property
                                ' setters, so during a running test each write also reaches the
                                ' hardware. A missing parity attribute leaves the current parity
                                ' unchanged.
                                If .GetAttribute("parity") IsNot Nothing Then DataWord.Parity = CInt(.GetAttribute("parity"))
                                ' Convert.ToInt32 of a missing (Nothing) attribute returns 0,
                                ' which matches SaveXML leaving out raw when it is 0.
                                DataWord.Raw = System.Convert.ToInt32(.GetAttribute("raw"))
                        End Select
                        .Read()
                    End While
                End If
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Two default indexers are distinguished by argument type: an Integer selects by position and
    ''' a MODE_CODES value searches by mode code, so callers must cast to choose the search.
    ''' </summary>
    Public Class DataWordCollection
        Implements System.Collections.IEnumerable

        Friend _Message As Message
        Private _ArrayList As New System.Collections.ArrayList

        Default Public ReadOnly Property DataWord(ByVal Index As Integer) As DataWord
            Get
                Try
                    ' Out-of-range positions return Nothing.
                    Return _ArrayList(Index)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Default Public ReadOnly Property DataWord(ByVal ModeCode As MODE_CODES) As DataWord
            Get
                For Each Word As DataWord In _ArrayList
                    If Word.ModeCode = ModeCode Then Return Word
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _ArrayList.Count
            End Get
        End Property

        Public Sub New(ByRef Message As Message, Optional ByVal ModeCodeDataWords As Boolean = False)
            _Message = Message
            ' Mode-code messages hold exactly two words, the transmit vector word at position 0
            ' and the transmit BIT word at position 1.
            If ModeCodeDataWords Then
                _ArrayList.Add(New DataWord(_Message, 0, MODE_CODES.TRANSMIT_VECTOR_WORD))
                _ArrayList.Add(New DataWord(_Message, 1, MODE_CODES.TRANSMIT_BIT_WORD))
            Else
                ' 0 To 31 inclusive gives 32 words. Each word is tagged DYNAMIC_BUS_CONTROL, which
                ' IsModified and SaveXML treat as "no mode code".
                For i As Integer = 0 To 31 '32 dataWords in each message
                    _ArrayList.Add(New DataWord(_Message, i, MODE_CODES.DYNAMIC_BUS_CONTROL))
                Next
            End If

        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New DataWordEnumerator(Me)
        End Function

        ''' <summary>
        ''' Same pattern as MessageCollection's enumerator: Current before the first MoveNext yields
        ''' Nothing through the catching indexer.
        ''' </summary>
        Protected Class DataWordEnumerator
            Implements System.Collections.IEnumerator

            Private _Pos As Integer = -1
            Private _DataWords As DataWordCollection

            Public Sub New(ByVal DataWords As DataWordCollection)
                _DataWords = DataWords
            End Sub

            Public Function MoveNext() As Boolean _
        Implements System.Collections.IEnumerator.MoveNext
                If _Pos < _DataWords.Count - 1 Then
                    _Pos += 1
                    Return True
                End If
                Return False
            End Function

            Public ReadOnly Property Current() As Object _
                        Implements System.Collections.IEnumerator.Current
                Get
                    Current = _DataWords.DataWord(_Pos)
                End Get
            End Property

            Public Sub Reset() _
                    Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub

        End Class
    End Class

    ''' <summary>
    ''' _Raw and _Parity are written directly by Message.SetValue; the public setters route through
    ''' the message so that the hardware is also updated.
    ''' </summary>
    Public Class DataWord
        Friend _Message As Message
        ''' <summary>
        ''' Taken from the owning channel at construction and read only by SaveXML for
        ''' PersistSetValueChangesOnSave.
        ''' </summary>
        Private _HW As HW
        Friend _ModeCode As MODE_CODES = MODE_CODES.DYNAMIC_BUS_CONTROL
        Private _WordNumber As Integer
        Friend _Parity As PARITY = PARITY.GOOD
        Friend _Raw As UInt16

        ''' <summary>
        ''' Snapshot written by SaveValue, restored by RevertToSaveValue and written by SaveXML when
        ''' changes are not persisted.
        ''' </summary>
        Private _SavedRaw As UInt16
        Private _SavedParity As PARITY

        ''' <summary>Gets the word number of the dataword.</summary>
        ''' <value>A 32-bit Integer value containing the word number of the dataword.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property WordNumber() As Integer
            Get
                Return _WordNumber
            End Get
        End Property

        ''' <summary>Gets the name of the dataword.</summary>
        ''' <value>A String containing the name of the dataword.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property Name() As String
            Get
                ' Mode-code words are named from the enum, e.g. TRANSMIT_BIT_WORD becomes
                ' "TRANSMIT BIT WORD"; other words take their name from the TxMessage's word names
                ' by position.
                If _Message.Number = 0 Then
                    Return _ModeCode.ToString.Replace("_", " ")
                Else
                    Return _Message.RT.TxMessages(_Message.Number).DataWords.WordNames(_WordNumber)
                End If
            End Get
        End Property

        ''' <summary>Gets or sets the parity of the dataword.</summary>
        ''' <returns>A PARITY value indicating the parity of the dataword.</returns>
        ''' <value>A PARITY value indicating the parity of the dataword.</value>
        Public Property Parity() As PARITY
            Get
                Return _Parity
            End Get
            Set(ByVal Value As PARITY)
                ' Re-sends the current raw value with the new parity, so a parity change alone
                ' also updates the hardware.
                _Message.SetValue(_WordNumber, _Raw, Value)
            End Set
        End Property

        ''' <summary>Gets or sets the raw content of the dataword.</summary>
        ''' <returns>A 32-bit Integer value indicating the raw content of the dataword.</returns>
        ''' <value>A 32-bit Integer value indicating the raw content of the dataword.</value>
        Public Property Raw() As Integer
            Get
                Return System.Convert.ToInt32(_Raw)
            End Get
            Set(ByVal Value As Integer)
                ' Integer goes to the Integer overload, which converts to UInt16 before storing.
                _Message.SetValue(_WordNumber, Value, _Parity)
            End Set
        End Property

        ''' <summary>Gets the message in which the DataWord belongs.</summary>
        ''' <value>The message in which the dataword belongs.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property Message() As Message
            Get
                Return _Message
            End Get
        End Property

        ''' <summary>Gets the Mode-Code of the dataword.</summary>
        ''' <value>A MODE_CODES value indicating the mode-code of the dataword.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property ModeCode() As MODE_CODES
            Get
                Return _ModeCode
            End Get
        End Property

        ''' <summary>Gets whether the DataWord has been modified.</summary>
        ''' <value>A Boolean value indicating whether the DataWord has been modified.</value>
        ''' <remarks>This Property is read-only.</remarks>
        Public ReadOnly Property IsModified() As Boolean
            Get
                ' A word counts as modified when any field differs from its default or it has a
                ' name. Enum.ToString never returns an empty string, so the words of message 0
                ' always count as modified.
                If _Message.Number = 0 Then
                    If _Parity <> PARITY.GOOD Or _Raw <> 0 Or _ModeCode <> MODE_CODES.DYNAMIC_BUS_CONTROL Or Name <> "" Then
                        Return True
                    End If
                Else
                    If _Parity <> PARITY.GOOD Or _Raw <> 0 Or Name <> "" Then Return True
                End If
            End Get
        End Property

        Public Sub New(ByRef Message As Message, ByVal WordNumber As Integer, Optional ByVal ModeCode As MODE_CODES = MODE_CODES.DYNAMIC_BUS_CONTROL)
            ' Follows Message, then Set, RT and Channel, so the message's set and RT must already
            ' be linked when words are built.
            _HW = Message.[Set].RT._Channel._HW
            _Message = Message
            _WordNumber = WordNumber
            _ModeCode = ModeCode
        End Sub

        ''' <summary>Saves the current value ot the raw (parity & value) implementation</summary>
        ''' <remarks>Calling this method replaces any value previously saved for this Dataword.</remarks>
        Public Sub SaveValue()
            _SavedRaw = _Raw
            _SavedParity = _Parity
        End Sub

        ''' <summary>Restores the dataword to the value saved by SaveValues</summary>
        Public Sub RevertToSaveValue()
            ' Restores through Message.SetValue, so a running test also sees the restored value.
            _Message.SetValue(_WordNumber, _SavedRaw, _SavedParity)
        End Sub

        Public Sub Update(ByVal Raw As UInt16, ByVal Parity As PARITY)
            _Message.SetValue(_WordNumber, Raw, Parity)
        End Sub

        ''' <summary>
        ''' Writes this word and the next one; see Message.SetDoubleValue for the split.
        ''' </summary>
        Public Sub UpdateDouble(ByVal Raw As UInt32, ByVal Parity As PARITY)
            _Message.SetDoubleValue(_WordNumber, Raw, Parity)
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

        Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
            With xmlwr
                If Me.IsModified Then
                    .WriteStartElement("dataword")
                    .WriteAttributeString("number", _WordNumber)
                    ' The modecode attribute is written only for mode-code words; LoadXML uses it
                    ' to look the word up by mode code instead of by number.
                    If _ModeCode <> MODE_CODES.DYNAMIC_BUS_CONTROL Then
                        .WriteAttributeString("modecode", _ModeCode)
                    End If
                    ' With PersistSetValueChangesOnSave off, the copy from SaveValue is written
                    ' instead of the live value.
                    If _HW.PersistSetValueChangesOnSave Then
                        ' Default parity and a zero raw value are left out, and LoadXML reads a
                        ' missing raw as 0.
                        If _Parity <> PARITY.GOOD Then .WriteAttributeString("parity", _Parity)
                        If _Raw <> 0 Then .WriteAttributeString("raw", _Raw.ToString)
                    Else
                        If _SavedParity <> PARITY.GOOD Then .WriteAttributeString("parity", _SavedParity)
                        If _SavedRaw <> 0 Then .WriteAttributeString("raw", _SavedRaw.ToString)
                    End If
                    .WriteEndElement()
                End If
            End With
        End Sub

    End Class

End Namespace
