Imports System.ComponentModel
Imports DorbeRen.HW_DLLS
Imports DorbeRen.HW_DLLS.SOAR

Namespace DEVICE
''' <summary>
''' Describes one timed transmit function. Name, Mask, Enabled, Logged and Data reach the device
''' only through LoadFunction, so changes made afterwards need another load.
''' </summary>
Public Class [Function]
    Friend _FunctionCollection As FunctionCollection
    Private _Name As String = ""
    Private _Mask As Integer = 0
    Private _Enabled As Boolean = True
    Private _Logged As Boolean = False
    Private _Data() As Integer = Nothing

    ''' <summary>
    ''' The event hands over this instance and the notified word widened to Long; see OnFuncNotify.
    ''' </summary>
    Public Event FuncNotify(ByRef [Function] As [Function], ByVal Index As Integer, ByVal Word As Long)

    ''' <summary>
    ''' Gets/sets the Name field of this Function.
    ''' </summary>
    ''' <value>A string.</value>
    ''' <remarks>
    ''' <para>Only has effect before the call to Load.</para>
    ''' </remarks>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets the Mask field of this Function.
    ''' </summary>
    ''' <value>The bit mask.</value>
    ''' <remarks>
    ''' <para>Only has effect before the call to Load.</para>
    ''' </remarks>
    Public Property Mask() As Integer
        Get
            Return _Mask
        End Get
        Set(ByVal Value As Integer)
            _Mask = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets the Enabled attribute of this Function, ie the function executes only if it is enabled.
    ''' </summary>
    ''' <remarks>
    ''' <para>Only has effect before the call to Load.</para>
    ''' </remarks>
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal Value As Boolean)
            _Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Enables logging of the function.
    ''' </summary>
    ''' <remarks>
    ''' <para>Only has effect before the call to Load.</para>
    ''' </remarks>
    Public Property Logged() As Boolean
        Get
            Return _Logged
        End Get
        Set(ByVal Value As Boolean)
            _Logged = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets the catenated integer array for all data slots of the function.
    ''' </summary>
    ''' <value>An array of integers.</value>
    ''' <remarks>
    ''' <para>Only has effect before the call to Load.</para>
    ''' </remarks>
    Public Property Data() As Integer()
        Get
            Return _Data
        End Get
        Set(ByVal Value As Integer())
            _Data = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets the index of the Function within the collection.
    ''' </summary>
    ''' <value>An integer.</value>
    Public ReadOnly Property Index() As Integer
        Get
            ' The hardware function number is the position in the owning collection, so inserting
            ' or removing an earlier function renumbers every later one on the device.
            Return _FunctionCollection.IndexOf(Me)
        End Get
    End Property

    ''' <summary>
    ''' Constructs a new Function object.
    ''' </summary>
    Public Sub New(ByRef FunctionCollection As FunctionCollection, ByVal Name As String, ByVal Mask As Integer, Optional ByVal Enabled As Boolean = True)
        _FunctionCollection = FunctionCollection

        _Name = Name
        _Mask = Mask
        _Enabled = Enabled
    End Sub

    ''' <summary>
    ''' Loads this function.
    ''' </summary>
    ''' <returns>An integer.</returns>
    Public Function LoadFunction() As Integer
        ' Nothing is sent while disabled or without data, and the result is then the Integer
        ' default 0, the same as a successful load.
        If _Enabled And Not _Data Is Nothing AndAlso _Data.Length > 0 Then
            ' Parameters go first. When they fail, the data is not sent and the parameter error is
            ' returned.
            Dim nRet As Integer = WAF_FuncParameters(_FunctionCollection._HW.ActiveDevice.Handle, Index, _Mask, _Enabled, _Logged)
            If nRet <> 0 Then Return nRet

            Return WAF_FuncData(_FunctionCollection._HW.ActiveDevice.Handle, Index, _Data, _Data.Length)
        End If
    End Function

    ''' <summary>
    ''' Send the task a nudge and ask it to execute the function earlier.
    ''' </summary>
    ''' <remarks>
    ''' <para>The repetition time is the time to the next time the function is executed.</para>
    ''' </remarks>
    Public Function Nudge(Optional ByVal Repetition As Byte = 1) As Integer
        ' Addresses the function by its collection position, like LoadFunction.
        Return WAF_FuncNudge(_FunctionCollection._HW.ActiveDevice.Handle, Index, Repetition)
    End Function

    ''' <summary>
    ''' Encodes each non-empty string with the item's conversion settings and replaces Data with the
    ''' packed results. Empty strings are skipped, not stored as zero. Always returns 0.
    ''' </summary>
    Public Function LoadData(ByVal DataItem As DorbeRen.Data.BaseDataItem, ByVal Data() As String) As Integer
        Dim hwConvert As New DorbeRen.Data.Convert
        Dim nParam As Integer
        Dim Words(Data.Length - 1) As Integer
        Dim w As UInt32
        Dim nWordCount As Integer
        Dim nRet As Integer = 0

        nWordCount = 0

        ' These are shared fields of Convert, so the settings stay in force for every later
        ' Convert call in the process until they are set again.
        DorbeRen.Data.Convert.MSB_Pos = DataItem.MSBPos
        DorbeRen.Data.Convert.Length = DataItem.Length
        DorbeRen.Data.Convert.Sign_Pos = DataItem.SignPos
        DorbeRen.Data.Convert.MSB_Weight = DataItem.MSBWeight
        DorbeRen.Data.Convert.Precision = DataItem.Precision
        DorbeRen.Data.Convert.Negative = DataItem.NegativePrefix
        DorbeRen.Data.Convert.Positive = DataItem.PositivePrefix

        For nParam = 0 To Words.Length - 1
            If Data(nParam) <> "" Then
                w = System.Convert.ToUInt32(0)
                DorbeRen.Data.Convert.Encode(DataItem.ConversionType, Data(nParam), w)
                ' Encoded words must fit in Int32, since Convert.ToInt32 throws OverflowException
                ' above &H7FFFFFFF. The shift drops the low 8 bits, e.g. &H00123456 becomes
                ' &H1234.
                Words(nWordCount) = System.Convert.ToInt32(w) >> 8
                nWordCount += 1
            End If
        Next

        ' With every entry empty the count is 0 and this leaves an empty array, which LoadFunction
        ' then skips.
        ReDim _Data(nWordCount - 1)

        Array.Copy(Words, _Data, nWordCount)

        Return nRet
    End Function

    ''' <summary>
    ''' Converts this object to a string.
    ''' </summary>
    ''' <returns>A string.</returns>
    Public Overrides Function ToString() As String
        Return _Name
    End Function


    Friend Sub OnFuncNotify(ByVal Index As Integer, ByVal Word As UInt32)
        ' Widening to Int64 keeps words above &H7FFFFFFF positive.
        RaiseEvent FuncNotify(Me, Index, System.Convert.ToInt64(Word))
    End Sub
End Class

''' <summary>
''' Represents the function step header message.
''' </summary>
Public Class FuncStep
    Implements IMessage

    ''' <summary>
    ''' A header marker with fixed counters, good parity and no bus type; only the receive time and
    ''' the function number vary.
    ''' </summary>
    Private _TimeTicks As Long
    Private _FuncNo As Byte

    Public ReadOnly Property Age() As Long Implements IMessage.Age
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property BusType() As BUS_TYPE Implements IMessage.BusType
        Get
            Return BUS_TYPE.NONE
        End Get
    End Property

    Public ReadOnly Property LastInterval() As Long Implements IMessage.LastInterval
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property MsgCount() As Long Implements IMessage.MsgCount
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The name is fixed and assignments are ignored.
    ''' </summary>
    Public Property Name() As String Implements IMessage.Name
        Get
            Return "Function Step Header"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property ReceivedAt() As Long Implements IMessage.ReceivedAt
        Get
            Return _TimeTicks
        End Get
    End Property

    Public Property Refreshable() As Boolean Implements IMessage.Refreshable
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            'ignore sets
        End Set
    End Property

    ''' <summary>
    ''' Private, but still reachable through the IMessage interface.
    ''' </summary>
    Private ReadOnly Property Parity() As PARITY Implements IMessage.Parity
        Get
            Return PARITY.GOOD
        End Get
    End Property

    Public Sub New(ByVal TimeTicks As Long, ByVal FuncNo As Byte)
        _TimeTicks = TimeTicks
        _FuncNo = FuncNo
    End Sub

    Public Sub Refresh() Implements IMessage.Refresh
    End Sub

    ''' <summary>
    ''' Both Reinitialise and ResetCounters clear only the receive time; the function number is
    ''' kept.
    ''' </summary>
    Public Sub Reinitialise() Implements IMessage.Reinitialise
        _TimeTicks = 0
    End Sub

    Public Sub ResetCounters() Implements IMessage.ResetCounters
        _TimeTicks = 0
    End Sub

    ''' <summary>
    ''' Writes one line such as &lt;FS T='1.500' N='3'/&gt;, indented by one tab per indent level. T
    ''' appears only when IncludeTime is set and always has three decimals.
    ''' </summary>
    Public Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams) Implements IMessage.Serialise
        xml.Append(vbTab, params.Indent)
        xml.Append("<FS")
        If params.IncludeTime Then
            xml.AppendFormat(" T='{0}'", Format(params.Time, "0.000"))
        End If
        xml.AppendFormat(" N='{0}'", _FuncNo.ToString)
        xml.Append("/>")
        xml.Append(vbCrLf)
    End Sub

    Public Sub ResetTriggers() Implements IMessage.ResetTriggers
    End Sub

    ''' <summary>
    ''' Shadows rather than overrides, so a call through an Object reference still gets
    ''' Object.ToString.
    ''' </summary>
    Public Shadows Function ToString() As String Implements IMessage.ToString
        Return "Function Step Header"
    End Function
