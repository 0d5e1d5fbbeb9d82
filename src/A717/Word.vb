Imports System.ComponentModel

Namespace A717
''' <summary>
''' A Data item within a specific A717 word. Data items are what is created and stored in
''' a log file. Words contain one or more slices of a data items.
''' </summary>
Public Class Word
    Implements IMessage

#Region "Private Variables"
    ''' <summary>The HW object to which this word belongs.</summary>
    Private _HW As HW

    ''' <summary>The word index of this word within the sub frame (12 bit, 0 to 4095)</summary>
    Private _Number As Integer

    ''' <summary>The direction of flow of this word (RX or TX)</summary>
    Private _Flow As FLOW_TYPE

    ''' <summary>The name for this data item.</summary>
    Private _Name As String

    ''' <summary>Logged variable to indicate that this word is stored into a log file.</summary>
    Private _Logged As Boolean

    ''' <summary>How long (in decimal milliseconds) since the last word with this subframe/index was captured.</summary>
    Private _Age As Long

    ''' <summary>The number of words with this subframe/index that have been received.</summary>
    Private _MsgCount As Long

    ''' <summary>How long (in decimal milliseconds) the time interval was between the last two received words with this subframe/index.</summary>
    Private _LastInterval As Long

    ''' <summary>The frame count that the last word with this subframe/index was captured relative to the start of frame.</summary>
    Private _ReceivedAt As Long

    ''' <summary>The word status (if data was received or not).</summary>
    Private _Status As WORD_STATUS

    ''' <summary>
    ''' This is the owning subframe. Channel and Index, and the channel number used in every
    ''' hardware call, are all reached through it.
    ''' </summary>
    Friend _SubFrame As SubFrame

    ''' <summary>The number of times that the last word with this subframe/index displayed a message error.</summary>
    Private _MsgErrorCount As Long

    ''' <summary>Synchronisation status of the current word (For RX only)</summary>
    Private _SyncFOM As FOM = FOM.NO_DATA

    ''' <summary>Indicates a word encoding error (For RX only)</summary>
    Private _EncodingError As Boolean = False

    ''' <summary>Indicates the input typeANY|RZ|BiPh (For RX only)</summary>
    Private _InputSource As SOURCE_TYPE

    ''' <summary>The raw word.</summary>
    Private _Raw As Short = 0

    ''' <summary>Any comments to this word.</summary>
    Private _Comment As String

#End Region

