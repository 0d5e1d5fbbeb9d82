' Holds one hardware object's channels in an ordered list and passes bulk operations on to each of
' them. Channels are created only through Add, which gives each new channel the shared hardware
' reference. Enumeration walks the live list by index, so the bulk methods reach channels in the
' order they were added. Refresh depends on the hardware state and turns hardware refreshing on
' for its own duration when it is off.
Namespace M1553
Public Class ChannelCollection
	Implements IEnumerable

	Friend _HW As HW
	Private _ArrayList As New ArrayList

#Region "Enumerator"
	Protected Class ChannelEnumerator
		Implements IEnumerator

		''' <summary>
		''' Starts before the first item, and reading Current here yields Nothing because the
		''' indexer swallows the out-of-range error.
		''' </summary>
		Dim _Pos As Integer = -1
		Dim _Channels As ChannelCollection

		Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
			Get
				Current = _Channels.Channel(_Pos)
			End Get
		End Property

		Sub New(ByVal Channels As ChannelCollection)
			_Channels = Channels
		End Sub

		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			' Count is read on each call, so channels added or removed during a loop change how
			' far enumeration runs.
			If _Pos < _Channels.Count - 1 Then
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


    Public Sub New(ByRef HW As HW)
        _HW = HW
    End Sub

    Default Public ReadOnly Property Channel(ByVal Index As Integer) As Channel
        Get
            ' An index outside 0 to Count-1 returns Nothing instead of throwing.
            Try
                Channel = CType(_ArrayList(Index), Channel)
            Catch ex As Exception
                Channel = Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Count = _ArrayList.Count
        End Get
    End Property
    Public Function Add(Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False) As Channel
        Dim c As Channel

        c = New Channel(_HW, Name, Refreshable)
        Add = c
        _ArrayList.Add(c)
	End Function
	Public Overloads Sub Remove(ByRef Channel As Channel)
		_ArrayList.Remove(Channel)
	End Sub
	Public Overloads Sub Remove(ByVal Index As Integer)
		_ArrayList.RemoveAt(Index)
	End Sub
	Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return New ChannelEnumerator(Me)
    End Function

#Region "Methods"
    Public Sub SetLogging(ByVal Logging As Boolean)
        Dim c As Channel

        For Each c In Me
            c.SetLogging(Logging)
        Next
    End Sub
    Public Sub Refresh()
        Dim c As Channel
        Dim r As Boolean = False

        If _HW.State = HW_STATE.IDLE Then Exit Sub

        ' r records whether this call switched refreshing on, so it is switched back off only in
        ' that case and a caller's own setting is left as it was.
        If Not _HW.RefreshEnabled Then _HW.RefreshEnabled = True : r = True
        For Each c In Me
            c.Refresh(False)
        Next
        If r Then _HW.RefreshEnabled = False
    End Sub
    Public Sub Clear()
        Dim c As Channel

        ' Each channel is taken out of the list before it is disposed, so the list never holds a
        ' disposed channel.
        While _ArrayList.Count > 0
            c = CType(_ArrayList.Item(0), Channel)
            _ArrayList.RemoveAt(0)
            c.Dispose()
            c = Nothing

        End While

    End Sub
    Public Sub ResetCounters()
        Dim c As Channel

        For Each c In Me
            c.ResetCounters()
        Next
    End Sub
    Public Sub Reinitialise()
        Dim c As Channel

        For Each c In Me
            c.Reinitialise()
        Next
    End Sub
    Public Function IndexOf(ByRef Channel As Channel) As Integer
        IndexOf = _ArrayList.IndexOf(Channel)
    End Function

#End Region

End Class
End Namespace
