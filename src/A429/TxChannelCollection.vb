' Keeps an ordered list of A429 transmit channels that share one HW object, and passes
' collection-wide operations (logging, refresh, counter reset, reinitialise) on to each channel in
' turn. A channel's list position is its number: IndexOf returns it, and callbacks turned on
' through SetNotify are sent to the channel at the index they report. Add creates channels bound
' to the shared HW. Clear disposes the channels, while the Remove overloads only take them out of
' the list.
Namespace A429

Public Class TxChannelCollection : Implements IEnumerable

#Region "Class Variables"

    Friend _HW As HW
    Private _ArrayList As New ArrayList

    ''' <summary>
    ''' Holds the callback given to the device while notification is on, which keeps the delegate
    ''' referenced; SetNotify reports on or off by whether this is Nothing.
    ''' </summary>
    Private _A429WordTx As A429WordNotify

#End Region

#Region "Class Enumerator"

    Protected Class ChannelEnumerator : Implements IEnumerator

        ' Position in the collection
        Private _Pos As Integer = -1

        Private _Channels As TxChannelCollection

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Before the first MoveNext, _Pos is -1, and the indexer's catch turns that into
                ' Nothing rather than an exception.
                Return _Channels(_Pos)
            End Get
        End Property

        Public Sub New(ByVal Channels As TxChannelCollection)
            _Channels = Channels
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Count is read on each step, so with 3 channels MoveNext returns True three times
            ' (_Pos 0, 1, 2) and False after that.
            If _Pos < _Channels.Count - 1 Then
                _Pos = _Pos + 1 : Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub

    End Class

#End Region

#Region "Properties"

    Default Public ReadOnly Property Channel(ByVal Index As Integer) As TxChannel
        Get
            Try
                ' Any failure, such as an index outside 0 to Count-1, returns Nothing instead of
                ' throwing.
                Return _ArrayList(Index)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return CInt(_ArrayList.Count)
        End Get
    End Property

    ' Manage transmitter events
    Public Property SetNotify() As Boolean
        Get
            If _A429WordTx Is Nothing Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _A429WordTx = AddressOf OnWordNotify
                HW_DLLS.SOAR.WAF_A429TxNotify(_HW.ActiveDevice.Handle, _A429WordTx)
            Else
                ' The device is told to stop calling back before the delegate reference is
                ' dropped.
                HW_DLLS.SOAR.WAF_A429TxNotify(_HW.ActiveDevice.Handle, Nothing)
                _A429WordTx = Nothing
            End If
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New(ByRef HW As HW)
        _HW = HW
    End Sub

#End Region

#Region "Public Methods"

    Public Function Add(Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False) As TxChannel
        ' The new channel is appended, so its index equals the Count before the call.
        Add = New TxChannel(_HW, Name, Refreshable)
        _ArrayList.Add(Add)
    End Function

    Public Sub Remove(ByRef Channel As TxChannel)
        _ArrayList.Remove(Channel)
    End Sub

    Public Sub Remove(ByVal Index As Integer)
        _ArrayList.RemoveAt(Index)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New ChannelEnumerator(Me)
    End Function

    Public Sub Clear()
        ' Each channel is taken out of the list before it is disposed, and the loop runs until the
        ' list is empty.
        While _ArrayList.Count > 0
            Dim c As TxChannel = _ArrayList(0)
            _ArrayList.RemoveAt(0)
            c.Dispose() : c = Nothing
        End While
    End Sub

    Public Sub SetLogging(ByVal Logging As Boolean)
        Dim c As TxChannel
        For Each c In Me
            c.SetLogging(Logging)
        Next
    End Sub

    Public Sub Refresh()
        Dim EnabledbyUs As Boolean = False
        Dim c As TxChannel
        If _HW.State <> HW_STATE.IDLE Then
            ' Refresh is switched on only if it was off, and switched back off afterwards; if it
            ' was already on, it stays on.
            If _HW.RefreshEnabled = False Then _HW.RefreshEnabled = True : EnabledbyUs = True
            For Each c In Me : c.Refresh() : Next
            If EnabledbyUs = True Then _HW.RefreshEnabled = False
        End If
    End Sub

    Public Sub ResetCounters()
        Dim c As TxChannel
        For Each c In Me
            c.ResetCounters()
        Next
    End Sub

    Public Sub Reinitialise()
        Dim c As TxChannel
        For Each c In Me
            c.Reinitialise()
        Next
    End Sub

    Public Function IndexOf(ByRef Channel As TxChannel) As Integer
        Return _ArrayList.IndexOf(Channel)
    End Function

    Public Overrides Function ToString() As String
        Return "Tx Channels"
    End Function

#End Region

#Region "Event Handling"

    Private Sub OnWordNotify(ByVal Channel As Integer, ByVal Word As UInteger, ByVal Status As Integer)
        ' Channel is the list index reported in the callback; an index at or past Count is
        ' ignored.
        If Channel < _ArrayList.Count Then
            DirectCast(_ArrayList(Channel), TxChannel).OnWordNotify(Word, Status)
        End If
    End Sub

#End Region

End Class

End Namespace
