Imports System.ComponentModel
Imports DorbeRen.HW_DLLS

Namespace M1553.RTEmulator

    ''' <summary>
    ''' Keeps the emulated RT's five settable status flags and the raw word built from them. Every
    ''' setter rebuilds the raw word and may push it to the card.
    ''' </summary>
    Public Class StatusWord
        Inherits BaseWord

        Private _Channel As Channel
        Private _RT As RT
        Private _Instrumentation As Boolean
        Private _ServiceRequest As Boolean
        Private _Busy As Boolean
        Private _SubSystemFlag As Boolean
        Private _TerminalFlag As Boolean

#Region " Methods (public) "

        Public ReadOnly Property Clear() As Boolean
            Get
                If _Instrumentation Or _ServiceRequest Or _Busy Or _SubSystemFlag Or _TerminalFlag Then
                    Clear = False
                Else
                    Clear = True
                End If
            End Get
        End Property

        Public Property Instrumentation() As Boolean
            Get
                Instrumentation = _Instrumentation
            End Get
            Set(ByVal value As Boolean)
                _Instrumentation = value
                UpdateStatusWord()
            End Set
        End Property

        Public Property ServiceRequest() As Boolean
            Get
                ServiceRequest = _ServiceRequest
            End Get
            Set(ByVal value As Boolean)
                _ServiceRequest = value
                UpdateStatusWord()
            End Set
        End Property

        Public Property Busy() As Boolean
            Get
                Busy = _Busy
            End Get
            Set(ByVal value As Boolean)
                _Busy = value
                UpdateStatusWord()
            End Set
        End Property

        Public Property SubSystemFlag() As Boolean
            Get
                SubSystemFlag = _SubSystemFlag
            End Get
            Set(ByVal value As Boolean)
                _SubSystemFlag = value
                UpdateStatusWord()
            End Set
        End Property

        Public Property TerminalFlag() As Boolean
            Get
                TerminalFlag = _TerminalFlag
            End Get
            Set(ByVal value As Boolean)
                _TerminalFlag = value
                UpdateStatusWord()
            End Set
        End Property

        Public Property Parity() As PARITY
            Get
                Parity = _Parity
            End Get
            Set(ByVal Value As PARITY)
                _Parity = Value
                UpdateStatusWord()
            End Set
        End Property
#End Region

#Region " Private Methods "

        ''' <summary>
        ''' The RT's _Channel must already be set, because the raw word is built immediately.
        ''' </summary>
        Public Sub New(ByRef RT As RT)

            _Channel = RT._Channel
            _RT = RT
            UpdateStatusWord()

        End Sub

        ''' <summary>
        ''' Only bits 9, 8, 3, 2 and 0 are taken. The RT address and the other bits are rebuilt from
        ''' the RT, and Parity keeps its value.
        ''' </summary>
        Public Sub LoadRawStatusWord(ByVal word As Integer)

            'Flags by default are clear

            _Instrumentation = CBool((word >> 9) And 1)
            _ServiceRequest = CBool((word >> 8) And 1)
            _Busy = CBool((word >> 3) And 1)
            _SubSystemFlag = CBool((word >> 2) And 1)
            _TerminalFlag = CBool((word >> 0) And 1)

            UpdateStatusWord()

        End Sub

        ''' <summary>
        ''' Raw = RT number shifted left 11, plus the flag bits. For example, RT 5 with Busy and
        ''' TerminalFlag gives 5*2048 + 8 + 1 = 10249. The card gets message error, broadcast and
        ''' DBC as 0. Returns the card result when it is written, otherwise 0.
        ''' </summary>
        Private Function UpdateStatusWord() As Integer
            Dim x As HW_DLLS.SOAR.AF_1553StatusWord

            'Reconstruct the raw word bit by bit
            _Raw = _RT.Number << 11
            If _Instrumentation Then _Raw += 512
            If _ServiceRequest Then _Raw += 256
            If _Busy Then _Raw += 8
            If _SubSystemFlag Then _Raw += 4
            If _TerminalFlag Then _Raw += 1

            'Is RT set up for test emulation?
            If _Channel.AllowRTEmulation And _RT.Emulated And (_RT._Channel._HW.State = HW_STATE.TEST_RUNNING) Then
                'It is, so update the real thing
                With x
                    .rt = _RT.Number
                    .message_error = 0
                    .instrumentation = _Instrumentation
                    .service_request = _ServiceRequest
                    .reserved1 = 0
                    .reserved2 = 0
                    .reserved3 = 0
                    .broadcast_received = 0
                    .busy = _Busy
                    .subsystem_flag = _SubSystemFlag
                    .dbc_acceptance = 0
                    .terminal_flag = _TerminalFlag
                    If (_Parity = PARITY.BAD) Then
                        .status = 8
                    Else
                        .status = 0
                    End If
                End With
                Return HW_DLLS.SOAR.WAF_1553RTStatus(_Channel._HW.GetActiveHandle(True), _Channel.Number, x)
            End If
        End Function