#Region "Public Data Items"

    ''' <summary>The data items contained in this word.</summary>
    Private _DataItems As New DataItemCollection(Me)

    Private _Value As New DataSource(Me)

#End Region

#Region "Constructor and Destructors"

    ''' <summary>
    ''' Create a new instance of a Word object. This object is used for both RX and TX Words.
    ''' </summary>
    ''' <param name="SubFrame">The sub frame to which this word belongs.</param>
    ''' <param name="WordNumber">The number for this word at the current frequency.</param>
    ''' <param name="Name">The name of this word</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef SubFrame As SubFrame, ByVal WordNumber As Integer, Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False)

        ' The SubFrame must already be attached to a channel, because the HW object and the flow
        ' direction are both taken from it.
        _HW = SubFrame.Channel._HW
        _SubFrame = SubFrame

        ' The flow is decided by comparing the channel's full runtime type name as a string. Any
        ' channel type other than exactly DorbeRen.A717.RxChannel is treated as TX, including
        ' a subclass of RxChannel.
        If Channel.GetType.ToString = "DorbeRen.A717.RxChannel" Then
            _Flow = FLOW_TYPE.RX
        Else
            _Flow = FLOW_TYPE.TX
        End If

        _Number = WordNumber
        _Name = Name
        _Refreshable = Refreshable

    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Reinitiliase this word to it built in state.
    ''' </summary>
    Public Sub Reinitialise() Implements IMessage.Reinitialise

        ' Only the definition is cleared: name, logged flag and data items. Counters and the
        ' comment are kept. Logged is cleared on the field directly, so no log filter call is
        ' made.
        _Name = ""
        _Logged = False
        _DataItems.Clear()

    End Sub

    ''' <summary>
    ''' Resets all of the count variables and data items in this word.
    ''' </summary>
    Public Sub ResetCounters() Implements IMessage.ResetCounters

        ' Counters are cleared locally only and nothing is sent to the hardware. The next refresh
        ' that reads the hardware overwrites them.
        _Age = 0
        _MsgCount = 0
        _LastInterval = 0
        _ReceivedAt = 0
        _Status = WORD_STATUS.NO_DATA_RECEIVED
        _MsgErrorCount = 0

        _DataItems.Reset()

    End Sub

    ''' <summary>
    ''' Refresh the counters for this word then refresh every data item in this word.
    ''' </summary>
    Public Sub Refresh() Implements IMessage.Refresh

        Dim AF_Word As DorbeRen.HW_DLLS.SOAR.AF_A717Word
        Dim RetVal As Integer
        Dim RestoreRefresh As Boolean = False

        ' Words on channels numbered beyond what the active device or log file reports are skipped
        ' and keep their last values. In IDLE only a negative channel number is rejected.
        Select Case _HW.State

            Case HW_STATE.TEST_RUNNING
                'is The Channel Still within the limit?
                If _Flow = FLOW_TYPE.RX And _SubFrame.Channel.Number >= _HW.ActiveDevice.A717RxChannelCount Then Exit Sub
                If _Flow = FLOW_TYPE.TX And _SubFrame.Channel.Number >= _HW.ActiveDevice.A717TxChannelCount Then Exit Sub
            Case HW_STATE.PLAYBACK_RUNNING, HW_STATE.CONVERSION_RUNNING
                If _Flow = FLOW_TYPE.RX And _SubFrame.Channel.Number >= _HW.ActiveLogFile.A717RxChannelCount Then Exit Sub
                If _Flow = FLOW_TYPE.TX And _SubFrame.Channel.Number >= _HW.ActiveLogFile.A717TxChannelCount Then Exit Sub
            Case HW_STATE.IDLE
                If _SubFrame.Channel.Number < 0 Then Exit Sub

        End Select

        ' Only refreshable words are read from the hardware, and never while IDLE.
        If _Refreshable And _HW.State <> HW_STATE.IDLE Then

            'We don't use the zero index in case we are in playback or conversion mode
            Dim AFHandle As AF_HANDLE = _HW.GetActiveHandle(False)

            'If not logging then set Refresh Flag
            If Not _HW.RefreshEnabled Then
                ' The latest-word read is done with refresh enabled. If it was off, it is turned
                ' on for this call and RestoreRefresh records that it must be turned back off.
                _HW.RefreshEnabled = True
                RestoreRefresh = True
            End If

            'Set the Subframe and index in the AirFile A717Word Structure

            AF_Word.subframe = Convert.ToUInt16(_SubFrame.Number)
            ' Subframe and index go through Convert.ToUInt16, which throws OverflowException for a
            ' negative number.
            AF_Word.index = Convert.ToUInt16(_Number)

            If _Flow = FLOW_TYPE.RX Then
                RetVal = HW_DLLS.SOAR.WAF_A717RxLatestWord(AFHandle, Channel.Number, AF_Word)
            Else
                RetVal = HW_DLLS.SOAR.WAF_A717TxLatestWord(AFHandle, Channel.Number, AF_Word)
            End If

            ' Zero and the one other listed code are both treated as a usable read. Any other
            ' value is passed to RaiseHardwareError and the counters keep their previous values.
            If RetVal <> 0 And RetVal <> HW_DLLS.SOAR.AF_ERROR.AF_ERROR_NO_DATA Then
                If RestoreRefresh Then _HW.RefreshEnabled = False
                _HW.RaiseHardwareError(CStr(RetVal))
                Exit Sub
            End If

            _Age = Convert.ToInt64(AF_Word.age)
            _MsgCount = Convert.ToInt64(AF_Word.count)
            _LastInterval = Convert.ToInt64(AF_Word.last_interval)
            _ReceivedAt = Convert.ToInt64(AF_Word.received_at)
            ' Convert.ToInt16 throws rather than wrapping if the raw field holds a value above
            ' 32767.
            _Raw = Convert.ToInt16(AF_Word.raw)

            If _MsgCount > 0 Then
                Dim Handle As AF_HANDLE = AFHandle
                ' The error count is only queried once a word has arrived, and is forced to zero
                ' otherwise. The property path comes from the flow name, channel and word number,
                ' for example A717RX(0)\Word(5)\Total Errors.
                HW_DLLS.SOAR.WAF_PropValue(Handle, "A717" & _Flow.ToString & "(" & Channel.Number & ")\Word(" & Me._Number & ")\Total Errors", CType(2, HW_DLLS.SOAR.AF_PROP), _MsgErrorCount, 0)
            Else
                _MsgErrorCount = 0
            End If


            Dim WordStatusTheshold As Integer = Channel.WordStatusThreshold

            ' A threshold of zero disables the age test. Otherwise the word counts as received
            ' only while its age is below the threshold: with a threshold of 1000, age 999 gives
            ' DATA_RECEIVED and age 1000 gives NO_DATA_RECEIVED.
            If _MsgCount > 0 And (WordStatusTheshold = 0 Or WordStatusTheshold > _Age) Then
                _Status = WORD_STATUS.DATA_RECEIVED
            Else
                _Status = WORD_STATUS.NO_DATA_RECEIVED
            End If

            'Extract the word status into the desired variables
            ExtractWordStatus(Convert.ToInt32(AF_Word.status), _SyncFOM, _EncodingError, _InputSource)

            'If there was a message then refresh the data items connected to this word
            If _MsgCount > 0 Then
                ' Data items are decoded only once a word has arrived, so they keep their previous
                ' display values while the count is zero.
                RefreshDataItems()
            End If
            If RestoreRefresh Then
                _HW.RefreshEnabled = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Serialises this Word into the specified XML build.
    ''' </summary>
    ''' <param name="xml">The XML build which is the output of serialisation.</param>
    ''' <param name="params">Specifies optional information to be included in the XML.</param>
    Public Sub Serialise(ByRef xml As System.Text.StringBuilder, ByRef params As SerialisationParams) Implements IMessage.Serialise

        Dim hexstr As String

        hexstr = New String(Hex(_Raw))

        ' Indent is a count of tab characters to repeat.
        xml.Append(Chr(9), params.Indent)

        If _Flow = FLOW_TYPE.RX Then
            xml.Append("<RXWD")
        Else
            xml.Append("<TXWD")
        End If

        If params.IncludeMessageNo Then xml.AppendFormat(" N='{0}'", params.MessageNo)
        If params.IncludeTime Then xml.AppendFormat(" T='{0}'", Format(params.Time, "0.000"))
        If params.IncludeChannelNo Then xml.AppendFormat(" C='{0}'", Channel.Number)

        'Word status
        If _MsgCount = 0 Then
            ' With no words received the element is closed at once with F='NO_DATA'. SF, IDX, the
            ' raw value and the data items are all omitted.
            xml.Append(" F='NO_DATA'/>")
            xml.Append(vbCrLf)
            Exit Sub
        End If

        'Subframe and word index number
        xml.AppendFormat(" SF='{0}'", _SubFrame.Number)
        xml.AppendFormat(" IDX='{0}'", _Number)

        'Message count
        If params.IncludeCount Then xml.AppendFormat(" O='{0}'", _MsgCount)

        'FOM for received words (Full does not need to be included).
        If _Flow = FLOW_TYPE.RX AndAlso _SyncFOM <> FOM.FULL Then xml.Append(" FOM='" & _SyncFOM.ToString & "'")

        'Encoding error indicator
        If _EncodingError Then xml.Append(" EE='1'")

        'Input type for received words.
        If _Flow = FLOW_TYPE.RX Then
            ' Any source other than Harvard biphase, including the default value, is written as
            ' RZ.
            If _InputSource = SOURCE_TYPE.HARVARD_BIPHASE Then
                xml.Append(" IS='BiPh'")
            Else
                xml.Append(" IS='RZ'")
            End If
        End If

        'Word name
        If params.IncludePackageDef And _Name <> "" Then xml.AppendFormat(" Name='{0}'", System.Security.SecurityElement.Escape(_Name))

        'Raw word value
        If hexstr.Length > 3 Then
            ' The raw value is always written as exactly three hex digits. A5 becomes 0A5, and -1
            ' (FFFF from Hex on a Short) keeps only its low digits, FFF.
            hexstr = hexstr.Substring(hexstr.Length - 3)
        ElseIf hexstr.Length < 3 Then
            hexstr = hexstr.PadLeft(3, "0"c)
        End If
        xml.AppendFormat(" R='{0}'", hexstr)

        'Include data items if required.
        If params.IncludePackageDef And _DataItems.Count > 0 Then
            ' Data items are nested only when package definitions are requested. Otherwise the
            ' element is self-closed even when the word has data items.
            xml.Append(">")
            xml.Append(vbCrLf)
            _DataItems.Serialise(xml, params.Indent + 1)
            xml.Append(Chr(9), params.Indent)
            If _Flow = FLOW_TYPE.RX Then
                xml.Append("</RXWD>")
            Else
                xml.Append("</TXWD>")
            End If
        Else
            xml.Append("/>")
        End If

        xml.Append(vbCrLf)

    End Sub

    ''' <summary>
    ''' The reset is passed to every data item, and the word itself holds no trigger state.
    ''' </summary>
    Public Sub ResetTriggers() Implements IMessage.ResetTriggers

        Dim DataItem As DataItem
        For Each DataItem In _DataItems
            DataItem.ResetTriggers()
        Next

    End Sub

    ''' <summary>
    ''' Copies the name, comment and data items of another word into this word.
    ''' </summary>
    ''' <param name="Source">The word to copy from.</param>
    Public Sub Copy(ByVal Source As Word)

        Dim NewItem As DataItem
        Dim SourceItem As DataItem

        ' Only the definition is copied. Counters, logged, refreshable and the raw value stay as
        ' they were. Existing data items are cleared first, so a word copied onto itself ends up
        ' with none.
        With Source
            _Name = .Name
            _Comment = .Comment
            _DataItems.Clear()

            For Each SourceItem In Source.DataItems
                ' Each item is added with an empty name and then takes all its settings from the
                ' source item.
                NewItem = _DataItems.Add("")
                NewItem.Copy(SourceItem)
            Next
        End With

    End Sub