End Class

''' <summary>
''' Index 0 always holds the NODEVICE entry after Refresh clears the list, so real devices start at
''' index 1.
''' </summary>
Public Class DeviceCollection
    Implements IEnumerable

    Friend _HW As HW
    Private _ArrayList As New ArrayList

    ''' <summary>
    ''' Gets the device at the given index.
    ''' </summary>
    ''' <value>A device.</value>
    Default Public ReadOnly Property Device(ByVal Index As Integer) As Device
        Get
            ' An out-of-range index yields Nothing instead of an exception, so Current before the
            ' first MoveNext also gives Nothing.
            Try
                Return _ArrayList(Index)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the device that is currently active.
    ''' </summary>
    ''' <value>A device.</value>
    Public ReadOnly Property ActiveDevice() As Device
        Get
            Dim d As Device

            ' Returns the first flagged device, or Nothing when none is flagged.
            For Each d In _ArrayList
                If d.Active Then
                    Return d
                End If
            Next d

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of devices currently found in the sytem.
    ''' </summary>
    ''' <value>An integer.</value>
    Public ReadOnly Property Count() As Integer
        Get
            Dim nCount As Integer = _ArrayList.Count

            Return nCount
        End Get
    End Property

    Public Sub New(ByRef HW As HW)
        _HW = HW

        ' Enumeration happens at construction, so a new collection already holds NODEVICE and the
        ' attached units.
        Refresh()
    End Sub

    ''' <summary>
    ''' Updates the DeviceCollection with any current device information.
    ''' </summary>
    ''' <param name="ActiveDev">If supplied, sets this device as the active device.</param>
    Public Function Refresh(Optional ByVal ActiveDev As String = "") As DEVICE_ERROR
        ' Rebuilds the list from the driver and marks one device active. When enumeration fails,
        ' the driver error is returned, the list holds only NODEVICE and nothing is flagged.
        ' Otherwise the function falls through with 0.
        Dim nCount As Integer
        Dim dActive As Device
        Dim Version As String
        Dim nRet As Integer
        Dim Devices() As AF_DevInfo

        ' Nothing is rebuilt while the active device is open; clearing the list would discard the
        ' object that holds its handle.
        If Not ActiveDevice Is Nothing AndAlso ActiveDevice.Status = DEVICE_STATUS.OPEN Then
            Return DEVICE_ERROR.DEVICE_ALREADY_OPEN
        End If

        _ArrayList.Clear()

        'Always add the NODEVICE device
        _ArrayList.Add(New Device(_HW, "NODEVICE", "This is a debug mode device for use when a hardware unit is not available", 0, "0.00", AF_DEVICE_STATUS.AF_DEVICE_STATUS_OPERATIONAL))

        'Get the number of devices connected to the system
        nRet = WAF_EnumDevices(Devices, nCount)
        ' The first call only learns the count. Besides 0, it accepts -2147483646 from this call.
        If nRet <> -2147483646 And nRet <> 0 Then Return nRet

        If nCount > 0 Then
            'Make space for their information
            ReDim Devices(nCount - 1)

            'Get the device information
            nRet = WAF_EnumDevices(Devices, nCount)
            If nRet <> 0 Then
                Return nRet
            End If

            'Add each device to the internal array
            For nStep As Integer = 0 To nCount - 1
                ' The high byte is the major number and the low byte gives hundredths, e.g.
                ' version 515 (&H203) gives 2 + 3/100, shown as "2.03".
                Version = Format(CInt(Devices(nStep).version / 256) + (Devices(nStep).version Mod 256) / 100, "0.00")
                _ArrayList.Add(New Device(_HW, Devices(nStep).serial, Devices(nStep).descr, Devices(nStep).id, Version, Devices(nStep).status))
            Next
        End If

        ' A serial match picks the requested device. With no match or no request, the default
        ' below applies.
        If ActiveDev <> "" Then
            For Each d As Device In _ArrayList
                If d.Serial = ActiveDev Then
                    dActive = d
                    Exit For
                End If
            Next
        End If

        ' The default is the first real device at index 1, or NODEVICE when none is attached.
        If dActive Is Nothing Then
            If _ArrayList.Count > 1 Then
                dActive = _ArrayList(1)
            Else
                dActive = _ArrayList(0)
            End If
        End If
        ' Goes through SetActive, which clears the previously active device and raises
        ' OnActiveDeviceChanged.
        dActive.Active = True
    End Function

