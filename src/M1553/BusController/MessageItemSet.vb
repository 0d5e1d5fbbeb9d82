Imports System.ComponentModel
Imports DorbeRen.HW_DLLS
Imports DorbeRen.HW_DLLS.SOAR

Namespace M1553.BusController
    ''' <summary>
    ''' Provides a collection of sets that are configured to generate 1553 bus data.
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    Public Class SetCollection
        Implements System.Collections.IEnumerable

        Friend _Channel As Channel
        ''' <summary>
        ''' _LastActiveSet is the Number of the set whose data still sits in slot _CurrentHWSet, or
        ''' -1 when there is none. LoadSet uses it to skip reloading when switching straight back to
        ''' that set.
        ''' </summary>
        Friend _LastActiveSet As Integer = -1
        ''' <summary>
        ''' _CurrentHWSet is the hardware slot, 0 or 1, that the next MakeActive loads into. The
        ''' other slot holds the set that is running.
        ''' </summary>
        Friend _CurrentHWSet As Integer = 0

        Private _Sets As New ArrayList()

        ''' <summary>
        ''' The selected set.
        ''' </summary>
        ''' 
        ''' <value>
        ''' The selected set in the collection.
        ''' </value>
        ''' 
        ''' <remarks>
        ''' You should use the values of <see cref="SetCollection.Count"/> to determine the number of values in the collection.
        ''' </remarks>

        Default Public ReadOnly Property [Set](ByVal Index As Integer) As [Set]
            Get
                ' An out-of-range Index returns Nothing rather than throwing. MakeActiveSet relies
                ' on this to report -1.
                Try
                    [Set] = _Sets.Item(Index)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns a reference to the set which is currently active in the bus controller.
        ''' </summary>
        ''' 
        ''' <value>The active BC set.</value>
        ''' 
        ''' <remarks>
        ''' Guaranteed to return a value if a test is running.
        ''' </remarks>

        Public ReadOnly Property ActiveSet() As [Set]
            Get
                For Each m_set As [Set] In _Sets
                    If m_set.Active Then
                        Return m_set
                    End If
                Next

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the number of sets in the collection.
        ''' </summary>
        ''' 
        ''' <value>The number of sets in the collection.</value>
        ''' 
        ''' <remarks></remarks>

        Public ReadOnly Property Count() As Integer
            Get
                Count = _Sets.Count
            End Get
        End Property

        Public Sub New(ByRef Channel As Channel)
            _Channel = Channel
        End Sub

        ''' <summary>
        ''' Creates a new 1553 bus controller set with the specified parameters.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Function Add(Optional ByVal Name As String = "",
         Optional ByVal MinorCycleCount As Integer = 0) As [Set]

            Dim m_set As New [Set](_Channel, Name, MinorCycleCount)

            _Sets.Add(m_set)
            Add = m_set
        End Function

        ''' <summary>
        ''' Removes the specified set from the bus controller setup.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Sub Remove(ByRef [Set] As [Set])
            _Sets.Remove([Set])
        End Sub

        ''' <summary>
        ''' Removes the nth (=index) from the bus controller setup.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Sub Remove(ByVal Index As Integer)
            _Sets.RemoveAt(Index)
        End Sub

        Protected Class SetEnumerator
            Implements System.Collections.IEnumerator

            Private _Pos As Integer = -1
            Private _Sets As SetCollection

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Current = _Sets(_Pos)
                End Get
            End Property

            Public Sub New(ByVal Sets As SetCollection)
                _Sets = Sets
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Count is read on every MoveNext, so enumeration follows the live list of sets
                ' rather than a snapshot.
                If _Pos < _Sets.Count - 1 Then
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

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New SetEnumerator(Me)
        End Function

        ''' <summary>
        ''' Removes all entries from the 1553 bus controller message item collection.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Sub Clear()
            ' Restores the start-up tracking values: no set held in a slot, and the next load goes
            ' into slot 0.
            _Sets = New ArrayList()

            _LastActiveSet = -1
            _CurrentHWSet = 0
        End Sub

        ''' <summary>
        ''' Sets the value of the active set based on index in collection.
        ''' </summary>
        ''' 
        ''' <param name="Index">the value of the index, starting from 0; Can be passed direct or BC.Set.Count.</param>
        ''' <returns>Function returns 0 if successful, 
        '''          Zenrilin_Data.HW_DLLS.WAF_Error code otherwise, 
        '''         -1 if Index is out of range.</returns>
        '''          
        ''' <remarks></remarks>
        Public Function MakeActiveSet(ByVal Index As Integer) As Integer
            Dim err As Integer

            ' The indexer returns Nothing for an out-of-range Index, which is reported as -1. On
            ' success the function ends without Return and so yields 0.
            Dim BCSet As [Set] = Me.[Set](Index)

            If BCSet IsNot Nothing Then
                err = BCSet.MakeActive()

                If err <> 0 Then
                    Return err
                End If

            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Returns the 1553 bus configuration set corresponding to the information contained within the object pointer.
        ''' </summary>
        ''' 
        ''' <param name="se">A reference to the 1553 bus configuration set to be identified.</param>
        ''' 
        ''' <returns>The index of the object pointer within the bus controller setup.</returns>
        ''' 
        ''' <remarks></remarks>

        Function IndexOf(ByRef se As [Set]) As Integer
            ' Returns -1 when the set is not in the collection, which is what Number reports for a
            ' removed set.
            Return _Sets.IndexOf(se)
        End Function
    End Class

    '''--------------------------------------------------------------------------------
    '''Set definition 
    '''
    '''   The set definition allows the creation of pre-configured message sets that can
    '''   be activated during a running test. The sets are designed to support the alteration
    '''   of the 1553 bus data designed to be transmitted, by allowing you to swap in
    '''   and out pre-configured sets at runtime, without needing to reload new sets
    '''   for every change.
    '''
    '''-----
    ''' 
    ''' BC.Sets               -- A new Bus Controller parameter
    ''' BC.Sets.Add(Name)     -- Adds a 1553 Bus Controller set
    ''' BC.Sets.Remove(Index) -- Removes a 1553 set
    ''' BC.Sets(Index)        -- Returns the specified set
    '''
    '''   The Set class has a number of properties;
    '''
    '''       Number         -- This is the read only unique identifier for the 
    '''                         set as defined within the Sets collection. 
    ''' 
    '''       Name           -- The name is how the user identifies the set. This 
    '''                         is used internally in the GUI software, and can be 
    '''                         used to identify which set is running in SM mode.
    '''
    '''       Active         -- Indicates if this is the active set. Note that 
    '''                         only one set can be active at any one time.
    '''
    '''       Comment        -- An optional user stored value. 
    '''
    '''       MinorCyclePeriod-- Long term storage value; the period of a Minor
    '''                         Cycle in the major cycle.
    '''       IntermessageGap -- Long term storage value; the IMG used for this set
    ''' --------------------------------------------------------------------------------

    ''' <summary>
    ''' Provides a method to change the parameters within a 1553 bus schedule while in SM / RT Records mode. 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>

    Public Class [Set]
        Implements ISet

        Private _HW As HW

        Friend _Channel As Channel

        Private _Name As String
        Private _Active As Boolean = False
        Private _MinorCyclePeriod As Integer = 20
        Private _IntermessageGap As Integer = 25

        Private _MinorCycleCollection As MinorCycleCollection
        Private _TransmitItemCollection As TransmitItemCollection

        Private _Comment As String

        Friend _Reference As Integer = 0

        Private _SavedMinorCyclePeriod As Integer
        Private _SavedIntermessageGap As Integer

        ''' <summary>
        ''' Returns a reference to the 1553 BC hardware.
        ''' </summary>
        ''' 
        ''' <value>
        ''' A reference to the 1553 BC hardware object.
        ''' </value>
        ''' 
        ''' <remarks></remarks>

        Public ReadOnly Property HW As HW
            Get
                Return _HW
            End Get
        End Property

        ''' <summary>
        ''' Gets the unique integer value associated with a 1553 bus schedule parameter set.
        ''' </summary>
        ''' 
        ''' <value>
        ''' An integer value that uniquely identifies a 1553 bus schedule parameter set.
        ''' </value>
        ''' 
        ''' <remarks></remarks>

        <CategoryAttribute("Set")>
        Public ReadOnly Property Number() As Integer Implements ISet.Number
            Get
                ' Number is the set's current position in the collection. It shifts when an
                ' earlier set is removed and becomes -1 once this set is removed. ToString,
                ' XMLRepresentation and the _LastActiveSet checks all depend on it.
                Return _Channel.BusController.Sets.IndexOf(Me)
            End Get
        End Property

        ''' <summary>
        ''' The identifying name that distinguishes one 1553 bus schedule set from another.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        <CategoryAttribute("General")>
        Public Property Name() As String Implements ISet.Name
            Get
                Name = _Name
            End Get

            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' The comment associated with a 1553 bus configuration set.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        <CategoryAttribute("General")>
        Public Property Comment() As String Implements ISet.Comment
            Get
                Comment = _Comment
            End Get

            Set(ByVal Value As String)
                _Comment = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns whether the selected set is active or not.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        <CategoryAttribute("Set")>
        Public ReadOnly Property Active() As Boolean Implements ISet.Active
            Get
                Active = _Active
            End Get
        End Property

        ''' <summary>
        ''' The minor cycle period associated with a 1553 bus configuration set.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        <CategoryAttribute("Set")>
        Public Property MinorCyclePeriod() As Integer
            Get
                MinorCyclePeriod = _MinorCyclePeriod
            End Get

            Set(ByVal Value As Integer)
                SetParams(Value, _IntermessageGap)
            End Set
        End Property

        ''' <summary>
        ''' The IMG period associated with a 1553 bus configuration set.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        <CategoryAttribute("Set")>
        Public Property IntermessageGap() As Integer
            Get
                IntermessageGap = _IntermessageGap
            End Get
            Set(ByVal Value As Integer)
                SetParams(_MinorCyclePeriod, Value)
            End Set
        End Property

        ''' <summary>
        ''' A collection of the minor cycles associated with the major cycle within a 1553 bus configuration set.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        <Browsable(False)>
        Public ReadOnly Property MinorCycles() As MinorCycleCollection
            Get
                Return _MinorCycleCollection
            End Get
        End Property

        ''' <summary>
        ''' Returns the nth (=index) selected minor cycle within a 1553 bus configuration set.
        ''' </summary>
        ''' 
        ''' <param name="Index">The identifying index of the minor cycle to be returned (zero-referenced).</param>
        ''' <remarks>The valueof index can be obtained from a valid Set's item.Count value.</remarks>

        <Browsable(False)>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As MinorCycle
            Get
                Return _MinorCycleCollection(Index)
            End Get
        End Property


        ''' <summary>
        ''' A collection of the transmit items within the major cycle associated with a 1553 bus configuration set.
        ''' </summary>
        ''' 

        <Browsable(False)>
        Public ReadOnly Property TransmitItems() As TransmitItemCollection
            Get
                Return _TransmitItemCollection
            End Get
        End Property

        ''' <summary>
        ''' The channel to which this 1553 bus configuration set belongs.
        ''' </summary>
        ''' 

        <Browsable(False)>
        Public ReadOnly Property Channel() As Channel
            Get
                Return _Channel
            End Get
        End Property

        ''' <summary>
        ''' The type of the bus used by the bus controller within a specified channel of a 1553 hardware device.
        ''' </summary>
        ''' 
        Public ReadOnly Property BusType As BUS_TYPE Implements ISet.BusType
            Get
                Return BUS_TYPE.M1553
            End Get
        End Property

        ''' <summary>
        ''' Three comma-separated integers, the last being Number, so the text changes whenever the
        ''' set's position in the collection changes.
        ''' </summary>
        Friend ReadOnly Property XMLRepresentation As String Implements ISet.XMLRepresentation

            Get
                Return CStr(0) & "," & CStr(_Channel.Number) & "," & CStr(Me.Number)
            End Get
        End Property

        ''' <summary>
        ''' Creates a new bus controller message set with default parameters.
        ''' </summary>
        ''' 
        ''' Arguments
        ''' 
        ''' Name = A name to associate with this Set
        ''' MinorCycleCount = The number of minor cycles associated with this set.
        ''' (optional)
        ''' 
        ''' <remarks></remarks>

        Public Sub New(ByRef Channel As Channel,
         Optional ByVal Name As String = "",
         Optional ByVal MinorCycleCount As Integer = 0)

            _Channel = Channel
            _HW = _Channel._HW

            _Name = Name

            _MinorCycleCollection = New MinorCycleCollection(Me, MinorCycleCount)
            _TransmitItemCollection = New TransmitItemCollection(Me)

            ' Activate the first set created by default
            If _Channel.BusController.Sets.Count = 0 Then
                ' SetCollection.Add constructs the set before putting it in the list, so Count is
                ' 0 only while the first set is built. That set becomes active without any call
                ' from the caller.
                MakeActive()
            End If
        End Sub

        ''' <summary>
        ''' Selects the 1553 bus controller message set as an active configuration.
        ''' </summary>
        ''' 
        ''' <returns>The function returns the value of the WAF_Error generated by configuring the device to use the selected 1553 bus controller message set.</returns>
        ''' 
        ''' <remarks>For this function to succeed, the 1553 bus device must be open.</remarks>

        Public Function MakeActive() As Integer Implements ISet.MakeActive
            Dim OldHWSet As Integer
            Dim err As Integer

            ' The hardware is touched only while a test runs on a channel that allows bus control.
            ' Otherwise only the Active flags change. On any hardware error the function returns
            ' before the flags change, so the previously active set stays marked active.
            If _Channel.AllowBusControl And _HW.State = HW_STATE.TEST_RUNNING Then
                OldHWSet = _Channel.BusController.Sets._CurrentHWSet

                ' The set is loaded into the idle slot before WAF_1553BCSet is called with that
                ' same slot. If loading fails, the switch is never requested.
                err = LoadSet()
                If err Then Return err

                err = SOAR.WAF_1553BCSet(_HW.GetActiveHandle(True), _
                             _Channel.Number, _
                             OldHWSet)

                ' The slot index is flipped only after a successful switch. Math.Abs(OldHWSet - 1)
                ' maps 0 to 1 and 1 to 0, so the next load goes into the slot that was running
                ' until now.
                If err Then
                    Return err
                Else

                    ' Everything succeeded - toggle the current set index
                    _Channel.BusController.Sets._CurrentHWSet = Math.Abs(OldHWSet - 1)

                    ' If no active set, set to -1, else active set
                    If _Channel.BusController.ActiveSet Is Nothing Then
                        _Channel.BusController.Sets._LastActiveSet = -1
                    Else
                        ' The Active flags have not moved yet, so ActiveSet is still the set that
                        ' was running before this call. Its Number is recorded because its data
                        ' now sits in slot _CurrentHWSet.
                        _Channel.BusController.Sets._LastActiveSet = _Channel.BusController.ActiveSet.Number
                    End If
                End If
            End If

            ' Exactly one set is left marked active: every flag is cleared, then this one is set.
            ' Reaching the end without Return gives the Integer result 0, which callers read as
            ' success.
            Dim [Set] As [Set]
            For Each [Set] In _Channel.BusController.Sets
                [Set]._Active = False
            Next

            _Active = True
        End Function

        ''' <summary>
        ''' Sets the value of a data item within the specified transmit item.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Function SetValue(ByVal TI As TransmitItem,
         ByVal Index As Integer, _
         ByVal DataItem As DataItem,
         ByVal Value As String,
         ByVal Parity As PARITY) As Integer

            If TI IsNot Nothing Then
                SetValue = TI.SetValue(Index, DataItem, Value, Parity)
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Sets the raw value of a data word within the specified transmit item.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Function SetValue(ByVal TI As TransmitItem, 
         ByVal Index As Integer,
         ByVal RawValue As Integer, 
         ByVal Parity As PARITY) As Integer

            If TI IsNot Nothing Then
                SetValue = TI.SetValue(Index, RawValue, Parity)
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' The function returns the value of the WAF_Error generated by setting the values Minor Cycle Period And Intermessage Gap hdware parameters.
        ''' </summary>
        ''' 
        ''' <param name="MinorCyclePeriod">the value of the minor cycle period in the 1553 BC SM or RT record mode.</param>
        ''' <param name="IntermessageGap">the value of the integermessage gap period in the 1553 BC SM or RT record mode.</param>
        ''' 
        ''' <returns>The function returns the value of the WAF_Error generated by setting the values Minor Cycle Period And Intermessage Gap hdware parameters.</returns>
        ''' 
        ''' <remarks></remarks>

        Public Function SetParams(ByVal MinorCyclePeriod As Integer, ByVal IntermessageGap As Integer) As Integer

            Dim Set_To_Update As Integer
            Dim params As AF_1553BCParams = Nothing

            ' While a test runs, only sets held in a hardware slot are written. The active set is
            ' in the slot last switched to, Abs(_CurrentHWSet - 1), and the previously active set
            ' is in _CurrentHWSet. For example, after a switch that left _CurrentHWSet at 0, the
            ' active set is in slot 1.
            If _Channel.AllowBusControl And _HW.State = HW_STATE.TEST_RUNNING Then
                If _Active Then
                    Set_To_Update = Math.Abs(_Channel.BusController.Sets._CurrentHWSet - 1)
                ElseIf Number = _Channel.BusController.Sets._LastActiveSet Then
                    Set_To_Update = _Channel.BusController.Sets._CurrentHWSet
                Else
                    ' No hardware slot holds this set, so only the stored values change
                    _IntermessageGap = IntermessageGap
                    _MinorCyclePeriod = MinorCyclePeriod
                    GoTo endsub
                End If

                ' Convert.ToUInt16 throws OverflowException for a gap outside 0 to 65535, and
                ' Convert.ToUInt32 throws for a negative period. These conversions happen only on
                ' this hardware path.
                params.img = System.Convert.ToUInt16(IntermessageGap)
                params.minor_cycle_period = System.Convert.ToUInt32(MinorCyclePeriod)
                Dim err = SOAR.WAF_1553BCSetParams(_HW.GetActiveHandle(False), _Channel.Number, Set_To_Update, params)
                If err Then Return err
            End If

            ' Reached only when the hardware was not involved or was written without error, so on
            ' a device error the stored values are left as they were. Success ends with a result
            ' of 0. The MinorCyclePeriod and IntermessageGap setters discard this result.
            _IntermessageGap = IntermessageGap
            _MinorCyclePeriod = MinorCyclePeriod
endsub:
        End Function

        ''' <summary>
        ''' Stores the current values of the bus configuration set, MinorCyclePeriod And IntermessageGap, permitting them to be reset via <see cref="Set.RevertToSaveValues"/>.
        ''' </summary>
        ''' 
        ''' <see cref="Set.RevertToSaveValues"/>
        ''' 
        ''' <remarks></remarks>

        Public Sub SaveValues() Implements ISet.SaveValues
            ' Before the first SaveValues the saved fields hold 0, so RevertToSaveValues would set
            ' both the period and the gap to 0.
            _SavedMinorCyclePeriod = _MinorCyclePeriod
            _SavedIntermessageGap = _IntermessageGap

            For Each TI As TransmitItem In _TransmitItemCollection
                TI.SaveValue()
            Next
        End Sub

        ''' <summary>
        ''' Revert to  the saved bus configuration set values for MinorCyclePeriod and IntermessageGap change per <see cref="Set.SaveValues"/>.
        ''' </summary>
        ''' 
        ''' <see cref="Set.SaveValues"/>
        ''' 
        ''' <remarks></remarks>

        Public Sub RevertToSaveValues() Implements ISet.RevertToSaveValues
            ' Goes through SetParams so that, during a test, the restored period and gap are also
            ' written to the hardware slot holding this set.
            SetParams(_SavedMinorCyclePeriod, _SavedIntermessageGap)

            For Each TI As TransmitItem In _TransmitItemCollection
                TI.RevertToSaveValue()
            Next
        End Sub

        ''' <summary>
        ''' Delete the current instance of the BC Set from a bus controller setup and configuration.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Sub Delete() Implements ISet.Delete

            Dim m_number As Integer = Number

            ' Remove from parent collection
            _Channel.BusController.Sets.Remove(Me)

            ' Keep _LastActiveSet pointing at the same set after the positions shift
            If m_number = _Channel.BusController.Sets._LastActiveSet Then
                _Channel.BusController.Sets._LastActiveSet = -1
            ElseIf m_number >= 0 And m_number < _Channel.BusController.Sets._LastActiveSet Then
                _Channel.BusController.Sets._LastActiveSet -= 1
            End If

            ' If removed set was an active set (it should be immediatly before 
            '   deletion unless a "glide" between two active sets has been
            '   initiated), then make the first one in the list active, if any
            '   are created at all
            If _Active And _Channel.BusController.Sets.Count > 0 Then
                ' The set has already been removed, so Count counts only the remaining sets and
                ' index 0 is never this set.
                _Channel.BusController(0).MakeActive()
            End If
        End Sub

        ''' <summary>
        ''' Copies the parameters within a source bus schedule set into the current set.
        ''' </summary>
        ''' 
        ''' <param name="Source">Identifying reference to the bus schedule set to be used as a source.</param>
        ''' 
        ''' <remarks></remarks>

        Public Sub Copy(ByVal Source As [Set])

            ' Minor cycles from the source are appended after any this set already has, and
            ' transmit items are not copied. The name is copied too, so two sets can end up with
            ' the same name.
            With Source
                _Name = .Name
                _MinorCyclePeriod = .MinorCyclePeriod
                _IntermessageGap = .IntermessageGap
                _Comment = .Comment

                For Each MC As MinorCycle In Source.MinorCycles
                    Dim newmc As MinorCycle = _MinorCycleCollection.Add("")
                    newmc.Copy(MC)
                Next
            End With
        End Sub

        ''' <summary>
        ''' Allows any unused message items to be removed from the bus schedule.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Sub PurgeTransmitItems()
            ' Unused items are gathered first and deleted afterwards, so the transmit item
            ' collection is not changed while it is being walked. An item counts as used when any
            ' sequence item in any minor cycle refers to that same object.
            Dim UnusedItems As New ArrayList()

            'Collect items not in minor cycles
            For Each TI As TransmitItem In _TransmitItemCollection
                Dim okay = False

                For Each MC As MinorCycle In _MinorCycleCollection
                    For Each SI As SequenceItem In MC.SequenceItems
                        If SI.TransmitItem Is TI Then
                            okay = True

                            Exit For
                        End If
                    Next

                    If okay Then
                        Exit For
                    End If
                Next

                If Not okay Then
                    UnusedItems.Add(TI)
                End If
            Next

            'Delete those not used
            For n As Integer = 0 To UnusedItems.Count - 1
                UnusedItems.Item(n).Delete()
            Next
        End Sub

        ''' <summary>
        ''' Returns details of the bus controller set.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Overrides Function ToString() As String
            ' Unnamed sets are shown one-based, so Number 0 appears as "Set 1".
            If _Name = "" Then
                Return "Set " & CStr(Me.Number + 1)
            Else
                Return _Name
            End If
        End Function

        ''' <summary>
        ''' Loads the parameters, messages and schedule of the set into the hardware.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Friend Function LoadSet() As Integer
            Dim cw As AF_1553CommandWord
            Dim dw As AF_1553DataWord
            Dim data As AF_1553DataWord() = New AF_1553DataWord(31) {}
            Dim bcdata As AF_1553BCMsg
            Dim err As Integer
            Dim Handle As AF_HANDLE
            Dim Index As Integer
            Dim pd_param As DataWord
            Handle = _HW.GetActiveHandle(False)
            ' Every load targets slot _CurrentHWSet.
            Index = _Channel.BusController.Sets._CurrentHWSet

            Dim bcparams As AF_1553BCParams = Nothing

            'Check
            If _Channel.BusController.Sets._LastActiveSet = Me.Number Then
                ' _LastActiveSet names the set already held in slot _CurrentHWSet, so loading this
                ' set again is skipped.
                Return 0
            End If

            ' Set defaults
            bcparams.img = System.Convert.ToUInt16(_IntermessageGap)
            bcparams.minor_cycle_period = System.Convert.ToUInt32(_MinorCyclePeriod)

            err = SOAR.WAF_1553BCSetParams(Handle, _Channel.Number, Index, bcparams)

            If err Then
                Return err
            End If

            ' Clear all old messages
            err = SOAR.WAF_1553BCClearMessages(Handle, _Channel.Number, Index)
            If err Then
                Return err
            End If

            ' Now send all new messages - note no checking is done on times (e.g.
            '  total time of minor cycles is allowed to exceed major cycle time)

            If _TransmitItemCollection.Count = 0 Then
                ' A set with no transmit items still begins and ends a sequence. This gives the
                ' slot an empty schedule after its old messages were cleared.
                err = SOAR.WAF_1553BCSequenceBegin(Handle, _Channel.Number, Index)

                If err Then
                    Return err
                End If

                err = SOAR.WAF_1553BCSequenceEnd(Handle, _Channel.Number)

                If err Then
                    Return err
                End If

                Return 0
            End If

            For Each TI As TransmitItem In _TransmitItemCollection
                bcdata.words = System.Convert.ToUInt32(TI.DataWords.Count())

                'See if RT-RT
                If TI.Destination Is Nothing Or TI.Source Is Nothing Then
                    bcdata.rt2rt = False
                Else
                    bcdata.rt2rt = True
                End If

                'Configure Destination and Source commandwords
                'If neither then RT to RT
                If Not TI.Destination Is Nothing Then
                    ' Destination is the receiving terminal, with txrx False, and goes in cw1. For
                    ' RT-to-RT the Source's transmit command goes in cw2; otherwise the Source
                    ' command alone becomes cw1.
                    cw.rt = TI.Destination.RT.Number
                    cw.subaddress = TI.Destination.SubAddress
                    cw.txrx = False

                    If TypeOf (TI.Destination) Is ModeMessage Then
                        ' For a mode message the word count field carries the mode code, as 1553
                        ' defines. Every destination mode code except SYNCHRONISE_WITH_DATA is
                        ' sent with the transmit bit set.
                        cw.dataword_count = CInt(CType(TI.Destination, ModeMessage).ModeCode)

                        If CType(TI.Destination, ModeMessage).ModeCode <> MODE_CODES.SYNCHRONISE_WITH_DATA Then
                            cw.txrx = True
                        End If

                    Else
                        cw.dataword_count = TI.WordCount
                    End If

                    bcdata.cw1 = cw
                End If

                If Not TI.Source Is Nothing Then
                    cw.rt = TI.Source.RT.Number
                    cw.subaddress = TI.Source.SubAddress

                    If TypeOf (TI.Source) Is ModeMessage Then
                        cw.dataword_count = CInt(CType(TI.Source, ModeMessage).ModeCode)
                    Else
                        cw.dataword_count = TI.WordCount
                    End If

                    cw.txrx = True

                    If Not TI.Destination Is Nothing Then
                        bcdata.cw2 = cw
                    Else
                        bcdata.cw1 = cw
                    End If
                End If

                If TI.Parity = PARITY.BAD Then
                    ' The message-level parity choice is applied to both command words, even when
                    ' cw2 is unused.
                    bcdata.cw1.status = System.Convert.ToUInt16(8)
                    bcdata.cw2.status = System.Convert.ToUInt16(8)
                Else
                    bcdata.cw1.status = System.Convert.ToUInt16(0)
                    bcdata.cw2.status = System.Convert.ToUInt16(0)
                End If

                'SetDataWord values
                If TI.DataWords.Count() > 0 Then

                    ' All 32 data word slots, the 1553 maximum, are filled, and slots at or beyond
                    ' TI.DataWords.Count are zeroed. For example, a 3-word message takes slots 0
                    ' to 2 from TI(0) to TI(2) and zeroes slots 3 to 31, while bcdata.words stays
                    ' 3.
                    For I As Integer = 0 To 31

                        If (I >= TI.DataWords.Count()) Then
                            dw.status = 0
                            dw.word = System.Convert.ToUInt16(0)
                        Else
                            pd_param = TI(I)

                            If pd_param.Parity = PARITY.BAD Then
                                dw.status = 8
                            Else
                                dw.status = 0
                            End If

                            dw.word = pd_param._Raw
                        End If

                        data(I) = dw
                    Next

                    ' The structure has one field per data word, so the array is copied across
                    ' field by field.
                    bcdata.dataword0 = data(0)
                    bcdata.dataword1 = data(1)
                    bcdata.dataword2 = data(2)
                    bcdata.dataword3 = data(3)
                    bcdata.dataword4 = data(4)
                    bcdata.dataword5 = data(5)
                    bcdata.dataword6 = data(6)
                    bcdata.dataword7 = data(7)
                    bcdata.dataword8 = data(8)
                    bcdata.dataword9 = data(9)
                    bcdata.dataword10 = data(10)
                    bcdata.dataword11 = data(11)
                    bcdata.dataword12 = data(12)
                    bcdata.dataword13 = data(13)
                    bcdata.dataword14 = data(14)
                    bcdata.dataword15 = data(15)
                    bcdata.dataword16 = data(16)
                    bcdata.dataword17 = data(17)
                    bcdata.dataword18 = data(18)
                    bcdata.dataword19 = data(19)
                    bcdata.dataword20 = data(20)
                    bcdata.dataword21 = data(21)
                    bcdata.dataword22 = data(22)
                    bcdata.dataword23 = data(23)
                    bcdata.dataword24 = data(24)
                    bcdata.dataword25 = data(25)
                    bcdata.dataword26 = data(26)
                    bcdata.dataword27 = data(27)
                    bcdata.dataword28 = data(28)
                    bcdata.dataword29 = data(29)
                    bcdata.dataword30 = data(30)
                    bcdata.dataword31 = data(31)

                End If

                err = SOAR.WAF_1553BCCreateMessage(Handle, _Channel.Number, Index, bcdata, TI._Reference)

                If err <> 0 Then
                    ' A failed create leaves the slot partly loaded. MakeActive then does not flip
                    ' _CurrentHWSet, so the next attempt loads the same slot again.
                    LoadSet = err

                    Exit Function
                End If
            Next

            ' All messages are created before the sequence is built, because WAF_1553BCSequenceAdd
            ' refers to each message by the TI._Reference passed to WAF_1553BCCreateMessage.
            err = SOAR.WAF_1553BCSequenceBegin(Handle, _Channel.Number, Index)

            If err Then
                Return err
            End If

            For Each MC As MinorCycle In _MinorCycleCollection
                For Each SI As SequenceItem In MC.SequenceItems

                    If SI.TransmitItem IsNot Nothing Then
                        ' Sequence items with no transmit item, or not marked TransmitValid, are
                        ' left out of the schedule.
                        If SI.TransmitValid Then
                            err = SOAR.WAF_1553BCSequenceAdd(Handle, _Channel.Number, SI.TransmitItem._Reference, SI.Bus)

                            If err Then
                                LoadSet = err

                                GoTo ExitSub
                            End If
                        End If
                    End If
                Next

                ' Each minor cycle is closed even when it has no messages, so the hardware keeps
                ' one minor cycle per MinorCycle.
                err = SOAR.WAF_1553BCSequenceEndMinor(Handle, _Channel.Number)

                If err Then
                    LoadSet = err

                    GoTo ExitSub
                End If
            Next

            err = SOAR.WAF_1553BCSequenceEnd(Handle, _Channel.Number)

            If err Then
                Return err
            End If

