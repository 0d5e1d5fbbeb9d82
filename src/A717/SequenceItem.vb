Namespace A717
''' <summary>
''' The sequence items of one TxSubFrame: one per word of the subframe, item i pointing at the
''' set's transmit item SubFrame * SubFrameSize + i.
''' </summary>
Public Class SequenceItemCollection
    Implements IEnumerable

    Friend _TxSubFrame As TxSubFrame
    Friend _ArrayList As New System.Collections.ArrayList

    ''' <summary>
    ''' An out-of-range index gives Nothing instead of an exception.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Index As Integer) As SequenceItem
        Get
            Try
                Return CType(_ArrayList(Index), SequenceItem)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property Count() As Integer
        Get
            Return _ArrayList.Count
        End Get
    End Property

    Public Sub New(ByRef TxSubFrame As TxSubFrame)
        _TxSubFrame = TxSubFrame
        Resize()
    End Sub

    ''' <summary>
    ''' Rebuilds the items for the channel's SubFrameSize, each pointing at its own transmit item
    ''' with no sync pattern.
    ''' </summary>
    Public Sub Resize()
        Dim Size As Integer = _TxSubFrame.Set.Channel.SubFrameSize
        _ArrayList.Clear()
        For i As Integer = 0 To Size - 1
            _ArrayList.Add(New SequenceItem(_TxSubFrame, i, _TxSubFrame.Set.TransmitItems(_TxSubFrame.Number * Size + i)))
        Next
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New SetEnumerator(Me)
    End Function

    Protected Class SetEnumerator
        Implements System.Collections.IEnumerator
        Private _Pos As Integer = -1
        Private _SequenceItems As SequenceItemCollection

        Public Sub New(ByVal SequenceItems As SequenceItemCollection)
            _SequenceItems = SequenceItems
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If _Pos < (_SequenceItems.Count - 1) Then
                _Pos = _Pos + 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Pos = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _SequenceItems(_Pos)
            End Get
        End Property
    End Class
End Class

''' <summary>
''' One position in a set's subframe: which transmit item is sent there, and its sync pattern.
''' </summary>
Public Class SequenceItem
    Private _TxSubFrame As TxSubFrame
    Private _Number As Integer
    Private _TransmitItem As TransmitItem
    Private _SyncPattern As SYNC_PATTERN = SYNC_PATTERN.SP_NONE

    ''' <summary>The position of this item in its subframe.</summary>
    Public ReadOnly Property Number() As Integer
        Get
            Return _Number
        End Get
    End Property

    Public Property TransmitItem() As TransmitItem
        Get
            Return _TransmitItem
        End Get
        Set(ByVal Value As TransmitItem)
            _TransmitItem = Value
        End Set
    End Property

    Public Property SyncPattern() As SYNC_PATTERN
        Get
            Return _SyncPattern
        End Get
        Set(ByVal Value As SYNC_PATTERN)
            _SyncPattern = Value
        End Set
    End Property

    Public Sub New(ByRef TxSubFrame As TxSubFrame, ByVal Number As Integer, ByRef TransmitItem As TransmitItem)
        _TxSubFrame = TxSubFrame
        _Number = Number
        _TransmitItem = TransmitItem
    End Sub

    ''' <summary>Saves the position, the transmit item's number and the sync pattern.</summary>
    Friend Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
        With xmlwr
            .WriteStartElement("si")
            .WriteAttributeString("n", CStr(_Number))
            If _TransmitItem IsNot Nothing Then .WriteAttributeString("ti", CStr(_TransmitItem.Number))
            .WriteAttributeString("sync", CStr(CInt(_SyncPattern)))
            .WriteEndElement()
        End With
    End Sub

    Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
        With xmlrd
            If .GetAttribute("ti") <> "" Then _TransmitItem = _TxSubFrame.Set.TransmitItems(CInt(.GetAttribute("ti")))
            _SyncPattern = CType(CInt(.GetAttribute("sync")), SYNC_PATTERN)
        End With
    End Sub
End Class
End Namespace
