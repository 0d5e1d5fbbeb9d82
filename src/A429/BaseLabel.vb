Imports System.ComponentModel
Imports System.Text
Imports System.Xml

Namespace A429
''' <summary>
''' Shared state and bit helpers for one ARINC 429 label on a channel. Subclasses supply refresh,
''' serialisation, trigger reset and XML persistence.
''' </summary>
Public MustInherit Class BaseLabel
    Implements IMessage

#Region "Protected Members"


    ''' <summary>Parent Hardware class</summary>
    ''' <remarks>Read Only</remarks>
    Protected _HW As HW
    
    ''' <summary>Parent Channel</summary>
    ''' <remarks></remarks>
    Friend _Channel As BaseChannel

    ''' <summary>Label Number</summary>
    ''' <remarks></remarks>
    Protected _Number As Integer

    ''' <summary>Type of channel that this label occurs on</summary>
    ''' <remarks></remarks>
    Protected _Flow As FLOW_TYPE

    ''' <summary>Range of SDI Values</summary>
    ''' <remarks></remarks>
    Protected _SDI As SDI_VALUES

    ''' <summary>Range of SSM Values</summary>
    ''' <remarks></remarks>
    Protected _SSM As SSM_VALUES

    ''' <summary>Label Name</summary>
    ''' <remarks></remarks>
    Protected _Name As String

    ''' <summary>Indicates if the message can be refreshed</summary>
    ''' <remarks></remarks>
    Protected _Refreshable As Boolean

    ''' <summary>Is this item being logged?</summary>
    ''' <remarks></remarks>
    Protected _Logged As Boolean

    ''' <summary>Message age</summary>
    ''' <remarks></remarks>
    Protected _Age As Long

    ''' <summary>Message count</summary>
    ''' <remarks></remarks>

    Protected _MsgCount As Long

    ''' <summary>Age of last interval between messages in milliseconds</summary>
    ''' <remarks></remarks>
    Protected _LastInterval As Long

    ''' <summary>Counter for when a message was last received</summary>
    ''' <remarks></remarks>
    Protected _ReceivedAt As Long

    ''' <summary>Label Status</summary>
    ''' <remarks></remarks>
    Protected _Status As LABEL_STATUS

    ''' <summary>Is the data in this label valid</summary>
    ''' <remarks>This is a global property used to mark labels as invalid. It can also be used to filter
    ''' data that the end user does not consider to be valid.</remarks>
    Protected _Valid As Boolean

    ''' <summary>The last word status received for this label</summary>
    ''' <remarks></remarks>
    Protected _Parity As PARITY = PARITY.GOOD
    ''' <summary>
    ''' ExtractWordStatus decodes these from the word status: bit &amp;H40 gives the speed, &amp;H2
    ''' a bit count error and &amp;H4 an encoding error.
    ''' </summary>
    Protected _Speed As A429.BUS_SPEED
    Protected _BitCountError As Boolean
    Protected _EncodingError As Boolean

    ''' <summary>The last raw word value received for this label</summary>
    ''' <remarks></remarks>
    Protected _Raw As Long

    ''' <summary>The value of this label in ZCUs.UserValue.(CONVERSION_TYPE)</summary>
    ''' <remarks>Please check this before assuming the UserValue is an Integer32 BUT as a long
    ''' to ensure that the sign is dealt with correctly.</remarks>
    Protected _Value As DataSource

#End Region

