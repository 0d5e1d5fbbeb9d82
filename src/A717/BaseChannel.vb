' Base for A717 receive and transmit channels: it holds a channel's subframes, each with its
' words, plus general settings, and applies logging, refresh, counter reset, reinitialise and
' refreshability to every word of every subframe. The channel's number and its deletion go through
' the Rx or Tx collection on the shared HW object, chosen by whether the instance is an RxChannel.
' Subclasses supply the WordRate property and XML persistence. They call SetWordRate to change the
' rate, which resizes the subframes and, for transmit channels, their sets.
Namespace A717

Public MustInherit Class BaseChannel : Implements IDisposable

#Region "Variables"

    Friend _HW As HW

    Protected _Name As String
    Protected _ExtendedProperties As Integer
    Protected _Comment As String
    Protected _SubFrameCollection As SubFrameCollection
    Protected _WordStatusThreshold As Integer

    ''' <summary>
    ''' Default rate; SubFrameSize reads 64 from it.
    ''' </summary>
    Protected _WordRate As WORD_RATE = WORD_RATE.WR_64
    Protected _Filtered As Boolean = False

#End Region

#Region "Properties"

    <System.ComponentModel.Category("General")> _
    Public ReadOnly Property Number() As Integer
        Get
            ' Any instance that is not an RxChannel is treated as a TxChannel. The number is its
            ' position in that collection, so it shifts when earlier channels are removed.
            If TypeOf Me Is RxChannel Then
                Return _HW.A717_RxChannels.IndexOf(DirectCast(Me, RxChannel))
            Else
                Return _HW.A717_TxChannels.IndexOf(DirectCast(Me, TxChannel))
            End If
        End Get
    End Property

    <System.ComponentModel.Category("General")> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    <System.ComponentModel.Category("General")> _
    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal Value As String)
            _Comment = Value
        End Set
    End Property

    Public Property Filtered() As Boolean
        Get
            Return _Filtered
        End Get
        Set(ByVal Value As Boolean)
            _Filtered = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property SubFrames() As SubFrameCollection
        Get
            Return _SubFrameCollection
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Default Public ReadOnly Property Item(ByVal Index As SUBFRAME_TYPE) As SubFrame
        Get
            Return _SubFrameCollection(Index)
        End Get
    End Property

    ''' <summary>
    ''' Indexes the subframe collection by type, then that subframe by word number.
    ''' </summary>
    Public ReadOnly Property Words(ByVal SubFrame As SUBFRAME_TYPE, ByVal Number As Integer) As Word
        Get
            Return _SubFrameCollection(SubFrame)(Number)
        End Get
    End Property

    <System.ComponentModel.Category("Thresholds")> _
    Public Property WordStatusThreshold() As Integer
        Get
            Return _WordStatusThreshold
        End Get
        Set(ByVal Value As Integer)
            _WordStatusThreshold = Value
        End Set
    End Property

    <System.ComponentModel.Category("General")> _
    Public Property ExtendedProperties() As Integer
        Get
            Return _ExtendedProperties
        End Get
        Set(ByVal Value As Integer)
            _ExtendedProperties = Value
        End Set
    End Property

    Public ReadOnly Property SubFrameSize() As Integer
        Get
            ' Takes the enum name from its fourth character on and converts it: WR_64 gives "64"
            ' and so 64.
            Return CType(Mid(_WordRate.ToString, 4), Integer)
        End Get
    End Property

    Public ReadOnly Property TriggerMessages() As System.Collections.ArrayList
        Get
            ' A new list is built on each read. It holds words (not data items) that have
            ' triggers, in subframe order and then word order.
            Dim trigs As New System.Collections.ArrayList
            Dim sub_frame As SubFrame
            Dim word As Word
            For Each sub_frame In Me._SubFrameCollection
                For Each word In sub_frame.Words
                    If word.DataItems.HasTriggers = True Then trigs.Add(word)
                Next
            Next
            Return trigs
        End Get
    End Property