#Region "Enumerator"
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New DeviceEnumerator(Me)
    End Function
    Protected Class DeviceEnumerator
        Implements IEnumerator

        Private _Pos As Integer = -1
        Private _Devices As DeviceCollection

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Dim x As Object = _Devices.Device(_Pos)

                Return (x)
            End Get
        End Property

        Public Sub New(ByVal Devices As DeviceCollection)
            _Devices = Devices
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' Count is read on every step, so changes to the list during enumeration move the
            ' point where it stops.
            If _Pos < _Devices.Count - 1 Then
                _Pos += 1

                Return True
            End If

            Return False
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Pos = -1
        End Sub
    End Class
#End Region
End Class

''' <summary>
''' Represents a single hardware device.
''' </summary>
Public Class Device
    Friend _HW As HW
    Private _Handle As AF_HANDLE
    Private _Status As DEVICE_STATUS
    Private _Serial As String
    Private _Description As String
    Private _ID As Integer
    Private _FirmwareVersion As String

    Private _M1553ChannelCount As Integer
    Private _A429RxChannelCount As Integer
    Private _A429TxChannelCount As Integer
    Private _A717RxChannelCount As Integer
    Private _A717TxChannelCount As Integer

    Protected _Active As Boolean

    ''' <summary>
    ''' Per-model timing settings. Both stay 1 unless the constructor sets the 2/2 values.
    ''' </summary>
    Public A429_MCP_GRANULARITY As Double = 1
    Public A429_TICKDIVIDE As Byte = 1