#End Region

#Region "Public Properties"


    ''' <summary>
    ''' The data source information for this word.
    ''' </summary>
    ''' <value>DataSource.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property Value() As DataSource
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>
    ''' Logged variable to indicate that this word is stored into a log file.
    ''' </summary>
    ''' <value>Boolean.</value>
    ''' <remarks></remarks>
    <Category("Word")> _
    Public Property Logged() As Boolean
        Get
            Return _Logged
        End Get
        Set(ByVal Value As Boolean)

            'Changed so that all channels can be logged at the same time
            Dim ret As Integer
            ' The field changes only when SetLogging returns zero. In IDLE no hardware call is
            ' made and the value is stored directly.
            ret = SetLogging(Value)
            If ret = 0 Then _Logged = Value

        End Set
    End Property

    <Category("General")> _
    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal Value As String)
            _Comment = Value
        End Set
    End Property
    ''' <summary>
    ''' Read only. Returns the sub frame to which this word belongs.
    ''' </summary>
    ''' <value>The subframe to which this word belongs.</value>
    ''' <remarks></remarks>
    <Category("General")> _
    Public ReadOnly Property SubFrame() As SubFrame
        Get
            Return _SubFrame
        End Get
    End Property

    ''' <summary>
    ''' Read only. Returns true if this word is a barker code. Barker Codes occur at the start of a subframe.
    ''' </summary>
    ''' <value>True if this word is a barker code.</value>
    ''' <remarks></remarks>
    <Category("General")> _
    Public ReadOnly Property BarkerCode() As Boolean
        Get
            If Number = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The data items in this word.
    ''' </summary>
    ''' <value>DataItemCollection.</value>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Public Property DataItems() As DataItemCollection
        Get
            Return _DataItems
        End Get
        Set(ByVal Value As DataItemCollection)
            _DataItems = Value
        End Set
    End Property

    ''' <summary>
    ''' The data items in this word.
    ''' </summary>
    ''' <param name="Index">The numeric array index</param>
    ''' <value>DataItem.</value>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Default Public ReadOnly Property Item(ByVal Index As Integer) As DataItem
        Get
            ' An out-of-range index or an unknown ID returns Nothing instead of throwing.
            Try
                Return _DataItems.DataItem(Index)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <Browsable(False)> _
    Default Public ReadOnly Property Item(ByVal ID As String) As DataItem
        Get
            Try
                Return _DataItems.DataItem(ID)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Word index of this word at the current frequency. 12 bit (0-4095).
    ''' </summary>
    ''' <value>Numeric Index.</value>
    ''' <remarks></remarks>
    <Category("Word")> _
    Public ReadOnly Property Number() As Integer
        Get
            Return _Number
        End Get
    End Property

    ''' <summary>
    ''' The index of the current word
    ''' </summary>
    ''' <value>Index</value>
    ''' <remarks>This is a nontransparent index that does not map to ArrinC7 nor AF</remarks>
    Public ReadOnly Property Index() As Integer
        Get
            ' This is the position in the subframe's word list, not the word number, and it is -1
            ' if the word is not in the list. SaveXML writes this value as the index attribute.
            Return _SubFrame.Words.IndexOf(Me)
        End Get
    End Property

    ''' <summary>
    ''' Returns the direction of flow (Rx or Tx) of this word.
    ''' </summary>
    ''' <value>Flow direction.</value>
    ''' <remarks></remarks>
    <Category("Word")> _
    Public ReadOnly Property Flow() As FLOW_TYPE
        Get
            Return _Flow
        End Get
    End Property

    ''' <summary> 
    ''' Returns the channel to which this word belongs.
    ''' </summary>
    ''' <value>Channel.</value>
    ''' <remarks></remarks>
    <Category("Word")> _
    Public ReadOnly Property Channel() As BaseChannel
        Get
            Return _SubFrame.Channel
        End Get
    End Property

    ''' <summary>
    ''' Get/set the name of this data item.
    ''' </summary>
    ''' <value>The string name of this data item.</value>
    ''' <remarks></remarks>
    <Category("General")> _
    Public Property Name() As String Implements IMessage.Name
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value

        End Set
    End Property

    ''' <summary>
    ''' How long since the last word with this subframe/index was captured.
    ''' </summary>
    ''' <value>Age.</value>
    ''' <remarks></remarks>
    <Category("Counters")> _
    Public ReadOnly Property Age() As Long Implements IMessage.Age
        Get
            Return _Age
        End Get
    End Property

    ''' <summary>
    ''' The number of words with this subframe/index that have been received.
    ''' </summary>
    ''' <value>Word count.</value>
    ''' <remarks></remarks>
    <Category("Counters")> _
    Public ReadOnly Property MsgCount() As Long Implements IMessage.MsgCount
        Get
            Return _MsgCount
        End Get
    End Property

    ''' <summary>
    ''' How long the time interval was between the last two received words with this subframe/index.
    ''' </summary>
    ''' <value>Interval in 10's of milliseconds.</value>
    ''' <remarks></remarks>
    <Category("Counters")> _
    Public ReadOnly Property LastInterval() As Long Implements IMessage.LastInterval
        Get
            Return _LastInterval
        End Get
    End Property

    ''' <summary>
    ''' The frame count that the last word with this subframe/index was captured relative to the start of frame.
    ''' </summary>
    ''' <value>Frame count.</value>
    ''' <remarks></remarks>
    <Category("Counters")> _
    Public ReadOnly Property ReceivedAt() As Long Implements IMessage.ReceivedAt
        Get
            Return _ReceivedAt
        End Get
    End Property

    ''' <summary>
    ''' Returns the type of bus on which this word is received/transmitted.
    ''' </summary>
    ''' <value>Bus type.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property BusType() As BUS_TYPE Implements IMessage.BusType
        Get
            Return BUS_TYPE.A717
        End Get
    End Property

    ''' <summary>
    ''' The word status (if any data was received or not).
    ''' </summary>
    ''' <value>Status.</value>
    ''' <remarks></remarks>
    <Category("General")> _
    Public ReadOnly Property Status() As WORD_STATUS
        Get
            Return _Status
        End Get
    End Property

    ''' <summary>
    ''' The raw word data.
    ''' </summary>
    ''' <value>16 bit word.</value>
    ''' <remarks></remarks>
    <Category("Word")> _
    Public ReadOnly Property Raw() As Integer
        Get
            Return _Raw
        End Get
    End Property

    ''' <summary>
    ''' Whether or not this word is refreshed from the hardware.
    ''' </summary>
    ''' <value>Boolean.</value>
    ''' <remarks></remarks>
    Private _Refreshable As Boolean
    <Category("General")> _
    Public Property Refreshable() As Boolean Implements IMessage.Refreshable
        Get
            Return _Refreshable
        End Get
        Set(ByVal Value As Boolean)
            _Refreshable = Value
        End Set
    End Property

    ''' <summary>
    ''' Synchronisation status of the current word (For RX only).
    ''' </summary>
    ''' <value>FOM.</value>
    ''' <remarks></remarks>
    <Category("Status")> _
    Public ReadOnly Property SyncFOM() As FOM
        Get
            ' TX words always report TRANSMIT. RX words report NO_DATA while the status is
            ' NO_DATA_RECEIVED, which hides the last decoded FOM once the word has aged past the
            ' threshold.
            If TypeOf Channel Is DorbeRen.A717.TxChannel Then
                Return FOM.TRANSMIT
            Else
                If _Status = WORD_STATUS.NO_DATA_RECEIVED Then
                    Return FOM.NO_DATA
                Else
                    Return _SyncFOM
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indicates a word encoding error (For RX only).
    ''' </summary>
    ''' <value>Boolean.</value>
    ''' <remarks></remarks>
    <Category("Status")> _
    Public ReadOnly Property EncodingError() As Boolean
        Get
            Return _EncodingError
        End Get
    End Property

    ''' <summary> 
    ''' Indicates the input type ANY|RZ|BiPh (For RX only).
    ''' </summary>
    ''' <value>Input type.</value>
    ''' <remarks></remarks>
    <Category("Status")> _
    Public ReadOnly Property InputSource() As SOURCE_TYPE
        Get
            Return _InputSource
        End Get
    End Property

    ''' <summary>
    ''' The number of times that the last word with this subframe/index displayed a message error.
    ''' </summary>
    ''' <value>Error count.</value>
    ''' <remarks></remarks>
    <Category("Counters")> _
    Public ReadOnly Property MsgErrorCount() As Long
        Get
            Return _MsgErrorCount
        End Get
    End Property

    ''' <summary>
    ''' Indicates if the value of this item is modified in memory.
    ''' </summary>
    ''' <value>Boolean.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsModified() As Boolean
        Get
            ' A word counts as modified only when it has a name, a comment or a data item. A
            ' logged flag on its own does not count, so SaveXML writes nothing for such a word.
            If _Name <> "" Or _Comment <> "" Or _DataItems.Count > 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' This is reachable only through IMessage and always reports GOOD.
    ''' </summary>
    Private ReadOnly Property Parity() As PARITY Implements IMessage.Parity
        Get
            Return PARITY.GOOD
        End Get
    End Property

