Imports DorbeRen.HW_DLLS
Imports System.Xml
Imports System.ComponentModel
Namespace M1553

''' <summary>
''' Represents a stimulus/measurement channel
''' </summary>

    Public Class Channel
        Implements IDisposable
        'SOAR channels are arranged in a 2-dimensional array 
        'Channel and RT numbers index into this array. Channel and RT numbers always start at 0

        'To make deleting and inserting channels easier, the channel collection uses a dictionary object
        'Deleted channels are therefore removed from the collection, so the Index property is redundant

#Region "Declarations"
        'Handle
        Friend _HW As HW

        'Channel properties
        Private _Name As String
        Private _Amplitude As Double = 100
        Private _Policy As Byte = &H1F
        Private _StatusResponseThreshold As Integer
        Private _CommandStatusThreshold As Integer
        Private _ErrorStatusThreshold As Integer
        Private _ExtendedProperties As Integer = 0

        'Save only
        Private _Comment As String

        'RT collection & load only
        Private _ModeCodeSubAddress As Byte = 0

        'Child objects
        Private _RTCollection As RTCollection
        Private _BusController As M1553.BusController.BusController
        Private _RTEmulator As M1553.RTEmulator.RTEmulator

        Private _Filtered As Boolean = False
#End Region
#Region "Properties"
        ''' <summary>
        ''' Returns the channel number
        ''' </summary>
        ''' <value>The channel number</value>
        <CategoryAttribute("General")> _
        Public ReadOnly Property Number() As Integer
            Get
                ' The number is the channel's current position in the hardware channel list and is
                ' not stored, so it shifts whenever an earlier channel is removed.
                Return _HW.M1553_Channels.IndexOf(Me)
            End Get
        End Property
        ''' <summary>
        ''' Specifies the channel name (up to 32 characters)
        ''' </summary>
        ''' <value>The channel name</value>
        <CategoryAttribute("General")> _
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property
        <CategoryAttribute("General")> _
        Public Property Comment() As String
            Get
                Return _Comment
            End Get
            Set(ByVal value As String)
                _Comment = value
            End Set
        End Property
        Public Property Filtered() As Boolean

            Get
                Return _Filtered
            End Get
            Set(ByVal value As Boolean)
                _Filtered = value

            End Set
        End Property

        ''' <summary>
        ''' Specifies the channel amplitude
        ''' </summary>
        ''' <value>The channel amplitude as a percentage (0-100)</value>
        <CategoryAttribute("General")> _
        Public Property Amplitude() As Byte
            Get
                ' Amplitude is held as a Double because LoadXML reads it with CDbl, so CByte
                ' rounds a fractional value (50.6 gives 51) and throws OverflowException above
                ' 255.
                Return CByte(_Amplitude)
            End Get
            Set(ByVal value As Byte)
                _Amplitude = value
            End Set
        End Property

        Public Property Policy() As Byte
            Get
                Return _Policy
            End Get
            Set(value As Byte)
                _Policy = value
            End Set
        End Property

        <CategoryAttribute("General")> _
        Public Property AllowBusControl() As Boolean
            Get
                If _BusController Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End Get
            Set(ByVal value As Boolean)
                ' The existing object is kept when the value does not change, so setting True
                ' again does not discard its sets and settings.
                If value <> AllowBusControl Then
                    If value Then
                        _BusController = New DorbeRen.M1553.BusController.BusController(Me, True)
                        ' During a running test the new bus controller is loaded into hardware
                        ' straight away.
                        If _HW.State = HW_STATE.TEST_RUNNING Then _BusController.LoadBusController()
                    Else
                        _BusController = Nothing
                        ' Dropping the object does not stop the hardware, so while a test runs the
                        ' bus controller on this channel number is switched off explicitly.
                        If _HW.State = HW_STATE.TEST_RUNNING Then SOAR.WAF_1553BCEnable(_HW.GetActiveHandle(True), Me.Number, False, 0)
                    End If
                End If
            End Set
        End Property

        ReadOnly Property BusController() As DorbeRen.M1553.BusController.BusController
            Get
                Return _BusController
            End Get
        End Property

        <CategoryAttribute("General")> _
        Public Property AllowRTEmulation() As Boolean
            Get
                If _RTEmulator Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End Get
            Set(ByVal value As Boolean)
                If value <> AllowRTEmulation Then
                    If value Then
                        _RTEmulator = New DorbeRen.M1553.RTEmulator.RTEmulator(Me, True)
                        ' During a running test the new emulator is loaded into hardware straight
                        ' away.
                        If _HW.State = HW_STATE.TEST_RUNNING Then _RTEmulator.LoadRTEmulator()
                    Else
                        _RTEmulator = Nothing
                        ' While a test runs, dropping the emulator also disables all emulated RTs
                        ' on this channel in hardware.
                        If _HW.State = HW_STATE.TEST_RUNNING Then SOAR.WAF_1553RTDisableAll(_HW.GetActiveHandle(False), Me.Number)
                    End If
                End If
            End Set
        End Property

        ReadOnly Property RTEmulator() As DorbeRen.M1553.RTEmulator.RTEmulator
            Get
                Return _RTEmulator
            End Get
        End Property
        <Browsable(False)> _
        Public ReadOnly Property RTs() As RTCollection
            Get
                Return _RTCollection
            End Get
        End Property
        <Browsable(False)> _
        Default Public ReadOnly Property Item(ByVal Index As Integer) As RT
            Get
                Return _RTCollection(Index)
            End Get
        End Property

        <CategoryAttribute("Thresholds")> _
        Public Property StatusResponseThreshold() As Integer
            Get
                Return _StatusResponseThreshold
            End Get
            Set(ByVal value As Integer)
                _StatusResponseThreshold = value
            End Set
        End Property
        <CategoryAttribute("Thresholds")> _
        Public Property CommandStatusThreshold() As Integer
            Get
                Return _CommandStatusThreshold
            End Get
            Set(ByVal value As Integer)
                _CommandStatusThreshold = value
            End Set
        End Property
        <CategoryAttribute("Thresholds")> _
        Public Property ErrorStatusThreshold() As Integer
            Get
                Return _ErrorStatusThreshold
            End Get
            Set(ByVal value As Integer)
                _ErrorStatusThreshold = value
            End Set
        End Property
        Public Property ModeCodeSubAddress() As Byte
            Get
                Return _ModeCodeSubAddress
            End Get
            'SubAddress must be either 0 (MCs with data words) or 31 (MCs with no data words)
            Set(ByVal Value As Byte)
                ' Any value other than 0 or 31 is ignored without an error, and the previous value
                ' stays.
                If Value = 0 Or Value = 31 Then _ModeCodeSubAddress = Value
            End Set
        End Property
        <CategoryAttribute("General")> _
        Public Property ExtendedProperties() As Integer
            Get
                Return _ExtendedProperties
            End Get
            Set(ByVal value As Integer)
                _ExtendedProperties = value
            End Set
        End Property
        ''' <summary>
        ''' Returns a collection consisting of all messages on this channel
        ''' with Data Items specified as triggers
        ''' </summary>
        ReadOnly Property TriggerMessages() As ArrayList
            Get

                Dim _MessageList As New ArrayList
                Dim _RT As RT
                Dim _RxMessage As RxMessage
                Dim _TxMessage As TxMessage
                Dim _ModeMessage As ModeMessage

                ' The list runs RT by RT, with receive messages, then transmit messages, then mode
                ' messages for each RT.
                For Each _RT In _RTCollection
                    For Each _RxMessage In _RT.RxMessages
                        If _RxMessage.DataItems.HasTriggers Then _MessageList.Add(_RxMessage)
                    Next
                    For Each _TxMessage In _RT.TxMessages
                        If _TxMessage.DataItems.HasTriggers Then _MessageList.Add(_TxMessage)
                    Next
                    For Each _ModeMessage In _RT.ModeMessages
                        If _ModeMessage.DataItems.HasTriggers Then _MessageList.Add(_ModeMessage)
                    Next
                Next

                Return _MessageList

            End Get
        End Property



#End Region
#Region "Methods"
        ''' <summary>
        ''' Initializes a new instance of the Channel class
        ''' </summary>
        ''' <param name="HW">Reference to a HW object</param>
        ''' <param name="Name">Optional channel name</param>
        ''' <param name="Refreshable">Optional refreshable flag</param>
        Public Sub New(ByRef HW As HW, Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False)

            _HW = HW
            _Name = Name
            _RTCollection = New RTCollection(Me, Refreshable)


        End Sub
        ''' <summary>
        ''' Specifies the logging status for all the RTs, messages and data items
        ''' on this channel
        ''' </summary>
        ''' <param name="Logging">Logging status</param>
        Public Sub SetLogging(ByVal Logging As Boolean)

            Dim _RT As RT

            For Each _RT In _RTCollection
                _RT.SetLogging(Logging)
            Next

        End Sub
        ''' <summary>
        ''' Refreshes messages (best used for messages with a large number of
        ''' repetitions). Messages that have been executed <i>n</i> times since the last
        ''' refresh will appear to have n times more repetitions after the refresh
        ''' </summary>
        ''' <param name="RTInfoOnly">Optional flag that specifies whether to refresh RT
        ''' information (status responses, command status registers etc) only. If
        ''' you are not interested in other counters set this flag to <b>True</b> 
        ''' to speed up the refresh time
        ''' </param>
        Public Sub Refresh(Optional ByVal RTInfoOnly As Boolean = False)

            Dim _MustReset As Boolean = False
            Dim _RT As RT

            ' When the hardware is idle nothing is read and the counters are left unchanged.
            If _HW.State <> HW_STATE.IDLE Then

                ' Refresh is switched on only for the duration of this call and is switched off
                ' again only if it was off before.
                If Not _HW.RefreshEnabled Then _HW.RefreshEnabled = True : _MustReset = True

                For Each _RT In _RTCollection
                    _RT.Refresh(RTInfoOnly)
                Next

                If _MustReset Then _HW.RefreshEnabled = False

            End If

        End Sub
        ''' <summary>
        ''' Resets counters for all messages and RTs
        ''' </summary>
        Public Sub ResetCounters()

            Dim _RT As RT

            For Each _RT In _RTCollection
                _RT.ResetCounters()
            Next


        End Sub

        ''' <summary>
        ''' Deletes all stimulus setups and reverts to default settings
        ''' </summary>
        Public Sub Reinitialise()


            Dim _RT As RT

            For Each _RT In _RTCollection
                _RT.Reinitialise()
            Next

            ' Name, Policy, thresholds, ExtendedProperties and Filtered are not reset here.
            _Comment = ""
            ' The fields are cleared directly, so the hardware disable calls in the
            ' AllowBusControl and AllowRTEmulation setters are not made.
            _BusController = Nothing
            _RTEmulator = Nothing
            _ModeCodeSubAddress = 0
            _Amplitude = 100

        End Sub
        ''' <summary>
        ''' Specifies the refreshable status for all the RTs, messages and data items
        ''' on this channel
        ''' </summary>
        ''' <param name="Refreshable">Refreshable status</param>
        Public Sub SetRefreshable(ByVal Refreshable As Boolean)

            Dim _RT As RT
            Dim _RxMessage As RxMessage
            Dim _TxMessage As TxMessage
            Dim _ModeMessage As ModeMessage

            For Each _RT In _RTCollection

                _RT.Refreshable = Refreshable

                For Each _RxMessage In _RT.RxMessages
                    _RxMessage.Refreshable = Refreshable
                Next
                For Each _TxMessage In _RT.TxMessages
                    _TxMessage.Refreshable = Refreshable
                Next
                For Each _ModeMessage In _RT.ModeMessages
                    _ModeMessage.Refreshable = Refreshable
                Next

            Next

        End Sub
        ''' <summary>
        ''' Returns a channel property (see remarks section for details)
        ''' </summary>
        ''' <param name="Property">Property type</param>
        ''' <remarks><p>Property values are defined in the PROPERTY_TYPE Enum</p></remarks>
        Public Function GetProperty(ByVal [Property] As PROPERTY_TYPE) As Long

            Dim Value As Long = 0
            SOAR.WAF_1553GetChannelProperty(_HW.GetActiveHandle(True), Me.Number, [Property], Value)
            Return Value

        End Function
        ''' <summary>
        ''' Returns a string containing the channel name
        ''' </summary>
        Public Overrides Function ToString() As String

            ' Display numbering is 1-based, so an unnamed channel 0 shows as "Channel 1".
            If _Name = "" Then Return "Channel " & Me.Number + 1 Else Return _Name

        End Function
        ''' <summary>
        ''' Deletes the channel
        ''' </summary>
        Public Sub Delete()

            ' Every channel after this one gets a Number one lower.
            _HW.M1553_Channels.Remove(Me)

        End Sub
        ''' <summary>
        ''' Copies settings from another channel to this channel
        ''' </summary>
        ''' <param name="Source"></param>
        Public Sub Copy(ByVal Source As Channel)

            With Source

                _Name = .Name
                ' The value is read through the Byte property, so a fractional source amplitude
                ' arrives rounded.
                _Amplitude = .Amplitude
                _Policy = .Policy
                _ModeCodeSubAddress = .ModeCodeSubAddress
                _Comment = .Comment

                ' These go through the setters, so the objects exist before the Copy below and
                ' hardware is updated during a running test.
                AllowBusControl = .AllowBusControl
                AllowRTEmulation = .AllowRTEmulation

                ' Only the existence of the emulator is copied, not its settings, and thresholds,
                ' ExtendedProperties and Filtered are not copied either.
                If .AllowBusControl Then
                    _BusController.Copy(.BusController)
                End If

                Dim _RT As RT

                For Each _RT In Source.RTs
                    ' RTs are matched by number, so this collection must already contain every RT
                    ' number the source has.
                    _RTCollection(_RT.Number).Copy(_RT)
                Next

            End With

        End Sub


#End Region

        Public Sub Dispose() Implements IDisposable.Dispose

            ' Only references are dropped; the channel stays in the hardware channel list and no
            ' hardware call is made.
            _HW = Nothing
            _RTCollection = Nothing
            _BusController = Nothing
            _RTEmulator = Nothing

        End Sub


#Region "Persistence"

        Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)

            With xmlwr

                .WriteStartElement("channel")
                .WriteAttributeString("type", "0")
                ' Booleans are written as "True" or "False", which CBool in LoadXML reads back.
                .WriteAttributeString("buscontroller", AllowBusControl)
                ' "bcenabled" is written only when a bus controller exists, and LoadXML reads it
                ' only in that case too.
                If AllowBusControl Then .WriteAttributeString("bcenabled", CStr(_BusController.Enabled))
                .WriteAttributeString("rtemulator", AllowRTEmulation)
                If AllowRTEmulation Then .WriteAttributeString("rtemenabled", CStr(_RTEmulator.Enabled))

                .WriteAttributeString("name", _Name)
                .WriteAttributeString("filtered", _Filtered)

                If _ExtendedProperties <> 0 Then .WriteElementString("extendedproperties", CStr(_ExtendedProperties))
                ' The amplitude is always written, so a zero value is restored on load.
                .WriteElementString("amplitude", CStr(_Amplitude))
                ' 0 is the default, so it is omitted.
                If _ModeCodeSubAddress <> 0 Then .WriteElementString("modecodesubaddress", CStr(_ModeCodeSubAddress))
                If _Comment <> "" Then .WriteElementString("comment", _Comment)

                .WriteStartElement("rts")
                Dim _RT As RT
                For Each _RT In _RTCollection
                    _RT.SaveXML(xmlwr)
                Next
                .WriteEndElement()

                ' "sets" is written only with a bus controller, because LoadXML adds the sets to
                ' _BusController without checking that it exists.
                If AllowBusControl Then
                    .WriteStartElement("sets")
                    Dim _Set As DorbeRen.M1553.BusController.Set
                    For Each _Set In _BusController.Sets
                        _Set.SaveXML(xmlwr)
                    Next
                    .WriteEndElement()
                End If

                If AllowRTEmulation Then
                    ' A response time of 10 is not written, so on load a missing element leaves
                    ' the emulator's own value in place.
                    If _RTEmulator.RTResponseTime <> 10 Then .WriteElementString("rtresponsetime", CStr(_RTEmulator.RTResponseTime))
                End If


                .WriteEndElement()

            End With

        End Sub

        Friend Sub LoadXML(ByRef xmlrd As XmlTextReader)

            With xmlrd

                _Name = .GetAttribute("name")

                ' Bus control and emulation must be created before their "enabled" flags and child
                ' elements are applied.
                AllowBusControl = CBool(.GetAttribute("buscontroller"))
                If AllowBusControl Then _BusController.Enabled = CBool(.GetAttribute("bcenabled"))
                AllowRTEmulation = CBool(.GetAttribute("rtemulator"))
                If AllowRTEmulation Then _RTEmulator.Enabled = CBool(.GetAttribute("rtemenabled"))

                'Compatibility with older versions
                If .GetAttribute("filtered") <> "" Then _Filtered = CBool(.GetAttribute("filtered"))

                ' Child elements are read until the reader reaches the end tag named "channel",
                ' and an empty channel element has no children to read.
                If Not .IsEmptyElement And .IsStartElement Then
                    .Read()
                    While .LocalName <> "channel"
                        Select Case .LocalName
                            Case "extendedproperties" : _ExtendedProperties = CInt(.ReadString)
                            Case "amplitude" : _Amplitude = CDbl(.ReadString)
                            Case "rtresponsetime"
                                ' Without an emulator the value is skipped and is not read.
                                If AllowRTEmulation Then _RTEmulator.RTResponseTime = CDbl(.ReadString)
                            Case "modecodesubaddress" : _ModeCodeSubAddress = CByte(.ReadString)
                            Case "comment" : _Comment = .ReadString
                            Case "rts"
                                If Not .IsEmptyElement And .IsStartElement Then
                                    .Read()
                                    While .LocalName <> "rts"
                                        Select Case .LocalName
                                            ' The "number" attribute indexes an existing RT, so
                                            ' RTs are not created here and an out-of-range number
                                            ' fails.
                                            Case "rt" : _RTCollection(CInt(.GetAttribute("number"))).LoadXML(xmlrd)
                                        End Select
                                        .Read()
                                    End While
                                End If
                            Case "sets"
                                If Not .IsEmptyElement And .IsStartElement Then
                                    .Read()
                                    Dim _Set As DorbeRen.M1553.BusController.Set
                                    While .LocalName <> "sets"
                                        Select Case .LocalName
                                            Case "set"
                                                ' Each set element adds a new set under its saved
                                                ' name, and the set then reads its own content.
                                                _Set = _BusController.Sets.Add(.GetAttribute("name"), 0)
                                                _Set.LoadXML(xmlrd)
                                        End Select
                                        .Read()
                                    End While
                                End If
                        End Select
                        ' ReadString leaves the reader on a child's end tag, so this Read moves
                        ' past it before the next name is checked.
                        .Read()
                    End While

                End If

            End With

        End Sub


#End Region

    End Class
End Namespace