#End Region

#Region "Public Methods"

    Public MustOverride Property WordRate() As WORD_RATE

    Friend MustOverride Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

    Friend MustOverride Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

    Public Sub SetLogging(ByVal Logging As Boolean)
        Dim sub_frame As SubFrame
        Dim word As Word
        For Each sub_frame In Me._SubFrameCollection
            For Each word In sub_frame.Words
                word.Logged = Logging
            Next
        Next
    End Sub

    Public Sub Refresh()
        Dim EnabledbyUs As Boolean = False
        If _HW.State <> HW_STATE.IDLE Then
            ' If refresh was off, it is switched on only while this loop runs; the word loops run
            ' only when the hardware is not IDLE.
            If _HW.RefreshEnabled = False Then _HW.RefreshEnabled = True : EnabledbyUs = True
            For Each sf As SubFrame In _SubFrameCollection
                For Each wrd As Word In sf.Words
                    wrd.Refresh()
                Next
            Next
            If EnabledbyUs = True Then _HW.RefreshEnabled = False
        End If
    End Sub

    Public Sub ResetCounters()
        Dim sub_frame As SubFrame
        Dim word As Word
        For Each sub_frame In Me._SubFrameCollection
            For Each word In sub_frame.Words
                word.ResetCounters()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Overridable, unlike the other word loops, so subclasses can extend it.
    ''' </summary>
    Public Overridable Sub Reinitialise()
        Dim sub_frame As SubFrame
        Dim word As Word
        For Each sub_frame In Me._SubFrameCollection
            For Each word In sub_frame.Words
                word.Reinitialise()
            Next
        Next
    End Sub

    Public Sub SetRefreshable(ByVal Refreshable As Boolean)
        Dim sub_frame As SubFrame
        Dim word As Word
        For Each sub_frame In Me._SubFrameCollection
            For Each word In sub_frame.Words
                word.Refreshable = Refreshable
            Next
        Next
    End Sub

    Public Sub Delete()
        ' Removes the channel from its HW collection without disposing it.
        If TypeOf Me Is RxChannel Then
            _HW.A717_RxChannels.Remove(DirectCast(Me, RxChannel))
        Else
            _HW.A717_TxChannels.Remove(DirectCast(Me, TxChannel))
        End If
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' Only drops references; Number, Refresh, Delete and the word loops use these fields, so
        ' they must not be called after Dispose.
        _HW = Nothing
        _SubFrameCollection = Nothing
    End Sub

    Protected Sub SetWordRate(ByVal WordRate As WORD_RATE)
        Dim i As Integer

        ' WR_UNKNOWN is stored as WR_64, so SubFrameSize still finds digits; setting the current
        ' rate again does nothing.
        If WordRate = WORD_RATE.WR_UNKNOWN Then WordRate = WORD_RATE.WR_64

        If _WordRate <> WordRate Then

            ' The new rate is stored before any Resize call, so code reached from those calls that
            ' reads the rate sees the new value.
            _WordRate = WordRate

            ' Resize the subframes
            For Each sf As SubFrame In _SubFrameCollection
                sf.Words.Resize(False)
            Next

            If TypeOf Me Is TxChannel Then

                Dim _TxChannel As TxChannel = DirectCast(Me, TxChannel)
                Dim sequence_item As Integer
                Dim [set] As [Set]
                Dim _subframe As TxSubFrame

                For Each [set] In _TxChannel.Sets

                    ' Resize the transmit only group and sequence group items
                    [set].TransmitItems.Resize() : [set].SubFrames.Resize(False)

                    ' Resize the transmit only sequence items
                    For Each _subframe In [set].SubFrames
                        i = _subframe(0).TransmitItem.Raw
                        _subframe.SequenceItems.Resize()
                        ' Its remotely possible that the resize would wipe out sequence items so set it back
                        _subframe(0).TransmitItem.Raw = i
                    Next

                Next

            End If

        End If

    End Sub

#End Region

End Class

End Namespace