#Region "Public Properties"

    ''' <summary>User Value of Label</summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Value() As DataSource
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>The octal value of the label</summary>
    ''' <remarks></remarks>
    <Category("Label")> _
    Public ReadOnly Property Octal() As String
        Get
            ' Oct does not pad, so PadLeft makes short labels three digits: label 8 gives Oct
            ' "10", shown as "010". Longer results are not cut down.
            Return Oct(_Number).PadLeft(3, "0")
        End Get
    End Property

    ''' <summary>The number of the label</summary>
    ''' <remarks></remarks>
    <Category("Label")> _
    Public ReadOnly Property Number() As Integer
        Get
            Return _Number
        End Get
    End Property

    ''' <summary>The type of label</summary>
    ''' <remarks></remarks>
    <Category("Label")> _
    Public ReadOnly Property Flow() As FLOW_TYPE
        Get
            Return _Flow
        End Get
    End Property

    ''' <summary>Parent channel that this label is associated with</summary>
    ''' <remarks></remarks>
    <Category("Label")> _
    Public ReadOnly Property Channel() As BaseChannel
        Get
            Return _Channel
        End Get
    End Property

    <Category("Label")> _
   Public ReadOnly Property Speed() As BUS_SPEED
        Get
            Return _Speed
        End Get
    End Property

    ''' <summary>Name</summary>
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

#Region "Count Panel Properties"

    ''' <summary>Age</summary>
    ''' <remarks></remarks>
    <Category("Counters")> _
    Public ReadOnly Property Age() As Long Implements IMessage.Age
        Get
            Return _Age
        End Get
    End Property

    ''' <summary>Message Count</summary>
    ''' <remarks></remarks>
    <Category("Counters")> _
    Public ReadOnly Property MsgCount() As Long Implements IMessage.MsgCount
        Get
            Return _MsgCount
        End Get
    End Property

    ''' <summary>Last interval</summary>
    ''' <remarks></remarks>
    <Category("Counters")> _
    Public ReadOnly Property LastInterval() As Long Implements IMessage.LastInterval
        Get
            Return _LastInterval
        End Get
    End Property

    ''' <summary>Counter for when a message was last received</summary>
    ''' <remarks></remarks>
    <Category("Counters")> _
   Public ReadOnly Property ReceivedAt() As Long Implements IMessage.ReceivedAt
        Get
            Return _ReceivedAt
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The same for every label subclass, so IMessage users can tell A429 messages from other buses
    ''' without a type test.
    ''' </summary>
    Public ReadOnly Property BusType() As BUS_TYPE Implements IMessage.BusType
        Get
            Return BUS_TYPE.A429
        End Get
    End Property

    ''' <summary>Label Status</summary>
    ''' <remarks></remarks>
    <Category("General")> _
   Public ReadOnly Property Status() As LABEL_STATUS
        Get
            Return _Status
        End Get
    End Property

    ''' <summary>Last parity received</summary>
    ''' <remarks></remarks>
    <Category("Label")> _
   Public ReadOnly Property Parity() As PARITY Implements IMessage.Parity
        Get
            Return _Parity
        End Get
    End Property

    <Category("Label")> _
   Public ReadOnly Property BitCountError() As Boolean
        Get
            Return _BitCountError
        End Get
    End Property

    <Category("Label")> _
  Public ReadOnly Property EncodingError() As Boolean
        Get
            Return _EncodingError
        End Get
    End Property

    ''' <summary>Last raw data received</summary>
    ''' <remarks>you can do a bit test or manipulation on this property</remarks>
    <Category("Label")> _
   Public ReadOnly Property Raw() As Long
        Get
            Return _Raw
        End Get
    End Property

    ''' <summary>The SDI values coming in or to be sent (non-discrete)</summary>
    ''' <remarks></remarks>
    <Category("Label")> _
  Public ReadOnly Property SDI() As SDI_VALUES
        Get
            Return _SDI
        End Get
    End Property

    ''' <summary>The SSM values coming in or to be sent (non-discrete)</summary>
    ''' <remarks></remarks>
    <Category("Label")> _
   Public ReadOnly Property SSM() As SSM_VALUES
        Get
            Return _SSM
        End Get
    End Property

#Region "Internal Properties"

    ''' <summary>Is this an item that can be refereshed during its receive channel operation</summary>
    ''' <remarks></remarks>
    <Category("General")> _
  Public Property Refreshable() As Boolean Implements IMessage.Refreshable
        Get
            Return _Refreshable
        End Get
        Set(ByVal Value As Boolean)
            _Refreshable = Value
        End Set
    End Property

    <Category("Label")> _
    Public Overridable Property Logged() As Boolean
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    ''' <summary>Is this label valid</summary>
    ''' <remarks></remarks>
    Public Property Valid() As Boolean
        Get
            Return _Valid
        End Get
        Set(ByVal Value As Boolean)
            _Valid = Value
        End Set
    End Property

#End Region

#End Region

#Region "Public Methods"

#Region "Counter Methods"

    ''' <summary>Reset Message counters</summary>
    ''' <remarks></remarks>
    Public Sub ResetCounters() Implements IMessage.ResetCounters

        ' Only the counters and status go back to their start values. Raw, parity, name and
        ' logging keep their last values.
        _Age = 0
        _MsgCount = 0
        _LastInterval = 0
        _ReceivedAt = 0
        _Status = LABEL_STATUS.NO_DATA_RECEIVED

    End Sub

#End Region

#Region "Initialising"

    ''' <summary>Reinitalises label to default values</summary>
    ''' <remarks></remarks>
    Public Sub Reinitialise() Implements IMessage.Reinitialise

        ' Counters, status and raw data are kept here. Call ResetCounters to clear those as well.
        _Name = ""
        _Logged = False

    End Sub

#End Region

#Region "Data Query Methods"

    ''' <summary>Tests a specific bit in the raw word value</summary>
    ''' <param name="Pos">The bit position to test</param>
    ''' <returns>True if set, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function Bit(ByVal Pos As Byte) As Boolean
        ' Pos is 1-based, so Pos 1 tests the least significant bit. With Raw = &H5, Bit(3) is True
        ' and Bit(2) is False.
        Return (_Raw And (1 << (Pos - 1))) <> 0
    End Function

    ''' <summary>
    ''' Returns the field between two 1-based positions, inclusive, moved down so its lowest bit is
    ''' bit 0. The two positions may be given in either order. With Raw = &amp;HB4, Bit(3, 6) masks
    ''' bits 2 to 5 (&amp;H3C), giving &amp;H34 &gt;&gt; 2 = 13.
    ''' </summary>
    Public Function Bit(ByVal Pos1 As Byte, ByVal Pos2 As Byte) As Integer
        Dim Start As Byte
        Dim Finish As Byte
        ' Start always becomes the higher zero-based position and Finish the lower one, so the
        ' loop below counts upward.
        If Pos1 > Pos2 Then
            Start = Pos1 - 1
            Finish = Pos2 - 1
        Else
            Finish = Pos1 - 1
            Start = Pos2 - 1
        End If

        Dim i As Byte
        Dim Mask As Integer
        For i = Finish To Start
            ' Adds one bit for each position from Finish to Start, which builds a single block of
            ' ones.
            Mask = Mask + 2 ^ i
        Next
        ' The shift drops the bits below the field, so the result counts from zero.
        Return (_Raw And Mask) >> Finish
    End Function

#End Region

#Region "Overridden Methods"

    ''' <summary>Overridden to return the label name in a string</summary>
    ''' <returns>the name of the label</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String Implements IMessage.ToString


    End Function

#End Region

#End Region

#Region "Protected Methods"

    ''' <summary>Extract parts of the word status into seperate variables</summary>
    ''' <param name="Speed"></param>
    ''' <param name="BitCountError"></param>
    ''' <param name="EncodingError"></param>
    ''' <remarks></remarks>
    Protected Sub ExtractWordStatus(ByVal word_status As Integer, ByRef Parity As PARITY, ByRef Speed As BUS_SPEED, ByRef BitCountError As Boolean, ByRef EncodingError As Boolean)
        'check for parity error
        If (word_status And &H1) <> 0 Then
            ' Bit &H1 is bad parity. The word status bits &H1, &H2 and &H4 have the same values as
            ' A429.POLICY_TYPE PARITY, BITCOUNT and ENCODING.
            Parity = PARITY.BAD
        Else
            Parity = PARITY.GOOD
        End If
        'check for speed
        If (word_status And &H40) <> 0 Then
            ' Each of the four ByRef outputs is written on every call, so values the caller held
            ' before are always replaced.
            Speed = BUS_SPEED.HIGH
        Else
            Speed = BUS_SPEED.LOW
        End If
        'check for bitcount error
        If (word_status And &H2) <> 0 Then
            BitCountError = True
        Else
            BitCountError = False
        End If
        'check for encoding error
        If (word_status And &H4) <> 0 Then
            EncodingError = True
        Else
            EncodingError = False
        End If
    End Sub

    ''' <summary>
    ''' The SDI enum name is used as text. Mid from character 5 drops the "SDI_" prefix, so SDI_01
    ''' gives "Label (01)" and SDI_ANY gives "Label (ANY)". Any other subclass falls through and
    ''' gets Nothing.
    ''' </summary>
    Friend Function GetDefaultLabelName() As String

        Select Case True
            Case TypeOf Me Is A429.Label
                Return "Label"
            Case TypeOf Me Is A429.SDILabel
                Return "Label (" & Mid(DirectCast(Me, SDILabel).SDI.ToString, 5) & ")"
        End Select

    End Function

#End Region
#Region "Abstract Methods"

    ''' <summary>
    ''' Every concrete label type must provide these. BaseChannel.Refresh calls Refresh for each
    ''' label in turn.
    ''' </summary>
    Public MustOverride Sub Refresh() Implements IMessage.Refresh
    Public MustOverride Sub Serialise(ByRef xml As StringBuilder, ByRef params As SerialisationParams) Implements IMessage.Serialise
    Public MustOverride Sub ResetTriggers() Implements IMessage.ResetTriggers

#End Region

#Region "XML Methods"

    ''' <summary>
    ''' Friend, so labels can only be saved and loaded from inside this assembly.
    ''' </summary>
    Friend MustOverride Sub SaveXML(ByRef xmlwr As XmlTextWriter)
    Friend MustOverride Sub LoadXML(ByRef xmlrd As XmlTextReader)

#End Region

End Class
End Namespace
