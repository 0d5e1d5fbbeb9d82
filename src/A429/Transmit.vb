' Holds the words one transmit channel sends, each stamped as a 32-bit ARINC 429 word with label,
' SDI, SSM and parity on top of a data value. Every setter on TransmitItem goes through the
' UInteger SetValue, which builds the word, pushes it to the device while a test runs, and only
' then stores it. The DataItem and Integer overloads encode or reinterpret the value first and
' then call it. SaveValue keeps a snapshot that RevertToSaveValue and SaveXML can use, and LoadXML
' reads the same elements back. SetCollection holds at most eight sets for a channel, finds the
' active one, and applies SetValue to every set holding a matching label and SDI.
Option Explicit On 
Imports System.Xml

Imports DorbeRen.HW_DLLS

Namespace A429
    Public Class TransmitItem

#Region "Fields"

        ''' <summary>
        ''' Owning set; Number is this item's index in its TransmitItems, and SetValue reads the
        ''' set's parity and hardware parity mode from it.
        ''' </summary>
        Friend _Set As [Set]
        Private _HW As HW
        ''' <summary>
        ''' SDI_ANY means SetValue stamps no SDI bits and Name leaves out the SDI suffix.
        ''' </summary>
        Private _SDI As SDI_VALUES = SDI_VALUES.SDI_ANY
        ''' <summary>
        ''' SSM_ANY means SetValue leaves the SSM bits of the value as they are.
        ''' </summary>
        Private _SSM As SSM_VALUES = SSM_VALUES.SSM_ANY
        Private _Label As Label
        Private _Parity As TX_PARITY = TX_PARITY.SET_PARITY
        ''' <summary>
        ''' Last accepted word, with label, SDI, SSM and parity already applied; it is only replaced
        ''' after the device accepts the update, or when no test runs.
        ''' </summary>
        Private _Raw As UInteger
        ''' <summary>
        ''' Snapshot taken by SaveValue, together with _SavedSSM.
        ''' </summary>
        Private _SavedRaw As UInteger
        Private _SavedSSM As SSM_VALUES

#End Region

#Region "Properties"

        Public ReadOnly Property Number() As Integer
            Get
                ' Zero-based, or -1 if the item is not in its set's list; the device update uses
                ' it as the word slot, so removing or reordering items moves later items to other
                ' slots.
                Return _Set.TransmitItems.IndexOf(Me)
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                If _SDI <> SDI_VALUES.SDI_ANY Then
                    ' Mid takes two characters from position 5 of the SDI enum member's name,
                    ' which skips a four-character prefix such as "SDI_".
                    Return _Label.Octal & "/" & Mid(_SDI.ToString, 5, 2) & " " & _Label.Name
                Else
                    Return _Label.Octal & " " & _Label.Name
                End If
            End Get

        End Property

        Public Property SDI() As SDI_VALUES
            Get
                Return _SDI
            End Get
            Set(ByVal Value As SDI_VALUES)
                _SDI = Value
                ' Rebuilds the current word so the new SDI bits take effect at once; SSM_ANY keeps
                ' the stored SSM and SET_PARITY falls back to the set's parity.
                SetValue(_Raw, SSM_VALUES.SSM_ANY, TX_PARITY.SET_PARITY)
            End Set
        End Property

        Public Property SSM() As SSM_VALUES
            Get
                Return _SSM
            End Get
            Set(ByVal Value As SSM_VALUES)
                ' _SSM is not assigned here; SetValue records it after its label check, so an item
                ' without a label keeps its old SSM.
                SetValue(_Raw, Value, TX_PARITY.SET_PARITY)
            End Set
        End Property

        Public ReadOnly Property Label() As Label
            Get
                Return _Label
            End Get
        End Property

        'some short hand for retrieving transmit time
        Public ReadOnly Property TransmitTime() As Double
            Get

                ' Bit period times 32 data bits plus the set's interword gap, rounded to two
                ' decimals through a format string; for example, 0.08 × (32 + 4) gives 2.88.
                Return CDbl(Format(_Set._TxChannel.BitPeriod * (32 + _Set.InterwordGap), "0.00"))

                'this time is in milliseconds
            End Get
        End Property

        Public Property Raw() As UInteger
            Get
                Return _Raw
            End Get
            Set(ByVal Value As UInteger)
                ' Label, SDI, SSM and parity bits in the given value are overwritten, so only its
                ' data bits survive.
                SetValue(Value, SSM_VALUES.SSM_ANY, TX_PARITY.SET_PARITY)
            End Set
        End Property

        ''' <summary>
        ''' Setting this keeps the stored SSM, and the requested mode is stored as given by
        ''' SetValue, not as the resolved bit.
        ''' </summary>
        Public Property Parity() As TX_PARITY

            Get
                Return _Parity
            End Get
            Set(ByVal Value As TX_PARITY)

                'whether it worked or not, we try to update the word
                Me.SetValue(_Raw, _SSM, Value)

            End Set

        End Property

        Public ReadOnly Property [Set]() As [Set]
            Get
                Return _Set
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New(ByRef [Set] As [Set], ByRef Label As Label, Optional ByVal SDI As SDI_VALUES = SDI_VALUES.SDI_ANY, Optional ByVal SSM As SSM_VALUES = SSM_VALUES.SSM_ANY)

            _Set = [Set]

            ' The hardware object comes from the label's channel, not from the set.
            _HW = Label._Channel._HW

            _SDI = SDI
            _SSM = SSM

            'check implied pointers actually all match up
            'This is necessary when copying items from one set to another
            If Label._Channel Is _Set._TxChannel Then
                ' A label from another channel leaves _Label as Nothing. SetValue then returns -1
                ' and SaveXML writes nothing, so the item does nothing.
                _Label = Label
            Else
                _Label = Nothing
            End If

            ' _Raw is still zero here, so the first word carries only the label, SDI, SSM and
            ' parity bits.
            Me.SetValue(_Raw, _SSM, _Parity)

            'Setting the value will cause the raw value to be set with parity calculated

        End Sub

        ''' <summary>
        ''' Leaves _Label unset until LoadXML assigns it; until then SetValue returns -1.
        ''' </summary>
        Public Sub New(ByRef [Set] As [Set])

            _Set = [Set]
            _HW = _Set._TxChannel._HW

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns 0 on success (the function ends without Return, which yields the Integer
        ''' default), -1 without a label, or the device's nonzero code, in which case _Raw and
        ''' _Parity stay unchanged.
        ''' </summary>
        Public Function SetValue(ByVal RawValue As UInteger, Optional ByVal SSM As SSM_VALUES = SSM_VALUES.SSM_ANY, Optional ByVal Parity As TX_PARITY = TX_PARITY.SET_PARITY) As Integer

            ' Numeric parity to apply; it is replaced by the set's parity when the caller asks for
            ' SET_PARITY or -1.
            Dim TryParity As Integer = Parity

            'if we haven't got a label to refer to, we just bail
            If _Label Is Nothing Then
                Return -1
            End If

            'we are trying to update SSM, if new value then we record it
            'and try to update the raw value accordingly
            If SSM <> SSM_VALUES.SSM_ANY Then
                _SSM = SSM
            End If

            ' Label bits are overwritten on every call, whatever the incoming value holds.
            RawValue = CONVERT.WCV_SetLabel(RawValue, _Label.Number)

            If _SDI <> SDI_VALUES.SDI_ANY Then
                RawValue = CONVERT.WCV_SetSDI(RawValue, _SDI)
            End If

            If _SSM <> SSM_VALUES.SSM_ANY Then

                'we have to encode 2 bit value into 2 bit word (blah!)
                CONVERT.WCV_SetSSM(RawValue, _SSM)

                'the above routine now sets the pre-defined SSM values
                'we need to deal with custom SSM's now
                Dim v As String = CStr(CByte(_SSM))
                Dim cv As CONVERT.CV_CONVERSION
                cv.msb_pos = 31
                cv.length = 2
                cv.msb_weight = 2
                cv.sign_pos = 0
                cv.enum_text = ""
                cv.precision = 0
                cv.positive = ""
                cv.negative = ""
                CONVERT.WCV_Encode(2, cv, v, RawValue)

            End If

            'parity 
            If Parity = CType(-1, TX_PARITY) Or Parity = TX_PARITY.SET_PARITY Then
                ' Parity resolution: an explicit value other than SET_PARITY or -1 is used as is.
                TryParity = _Set.Parity
            End If

            ' With hardware parity, bit 31 is forced to TryParity: 0 clears it and 1 sets it, so
            ' &H00000123 with 1 becomes &H80000123. Other values leave the bit alone; otherwise
            ' WCV_SetParity computes it.
            If _Set.HardwareControlledParity = True Then
                'without softwre control parity, we just set the 32'nd bit to 1 or 0 (but now AF h/w v.Fast can also
                'do software controlled parity properly
                Dim l As Long = CType(RawValue, Long)
                Select Case TryParity
                    Case 0
                        If (l And &H80000000) Then
                            l = l And &H7FFFFFFF
                        End If
                    Case 1
                        If (l And &H80000000) = 0 Then
                            l = &H80000000L + l
                        End If
                End Select
                Try
                    RawValue = System.Convert.ToUInt32(l)
                Catch ex As Exception
                    'will raise an exception if too big
                End Try
            Else
                RawValue = CONVERT.WCV_SetParity(RawValue, TryParity)
            End If

            Dim wi As New SOAR.AF_A429Word
            wi.raw = RawValue

            Dim retv As Integer
            ' The device is only updated while a test runs; otherwise the word is just stored and
            ' takes effect later.
            If _HW.State = HW_STATE.TEST_RUNNING Then

                ' The word is addressed by channel number, set number and this item's Number.
                retv = SOAR.WAF_A429TxUpdateWord(_HW.GetActiveHandle(False), _Set._TxChannel.Number, _Set.Number, Me.Number, wi, True)
                If retv Then
                    Return retv
                End If

            End If

            _Raw = RawValue
            ' Stores the requested mode rather than the resolved TryParity, so later rebuilds
            ' follow changes to the set's parity.
            _Parity = Parity

        End Function

        ''' <summary>
        ''' Starts from the current _Raw so only the DataItem's field changes. If encoding fails,
        ''' the hardware's last error text is set to the allowed range and the encode code is
        ''' returned without touching the word.
        ''' </summary>
        Public Function SetValue(ByRef DataItem As DataItem, ByVal Value As String, Optional ByVal SSM As SSM_VALUES = SSM_VALUES.SSM_ANY, Optional ByVal Parity As TX_PARITY = TX_PARITY.SET_PARITY) As Integer

            Dim r As Integer, RawValue As UInteger = _Raw

            Dim c As New CONVERT.CV_CONVERSION
            c.msb_pos = DataItem.MSBPos
            c.length = DataItem.Length
            c.msb_weight = DataItem.MSBWeight
            c.sign_pos = DataItem.SignPos
            c.enum_text = DataItem.EnumText
            c.precision = DataItem.Precision
            c.positive = DataItem.PositivePrefix
            c.negative = DataItem.NegativePrefix

            r = CONVERT.WCV_Encode(DataItem.ConversionType, c, Value, RawValue)

            If r Then
                Dim sMin As String
                Dim sMax As String
                CONVERT.WCV_GetRange(DataItem.ConversionType, c, sMin, sMax)
                _HW._LastErrorText = "Could not set transmit value. Value must be between " & sMin & " to " & sMax & "."
                Return r
            End If

            ' A nonzero result is passed back; otherwise the function ends with 0.
            r = SetValue(RawValue, SSM, Parity)

            If r Then
                Return r
            End If

        End Function

        ''' <summary>
        ''' Masking in Long keeps the low 32 bits, so -1 becomes &amp;HFFFFFFFF (4294967295);
        ''' SetCollection relies on this overload.
        ''' </summary>
        Public Function SetValue(ByVal RawValue As Integer, Optional ByVal SSM As SSM_VALUES = SSM_VALUES.SSM_ANY, Optional ByVal Parity As TX_PARITY = TX_PARITY.SET_PARITY) As Integer
            ' A negative RawValue is taken as its 32-bit two's complement pattern.
            Dim r As Integer = SetValue(CUInt(RawValue And &HFFFFFFFFL), SSM, Parity)
            If r Then
                Return r
            End If
        End Function

        Public Sub SaveValue()
            ' SaveXML writes this snapshot instead of the live word when
            ' PersistSetValueChangesOnSave is off.
            _SavedRaw = _Raw
            _SavedSSM = _SSM
        End Sub

        Public Sub RevertToSaveValue()
            ' No parity is passed, so _Parity resets to SET_PARITY; SDI is kept from the current
            ' value.
            SetValue(_SavedRaw, _SavedSSM)
        End Sub

        Public Sub Delete()

            ' Items after this one shift down, so their Number and device slot change.
            _Set.TransmitItems.Remove(Me)

        End Sub

#End Region

#Region "XML"

        Friend Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

            ' Items without a label are left out entirely.
            If _Label Is Nothing Then
                Exit Sub
            End If

            With xmlwr
                .WriteStartElement("transmititem")
                ' Label number as decimal text; LoadXML uses it as an index into the channel's
                ' Labels.
                .WriteAttributeString("label", _Label.Number)
                If _SDI <> SDI_VALUES.SDI_ANY Then
                    .WriteElementString("sdi", CStr(CInt(_SDI)))
                End If
                ' Default values (SDI_ANY, SET_PARITY, SSM_ANY, raw 0) are omitted, and LoadXML
                ' then keeps the field initialisers.
                If _Parity <> TX_PARITY.SET_PARITY Then
                    .WriteElementString("parity", CStr(CInt(_Parity)))
                End If

                'Save the resut of setting changes on save this time

                'Save the live raw and SSM values
                If _HW.PersistSetValueChangesOnSave Then
                    If _SSM <> SSM_VALUES.SSM_ANY Then
                        .WriteElementString("ssm", CStr(CInt(_SSM)))
                    End If
                    If CType(_Raw, Long) <> 0 Then .WriteElementString("raw", _Raw.ToString)

                Else
                    'Save the saved raw and SSM values
                    If _SavedSSM <> SSM_VALUES.SSM_ANY Then
                        .WriteElementString("ssm", CStr(CInt(_SavedSSM)))
                    End If
                    If CType(_SavedRaw, Long) <> 0 Then .WriteElementString("raw", _SavedRaw.ToString)
                End If

                .WriteEndElement()

            End With

        End Sub

        ''' <summary>
        ''' Expects the reader on a transmititem start element, and reads children until the local
        ''' name is "transmititem" again.
        ''' </summary>
        Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

            Dim tag As String
            With xmlrd

                'label
                _Label = _Set._TxChannel.Labels(CInt(.GetAttribute("label")))

                'and values
                If .IsEmptyElement = False Then

                    If .IsStartElement Then

                        .Read()

                        Do Until .LocalName = "transmititem"

                            tag = .LocalName
                            Select Case tag
                                ' Values are assigned straight to fields; nothing is re-stamped or
                                ' sent to the device here.
                                Case "sdi" : Me._SDI = CType(CByte(.ReadString()), SDI_VALUES)
                                Case "ssm" : Me._SSM = CType(CByte(.ReadString()), SSM_VALUES)
                                Case "parity"
                                    Me._Parity = CType(CInt(.ReadString()), TX_PARITY)
                                    If _Parity = CType(-1, TX_PARITY) Then
                                        ' A stored -1 is read as SET_PARITY, the same way SetValue
                                        ' treats -1.
                                        _Parity = TX_PARITY.SET_PARITY
                                    End If
                                Case "raw" : Me._Raw = System.Convert.ToUInt32(.ReadString())
                            End Select

                            .Read()

                        Loop

                    End If

                End If

            End With

        End Sub

#End Region

    End Class

    Public Class SetCollection
        Implements IEnumerable

#Region "Constructors"

        Friend _TxChannel As TxChannel
        ''' <summary>
        ''' Clear replaces this list; existing enumerators read through the collection and so see
        ''' the new list.
        ''' </summary>
        Private _ArrayList As New ArrayList


#End Region

#Region "Fields"

        Default Public ReadOnly Property [Set](ByVal Index As Integer) As [Set]
            Get
                Try
                    ' An invalid index raises an exception that is swallowed, so the property
                    ' returns Nothing.
                    Return CType(_ArrayList.Item(Index), [Set])
                Catch ex As Exception
                    'invalid index
                End Try
            End Get
        End Property

        Public ReadOnly Property ActiveSet() As [Set]
            Get

                ' Returns the first set whose Active is True, or Nothing if none is.
                For Each s As [Set] In _ArrayList
                    If s.Active = True Then
                        Return s
                    End If
                Next

                Return Nothing

            End Get

        End Property

#End Region

#Region "Properties"

        Public ReadOnly Property Count() As Integer
            Get
                Return _ArrayList.Count
            End Get
        End Property

        Public Sub New(ByRef TxChannel As TxChannel)

            _TxChannel = TxChannel

        End Sub

#End Region

#Region "Methods"

        Public Function Add(Optional ByVal Name As String = "", Optional ByVal MinorCycleCount As Integer = 0) As [Set]

            ' Holds at most eight sets; a ninth Add returns Nothing and creates nothing.
            If _ArrayList.Count < 8 Then
                Dim s As New [Set](_TxChannel, Name, MinorCycleCount)
                _ArrayList.Add(s)
                Return s
            End If

        End Function

        Public Sub Remove(ByRef [Set] As [Set])
            Me._ArrayList.Remove([Set])
        End Sub

        Public Sub Remove(ByVal Index As Integer)
            Me._ArrayList.RemoveAt(Index)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New SetEnumerator(Me)
        End Function

        'Re-initialise the set collection
        Public Sub Clear()
            _ArrayList = New ArrayList
        End Sub

        ''' <summary>
        ''' Applies the value to every set holding an item for this label and SDI. The items'
        ''' results are discarded and the function returns 0.
        ''' </summary>
        Public Function SetValue(ByVal LabelNumber As Integer, ByVal SDI As SDI_VALUES, ByVal DataItem As DataItem, ByVal Value As String) As Integer

            For Each s As [Set] In _ArrayList
                Dim ti As TransmitItem = s.TransmitItems(LabelNumber, SDI)
                If Not ti Is Nothing Then
                    ti.SetValue(DataItem, Value)
                End If
            Next

        End Function

        ''' <summary>
        ''' Same fan-out for a raw Integer value, through the Integer overload.
        ''' </summary>
        Public Function SetValue(ByVal LabelNumber As Integer, ByVal SDI As SDI_VALUES, ByVal RawValue As Integer) As Integer

            For Each s As [Set] In _ArrayList
                Dim ti As TransmitItem = s.TransmitItems(LabelNumber, SDI)
                If Not ti Is Nothing Then
                    ti.SetValue(RawValue)
                End If
            Next

        End Function

        Public Function IndexOf(ByRef se As [Set]) As Integer
            Return _ArrayList.IndexOf(se)
        End Function

#End Region

#Region "Classes"

        ''' <summary>
        ''' Positional enumerator that reads Count and items from the collection on each call; it
        ''' starts before the first set, and MoveNext stops after index Count-1.
        ''' </summary>
        Protected Class SetEnumerator

            Implements IEnumerator

            Private _Pos As Integer = -1
            Private _Sets As SetCollection

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return _Sets.Set(_Pos)
                End Get
            End Property

            Public Sub New(ByVal Sets As SetCollection)
                _Sets = Sets
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                If _Pos < (_Sets.Count - 1) Then
                    _Pos += 1
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub

        End Class

#End Region

    End Class

End Namespace