ExitSub:
        End Function

        Friend Sub SaveXML(ByRef xmlwr As Xml.XmlTextWriter)
            With xmlwr
                'Set
                .WriteStartElement("set")
                .WriteAttributeString("name", _Name)

                If _Active Then
                    .WriteElementString("active", CStr(_Active))
                End If

                ' 20 and 25 are the field defaults. They are omitted here, and LoadXML keeps the
                ' defaults when the element is absent, so both places must change together. The
                ' active element is written only when the set is active.
                If _MinorCyclePeriod <> 20 Then
                    .WriteElementString("minorcycleperiod", CStr(_MinorCyclePeriod))
                End If

                If _IntermessageGap <> 25 Then
                    .WriteElementString("intermessagegap", CStr(_IntermessageGap))
                End If

                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If

                'TransmitItems
                .WriteStartElement("transmititems")

                For Each TI As TransmitItem In _TransmitItemCollection
                    TI.SaveXML(xmlwr)
                Next

                .WriteEndElement()

                'MinorCycles
                .WriteStartElement("minorcycles")

                For Each MC As MinorCycle In _MinorCycleCollection
                    MC.SaveXML(xmlwr)
                Next
                .WriteEndElement()

                .WriteEndElement()
            End With
        End Sub

        Friend Sub LoadXML(ByRef xmlrd As Xml.XmlTextReader)
            With xmlrd
                _Name = .GetAttribute("name")

                If Not .IsEmptyElement And .IsStartElement Then
                    .Read()

                    ' The reader starts on the set start element. The loop stops at the first node
                    ' whose LocalName is "set", which is the closing element as long as no child
                    ' element is named set.
                    While Not (.LocalName = "set")
                        Select Case .LocalName
                            Case "active"
                                ' In files written by SaveXML, active comes before transmititems
                                ' and minorcycles, so this MakeActive runs before the set's
                                ' contents are read. The call after the loop repeats it once the
                                ' set is complete.
                                If CBool(.ReadString()) Then
                                    MakeActive()
                                End If

                            Case "minorcycleperiod"
                                _MinorCyclePeriod = CInt(.ReadString())

                            Case "intermessagegap"
                                _IntermessageGap = CInt(.ReadString())

                            Case "comment"
                                _Comment = .ReadString()

                            Case "minorcycles"
                                If Not .IsEmptyElement And .IsStartElement Then
                                    .Read()


                                    ' Each nested list is read until its own end element. Child
                                    ' elements with other names are passed over by the Select.
                                    While Not (.LocalName = "minorcycles")
                                        Select Case .LocalName
                                            Case "minorcycle"
                                                Dim mc As MinorCycle = _MinorCycleCollection.Add(.GetAttribute("name"))
                                                mc.LoadXML(xmlrd)
                                        End Select

                                        .Read()
                                    End While
                                End If

                            Case "transmititems"
                                If Not .IsEmptyElement And .IsStartElement Then
                                    .Read()

                                    While Not (.LocalName = "transmititems")
                                        Select Case .LocalName
                                            Case "transmititem"
                                                ' Each transmit item is created with this set as
                                                ' owner and is added to the collection only after
                                                ' its own LoadXML returns.
                                                Dim ti As New TransmitItem(Me)
                                                ti.LoadXML(xmlrd)
                                                _TransmitItemCollection.Add(ti)
                                        End Select

                                        .Read()
                                    End While
                                End If

                        End Select

                        .Read()
                    End While
                End If
            End With

            If _Active Then
                MakeActive()
            End If
        End Sub
    End Class

End Namespace