#Region "General information"
    ''' <summary>
    ''' Gets the device handle.
    ''' </summary>
    ''' <remarks>
    ''' <para>Use this handle when making direct calls to the WAF function.</para>
    ''' </remarks>
    <CategoryAttribute("General")> _
    Public ReadOnly Property Handle() As AF_HANDLE
        Get
            Return _Handle
        End Get
    End Property

    ''' <summary>
    ''' Gets the current status of the device.
    ''' </summary>
    ''' <value>A DEVICE_STATUS value.</value>
    <CategoryAttribute("General")> _
    Public ReadOnly Property Status() As DEVICE_STATUS
        Get
            Return _Status
        End Get
    End Property

    ''' <summary>
    ''' Gets the serial number of the device.
    ''' </summary>
    ''' <value>A string.</value>
    <CategoryAttribute("General")> _
    Public ReadOnly Property Serial() As String
        Get
            Return _Serial
        End Get
    End Property

    ''' <summary>
    ''' Gets the name of the device.
    ''' </summary>
    ''' <value>A string.</value>
    Public ReadOnly Property Name() As String
        Get
            ' The first five characters of the serial select the model name. Unknown prefixes fall
            ' back to the driver description.
            Select Case Mid(_Serial, 1, 5)
                Case "NODEV"
                    Return "NO DEVICE"
                Case "80505"
                    Return "SOAR"
                Case "80507"
                    Return "USB 429/1553"
                Case "80508"
                    Return "USB 429-2/2"
                Case "80509"
                    Return "USB 1553"
                Case "80510"
                    Return "USB 429-4/4+"
                Case "80514"
                    Return "USB 429-16/4"
                Case "80515"
                    Return "USB 573/717"
                Case "80517"
                    Return "USB 429-4/4"
                Case "80583"
                    Return "BCDC"
                Case Else
                    Return _Description
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Gets the type of the device.
    ''' </summary>
    ''' <value>A string.</value>
    Public ReadOnly Property Type() As String
        Get
            ' Maps Name back to the serial prefix. Both tables must list the same models, or a
            ' model named by only one of them gives "UNKNOWN" here.
            Select Case Name
                Case "NO DEVICE"
                    Return "NODEV"
                Case "SOAR"
                    Return "80505"
                Case "USB 429/1553"
                    Return "80507"
                Case "USB 429-2/2"
                    Return "80508"
                Case "USB 1553"
                    Return "80509"
                Case "USB 429-4/4+"
                    Return "80510"
                Case "USB 429-16/4"
                    Return "80514"
                Case "USB 573/717"
                    Return "80515"
                Case "USB 429-4/4"
                    Return "80517"
                Case "BCDC"
                    Return "80583"
                Case Else
                    Return "UNKNOWN"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Gets the default description of the device.
    ''' </summary>
    ''' <value>A string.</value>
    <CategoryAttribute("General")> _
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    ''' <summary>
    ''' Gets the ID of the device.
    ''' </summary>
    ''' <value>An integer.</value>
    <CategoryAttribute("General")> _
    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Gets the firmware version.
    ''' </summary>
    ''' <value>A string.</value>
    <CategoryAttribute("General")> _
    Public ReadOnly Property FirmwareVersion() As String
        Get
            Return _FirmwareVersion
        End Get
    End Property

    ''' <summary>
    ''' Gets/Sets if this Device is the active device in the DeviceCollection.
    ''' </summary>
    ''' <value>A boolean.</value>
    <CategoryAttribute("General")> _
    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal Value As Boolean)
            SetActive(Value)
        End Set
    End Property