#End Region

#Region "Overides"
    ''' <summary>
    ''' Overriden ToString() Method.
    ''' </summary>
    ''' <returns>Word name or number if not defined.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String Implements IMessage.ToString

        If _Name = "" Then
            ' The number is padded to four digits, for example word 5 named ALT gives 0005 ALT.
            Return Format(_Number, "0000")
        Else
            Return Format(_Number, "0000") & " " & _Name
        End If

    End Function
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Low level privaate method to set logging status of word.
    ''' </summary>
    ''' <param name="Logging">Logging true or false.</param>
    ''' <returns>Long integer indicating the error return from the AirFile.dll otherwise zero.</returns>
    ''' <remarks></remarks>
    Private Function SetLogging(ByVal Logging As Boolean) As Integer

        ' In IDLE no hardware call is made and the function returns zero, so the caller just
        ' stores the flag.
        If _HW.State <> HW_STATE.IDLE Then
            'Set up the A717 word structure
            Dim AF_Word As HW_DLLS.SOAR.AF_A717Word
            Dim AfHandle As AF_HANDLE = _HW.GetActiveHandle(False)
            Dim RetVal As Integer

            AF_Word.subframe = Convert.ToUInt16(_SubFrame.Number)
            AF_Word.index = Convert.ToUInt16(_Number)
            If _Flow = FLOW_TYPE.RX Then
                RetVal = HW_DLLS.SOAR.WAF_A717RxLogFilterWord(AfHandle, Channel.Number, AF_Word, Logging)

            Else
                ' The TX call takes the flag as an integer, and in VB CInt(True) is -1, not 1.
                RetVal = HW_DLLS.SOAR.WAF_A717TxLogFilterWord(AfHandle, Channel.Number, AF_Word, CInt(Logging))


            End If

            If RetVal <> 0 Then Return RetVal

        End If

    End Function
    ''' <summary>
    ''' Decodes each data item from the current raw word. Items whose stored raw value already
    ''' matches are skipped, so decoding and trigger checks happen at most once per change of raw
    ''' value.
    ''' </summary>
    Private Sub RefreshDataItems()

        Dim CVStruct As HW_DLLS.CONVERT.CV_CONVERSION
        Dim RetVal As Integer

        With CVStruct
            Dim DataItem As DataItem
            For Each DataItem In _DataItems
                .msb_pos = DataItem.MSBPos
                .length = DataItem.Length
                .msb_weight = DataItem.MSBWeight
                .sign_pos = DataItem.SignPos
                .enum_text = DataItem.EnumText
                .precision = DataItem.Precision
                .positive = DataItem.PositivePrefix
                .negative = DataItem.NegativePrefix

                If _Raw <> DataItem._Value.Raw Then
                    'We only need to decode if the raw value differs from the last time this DataItem was decoded
                    DataItem._Value._Raw = _Raw

                    ' The item's raw value is updated before decoding. After a failed decode the
                    ' display shows !ERROR! and that same raw value is not decoded again.
                    RetVal = HW_DLLS.CONVERT.WCV_Decode(DataItem.ConversionType, CVStruct, DataItem._Value._DisplayValue, _Raw)
                    If RetVal <> 0 Then
                        DataItem._Value._DisplayValue = "!ERROR!"
                    End If

                    ' Triggers are evaluated only while logging, and only for enabled items with
                    ' at least one trigger. ReceivedAt is passed as the trigger time.
                    If _HW.LoggingEnabled AndAlso DataItem.TriggersEnabled AndAlso DataItem.Triggers.Count > 0 Then
                        DataItem.CheckTriggers(DataItem._Value._Value, _ReceivedAt, _HW)
                    End If

                End If

            Next
        End With

    End Sub

    ''' <summary>
    ''' Decodes the Key Bytes and stores result in differnet properties.
    ''' </summary>
    ''' <param name="word_status">Long Integer containing status information about the word.</param>
    ''' <param name="SyncFOM">Long Integer containing sync info.</param>
    ''' <param name="EncodingError">Long Integer containing encoding error info.</param>
    ''' <param name="InputSource">STG_TYPE defining source of data.</param>
    ''' <remarks></remarks>
    Protected Sub ExtractWordStatus(ByVal word_status As Integer, ByRef SyncFOM As FOM, ByRef EncodingError As Boolean, ByVal InputSource As SOURCE_TYPE)

        ' Bits 0-1 give the FOM, bit 2 the encoding error and bit 3 the RX input source. For
        ' example, status 13 (binary 1101) gives FOM value 1, an encoding error and BIPOLAR_RZ.
        SyncFOM = word_status And 3

        If (word_status And 4) <> 0 Then
            _EncodingError = True
        Else
            _EncodingError = False
        End If

        ' TX words always get TX_UNKNOWN, whatever bit 3 holds.
        If _Flow = FLOW_TYPE.TX Then
            _InputSource = SOURCE_TYPE.TX_UNKNOWN
        Else
            If (word_status And 8) <> 0 Then
                _InputSource = SOURCE_TYPE.BIPOLAR_RZ
            Else
                _InputSource = SOURCE_TYPE.HARVARD_BIPHASE
            End If
        End If

    End Sub

#End Region

#Region "XML Methods (Load and Save)"
    ''' <summary>Save this word's settings to an XML file.</summary>
    ''' <param name="xmlwr">Reference to the open XmlTextWriter.</param>
    ''' <remarks>This is called from the subframe.Save which is called from the 717 channel save.
    ''' It gets called only if the word status is IsModified.</remarks>
    Friend Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

        With xmlwr

            ' An unmodified word writes no element at all.
            If Me.IsModified Then
                'Only save if the word is modified 

                'Save the Word element
                .WriteStartElement("word")
                .WriteAttributeString("index", CStr(Me.Index))
                .WriteAttributeString("name", _Name)

                'Save the logged element to set (if word is logged, include logged element)
                If _Logged Then .WriteElementString("logged", CStr(_Logged))

                'Save the comment
                If _Comment <> "" Then .WriteElementString("comment", _Comment)

                'Save data items
                If _DataItems.Count > 0 Then
                    .WriteStartElement("dataitems")
                    Dim DataItem As DataItem
                    For Each DataItem In _DataItems
                        DataItem.SaveXML(xmlwr)
                    Next DataItem
                    .WriteEndElement() 'close dataitems
                End If

                xmlwr.WriteEndElement() 'close word

            End If
        End With

    End Sub

    ''' <summary>Load this word's settings from an XML file.</summary>
    ''' <param name="xmlrd">Reference to the open XmlTextReader.</param>
    ''' <remarks>This is called from the subframe.Load which is called from the 717 channel load.</remarks>
    Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

        With xmlrd
            'This reader will be position at the word element start:

            _Name = .GetAttribute("name")

            ' The reader is expected on the word start element. An empty word element only sets
            ' the name. Otherwise reading stops at the next node named word, normally the end tag.
            If Not .IsEmptyElement And .IsStartElement Then

                xmlrd.Read()
                Dim elem_name As String

                Do Until xmlrd.LocalName = "word"

                    elem_name = xmlrd.LocalName
                    Select Case elem_name

                        Case "logged"
                            ' This reads back the text that SaveXML wrote with CStr, such as True.
                            _Logged = CBool(.ReadString()) 'Set the logging status

                        Case "comment"
                            _Comment = .ReadString()

                        Case "dataitems"
                            If Not .IsEmptyElement And .IsStartElement Then
                                xmlrd.Read()
                                Dim DataItem As DataItem
                                'get the name for this data item so we can add it.
                                Do Until xmlrd.LocalName = "dataitems"
                                    Select Case xmlrd.LocalName
                                        Case "dataitem"
                                            ' Each dataitem element adds a new item. Loading into
                                            ' a word that already has items appends to them rather
                                            ' than replacing them.
                                            DataItem = _DataItems.Add(.GetAttribute("name"))
                                            DataItem.LoadXML(xmlrd)
                                    End Select
                                    xmlrd.Read()
                                Loop
                            End If
                    End Select
                    xmlrd.Read()
                Loop

            End If


        End With

    End Sub

#End Region

End Class
End Namespace
