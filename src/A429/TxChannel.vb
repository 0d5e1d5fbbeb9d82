' Models one transmit channel that holds speed, bus speed, amplitude and enabled settings plus a
' SetCollection, and pushes them to the device through SOAR calls only while _HW.State is
' TEST_RUNNING. The setters for speed control, bus speed and amplitude all go through SetParams,
' which writes each set's parameters and stores the new values only after every call succeeds.
' LoadSets loads every set and then forces the active one, BlankSets blanks them, and Enabled
' switches between the two during a run. Copy, Reinitialise and the XML pair rebuild or move the
' same state, and SaveXML omits values equal to the field defaults.
Imports DorbeRen.HW_DLLS

Namespace A429

    Public Class TxChannel : Inherits BaseChannel

        Private _State As PARK_STATE = PARK_STATE.NORMAL
        Private _BusSpeed As BUS_SPEED = BUS_SPEED.LOW
        Private _SpeedControl As Integer = 11
        ''' <summary>
        ''' SetParams keeps this within 60 to 100; SaveXML leaves out the default of 100.
        ''' </summary>
        Private _Amplitude As Byte = 100
        Private _BitPeriod As Double
        Private _Enabled As Boolean = True

        Private _SetCollection As SetCollection


#Region "Properties"

        <System.ComponentModel.CategoryAttribute("General")>
        Public ReadOnly Property Flow() As CHANNEL_FLOW
            Get
                Return CHANNEL_FLOW.TX
            End Get
        End Property

        <System.ComponentModel.CategoryAttribute("General")>
        Public ReadOnly Property State() As PARK_STATE
            Get
                Return _State
            End Get
        End Property

        <System.ComponentModel.CategoryAttribute("General")>
        Public Property SpeedControl() As Integer
            Get
                Return _SpeedControl
            End Get
            Set(ByVal Value As Integer)
                ' The SetParams result is discarded, so a failed device call leaves the old value
                ' in place with no error reaching the caller.
                SetParams(Value, _BusSpeed, _Amplitude)
            End Set
        End Property

        <System.ComponentModel.CategoryAttribute("General")>
        Public Property SpeedControlKbps() As Double
            Get
                Dim Sc As Double
                ' Devices whose serial begins with this five-character prefix use the 6000/48
                ' constants, and others use 12000/96. Example on the other branch: _SpeedControl
                ' 24 at HIGH gives 12000 / 120 = 100, and at LOW a further divide by 8 gives 12.5.
                If Mid(_HW.ActiveDevice.Serial, 1, 5) = "80505" Then
                    If _BusSpeed = BUS_SPEED.HIGH Then
                        Sc = 6000 / (48 + _SpeedControl)
                    Else
                        Sc = (6000 / (48 + _SpeedControl)) / 8
                    End If
                Else
                    If _BusSpeed = BUS_SPEED.HIGH Then
                        Sc = 12000 / (96 + _SpeedControl)
                    Else
                        Sc = (12000 / (96 + _SpeedControl)) / 8
                    End If
                End If
                Return Sc
            End Get
            Set(ByVal value As Double)
                ' Inverts the getter: 100 at HIGH on the 12000/96 branch gives 12000 / 100 - 96 =
                ' 24. The Double result is rounded when assigned to the Integer, so reading back
                ' may not return exactly the value set.
                Dim TxSc As Integer
                If Mid(_HW.ActiveDevice.Serial, 1, 5) = "80505" Then
                    If _BusSpeed = BUS_SPEED.HIGH Then
                        TxSc = (6000 / value) - 48
                    Else
                        TxSc = (6000 / (value * 8)) - 48
                    End If
                Else
                    If _BusSpeed = BUS_SPEED.HIGH Then
                        TxSc = (12000 / value) - 96
                    Else
                        TxSc = (12000 / (value * 8)) - 96
                    End If
                End If
                SetParams(TxSc, _BusSpeed, _Amplitude)
            End Set
        End Property

        <System.ComponentModel.CategoryAttribute("General")>
        Public Property BusSpeed() As BUS_SPEED
            Get
                Return _BusSpeed
            End Get
            Set(ByVal Value As BUS_SPEED)
                SetParams(_SpeedControl, Value, _Amplitude)
            End Set
        End Property

        <System.ComponentModel.CategoryAttribute("General")>
        Public Property Amplitude() As Byte
            Get
                Return _Amplitude
            End Get
            Set(ByVal Value As Byte)
                SetParams(_SpeedControl, _BusSpeed, Value)
            End Set
        End Property

        <System.ComponentModel.CategoryAttribute("General")>
        Public ReadOnly Property BitPeriod() As Double
            Get
                Dim BR As Double
                ' Uses the 6000/48 constants whatever the serial, and adds 1 to _SpeedControl.
                ' Example: 11 gives 6000 / 60 = 100, LOW makes it 12.5, and the reciprocal
                ' returned is 0.08.
                BR = 6000 / (48 + (_SpeedControl + 1))  'formula used to create a speed control variable
                If _BusSpeed = BUS_SPEED.LOW Then BR = BR / 8
                BR = 1 / BR
                Return BR
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Sets() As SetCollection
            Get
                Return _SetCollection
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Sets(ByVal Index As Integer) As [Set]
            Get
                Return _SetCollection(Index)
            End Get
        End Property


        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ActiveSet() As [Set]
            Get
                Return _SetCollection.ActiveSet
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                ' The flag changes even when no run is active; it then matters only at the next
                ' LoadSets, which blanks rather than loads when the flag is False.
                _Enabled = Value

                If _HW.State = HW_STATE.TEST_RUNNING Then
                    If Value Then
                        LoadSets()
                    Else
                        BlankSets()
                    End If
                End If
            End Set
        End Property


#End Region


#Region "Construction/Destruction"

        Public Sub New(ByRef HW As HW, Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False)
            MyBase.New()
            MyBase._HW = HW
            MyBase._Name = Name
            MyBase._LabelCollection = New LabelCollection(Me, Refreshable)
            _SetCollection = New SetCollection(Me)
        End Sub

#End Region


#Region "Public_Methods"

        Public Function LoadSets() As Integer

            Dim e As System.Collections.IEnumerator
            Dim Err As Integer

            ' Returns 0 without doing anything when there is no active device, no active set, or
            ' this channel's Number is beyond the device's transmit channel count.
            If _HW.ActiveDevice Is Nothing OrElse _SetCollection.ActiveSet Is Nothing OrElse Number >= _HW.ActiveDevice.A429TxChannelCount Then Exit Function

            If Not _Enabled Then
                ' A disabled channel still has its sets blanked, but the BlankSets error code is
                ' not passed on.
                BlankSets()
                Exit Function
            End If

            e = _SetCollection.GetEnumerator
            ' Stops at the first set that reports a nonzero error, which leaves later sets
            ' unloaded and skips the force call.
            Do While e.MoveNext
                Err = CType(e.Current, [Set]).LoadSet
                If Err Then
                    Return Err
                End If
            Loop

            ' The active set's number is forced on the device only after every set has loaded; on
            ' success the function falls through and returns 0.
            Err = SOAR.WAF_A429TxForceSet(_HW.GetActiveHandle(False), Me.Number, _SetCollection.ActiveSet.Number)
            If Err Then
                Return Err
            End If
        End Function

        Public Function MakeActiveSet(ByVal Index As Integer) As Integer
            Dim Err As Integer
            ' An Index at or beyond Count is ignored and 0 is returned; a negative Index is not
            ' checked here.
            If Index < _SetCollection.Count Then
                Err = _SetCollection(Index).MakeActive
                If Err Then
                    Return Err
                End If
            End If
        End Function

        Public Function SetParams(ByVal SpeedControl As Integer, ByVal BusSpeed As BUS_SPEED, ByVal Amplitude As Byte) As Integer

            Dim Err As Integer
            Dim Params As New SOAR.AF_A429TxParams
            Dim e As System.Collections.IEnumerator
            Dim s As [Set]

            ' Amplitude is clamped before anything else, so 120 becomes 100 and 30 becomes 60,
            ' both in the device calls and in the stored field.
            If Amplitude > 100 Then Amplitude = 100
            If Amplitude < 60 Then Amplitude = 60

            ' Outside a test run nothing is sent and the values are simply stored below.
            If _HW.State = HW_STATE.TEST_RUNNING Then
                e = _SetCollection.GetEnumerator
                Do While e.MoveNext
                    s = CType(e.Current, [Set])
                    Params.interword_gap = s.InterwordGap
                    ' The device value is one below the stored SpeedControl.
                    Params.speed_control = SpeedControl - 1
                    Params.channel_speed = CType(BusSpeed, Byte)
                    ' Example: amplitude 100 gives (100 / 10) * 21.25 = 212.5, and 60 gives 127.5,
                    ' before conversion to the params field.
                    Params.output_amplitude = (Amplitude / 10) * 21.25
                    Params.minor_cycle_period = s.MinorCyclePeriod / _HW.ActiveDevice.A429_MCP_GRANULARITY
                    Params.set_flags = 0
                    Params.parity_control = Not s.HardwareControlledParity

                    Err = SOAR.WAF_A429TxSetParams(_HW.GetActiveHandle(False), Me.Number, s.Number, Params)
                    ' A failure returns before the stored fields change, but sets earlier in the
                    ' loop already hold the new parameters.
                    If Err Then
                        Return Err
                    End If
                Loop
            End If

            'only set these properties after the hardware set command in case the hadware call fails.
            _SpeedControl = SpeedControl
            _BusSpeed = BusSpeed
            _Amplitude = Amplitude

        End Function

        ''' <summary>
        ''' Resets the labels and the channel fields and replaces the SetCollection with an empty
        ''' one. Nothing is sent to the device and _Enabled keeps its value.
        ''' </summary>
        Public Overrides Sub Reinitialise()
            For Each l As Label In _LabelCollection
                l.Reinitialise()
            Next

            _Comment = ""
            _BusSpeed = BUS_SPEED.LOW
            _SpeedControl = 24
            _Amplitude = 10

            _SetCollection = New SetCollection(Me)
        End Sub

        Public Sub SaveValues()
            For Each s As [Set] In _SetCollection
                s.SaveValues()
            Next

        End Sub

        Public Sub RevertToSaveValues()
            For Each s As [Set] In _SetCollection
                s.RevertToSaveValues()
            Next
        End Sub

        Public Sub Park(ByVal State As PARK_STATE)
            Dim Err As Integer
            If _HW.State = HW_STATE.TEST_RUNNING Then
                Select Case State
                    Case PARK_STATE.NORMAL
                        Err = SOAR.WAF_A429TxOutputsReset(_HW.GetActiveHandle(False), Me.Number)
                    Case PARK_STATE.HIGH
                        Err = SOAR.WAF_A429TxSetOutput(_HW.GetActiveHandle(False), Me.Number, True)
                    Case PARK_STATE.LOW
                        Err = SOAR.WAF_A429TxSetOutput(_HW.GetActiveHandle(False), Me.Number, False)
                End Select
                ' _State follows the request only when the call returns 0; outside a test run no
                ' call is made and State is unchanged.
                If Err = 0 Then _State = State
            End If
        End Sub

        Public Sub Copy(ByVal Source As BaseChannel)
            Dim tx_source As TxChannel
            Dim s As [Set]
            Dim newset As [Set]
            Dim l As Label
            Dim ename As System.Collections.IEnumerator

            With Source
                _Name = .Name
                _Comment = .Comment
                ' Speed, amplitude, enabled and the sets are copied only from another TxChannel;
                ' any other BaseChannel contributes just its name, comment and labels.
                If TypeOf Source Is TxChannel Then
                    tx_source = CType(Source, TxChannel)
                    _BusSpeed = tx_source.BusSpeed
                    _SpeedControl = tx_source.SpeedControl
                    _Amplitude = tx_source.Amplitude
                    _BitPeriod = tx_source.BitPeriod
                    _Enabled = tx_source.Enabled
                    For Each s In tx_source.Sets
                        ' Each source set is appended as a new, unnamed set and copied into, so
                        ' sets already on this channel are kept.
                        newset = _SetCollection.Add("", 0)
                        newset.Copy(s)
                    Next
                End If
                ename = .Labels.GetEnumerator
                Do While ename.MoveNext
                    l = CType(ename.Current, Label)
                    ' Labels are matched by number: each source label's state is copied onto the
                    ' label this collection returns for the same number, rather than a new label
                    ' being added.
                    _LabelCollection(l.Number).Copy(l)
                Loop
            End With

        End Sub

        Public Overrides Function ToString() As String
            If _Name = "" Then
                ' Number is zero-based, so channel 0 shows as Tx Channel 1 when no name is set.
                Return "Tx Channel " & CStr(Number + 1)
            Else
                Return _Name
            End If
        End Function

        Public Overrides Sub Dispose()
            ' Only releases the set collection reference; labels are left alone.
            _SetCollection = Nothing
        End Sub

        Public Function BlankSets() As Integer
            Dim e As System.Collections.IEnumerator
            Dim Err As Integer

            ' Returns 0 when there is no active device or active set; otherwise blanks the sets in
            ' order and stops at the first nonzero error.
            If _HW.ActiveDevice Is Nothing Or _SetCollection.ActiveSet Is Nothing Then Exit Function

            e = _SetCollection.GetEnumerator
            Do While e.MoveNext
                Err = CType(e.Current, [Set]).BlankSet()
                If Err Then
                    Return Err
                End If
            Loop
        End Function

#End Region

#Region "XML Export/Import"
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

            Dim e As System.Collections.IEnumerator

            With xmlwr
                .WriteStartElement("channel")
                .WriteAttributeString("type", "1")
                .WriteAttributeString("flow", CStr(CHANNEL_FLOW.TX))
                .WriteAttributeString("name", _Name)
                .WriteAttributeString("filtered", CStr(_Filtered))
                ' Each optional element is written only when it differs from the field's initial
                ' value (LOW, 11, 100, True, 0, empty), so a default channel saves as attributes,
                ' labels and sets only.
                If Not _BusSpeed = _BusSpeed.LOW Then .WriteElementString("busspeed", CStr(_BusSpeed))
                If Not _SpeedControl = 11 Then .WriteElementString("speedcontrol", CStr(_SpeedControl))
                If Not _Amplitude = 100 Then .WriteElementString("amplitude", CStr(_Amplitude))
                If Not _Enabled Then .WriteElementString("enabled", _Enabled)
                If Not _ExtendedProperties = 0 Then .WriteElementString("extendedproperties", CStr(_ExtendedProperties))
                If Not _Comment = "" Then .WriteElementString("comment", _Comment)
                .WriteStartElement("labels")
                e = _LabelCollection.GetEnumerator
                Do While e.MoveNext
                    CType(e.Current, Label).SaveXML(xmlwr)
                Loop
                .WriteEndElement() 'labels
                .WriteStartElement("sets")
                e = _SetCollection.GetEnumerator
                Do While e.MoveNext
                    CType(e.Current, [Set]).SaveXML(xmlwr)
                Loop
                .WriteEndElement() 'sets
                .WriteEndElement() 'channel
            End With

        End Sub

        Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
            Dim lbl As String
            Dim s As [Set]

            With xmlrd
                _Name = .GetAttribute("name")
                If .GetAttribute("filtered") <> "" Then _Filtered = CType(xmlrd.GetAttribute("filtered"), Boolean)
                If Not xmlrd.IsEmptyElement And xmlrd.IsStartElement() Then
                    .Read()
                    ' Reads node by node until the reader reaches a node named channel, which is
                    ' the closing tag because the opening one was consumed above.
                    Do Until .LocalName = "channel"
                        Select Case .LocalName
                            Case "busspeed"
                                ' These three go through the property setters and so through
                                ' SetParams, which clamps amplitude and, during a run, sends
                                ' values to the device. Enabled and the remaining elements are
                                ' written straight to fields.
                                BusSpeed = CType(.ReadString, BUS_SPEED)
                            Case "speedcontrol"
                                SpeedControl = CType(.ReadString, Integer)
                            Case "amplitude"
                                Amplitude = CType(.ReadString, Byte)
                            Case "enabled"
                                _Enabled = CType(.ReadString, Boolean)
                            Case "extendedproperties"
                                _ExtendedProperties = CType(.ReadString, Integer)
                            Case "comment"
                                _Comment = xmlrd.ReadString
                            Case "labels"
                                If Not xmlrd.IsEmptyElement And xmlrd.IsStartElement() Then
                                    .Read()
                                    ' Each inner loop walks to its matching end tag. Each label
                                    ' element is routed by its number attribute to the existing
                                    ' label, which reads its own content.
                                    Do Until .LocalName = "labels"
                                        lbl = .LocalName
                                        Select Case lbl
                                            Case "label"
                                                _LabelCollection(CInt(.GetAttribute("number"))).LoadXML(xmlrd)
                                        End Select
                                        .Read()
                                    Loop
                                End If
                            Case "sets"
                                If Not xmlrd.IsEmptyElement And xmlrd.IsStartElement() Then
                                    .Read()
                                    Do Until .LocalName = "sets"
                                        lbl = .LocalName
                                        Select Case lbl
                                            Case "set"
                                                ' Sets are appended under the saved name and filled
                                                ' by Set.LoadXML, so loading into a channel that
                                                ' already has sets adds to them.
                                                s = _SetCollection.Add(.GetAttribute("name"), 0)
                                                s.LoadXML(xmlrd)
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

#End Region

    End Class

End Namespace