#End Region

#Region "Counters"
    ''' <summary>
    ''' Returns the number of times a BUS message buffer has become full and the device began
    ''' discarding messages.
    ''' </summary>
    ''' <value>An long.</value>
    <CategoryAttribute("Counters")> _
    Public ReadOnly Property BufferOverflowCount() As Long
        Get
            Return GetCounter(COUNTER_TYPE.BUFFER_OVER_FLOW)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of communications errors seen by all channels of the device.
    ''' </summary>
    ''' <value>An long.</value>
    <CategoryAttribute("Counters")> _
    Public ReadOnly Property ComsErrorCount() As Long
        Get
            Return GetCounter(COUNTER_TYPE.COMS_ERROR)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of messages received by all channels of the device.
    ''' </summary>
    ''' <value>An long.</value>
    <CategoryAttribute("Counters")> _
    Public ReadOnly Property MessageCount() As Long
        Get
            Return GetCounter(COUNTER_TYPE.MESSAGES)
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of time ticks read from the hardware.
    ''' </summary>
    ''' <value>An long.</value>
    <CategoryAttribute("Counters")> _
    Public ReadOnly Property TimeTickCount() As Long
        Get
            Return GetCounter(COUNTER_TYPE.TIME_TICKS)
        End Get
    End Property
#End Region

#Region "Channel Counts"
    ''' <summary>
    ''' Gets the number of MIL-STD-1553 bus monitor.
    ''' </summary>
    ''' <value>An integer.</value>
    <CategoryAttribute("Channels")> _
    Public ReadOnly Property M1553ChannelCount() As Integer
        Get
            Return _M1553ChannelCount
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of ARINC 429 receive channels.
    ''' </summary>
    ''' <value>An integer.</value>
    <CategoryAttribute("Channels")> _
    Public ReadOnly Property A429RxChannelCount() As Integer
        Get
            Return _A429RxChannelCount
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of ARINC 429 transmit channels.
    ''' </summary>
    ''' <value>An integer.</value>
    <CategoryAttribute("Channels")> _
    Public ReadOnly Property A429TxChannelCount() As Integer
        Get
            Return _A429TxChannelCount
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of ARINC 717 receive channels.
    ''' </summary>
    ''' <value>An integer.</value>
    <CategoryAttribute("Channels")> _
    Public ReadOnly Property A717RxChannelCount() As Integer
        Get
            Return _A717RxChannelCount
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of ARINC 717 transmit channels.
    ''' </summary>
    ''' <value>An integer.</value>
    <CategoryAttribute("Channels")> _
    Public ReadOnly Property A717TxChannelCount() As Integer
        Get
            Return _A717TxChannelCount
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Probing channel counts opens and closes a CLOSED device, so constructing a Device talks to
    ''' the hardware.
    ''' </summary>
    Friend Sub New(ByRef HW As HW, ByVal Serial As String, ByVal Description As String, ByVal ID As Integer, ByVal Version As String, ByVal Status As AF_DEVICE_STATUS)
        Dim nRet As Integer

        _HW = HW
        _Serial = Serial
        _Description = Description

        Select Case Status
            Case AF_DEVICE_STATUS.AF_DEVICE_STATUS_IN_USE
                _Status = DEVICE_STATUS.IN_USE
            Case AF_DEVICE_STATUS.AF_DEVICE_STATUS_OPERATIONAL
                _Status = DEVICE_STATUS.CLOSED
            ' A device reporting a problem is force-opened and reset up to 11 times (attempts 0 to
            ' 10). It is force-closed again either way and stays PROBLEM only if opening or every
            ' reset fails.
            Case AF_DEVICE_STATUS.AF_DEVICE_STATUS_PROBLEM
                _Status = DEVICE_STATUS.CLOSED

                nRet = Open(True)
                If nRet = 0 Then
                    For nAttempts As Integer = 0 To 10
                        nRet = Reset()
                        If nRet = 0 Then
                            Exit For
                        End If
                    Next nAttempts
                    Close(True)

                    If nRet <> 0 Then
                        _Status = DEVICE_STATUS.PROBLEM
                    End If
                Else
                    _Status = DEVICE_STATUS.PROBLEM
                End If
        End Select

        ' ID, firmware version and channel counts stay unset for PROBLEM devices, so their channel
        ' counts read 0.
        If _Status <> DEVICE_STATUS.PROBLEM Then
            _ID = ID
            _FirmwareVersion = Version

            GetChannelCounts()
        End If

        ' Only 2/2 units get the finer granularity and tick divide. A description of "USB
        ' A429-2/2" also counts when the serial prefix is unlisted.
        If Name = "USB 429-2/2" Or Name = "USB A429-2/2" Then
            A429_MCP_GRANULARITY = 0.05
            A429_TICKDIVIDE = 20
        End If
    End Sub

    ''' <summary>
    ''' Opens the device for access.
    ''' </summary>
    ''' <returns>A SOAR_ERROR value.</returns>
    Public Function Open(Optional ByVal Force As Boolean = False) As Integer
        ' Returns 1 without touching the device unless it is CLOSED or Force is set. A successful
        ' open falls through with 0.
        Dim nRet As Integer

        If Force Or _Status = DEVICE_STATUS.CLOSED Then
            nRet = WAF_OpenDevice(_Handle, _Serial)
            If nRet <> 0 Then
                Return nRet
            End If

            _Status = DEVICE_STATUS.OPEN
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Closes the device.
    ''' </summary>
    ''' <returns>A SOAR_ERROR value.</returns>
    Public Function Close(Optional ByVal Force As Boolean = False) As Integer
        Dim nRet As Integer

        ' Returns 2 when the device is not OPEN. With Force, a failing close still marks the
        ' device CLOSED and returns 0.
        If _Status = DEVICE_STATUS.OPEN Then
            nRet = WAF_CloseHandle(_Handle)
            If nRet <> 0 And Not Force Then Return nRet

            _Status = DEVICE_STATUS.CLOSED
        Else
            Return 2
        End If
    End Function

    ''' <summary>
    ''' Updates the firmware of this device.
    ''' 
    ''' Firmware NOT updated with this function is updated whenever the hardware is powered.
    ''' </summary>
    ''' <param name="FileName">The file containing the new firmware image.</param>
    Public Function UpdateFirmware(ByVal FileName As String) As Integer
        ' An open handle is force-closed before the update, which addresses the unit by serial. On
        ' success the whole collection is rebuilt and the unit is reselected by serial, so this
        ' object is replaced; fetch the device again from the collection.
        Dim nRet As Integer

        If _Status = DEVICE_STATUS.OPEN Then Close(True)
        nRet = WAF_UpdateFirmware(_Serial, FileName)
        If nRet <> 0 Then Return nRet
        _HW.Devices.Refresh(_Serial)
    End Function

    Public Function WriteLock(ByVal buf() As Byte) As Integer
        Return WAF_USB_WriteLocked(_Handle, buf, buf.Length)
    End Function

    Public Function WriteBuffered(ByVal buf() As Byte) As Integer
        Return WAF_USB_WriteBuffered(_Handle, buf, buf.Length)
    End Function

    Public Function WriteFlush() As Integer
        Return WAF_USB_WriteFlush(_Handle)
    End Function

    Public Function ExtendedCommand(ByVal cmd As EXTENDED_COMMAND, ByVal data As Byte) As Integer
        Dim buf(0) As Byte
        buf(0) = data

        Return ExtendedCommand(cmd, buf)
    End Function

    Public Function ExtendedCommand(ByVal cmd As EXTENDED_COMMAND, ByVal data() As Byte) As Integer
        ' The frame is &HF0, then the command byte, then the data, e.g. data {5} gives {&HF0, cmd,
        ' 5}. The array holds data.Length + 2 bytes.
        Dim buf(data.Length + 1) As Byte

        buf(0) = &HF0
        buf(1) = cmd
        Array.Copy(data, 0, buf, 2, data.Length)

        Return WriteLock(buf)
    End Function

    ''' <summary>
    ''' Resets the device.
    ''' </summary>
    Public Function Reset() As Integer
        Return WAF_ResetDevice(_Handle)
    End Function

    ''' <summary>
    ''' Returns the name and serial number of the device.
    ''' </summary>
    ''' <returns>A string.</returns>
    Public Overrides Function ToString() As String
        If _Serial = "NODEVICE" Then Return "NO DEVICE"

        Return Name & " (" & _Serial & ")"
    End Function

    Private Sub SetActive(ByVal Value As Boolean)
        Dim dActive As Device

        ' While the active device is open, nothing changes and no event is raised, even when
        ' clearing this device's own flag.
        dActive = _HW.ActiveDevice
        If Not dActive Is Nothing Then
            If dActive.Status = DEVICE_STATUS.OPEN Then Exit Sub
            ' Setting False on any device also clears the current active one. Clearing the old
            ' flag first keeps a single device flagged.
            dActive._Active = False
        End If
        _Active = Value

        _HW.OnActiveDeviceChanged(Me)
    End Sub

    ''' <summary>
    ''' Every call reads all four counters from the hardware, so two properties read in turn come
    ''' from separate reads. Values widen from UInt32 to Int64 and never go negative.
    ''' </summary>
    Private Function GetCounter(ByVal CounterType As COUNTER_TYPE) As Long
        Dim nBuffOverflows As UInt32
        Dim nComsErrors As UInt32
        Dim nMsgs As UInt32
        Dim nTimeTicks As UInt32

        WAF_ReadCounters(_Handle, nTimeTicks, nBuffOverflows, nComsErrors, nMsgs)

        Select Case CounterType
            Case COUNTER_TYPE.BUFFER_OVER_FLOW
                Return System.Convert.ToInt64(nBuffOverflows)
            Case COUNTER_TYPE.COMS_ERROR
                Return System.Convert.ToInt64(nComsErrors)
            Case COUNTER_TYPE.MESSAGES
                Return System.Convert.ToInt64(nMsgs)
            Case COUNTER_TYPE.TIME_TICKS
                Return System.Convert.ToInt64(nTimeTicks)
        End Select
    End Function

    ''' <summary>
    ''' Each count is found by enabling channel 0, 1, 2 and so on until the driver returns non-zero,
    ''' so channels must be numbered from 0 without gaps. Probed channels are left enabled. Counts
    ''' add to the current field values, which are 0 only on the first call.
    ''' </summary>
    Private Function GetChannelCounts() As Integer
        Dim bIsClosed As Boolean
        Dim nRet As Integer

        If _Status = DEVICE_STATUS.CLOSED Then
            Open()
            bIsClosed = True
        End If

        nRet = 0
        Do While nRet = 0
            nRet = WAF_1553BMEnable(_Handle, _M1553ChannelCount, True)
            If nRet = 0 Then
                _M1553ChannelCount += 1
            End If
        Loop

        nRet = 0
        Do While nRet = 0
            nRet = WAF_A429RxEnable(_Handle, _A429RxChannelCount, True)
            If nRet = 0 Then
                _A429RxChannelCount += 1
            End If
        Loop

        nRet = 0
        Do While nRet = 0
            nRet = WAF_A429TxEnable(_Handle, _A429TxChannelCount, True, 0)
            If nRet = 0 Then
                _A429TxChannelCount += 1
            End If
        Loop

        nRet = 0
        Do While nRet = 0
            nRet = WAF_A717RxEnable(_Handle, _A717RxChannelCount, True)
            If nRet = 0 Then
                _A717RxChannelCount += 1
            End If
        Loop

        nRet = 0
        Do While nRet = 0
            nRet = WAF_A717TxEnable(_Handle, _A717TxChannelCount, True, 0)
            If nRet = 0 Then
                _A717TxChannelCount += 1
            End If
        Loop

        ' Only a device this method opened is closed again.
        If bIsClosed Then Close()
    End Function
End Class
End Namespace