#End Region

    End Class

    ''' <summary>
    ''' _CurrentHWSet picks which of the card's two buffers (0 or 1) gets the next load.
    ''' _LastActiveSet is the Number of the set believed loaded in the card, or -1 for none.
    ''' </summary>
    Public Class SetCollection
        Implements IEnumerable

        Friend _RT As RT

        Friend _LastActiveSet As Integer = -1
        Friend _CurrentHWSet As Integer = 0

        Private _ArrayList As New ArrayList

#Region " Properties (public) "
        Default Public ReadOnly Property [Set](ByVal Index As Integer) As [Set]
            Get
                Try
                    [Set] = _ArrayList(Index)
                Catch e As System.Exception
                    [Set] = Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' This is the first set flagged Active, or Nothing if none is.
        ''' </summary>
        Public ReadOnly Property ActiveSet() As [Set]
            Get

                Dim x As [Set]

                For Each x In _ArrayList
                    If x.Active Then
                        ActiveSet = x
                        Exit Property
                    End If
                Next

                Return Nothing

            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Count = _ArrayList.Count
            End Get
        End Property
#End Region

#Region " Methods (public) "
        'Constructors
        Public Sub New(ByRef RT As RT)

            _RT = RT

        End Sub

        'Add set
        Public Function Add(Optional ByVal Name As String = "") As [Set]

            'Create the set object
            Dim x As New [Set](_RT, Name)

            'Add the set to our array list
            _ArrayList.Add(x)

            'Return the created set
            Add = x

        End Function

        'Remove set (by reference)
        Public Sub Remove(ByRef [Set] As [Set])

            _ArrayList.Remove([Set])

        End Sub

        'Remove set (by index)
        Public Sub Remove(ByVal Index As Integer)

            _ArrayList.RemoveAt(Index)

        End Sub

        'Enumerator
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            GetEnumerator = New SetEnumerator(Me)
        End Function

        'Clear all sets
        Public Sub Clear()
            ' _LastActiveSet and _CurrentHWSet keep their values.
            _ArrayList = New ArrayList
        End Sub

        ''' <summary>
        ''' A bad index throws here rather than returning Nothing. The result is MakeActive's
        ''' nonzero error, -1 for an empty slot, or 0.
        ''' </summary>
        Public Function MakeActiveSet(ByVal Index As Integer) As Integer
            Dim se As [Set]
            Dim r As Integer
            'Used in SetGroup.Load only...
            se = _ArrayList(Index)
            If (Not se Is Nothing) Then
                r = se.MakeActive
                If (r) Then
                    Return r
                End If
            Else
                Return -1
            End If
        End Function

        Public Function IndexOf(ByRef se As [Set]) As Integer
            IndexOf = _ArrayList.IndexOf(se)
        End Function
#End Region

#Region " Private Classes "
        'Enumerator
        Protected Class SetEnumerator
            Implements IEnumerator

            Private _Pos As Integer = -1
            Private _Sets As SetCollection

#Region " Methods (public) "
            'Constructors
            Public Sub New(ByVal Sets As SetCollection)
                _Sets = Sets
            End Sub

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext

                ' Count is read on every step, so removals made during enumeration end it early.
                If _Pos < _Sets.Count - 1 Then
                    _Pos = _Pos + 1
                    Return True
                End If
                Return False

            End Function

            Public ReadOnly Property Current() As Object Implements IEnumerator.Current
                'Return the item at the current position
                Get
                    Current = _Sets.Set(_Pos)
                End Get
            End Property

            Public Sub Reset() Implements IEnumerator.Reset
                'Go before the first item
                _Pos = -1
            End Sub
#End Region

        End Class
#End Region

    End Class

    Public Class [Set]
        Implements ISet

        Private _HW As HW
        Friend _RT As RT
        Private _Name As String
        Private _Active As Boolean = False
        Private _MessageCollection As MessageCollection
        Private _Comment As String

#Region " Properties (public) "

        Public ReadOnly Property HW() As HW
            Get
                HW = _HW
            End Get
        End Property

        <CategoryAttribute("Set")> _
        Public ReadOnly Property [Number]() As Integer Implements ISet.Number
            Get
                ' This is the position in the RT's list, so it shifts when an earlier set is
                ' removed. It is -1 while the set is not in the list, for example inside the
                ' constructor.
                Number = _RT.EmulationSets.IndexOf(Me)
            End Get
        End Property

        'Name
        <CategoryAttribute("General")> _
        Public Property [Name]() As String Implements ISet.Name
            Get
                [Name] = _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        <CategoryAttribute("Set")> _
        Public ReadOnly Property [RT]() As RT
            Get
                [RT] = _RT
            End Get
        End Property

        <CategoryAttribute("General")> _
        Public Property [Comment]() As String Implements ISet.Comment
            'Comment should be added to data downsizing
            Get
                Return _Comment
            End Get
            Set(ByVal Value As String)
                _Comment = Value
            End Set
        End Property

        <CategoryAttribute("Set")> _
        Public ReadOnly Property [Active]() As Boolean Implements ISet.Active
            Get
                [Active] = _Active
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property [Messages]() As MessageCollection
            'Returns a list of message objects
            Get
                Return _MessageCollection
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property [Message](ByVal Index As Integer) As Message
            'Returns the nth message object
            Get
                Message = _MessageCollection(Index)
            End Get
        End Property

        Public ReadOnly Property [BusType]() As BUS_TYPE Implements ISet.BusType
            Get
                BusType = BUS_TYPE.M1553
            End Get
        End Property

        Friend ReadOnly Property XMLRepresentation() As String Implements ISet.XMLRepresentation
            Get
                ' The format is "bus type,channel,RT,set number". For example, channel 1, RT 5 and
                ' set 2 end in ",1,5,2".
                Return BUS_TYPE.M1553 & "," & _RT.Channel.Number & "," & _RT.Number & "," & Number
            End Get
        End Property

#End Region

#Region " Methods (public) "
        'Constructors
        Public Sub New(ByRef RT As RT, Optional ByVal Name As String = "")

            _HW = RT._Channel._HW
            _RT = RT
            _Name = Name

            'Create a new (empty) message collection
            'for this set
            _MessageCollection = New MessageCollection(Me)

            'We attempt to always have a valid active set (if no
            'sets are configured for an RT, then adding the first
            'makes it the active set by default)
            If _RT.EmulationSets.Count = 0 Then
                Me.MakeActive()
            End If

        End Sub

        ''' <summary>
        ''' Only when the RT is emulated and the test is running is the card touched: the set's data
        ''' goes into the idle buffer, then the card is switched to it, then the buffers swap.
        ''' Otherwise only the Active flags change. Any card error is returned before the flags
        ''' change; success returns 0.
        ''' </summary>
        Public Function MakeActive() As Integer Implements ISet.MakeActive

            'Loading a set sets all registered data items to their defined
            'values
            Dim CurrentHWSet As Object = _RT.EmulationSets._CurrentHWSet
            Dim ret As Integer

            If _RT._Channel.AllowRTEmulation And _RT.Emulated And (_HW.State = HW_STATE.TEST_RUNNING) Then

                ret = LoadSet()
                If ret Then Return ret

                'Tell the card which set to transmit (this automatically "loads" the set and sets
                'it to be the active set)
                ret = HW_DLLS.SOAR.WAF_1553RTSet(_HW.GetActiveHandle(True), _RT._Channel.Number, _RT.Number, CurrentHWSet)
                If ret Then Return ret

                'Toggle between the two buffers we have to switch between
                _RT.EmulationSets._CurrentHWSet = Math.Abs(CurrentHWSet - 1)

                ' This is read before the Active flags below change, so it records the set that
                ' was active before this call.
                If _RT.ActiveEmulationSet Is Nothing Then
                    _RT.EmulationSets._LastActiveSet = -1
                Else
                    _RT.EmulationSets._LastActiveSet = _RT.ActiveEmulationSet.Number
                End If

            End If

            'Work out which set to make active
            Dim s As [Set]

            'First, turn the current active one off
            For Each s In _RT.EmulationSets
                s._Active = False
            Next

            'Now actually make this set active
            _Active = True

        End Function

        'Save
        Public Sub SaveValues() Implements ISet.SaveValues
            'Mark all values as having been saved
            Dim m As Message
            For Each m In _MessageCollection
                m.SaveValue()
            Next
        End Sub

        'Revert to save
        Public Sub RevertToSaveValues() Implements ISet.RevertToSaveValues
            'Revert values
            Dim m As Message
            For Each m In _MessageCollection
                m.RevertToSaveValue()
            Next
        End Sub

        'Delete the set
        Public Sub Delete() Implements ISet.Delete
            ' The set is removed before a replacement is chosen, so index 0 is never the deleted
            ' set. Removing the last set leaves no set active.
            Dim idx As Integer = Number
            _RT.EmulationSets.Remove(Me)
            If idx >= 0 Then
                If _RT.EmulationSets._LastActiveSet = idx Then
                    _RT.EmulationSets._LastActiveSet = -1
                ElseIf _RT.EmulationSets._LastActiveSet > idx Then
                    _RT.EmulationSets._LastActiveSet -= 1
                End If
            End If
            If _Active And _RT.EmulationSets.Count > 0 Then
                _RT.EmulationSets.Set(0).MakeActive()
            End If
        End Sub

        'Copy from another set
        Public Sub Copy(ByVal Source As [Set])
            'Replace all of the current values with those templated on another set

            With Source
                Me._Name = ._Name
                Me._Comment = ._Comment

                Dim m As Message
                Dim d As DataWord
                For Each m In Source.Messages
                    For Each d In m.DataWords
                        ' The target is indexed by the source's message number and word number, so
                        ' both sets need the same message and word layout. The Active state is not
                        ' copied.
                        Me._MessageCollection(m.Number).DataWords(d.WordNumber).Raw = d.Raw
                        Me._MessageCollection(m.Number).DataWords(d.WordNumber).Parity = d.Parity
                    Next
                Next
            End With

        End Sub

        Public Overrides Function ToString() As String
            'Return something more meaningful that the string representation of
            'namess
            If _Name = "" Then
                ' This is shown 1-based, so the set at position 0 reads "Set 1".
                Return "Set " & Number + 1
            Else
                Return _Name
            End If
        End Function
#End Region

#Region " Methods (private) "
        'Points to the correct code corresponding to the comments above...
        Friend Function LoadSet() As Integer

            Dim CurrentHWSet As Object = _RT.EmulationSets._CurrentHWSet
            Dim ahandle As AF_HANDLE = _HW.GetActiveHandle(True)

            ' If the set is actually loaded then no point in loading it again.
            If (_RT.EmulationSets._LastActiveSet = Me.Number) Then
                Return 0
            End If

            Dim i As Integer

            'Clear the transmit buffer
            Dim ret As Integer = HW_DLLS.SOAR.WAF_1553RTClearData(ahandle, _RT._Channel.Number, _RT.Number, CurrentHWSet)
            If ret Then
                Return ret
            End If

            'If Set has been saved before, then the data words will be an alloconstant size and cleared with default
            'values in the set so they will override any changes but will not otherwise be corrupted.
            'If the set is unsaved, then the dataword sizes are variable so so we only set modified data that is why
            'we receive a compilation warning here.

            Dim dr() As HW_DLLS.SOAR.AF_1553DataWord
            Dim m As Message

            For Each m In _MessageCollection

                'By modifying one attribute, modify them all, which sets ismodified
                If m.IsModified Then

                    ' Message 0 is sent one word at a time, each addressed by the channel's
                    ' ModeCodeSubAddress and that word's ModeCode.
                    If (m.Number = 0) Then

                        ' We have to do the non bulk load for mode code 0...
                        i = 0
                        Dim d As DataWord
                        For Each d In m.DataWords
                            ' Re-dimensioning for each word gives a fresh zeroed element, so a bad
                            ' parity status of 8 from an earlier word never carries over to a good
                            ' one.
                            ReDim dr(0)
                            dr(0).word = d._Raw
                            If d.Parity = PARITY.BAD Then dr(0).status = 8
                            ret = HW_DLLS.SOAR.WAF_1553RTData(ahandle, _RT._Channel.Number, _RT.Number, CurrentHWSet, m.RT._Channel.ModeCodeSubAddress, d.ModeCode, dr)
                            If ret Then
                                Return ret
                            End If
                            i = i + 1
                        Next

                    Else

                        ' The array elements start zeroed, so status stays 0 unless the word's
                        ' parity is BAD. Array positions follow the collection's enumeration
                        ' order.
                        ReDim dr(m.DataWords.Count - 1)

                        'Attempt to set all the datawords at once
                        i = 0
                        Dim d As DataWord
                        For Each d In m.DataWords
                            'By modifying one attribute, modify them all, which sets ismodified
                            dr(i).word = d._Raw
                            If d.Parity = PARITY.BAD Then dr(i).status = 8
                            i = i + 1
                        Next

                        Dim subaddress As Integer

                        subaddress = 32

                        ret = HW_DLLS.SOAR.WAF_1553RTData(ahandle, _RT._Channel.Number, _RT.Number, CurrentHWSet, m.Number, subaddress, dr)

                        If ret Then
                            Return ret
                        End If

                    End If

                End If
            Next

        End Function

#End Region

#Region " XML "

        ''' <summary>
        ''' Writes "active" only when true and "comment" only when it is non-empty. "messages" is
        ''' always written, even if empty.
        ''' </summary>
        Friend Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

            With xmlwr
                .WriteStartElement("set")
                .WriteAttributeString("name", _Name)

                If _Active Then
                    .WriteElementString("active", _Active)
                End If

                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If

                Dim m As Message
                .WriteStartElement("messages")
                For Each m In _MessageCollection
                    m.SaveXML(xmlwr)
                Next
                .WriteEndElement()
                .WriteEndElement()
            End With

        End Sub

        ''' <summary>
        ''' The reader must sit on the set start element. Reading stops at the next node named
        ''' "set". Messages are looked up by their number attribute in the existing collection, not
        ''' created.
        ''' </summary>
        Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

            With xmlrd
                _Name = .GetAttribute("name")

                ' If there's something in the node, read it all, otherwise go to next node
                If Not .IsEmptyElement And .IsStartElement Then
                    .Read()
                    Do Until .LocalName = "set"
                        Select Case .LocalName
                            Case "active"
                                ' SaveXML writes the Boolean as text. Text that doesn't convert to
                                ' a Boolean throws here.
                                If CType(.ReadString(), Boolean) Then
                                    MakeActive()
                                End If
                            Case "comment"
                                _Comment = .ReadString()
                            Case "messages"
                                Dim msg As Message
                                ' If there's something in the node, read it all, otherwise go to next node
                                If Not .IsEmptyElement And .IsStartElement Then
                                    .Read()
                                    Do Until .LocalName = "messages"
                                        Select Case .LocalName
                                            Case "message"
                                                msg = _MessageCollection(CType(.GetAttribute("number"), Integer))
                                                'M1553 has a number of comments as attributes and not elements, so allow message to read them.
                                                msg.LoadXML(xmlrd)
                                        End Select
                                        .Read()
                                    Loop
                                End If
                        End Select
                        .Read()
                    Loop
                End If
            End With
            ' The active element is read before the messages, so this call runs again once the
            ' message values have been loaded.
            If _Active Then
                MakeActive()
            End If

        End Sub
#End Region

    End Class
End Namespace
