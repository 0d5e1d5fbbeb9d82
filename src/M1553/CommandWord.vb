' Models one command word, holding its decoded fields and the error flags from its status. It is
' built either empty for manually created messages or from a raw word and status pair, and is
' written out as a single CW XML element.
Imports DorbeRen.M1553

Namespace M1553
Public Class CommandWord
	Inherits BaseWord

#Region "Declarations"
	Friend _DataWordCount As Integer
	Friend _RTNumber As Integer
	Friend _SubAddress As Integer
	Friend _Flow As FLOW_TYPE
#End Region

#Region "Properties"
	Public ReadOnly Property DataWordCount() As Integer
		Get
			DataWordCount = _DataWordCount
		End Get
	End Property
	Public ReadOnly Property RTNumber() As Integer
		Get
			RTNumber = _RTNumber
		End Get
	End Property
	Public ReadOnly Property SubAddress() As Integer
		Get
			SubAddress = _SubAddress
		End Get
	End Property
	Public ReadOnly Property Flow() As FLOW_TYPE
		Get
			Flow = _Flow
		End Get
	End Property
#End Region

#Region "Public methods"
	Public Sub New(Optional ByVal Flow As FLOW_TYPE = FLOW_TYPE.RX)
		'for manually created messages
		_Flow = Flow
	End Sub
	Public Sub New(ByVal word As Short, ByVal status As Short)
        ' Bits 15-11 hold the RT, bit 10 the flow, bits 9-5 the subaddress and bits 4-0 the word
        ' count; for example &H0C22 gives RT 1, flow bit 1, SA 1 and WC 2.
        _RTNumber = (word >> 11) And &H1F
        _Flow = (word >> 10) And &H1
        _SubAddress = (word >> 5) And &H1F
        _DataWordCount = word And &H1F
		_Raw = word

		'manchester
        If (status And &H10) Then _ManchesterError = True Else _ManchesterError = False

		'parity
        If (status And &H8) Then _Parity = PARITY.BAD Else _Parity = PARITY.GOOD

		'lost sync
        If (status And &H4) Then _LostSync = True Else _LostSync = False


    End Sub
    Public Overrides Sub Serialise(ByRef xml As System.Text.StringBuilder)
        'convert to hex and strip out the extra unwanted characters
        Dim sRaw As String = New String(Hex(_Raw))
        ' Keeps exactly four hex digits: longer strings keep their last four and shorter ones are
        ' zero-padded, so &H22 becomes 0022.
        If sRaw.Length > 4 Then
            sRaw = sRaw.Substring(sRaw.Length - 4)
        ElseIf sRaw.Length < 4 Then
            sRaw = sRaw.PadLeft(4, "0"c)
        End If

        xml.AppendFormat("<CW RT='{0}' FL='{1}' SA='{2}' WC='{3}' R='{4}'", _RTNumber, _Flow.ToString, _SubAddress, _DataWordCount, sRaw)

        ' Error attributes appear only when set, so a clean word writes none.
        If _Parity = PARITY.BAD Then xml.Append(" P='BAD'")
        If _ManchesterError Then xml.Append(" E='1'")
        If _LostSync Then xml.Append(" L='1'")
        xml.Append("/>")
	End Sub
#End Region
End Class
End Namespace
