' Holds one remote terminal's transmit messages in a list that is filled once at construction, and
' applies bulk operations to them. The list gets one TxMessage per index 0 to 30, unless the
' terminal number is 31, in which case it stays empty. Every bulk operation walks the list with
' For Each, so each one touches only the messages the nested enumerator yields.
Namespace M1553
Public Class TxMessageCollection
	Implements IEnumerable

	Private _HW As HW
	Friend _RT As RT
	Private _ArrayList As New ArrayList
	Public ReadOnly Property RT() As Object
		Get
			Return _RT
		End Get
	End Property

	''' <summary>
	''' Index 0 always returns Nothing. An index outside the list is caught and also returns Nothing
	''' instead of raising an error.
	''' </summary>
	Default Public ReadOnly Property Message(ByVal Index As Integer) As TxMessage
		Get
			Dim RetVal As TxMessage
			If Index = 0 Then
				Return Nothing
			End If
			Try
				RetVal = CType(_ArrayList.Item(Index), TxMessage)
			Catch Ex As Exception
				RetVal = Nothing
			End Try
			Return RetVal
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Dim RetVal As Integer
			RetVal = _ArrayList.Count
			Return RetVal
		End Get
	End Property

	Friend Sub New(ByRef RT As RT, Optional ByVal Refreshable As Boolean = False)
		Dim Loop1 As Integer
		_HW = RT._Channel._HW
		_RT = RT
		If _RT.Number <> 31 Then
			For Loop1 = 0 To 30
				_ArrayList.Add(New TxMessage(Me._RT, Loop1, "", Refreshable))
			Next
		End If
	End Sub

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return New TxMessageEnumerator(Me)
	End Function

	Public Sub SetLogging(ByVal Logging As Boolean)
		Dim pMessage As TxMessage
		For Each pMessage In Me
			pMessage.Logged = Logging
		Next
	End Sub

	''' <summary>
	''' Does nothing while the hardware is IDLE. Otherwise it switches RefreshEnabled on only if it
	''' was off, and DidEnable ensures only that case is switched back off afterwards.
	''' </summary>
	Public Sub Refresh()
		Dim DidEnable As Boolean
		Dim pMessage As TxMessage
		If _HW.State <> HW_STATE.IDLE Then
			If Not _HW.RefreshEnabled Then
				_HW.RefreshEnabled = True
				DidEnable = True
			End If
			For Each pMessage In Me
				pMessage.Refresh()
			Next pMessage
			If DidEnable Then
				_HW.RefreshEnabled = False
			End If
		End If
	End Sub

	Public Sub ResetCounters()
		Dim pMessage As TxMessage
		For Each pMessage In Me
			pMessage.ResetCounters()
		Next pMessage
	End Sub

	Public Sub Reinitialise()
		Dim pMessage As TxMessage
		For Each pMessage In Me
			pMessage.Reinitialise()
		Next pMessage
	End Sub

	''' <summary>
	''' Empties each message's DataItems; the messages themselves stay in the list.
	''' </summary>
	Public Sub Clear()
		Dim pMessage As TxMessage
		For Each pMessage In Me
			pMessage.DataItems.Clear()
		Next
	End Sub

	Public Overrides Function ToString() As String
		Return "Tx Messages"
	End Function

	Protected Class TxMessageEnumerator
		Implements IEnumerator
		Private _Pos As Integer = 0
		Private _Messages As TxMessageCollection
		Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
			Get
				Dim RetVal As Object
				RetVal = _Messages.Message(_Pos)
				Return RetVal
			End Get
		End Property

		Public Sub New(ByVal Messages As TxMessageCollection)
			_Messages = Messages
		End Sub

		''' <summary>
		''' _Pos starts at 0 and advances before the first read of Current, so enumeration yields
		''' indices 1 to Count - 1. With 31 messages, 30 are visited and message 0 never is. With an
		''' empty list, the test 0 &lt; -1 fails and nothing is visited.
		''' </summary>
		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			If _Pos < _Messages.Count - 1 Then
				_Pos = _Pos + 1
				Return True
			Else
				Return False
			End If
		End Function

		Public Sub Reset() Implements System.Collections.IEnumerator.Reset
			_Pos = 0
		End Sub

	End Class

End Class
End Namespace
