' Models one A429 transmit set on a TxChannel, holding its timing and parity settings, its minor
' cycles of sequence items and its pool of transmit items, and pushes them to the hardware through
' the SOAR calls. Every parameter change goes through SetParams, which touches the hardware only
' while a test is running and stores the new values only when no test runs or the hardware accepts
' them. LoadSet first purges transmit items no minor cycle refers to, then sends the parameters,
' then the word table indexed by each item's Number, then the sequence built minor cycle by minor
' cycle between a begin and an end call. Sequence items hold their transmit item by reference, and
' SaveXML stores that reference as the item's index. SaveValues and RevertToSaveValues take and
' restore a snapshot of the settings and of each transmit item's value.
Imports System.Xml, DorbeRen.HW, DorbeRen.A429.DATA_TYPE_INFO
Imports DorbeRen.Device
Imports DorbeRen.HW_DLLS

Namespace A429
#Region "ZEUS LABEL COLLECTION"
''' <summary>
''' Bracketed because Set is a Visual Basic keyword; the set is reached through ISet as well as
''' directly.
''' </summary>
Public Class [Set]
    Implements ISet

    ''' <summary>
    ''' Owning channel; the set's position in its Sets list is the set number the hardware calls
    ''' use.
    ''' </summary>
    Friend _TxChannel As TxChannel
    Private _HW As HW
    Private _Name As String
    ''' <summary>
    ''' At most one set per channel is marked active, because MakeActive clears the flag on every
    ''' other set of the channel first.
    ''' </summary>
    Private _Active As Boolean = False
    ''' <summary>
    ''' Default 50; SaveXML leaves the element out at this value and LoadXML relies on the default
    ''' to restore it, so both must change together.
    ''' </summary>
    Private _MinorCyclePeriod As Double = 50
    ''' <summary>
    ''' Default 8, with the same omit-on-default rule in SaveXML as the minor cycle period.
    ''' </summary>
    Private _InterwordGap As Integer = 8
    Private _Parity As PARITY = PARITY.GOOD
    ''' <summary>
    ''' Sent to the hardware inverted, as parity_control = Not this value.
    ''' </summary>
    Private _HardwareControlledParity As Boolean = False

    Private _MinorCycleCollection As MinorCycleCollection
    Private _TransmitItemCollection As TransmitItemCollection
    Private _Comment As String
    ''' <summary>
    ''' Snapshot fields filled by SaveValues and read only by RevertToSaveValues.
    ''' </summary>
    Private _SavedMinorCyclePeriod As Double
    Private _SavedInterwordGap As Integer
    Private _SavedHardwareControlledParity As Boolean
    Private _SavedParity As PARITY

#Region "set collection values"
    Public ReadOnly Property HW() As HW
        Get
            Return _HW
        End Get
    End Property

    <System.ComponentModel.CategoryAttribute("Set")> _
    Public ReadOnly Property Number() As Integer Implements ISet.Number
        Get
            ' Derived from list position, so it shifts down when an earlier set is deleted and is
            ' -1 while the set is not in the channel's list.
            Return _TxChannel.Sets.IndexOf(Me)
        End Get
    End Property
    <System.ComponentModel.CategoryAttribute("General")> _
    Public Property Name() As String Implements ISet.Name
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    <System.ComponentModel.CategoryAttribute("General")> _
    Public Property Comment() As String Implements ISet.Comment
        Get
            Return _Comment
        End Get
        Set(ByVal Value As String)
            _Comment = Value
        End Set
    End Property
    <System.ComponentModel.CategoryAttribute("Set")> _
    Public ReadOnly Property Active() As Boolean Implements ISet.Active
        Get
            Return _Active
        End Get
    End Property
    <System.ComponentModel.CategoryAttribute("Set")> _
    Public Property MinorCyclePeriod() As Double
        Get
            Return _MinorCyclePeriod
        End Get
        Set(ByVal Value As Double)
            ' Goes through SetParams, so if a running test rejects the value the field keeps its
            ' old value and the error code is dropped.
            SetParams(_InterwordGap, Value, _HardwareControlledParity)
        End Set
    End Property
    <System.ComponentModel.CategoryAttribute("Set")> _
    Public Property InterwordGap() As Integer
        Get
            Return _InterwordGap
        End Get
        Set(ByVal Value As Integer)
            SetParams(Value, _MinorCyclePeriod, _HardwareControlledParity)
        End Set
    End Property
    <System.ComponentModel.CategoryAttribute("Set")> _
        Public Property Parity() As PARITY
        Get
            Return _Parity
        End Get
        Set(ByVal Value As PARITY)
            ' Stored first, then each transmit item is rewritten with its own raw value, SSM and
            ' parity.
            _Parity = Value
            RecalcTransmitValues()
        End Set
    End Property
    <System.ComponentModel.CategoryAttribute("Set")> _
       Public Property HardwareControlledParity() As Boolean
        Get
            Return _HardwareControlledParity
        End Get
        Set(ByVal Value As Boolean)
            ' SetParams returns 0 both when no test runs and when the hardware accepts, so
            ' recalculation happens only after the flag really changed in the fields.
            If SetParams(_InterwordGap, _MinorCyclePeriod, Value) = 0 Then RecalcTransmitValues()
        End Set
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property MinorCycles() As MinorCycleCollection
        Get
            Return _MinorCycleCollection
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property MinorCycles(ByVal Index As Integer) As MinorCycle
        Get
            Return _MinorCycleCollection(Index)
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
   Public ReadOnly Property TransmitItems() As TransmitItemCollection
        Get
            Return _TransmitItemCollection
        End Get
    End Property

    ''' <summary>
    ''' Lookup by position; a missing item gives Nothing, which the SetValue overloads turn into -1.
    ''' </summary>
    Public ReadOnly Property TransmitItems(ByVal Index As Integer) As TransmitItem
        Get
            Return _TransmitItemCollection.TransmitItem(Index)
        End Get
    End Property

    ''' <summary>
    ''' Lookup by label number and SDI, with the same Nothing-to--1 handling in SetValue.
    ''' </summary>
    Public ReadOnly Property TransmitItems(ByVal LabelNumber As Integer, ByVal SDI As SDI_VALUES) As TransmitItem
        Get
            Return _TransmitItemCollection.TransmitItem(LabelNumber, SDI)
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
   Public ReadOnly Property Channel() As TxChannel
        Get
            Return _TxChannel
        End Get
    End Property

    Public ReadOnly Property BusType() As BUS_TYPE Implements ISet.BusType
        Get
            Return BUS_TYPE.A429
        End Get
    End Property
#End Region

    Friend ReadOnly Property XMLRepresentation() As String Implements ISet.XMLRepresentation
        Get
            ' Comma-separated triple; for example channel 2, set 0 gives "1,2,0".
            Return CStr(CByte(1)) + "," + CStr(_TxChannel.Number) + "," + CStr(Number)
        End Get
    End Property

    ''' <summary>
    ''' Does not add itself to the channel's Sets; the caller must, and until then Number is -1.
    ''' </summary>
    Public Sub New(ByRef TxChannel As TxChannel, Optional ByVal Name As String = "", Optional ByVal MinorCycleCount As Integer = 0)
        _HW = TxChannel._HW
        _TxChannel = TxChannel
        _Name = Name
        _MinorCycleCollection = New MinorCycleCollection(Me, MinorCycleCount)
        _TransmitItemCollection = New TransmitItemCollection(Me)
        ' The first set built for an empty channel becomes the active one.
        If _TxChannel.Sets.Count = 0 Then MakeActive()
        ' Applies the default parameters; with no test running this only stores them.
        SetParams(_InterwordGap, _MinorCyclePeriod, _HardwareControlledParity)
    End Sub

    ''' <summary>
    ''' While a test runs the hardware is switched to this set first, and on failure the error is
    ''' returned with every active flag left as it was. All flags in the channel, this one included,
    ''' are cleared before this set's flag is set, and the function returns 0 on success.
    ''' </summary>
    Public Function MakeActive() As Integer Implements ISet.MakeActive
        '**********************************************************************************************************************************************
        If _HW.State = HW_STATE.TEST_RUNNING Then
            Dim Err As Integer = SOAR.WAF_A429TxForceSet(_HW.GetActiveHandle, _TxChannel.Number, Me.Number)
            If Err <> SOAR.SOAR_OK Then Return Err
        End If
        For Each OtherSet As [Set] In _TxChannel.Sets
            OtherSet._Active = False
        Next
        _Active = True
    End Function
    ''' <summary>
    ''' Each SetValue overload finds the item and passes the item's current SSM and parity so only
    ''' the value changes, returning the item's result or -1 when no item matches.
    ''' </summary>
    Public Function SetValue(ByVal LabelNumber As Integer, ByVal SDI As SDI_VALUES, ByVal DataItem As DataItem, ByVal Value As String) As Integer
        Dim TransmitItem As TransmitItem = _TransmitItemCollection.TransmitItem(LabelNumber, SDI)
        If TransmitItem IsNot Nothing Then
            SetValue = TransmitItem.SetValue(DataItem, Value, TransmitItem.SSM, TransmitItem.Parity)
        Else
            Return -1 ' cant find a transmit item at the give label and SDI
        End If
    End Function
    ''' <summary>
    ''' Same as above, finding the item by its position in the set.
    ''' </summary>
    Public Function SetValue(ByVal Index As Integer, ByVal DataItem As DataItem, ByVal Value As String) As Integer
        Dim TransmitItem As TransmitItem = _TransmitItemCollection.TransmitItem(Index)
        If TransmitItem IsNot Nothing Then
            SetValue = TransmitItem.SetValue(DataItem, Value, TransmitItem.SSM, TransmitItem.Parity)
        Else
            Return -1 ' cant find a transmit item at the give label and SDI
        End If
    End Function
    ''' <summary>
    ''' Raw-value form by label and SDI; the item's SSM and parity are kept.
    ''' </summary>
    Public Function SetValue(ByVal LabelNumber As Integer, ByVal SDI As SDI_VALUES, ByVal RawValue As Integer) As Integer
        Dim TransmitItem As TransmitItem = _TransmitItemCollection.TransmitItem(LabelNumber, SDI)
        If TransmitItem IsNot Nothing Then
            SetValue = TransmitItem.SetValue(RawValue, TransmitItem.SSM, TransmitItem.Parity)
        Else
            Return -1 ' cant find a transmit item at the give label and SDI
        End If
    End Function
    ''' <summary>
    ''' Raw-value form by position.
    ''' </summary>
    Public Function SetValue(ByVal Index As Integer, ByVal RawValue As Integer) As Integer
        Dim TransmitItem As TransmitItem = _TransmitItemCollection.TransmitItem(Index)
        If TransmitItem IsNot Nothing Then
            SetValue = TransmitItem.SetValue(RawValue, TransmitItem.SSM, TransmitItem.Parity)
        Else
            Return -1 ' cant find a transmit item at the give label and SDI
        End If
    End Function
    ''' <summary>
    ''' Returns 0 on success or the first SOAR error. The amplitude is scaled as Amplitude / 10 *
    ''' 21.25, so 100 gives 212.5, which CInt rounds to even as 212; the period is divided by the
    ''' device's A429_MCP_GRANULARITY and speed control is sent one lower.
    ''' </summary>
    Public Function SetParams(ByVal InterwordGap As Integer, ByVal MinorCyclePeriod As Double, ByVal HardwareControlledParity As Boolean) As Integer
        If _HW.State = HW_STATE.TEST_RUNNING Then
            Dim A429TxParams As New HW_DLLS.SOAR.AF_A429TxParams With {.interword_gap = InterwordGap, .speed_control = _TxChannel.SpeedControl - 1, .channel_speed = CByte(_TxChannel.BusSpeed), .output_amplitude = CInt(_TxChannel.Amplitude / 10 * 21.25), .minor_cycle_period = MinorCyclePeriod / _HW.ActiveDevice.A429_MCP_GRANULARITY, .parity_control = Not HardwareControlledParity, .set_flags = 0}
            Dim Err As Integer = SOAR.WAF_A429TxSetParams(_HW.GetActiveHandle, _TxChannel.Number, Me.Number, A429TxParams)
            ' Returning before the assignments keeps the fields matching what the hardware last
            ' accepted.
            If Err <> SOAR.SOAR_OK Then Return Err
        End If
        ' Reached when no test runs or the hardware accepted, so offline edits are only stored and
        ' take effect at the next LoadSet.
        _InterwordGap = InterwordGap
        _MinorCyclePeriod = MinorCyclePeriod
        _HardwareControlledParity = HardwareControlledParity
    End Function

    Public Sub SaveValues() Implements ISet.SaveValues
        '**********************************************
        _SavedMinorCyclePeriod = _MinorCyclePeriod
        _SavedInterwordGap = _InterwordGap
        _SavedHardwareControlledParity = _HardwareControlledParity
        ' The Parity getter returns _Parity directly, so this is the same snapshot as the field.
        _SavedParity = Parity
        For Each TransmitItem As TransmitItem In _TransmitItemCollection
            TransmitItem.SaveValue()
        Next
    End Sub
    Public Sub RevertToSaveValues() Implements ISet.RevertToSaveValues
        '**********************************************
        _Parity = _SavedParity
        ' A hardware error here is dropped, leaving the current timing values in place while
        ' parity and items are still reverted.
        SetParams(_SavedInterwordGap, _SavedMinorCyclePeriod, _SavedHardwareControlledParity)
        For Each TransmitItem As TransmitItem In _TransmitItemCollection
            TransmitItem.RevertToSaveValue()
        Next
    End Sub
    Public Sub Delete() Implements ISet.Delete
        '**********************************************
        _TxChannel.Sets.Remove(Me)
        If _Active And _TxChannel.Sets.Count > 0 Then _TxChannel.Sets(0).MakeActive()
    End Sub
    ''' <summary>
    ''' Copies fields directly, bypassing SetParams, so nothing reaches the hardware and the
    ''' hardware-controlled parity flag is not copied. Source minor cycles are appended after any
    ''' this set already has.
    ''' </summary>
    Public Sub Copy(ByVal Source As [Set])
        '**********************************************
        With Source
            _Name = .Name
            _MinorCyclePeriod = .MinorCyclePeriod
            _InterwordGap = .InterwordGap
            _Parity = .Parity
            _Comment = .Comment
            Dim NewMinorCycle As MinorCycle
            For Each SourceMinorCycle As MinorCycle In Source.MinorCycles
                NewMinorCycle = _MinorCycleCollection.Add("")
                NewMinorCycle.Copy(SourceMinorCycle)
            Next
        End With
    End Sub
    ''' <summary>
    ''' Items are identified by reference, not value; deletions are collected first so the transmit
    ''' item collection is not changed while it is being enumerated.
    ''' </summary>
    Public Sub PurgeTransmitItems()
        '**********************************************
        ' delete any transmit items from the set that are no longer included in a minor cycle
        Dim ItemsToDelete As New ArrayList
        For Each TransmitItem As TransmitItem In _TransmitItemCollection
            ' check all minorcycles to find out if this transmititem is in one of them
            Dim TransmitItemFound As Boolean = False
            For Each MinorCycle As MinorCycle In _MinorCycleCollection
                For Each SequenceItem As SequenceItem In MinorCycle.SequenceItems
                    ' Exit For here leaves only the sequence-item loop; the check below leaves the
                    ' minor-cycle loop.
                    If SequenceItem.TransmitItem Is TransmitItem Then TransmitItemFound = True : Exit For
                Next
                If TransmitItemFound Then Exit For
            Next
            If Not TransmitItemFound Then ItemsToDelete.Add(TransmitItem)
            ' Note testing on array of transmitItems before performing Delete
            ' can only be delete actual transmitteditems in array not items just added incorrectly which will be deleted automatically
        Next
        For n As Integer = 0 To ItemsToDelete.Count - 1
            ItemsToDelete(n).Delete()
        Next
    End Sub
    Public Overrides Function ToString() As String
        '**********************************************
        If _Name = "" Then
            ' Unnamed sets show a one-based label, so Number 0 gives "Set 1".
            ToString = "Set " + CStr(Number + 1)
        Else
            ToString = _Name
        End If
    End Function


    ''' <summary>
    ''' Does nothing and returns 0 when the channel is disabled; otherwise returns 0 or the first
    ''' SOAR error, aborting the load at that step.
    ''' </summary>
    Friend Function LoadSet() As Integer
        '**********************************************
        Dim active_handle As AF_HANDLE = _HW.GetActiveHandle
        If _TxChannel.Enabled Then

            PurgeTransmitItems() '  clear set of unused words (done here so deletion done on a copy array);
            ' Same parameter block as SetParams but built from the stored fields.
            Dim a429TxParams As New HW_DLLS.SOAR.AF_A429TxParams With {.interword_gap = _InterwordGap, .speed_control = _TxChannel.SpeedControl - 1, .channel_speed = CByte(_TxChannel.BusSpeed), .output_amplitude = CInt(_TxChannel.Amplitude / 10 * 21.25), .minor_cycle_period = Val(_MinorCyclePeriod / _HW.ActiveDevice.A429_MCP_GRANULARITY), .parity_control = Not _HardwareControlledParity, .set_flags = 0}
            Dim Err As Integer = SOAR.WAF_A429TxSetParams(active_handle, _TxChannel.Number, Number, a429TxParams)
            If Err <> SOAR.SOAR_OK Then Return Err
            ' Define size of load dataset
            Dim a429Words() As HW_DLLS.SOAR.AF_A429Word
            ' One slot per item, indexed by each item's Number, so every Number must be below
            ' Count; slots without an item stay zero.
            If _TransmitItemCollection.Count > 0 Then
                ReDim a429Words(_TransmitItemCollection.Count - 1)
            Else
                ' An empty set is loaded as an empty sequence, like BlankSet, and no words are
                ' sent.
                Err = SOAR.WAF_A429TxSetSequenceBegin(active_handle, _TxChannel.Number, Me.Number)
                If Err <> SOAR.SOAR_OK Then Return Err
                Err = SOAR.WAF_A429TxSetSequenceEnd(active_handle, _TxChannel.Number, Me.Number)
                If Err <> SOAR.SOAR_OK Then Return Err
                Exit Function
            End If
            'find all the transmititems    -  there may be gaps, they are reset in this for loop anyway
            For Each TransmitItem As TransmitItem In _TransmitItemCollection
                a429Words(TransmitItem.Number).raw = TransmitItem.Raw
            Next
            Err = SOAR.WAF_A429TxSetWords(active_handle, _TxChannel.Number, Me.Number, a429Words, True)
            If Err <> SOAR.SOAR_OK Then Return Err

            ' The sequence is sent after the words because each entry refers to a word by index in
            ' the array uploaded above.
            Err = SOAR.WAF_A429TxSetSequenceBegin(active_handle, _TxChannel.Number, Me.Number)
            If Err <> SOAR.SOAR_OK Then Return Err

            ' Every minor cycle is closed with EndMinor, even one that added no entries, so the
            ' hardware keeps the same count of minor cycles.
            For Each MinorCycle As MinorCycle In _MinorCycleCollection
                For Each SequenceItem As SequenceItem In MinorCycle.SequenceItems
                    Dim SequenceEntry As New HW_DLLS.SOAR.AF_A429TxSequenceEntry
                    ' AndAlso matters: TransmitValid reads the item's transmit time and would fail
                    ' on a missing item.
                    If SequenceItem.TransmitItem IsNot Nothing AndAlso SequenceItem.TransmitValid Then 'ignore null transmititems and transmititems that would not occur because of sample time
                        ' Uses the same index as the word array, so item Numbers must not change
                        ' between the two uploads.
                        SequenceEntry.word_index = SequenceItem.TransmitItem.Number
                        SequenceEntry.func_ref = SequenceItem.FunctionRef
                        SequenceEntry.func_operation = SequenceItem.FunctionType
                        Err = SOAR.WAF_A429TxSetSequenceAdd(active_handle, _TxChannel.Number, Me.Number, SequenceEntry)
                        If Err <> SOAR.SOAR_OK Then Return Err
                    End If
                Next
                Err = SOAR.WAF_A429TxSetSequenceEndMinor(active_handle, _TxChannel.Number, Number)
                If Err <> SOAR.SOAR_OK Then Return Err
            Next

            Err = SOAR.WAF_A429TxSetSequenceEnd(active_handle, _TxChannel.Number, Me.Number)
            If Err <> SOAR.SOAR_OK Then Return Err
        End If
    End Function
    ''' <summary>
    ''' Begin followed directly by End gives the hardware an empty sequence for this set; returns 0
    ''' or the first SOAR error.
    ''' </summary>
    Friend Function BlankSet() As Integer
        ' Load the current Set onto H/W, as a blank set
        Dim Err As Integer
        Dim active_handle As AF_HANDLE = _HW.GetActiveHandle
        Err = SOAR.WAF_A429TxSetSequenceBegin(active_handle, _TxChannel.Number, Me.Number)
        If Err <> SOAR.SOAR_OK Then Return Err
        Err = SOAR.WAF_A429TxSetSequenceEnd(active_handle, _TxChannel.Number, Me.Number)
        If Err <> SOAR.SOAR_OK Then Return Err
    End Function

    ''' <summary>
    ''' Settings at their field defaults are left out, and Boolean and Double values are written as
    ''' their string forms, which LoadXML reads back with CBool and CDbl.
    ''' </summary>
    Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
        With xmlwr
            .WriteStartElement("set")
            .WriteAttributeString("name", _Name)
            If _Active Then .WriteElementString("active", _Active)
            If _MinorCyclePeriod <> 50 Then .WriteElementString("minorcycleperiod", _MinorCyclePeriod)
            If _InterwordGap <> 8 Then .WriteElementString("interwordgap", _InterwordGap)
            ' Stored as the enum's integer value.
            If _Parity <> PARITY.GOOD Then .WriteElementString("parity", CType(_Parity, Integer))
            If _HardwareControlledParity Then .WriteElementString("hardwarecontrolledparity", _HardwareControlledParity)
            If _Comment <> "" Then .WriteElementString("comment", _Comment)

            ' Transmit items are written before minor cycles, so sequence item indexes refer to
            ' items already in the file.
            .WriteStartElement("transmititems")
            For Each transmititem As TransmitItem In _TransmitItemCollection
                transmititem.SaveXML(xmlwr)
            Next
            .WriteEndElement()

            .WriteStartElement("minorcycles")
            For Each minorcycle As MinorCycle In _MinorCycleCollection
                minorcycle.SaveXML(xmlwr)
            Next
            .WriteEndElement()

            .WriteEndElement()
        End With
    End Sub
    ''' <summary>
    ''' Expects the reader on the set start element; it reads child nodes until it reaches the node
    ''' named set again, and elements it does not know are passed over by the Read at the bottom of
    ''' the loop.
    ''' </summary>
    Friend Sub LoadXML(ByRef xmlrd As XmlTextReader)
        With xmlrd
            _Name = .GetAttribute("name")
            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                While .LocalName <> "set"
                    Select Case .LocalName
                        Case "active"
                            ' Activation is applied at once and again after the loop, and each
                            ' call updates the other sets' flags.
                            If CBool(.ReadString) Then MakeActive()
                        Case "minorcycleperiod"
                            ' Fields are set directly, so the hardware is not updated here; the
                            ' number text is parsed with the current culture.
                            _MinorCyclePeriod = CDbl(.ReadString)
                        Case "interwordgap"
                            _InterwordGap = CInt(.ReadString)
                        Case "parity"
                            ' Integer text converted back to the enum value.
                            _Parity = CInt(.ReadString)
                        Case "hardwarecontrolledparity"
                            _HardwareControlledParity = CBool(.ReadString)
                        Case "comment"
                            _Comment = .ReadString
                        Case "minorcycles"
                            If Not .IsEmptyElement And .IsStartElement Then
                                .Read()
                                While .LocalName <> "minorcycles"
                                    Select Case .LocalName
                                        Case "minorcycle"
                                            Dim minorcycle As MinorCycle
                                            ' The cycle is created with its name attribute and
                                            ' then reads its own child nodes from the same reader.
                                            minorcycle = _MinorCycleCollection.Add(.GetAttribute("name"))
                                            minorcycle.LoadXML(xmlrd)
                                    End Select
                                    .Read()
                                End While
                            End If
                        Case "transmititems"
                            If Not .IsEmptyElement And .IsStartElement Then
                                .Read()
                                While .LocalName <> "transmititems"
                                    Select Case .LocalName
                                        Case "transmititem"
                                            Dim A429TI As TransmitItem
                                            ' Items are added in file order, so their positions
                                            ' match the indexes sequence items were saved with.
                                            A429TI = New TransmitItem(Me)
                                            A429TI.LoadXML(xmlrd)
                                            _TransmitItemCollection.Add(A429TI)
                                    End Select
                                    .Read()
                                End While
                            End If
                    End Select
                    ' Advances past the node just handled; ReadString has already moved past the
                    ' text of simple elements.
                    .Read()
                End While
            End If
        End With
        ' Reapplies activation once the whole set has been read.
        If _Active Then MakeActive()
    End Sub

    ''' <summary>
    ''' Rewrites each item with its current raw value, SSM and parity so stored words follow a
    ''' change of set-level parity settings.
    ''' </summary>
    Private Sub RecalcTransmitValues()
        ' used mainly for Parity change within Set
        For Each TransmitItem As TransmitItem In _TransmitItemCollection
            TransmitItem.SetValue(TransmitItem.Raw, TransmitItem.SSM, TransmitItem.Parity)
        Next
    End Sub
End Class
'objectify sequence items in minorcycle

Public Class SequenceItemCollection
    Implements IEnumerable
    ''' <summary>
    ''' Owner passed to every SequenceItem this collection creates.
    ''' </summary>
    Friend _MinorCycle As MinorCycle
    ''' <summary>
    ''' Friend so SequenceItem.Move can reorder entries directly.
    ''' </summary>
    Friend _ArrayList As New System.Collections.ArrayList
    Default ReadOnly Property SequenceItem(ByVal Index As Integer) As SequenceItem
        Get
            ' An index out of range gives Nothing instead of an exception.
            Try
                Return CType(_ArrayList(Index), SequenceItem)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ReadOnly Property Count() As Integer
        Get
            Return _ArrayList.Count
        End Get
    End Property
    Public Sub New(ByRef MinorCycle As MinorCycle)
        _MinorCycle = MinorCycle
    End Sub
    ''' <summary>
    ''' The SequenceItem constructor drops a transmit item that belongs to another set, so the new
    ''' entry may have none.
    ''' </summary>
    Public Function Add(ByRef TransmitItem As TransmitItem, Optional ByVal FunctionRef As Byte = 0, Optional ByVal FunctionType As Device.FUNCTION_SEQ_TYPE = FUNCTION_SEQ_TYPE.FUNCTION_NONE) As SequenceItem
        Add = New SequenceItem(_MinorCycle, TransmitItem, FunctionRef, FunctionType)
        _ArrayList.Add(Add)
    End Function
    Public Function Add() As SequenceItem
        ' to append a blank params item - totally unallowed until hooked up to a transmititem etc
        Add = New SequenceItem(_MinorCycle, Nothing, 0, FUNCTION_SEQ_TYPE.FUNCTION_NONE)
        _ArrayList.Add(Add)
    End Function
    Public Sub Remove(ByRef SequenceItem As SequenceItem)
        _ArrayList.Remove(SequenceItem)
    End Sub
    Public Sub Remove(ByVal Index As Integer)
        _ArrayList.RemoveAt(Index)
    End Sub
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' The enumerator reads the live list by position, so removing items while enumerating
        ' skips entries.
        Return New SetEnumerator(Me)
    End Function

    Public Sub Clear()
        ' Replaces the list with a new empty one rather than clearing it in place.
        _ArrayList = New System.Collections.ArrayList
    End Sub

    Public Function IndexOf(ByRef SequenceItem As SequenceItem) As Integer
        Return _ArrayList.IndexOf(SequenceItem)
    End Function
    Protected Class SetEnumerator
        Implements System.Collections.IEnumerator
        ''' <summary>
        ''' Starts before the first item; Current read before MoveNext gets Nothing from the default
        ''' property.
        ''' </summary>
        Private _Pos As Integer = -1
        Private _SequenceItems As SequenceItemCollection

        Public Sub New(ByVal SequenceItems As SequenceItemCollection)
            _SequenceItems = SequenceItems
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' With three items MoveNext returns True for positions 0, 1 and 2, then False.
            If _Pos < (_SequenceItems.Count - 1) Then
                _Pos = _Pos + 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Pos = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Current = _SequenceItems(_Pos)
            End Get
        End Property
    End Class
End Class

''' <summary>
''' One entry in a minor cycle: a reference to a transmit item of the same set plus a function
''' reference and operation sent with it.
''' </summary>
Public Class SequenceItem
    Private _MinorCycle As MinorCycle
    Private _TransmitItem As TransmitItem
    Private _FunctionRef As Byte = 0
    Private _FunctionType As Device.FUNCTION_SEQ_TYPE = FUNCTION_SEQ_TYPE.FUNCTION_NONE

    <System.ComponentModel.CategoryAttribute("General")> _
    Public ReadOnly Property Number() As Integer
        Get
            ' Position within its minor cycle, and -1 once removed.
            Return _MinorCycle.SequenceItems.IndexOf(Me)
        End Get
    End Property

    Public Property TransmitItem() As TransmitItem
        ' property of the transmititem this pointer is currently pointing to
        Get
            TransmitItem = _TransmitItem
        End Get
        Set(ByVal Value As TransmitItem)
            ' pointing to a different transmitteditem
            _TransmitItem = Value
        End Set
    End Property

    Public ReadOnly Property TransmitValid() As Boolean
        ' returns false when this transmititem has become invalid (by minorcycleperiod changing)
        Get
            ' Needs a transmit item set. The entry fits when its one-based position times the
            ' item's transmit time is within the period: with time 10 and period 50, Number 3
            ' gives 40 and is sent, Number 5 gives 60 and is left out by LoadSet.
            If ((Me.Number + 1) * _TransmitItem.TransmitTime <= _MinorCycle._Set.MinorCyclePeriod) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property MinorCycle() As MinorCycle
        Get
            MinorCycle = _MinorCycle
        End Get

    End Property

    Public Property FunctionRef() As Byte
        Get
            Return _FunctionRef
        End Get
        Set(ByVal Value As Byte)
            ' Only 0 to 15 are accepted; other values leave the field unchanged without error.
            If Value < 16 And Value >= 0 Then _FunctionRef = Value
        End Set
    End Property

    Public Property FunctionType() As Device.FUNCTION_SEQ_TYPE
        Get
            Return _FunctionType
        End Get
        Set(ByVal Value As Device.FUNCTION_SEQ_TYPE)
            _FunctionType = Value
        End Set
    End Property

    Public Sub New(ByRef MinorCycle As MinorCycle, ByRef TransmitItem As TransmitItem, Optional ByVal FunctionRef As Byte = 0, Optional ByVal FunctionType As FUNCTION_SEQ_TYPE = FUNCTION_SEQ_TYPE.FUNCTION_NONE)
        _MinorCycle = MinorCycle
        If TransmitItem IsNot Nothing Then
            ' Compared by reference to the owning set; an item from another set leaves the entry
            ' with no transmit item.
            If TransmitItem._Set Is MinorCycle._Set Then _TransmitItem = TransmitItem Else _TransmitItem = Nothing
        End If
        _FunctionRef = FunctionRef
        _FunctionType = FunctionType

    End Sub
    Public Sub Delete()
        _MinorCycle.SequenceItems.Remove(Me)
        ' Purging afterwards deletes the transmit item if no other sequence item in any minor
        ' cycle still refers to it.
        _MinorCycle.Set.PurgeTransmitItems() ' remove any Transmititems that are now empty
    End Sub

    ''' <summary>
    ''' Example: with [A, B, C], moving B up removes index 1 to give [A, C] and inserts at 0 to give
    ''' [B, A, C]; moves at the first or last position are ignored.
    ''' </summary>
    Public Sub Move(ByVal Direction As MOVE_DIRECTION)
        Dim WordNumber As Integer = Me.Number

        If _MinorCycle IsNot Nothing Then
            With _MinorCycle.SequenceItems
                Select Case Direction
                    Case MOVE_DIRECTION.UP
                        If WordNumber <> 0 Then
                            ._ArrayList.RemoveAt(WordNumber)
                            ._ArrayList.Insert(WordNumber - 1, Me)
                        End If
                    Case MOVE_DIRECTION.DOWN
                        If WordNumber <> _MinorCycle.SequenceItems.Count - 1 Then
                            ._ArrayList.RemoveAt(WordNumber)
                            ._ArrayList.Insert(WordNumber + 1, Me)
                        End If
                    Case MOVE_DIRECTION.TOP
                        If WordNumber <> 0 Then
                            ._ArrayList.RemoveAt(WordNumber)
                            ._ArrayList.Insert(0, Me)
                        End If
                    Case MOVE_DIRECTION.BOTTOM
                        If WordNumber <> _MinorCycle.SequenceItems.Count - 1 Then
                            ._ArrayList.RemoveAt(WordNumber)
                            ' Count is read after the removal, so inserting at it appends to the
                            ' end.
                            ._ArrayList.Insert(.Count, Me)
                        End If
                End Select
            End With
        End If
    End Sub


    Public Sub Copy(ByVal Source As SequenceItem)

        With Source
            Dim NewTransmitItem As TransmitItem = Nothing
            ' A source with no transmit item gives a copy with none. The new word uses this
            ' channel's label with the same number.
            If .TransmitItem IsNot Nothing Then
                NewTransmitItem = _MinorCycle.Set.TransmitItems.Add(_MinorCycle.Set.Channel.Item(.TransmitItem.Label.Number), .TransmitItem.SDI, .TransmitItem.SSM, CLng(.TransmitItem.Raw))
                ' Parity is applied after the item is created because Add takes no parity.
                NewTransmitItem.Parity = .TransmitItem.Parity
            End If

            _TransmitItem = NewTransmitItem
            _FunctionRef = .FunctionRef
            _FunctionType = .FunctionType
        End With
    End Sub

    Public Overrides Function toString() As String
        '**********************************************
        If _TransmitItem Is Nothing Then
            ' Shown for an entry with no transmit item.
            toString = "Unknown"
        Else
            toString = _TransmitItem.Name
        End If
    End Function

    Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
        With xmlwr
            .WriteStartElement("sequenceitem")
            ' The index in the set's transmit items is stored, -1 for no transmit item.
            .WriteAttributeString("transmititem", If(_TransmitItem Is Nothing, -1, _TransmitItem.Number))
            ' Function attributes are written only when an operation is set; otherwise the default
            ' values are left to apply.
            If _FunctionType <> Device.FUNCTION_SEQ_TYPE.FUNCTION_NONE Then
                .WriteAttributeString("funcref", _FunctionRef)
                .WriteAttributeString("functype", _FunctionType)
            End If
            .WriteEndElement()
        End With
    End Sub


End Class

#End Region

End Namespace
