Imports System.ComponentModel
Imports DorbeRen.A717

Namespace A717
''' <summary>
''' A717 Channel Collection Class.  Holds tx channels.
''' </summary>
''' <remarks></remarks>
Public Class TxChannelCollection
    Implements IEnumerable

#Region "Private Variables"

    ''' <summary>dynamic array to hold channels</summary>
    Private _ArrayList As New ArrayList

    ''' <summary>HW object to which this collection belongs.</summary>
    Friend _HW As HW

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Constructor responsible for instaniating the dynamic array.
    ''' </summary>
    ''' <param name="HW">The HW object to which this collection belongs.</param>
    ''' <remarks></remarks>
    Sub New(ByRef HW As HW)
        _HW = HW
    End Sub

#End Region

#Region "Indexers"

    ''' <summary>
    ''' Returns the channel at the specified index, or Nothing if there is none.
    ''' </summary>
    ''' <param name="Index">The numeric array index.</param>
    Default Public ReadOnly Property Channel(ByVal Index As Integer) As TxChannel
        Get
            ' An out-of-range index returns Nothing instead of throwing.
            Try
                Return CType(_ArrayList(Index), TxChannel)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Count of channels in the collection.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return _ArrayList.Count
        End Get
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Add a channel to the collection.
    ''' </summary>
    ''' <param name="Name">Name of new channel.</param>
    ''' <param name="Refreshable">Whether or not this channel is refreshable.</param>
    ''' <returns>A channel object initialised from the current Channels properties.</returns>
    ''' <remarks>Abstract. Collections for RX and TX.</remarks>
    Public Function Add(Optional ByVal Name As String = "", Optional ByVal Refreshable As Boolean = False, Optional ByVal WordRate As WORD_RATE = WORD_RATE.WR_64) As TxChannel


        ' Channels are appended, so a new channel's index equals the Count before the call.
        Dim Channel As New TxChannel(_HW, Name, Refreshable, WordRate)
        _ArrayList.Add(Channel)

        Return Channel

    End Function

    ''' <summary>
    ''' Removes a TxChannel object from the collection. 
    ''' </summary>
    ''' <param name="Channel">The TxChannel object to be removed.</param>
    ''' <remarks>Abstract.</remarks>
    Public Sub Remove(ByRef Channel As TxChannel)
        ' Remove does not dispose the channel; only Clear disposes.
        _ArrayList.Remove(Channel)
    End Sub

    Public Sub Remove(ByVal Index As Integer)
        _ArrayList.RemoveAt(Index)

    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New ChannelEnumerator(Me)
    End Function

    ''' <summary>Empties this collection.</summary>
    Public Sub Clear()

        ' Each channel is taken out of the list before it is disposed, so the collection never
        ' holds a disposed channel.
        While _ArrayList.Count > 0
            Dim Channel As TxChannel
            Channel = _ArrayList(0)
            _ArrayList.RemoveAt(0)
            Channel.Dispose()
            Channel = Nothing
        End While

    End Sub

    ''' <summary>
    ''' Each channel applies the flag itself, and no hardware-state check is made here.
    ''' </summary>
    Public Sub SetLogging(ByVal Logging As Boolean)
        Dim Channel As TxChannel
        For Each Channel In Me
            Channel.SetLogging(Logging)
        Next
    End Sub


    ''' <summary>
    ''' If HW is not in IDLE then refreshes all Tx channels.
    ''' </summary>
    ''' <remarks>This is called by the timer that refreshes the UI so it should not modifying the GUI directly.</remarks>
    Public Sub Refresh()

        'Just call Channel.Refresh for each channel.
        Dim Channel As TxChannel
        Dim RestoreRefresh As Boolean = False

        ' Nothing is refreshed in IDLE. Refresh is enabled once around the whole loop, so each
        ' word finds it already on and leaves it on. It is turned back off only if it was off
        ' before.
        If _HW.State <> HW_STATE.IDLE Then

            'Setting HW.Refresh = true now starts AF_Monitoring
            If Not _HW.RefreshEnabled Then
                _HW.RefreshEnabled = True
                RestoreRefresh = True
            End If


            For Each Channel In Me
                Channel.Refresh()
            Next

            If RestoreRefresh Then
                _HW.RefreshEnabled = False
            End If

        End If

    End Sub

    Public Sub ResetCounters()

        Dim Channel As TxChannel
        For Each Channel In Me
            Channel.ResetCounters()
        Next
    End Sub

    ''' <summary>
    ''' Reinitialise all TX channels to their default states
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Reinitialise()

        Dim Channel As TxChannel
        For Each Channel In Me
            Channel.Reinitialise()
        Next

    End Sub
#End Region

#Region "Enumerators"
    ''' <summary>Class which enumerates the channels collection. Returns the next channel object.</summary>
    Protected Class ChannelEnumerator
        Implements IEnumerator

        Private _Pos As Integer = -1 'Must be integer since we loop until it is -1

        Private _Channels As TxChannelCollection

        Public Sub New(ByVal Channels As TxChannelCollection)
            _Channels = Channels

        End Sub


        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext      'Returns another channel object each time it is called

            ' Count is read on every step, so removing channels during a For Each skips entries
            ' rather than throwing.
            If _Pos < _Channels.Count - 1 Then
                _Pos = _Pos + 1
                Return True
            Else
                Return False
            End If

        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub


        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Goes through the default indexer, which returns Nothing if the position is no
                ' longer valid.
                Return _Channels(_Pos)
            End Get
        End Property

    End Class

#End Region

#Region "Overrides"

    Public Function IndexOf(ByRef Channel As TxChannel) As Integer
        ' ArrayList.IndexOf matches with Equals and returns -1 when the channel is absent.
        Return _ArrayList.IndexOf(Channel)
    End Function

    Public Overrides Function ToString() As String
        Return "Tx Channels"
    End Function


#End Region

End Class
End Namespace
