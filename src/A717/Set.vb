Namespace A717
''' <summary>
''' A transmit set of an A717 Tx channel: one transmit item per word of the channel and four
''' subframes of sequence items. Only the active set is on the card; it is written into one of two
''' hardware sets which alternate as sets are switched.
''' </summary>
Public Class [Set]
    Implements ISet

    Friend _TxChannel As TxChannel
    Private _HW As HW
    Private _Name As String
    Private _Comment As String
    Private _Active As Boolean = False

    Private _TransmitItemCollection As TransmitItemCollection
    Private _TxSubFrameCollection As TxSubFrameCollection

    <System.ComponentModel.CategoryAttribute("Set")> _
    Public ReadOnly Property Number() As Integer Implements ISet.Number
        Get
            ' Position in the channel's set list, so it shifts when an earlier set is deleted.
            Return _TxChannel.Sets.IndexOf(Me)
        End Get
    End Property

    <System.ComponentModel.CategoryAttribute("General")> _
    Public Property Name() As String Implements ISet.Name
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("General")> _
    Public Property Comment() As String Implements ISet.Comment
        Get
            Return _Comment
        End Get
        Set(ByVal Value As String)
            _Comment = Value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Set")> _
    Public ReadOnly Property Active() As Boolean Implements ISet.Active
        Get
            Return _Active
        End Get
    End Property

    Public ReadOnly Property BusType() As BUS_TYPE Implements ISet.BusType
        Get
            Return BUS_TYPE.A717
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property Channel() As TxChannel
        Get
            Return _TxChannel
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property SubFrames() As TxSubFrameCollection
        Get
            Return _TxSubFrameCollection
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
    Default Public ReadOnly Property Item(ByVal Index As SUBFRAME_TYPE) As TxSubFrame
        Get
            Return _TxSubFrameCollection(Index)
        End Get
    End Property

    <System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property TransmitItems() As TransmitItemCollection
        Get
            Return _TransmitItemCollection
        End Get
    End Property

    Friend ReadOnly Property XMLRepresentation() As String Implements ISet.XMLRepresentation
        Get
            ' Channel number and set index after a leading 2, for example "2,0,1".
            Return CStr(CByte(2)) + "," + CStr(_TxChannel.Number) + "," + CStr(Number)
        End Get
    End Property

    Public Sub New(ByRef TxChannel As TxChannel, Optional ByVal Name As String = "")
        _HW = TxChannel._HW
        _TxChannel = TxChannel
        _Name = Name
        ' The transmit items come first: the subframes' sequence items point at them.
        _TransmitItemCollection = New TransmitItemCollection(Me)
        _TxSubFrameCollection = New TxSubFrameCollection(Me)
        ' The first set created on a channel becomes the active one.
        If _TxChannel.Sets.Count = 0 Then MakeActive()
    End Sub

    ''' <summary>
    ''' During a running test the set is loaded into the idle hardware set, which is then forced;
    ''' on a card error no Active flags change. Returns 0 on success.
    ''' </summary>
    Public Function MakeActive() As Integer Implements ISet.MakeActive
        Dim OldHWSet As Integer
        Dim Err As Integer

        If _HW.State = HW_STATE.TEST_RUNNING Then
            OldHWSet = _TxChannel.Sets._CurrentHWSet

            Err = LoadSet()
            If Err <> 0 Then Return Err

            Err = HW_DLLS.SOAR.WAF_A717TxForceSet(_HW.GetActiveHandle, _TxChannel.Number, OldHWSet)
            If Err <> 0 Then Return Err

            ' The hardware set that was running becomes the idle one, and it still holds the set
            ' that was active until now.
            _TxChannel.Sets._CurrentHWSet = Math.Abs(OldHWSet - 1)
            If _TxChannel.ActiveSet Is Nothing Then
                _TxChannel.Sets._LastActiveSet = -1
            Else
                _TxChannel.Sets._LastActiveSet = _TxChannel.ActiveSet.Number
            End If
        End If

        For Each OtherSet As [Set] In _TxChannel.Sets
            OtherSet._Active = False
        Next
        _Active = True
    End Function

    ''' <summary>
    ''' Writes the words and the sequence of this set into hardware set _CurrentHWSet. Skipped when
    ''' that hardware set already holds this set.
    ''' </summary>
    Friend Function LoadSet() As Integer
        Dim Handle As AF_HANDLE = _HW.GetActiveHandle(False)
        Dim HWSet As Integer = _TxChannel.Sets._CurrentHWSet
        Dim Size As Integer = _TxChannel.SubFrameSize
        Dim Err As Integer

        If _TxChannel.Sets._LastActiveSet = Me.Number Then Return 0

        Dim Words(_TransmitItemCollection.Count - 1) As HW_DLLS.SOAR.AF_A717Word
        For Each TransmitItem As TransmitItem In _TransmitItemCollection
            Words(TransmitItem.Number).subframe = System.Convert.ToUInt16(TransmitItem.Number \ Size)
            Words(TransmitItem.Number).index = System.Convert.ToUInt16(TransmitItem.Number Mod Size)
            Words(TransmitItem.Number).raw = System.Convert.ToUInt16(TransmitItem.Raw)
            Words(TransmitItem.Number).func_ref = System.Convert.ToUInt16(TransmitItem.FunctionRef)
        Next
        Err = HW_DLLS.SOAR.WAF_A717TxSetWords(Handle, _TxChannel.Number, HWSet, Words, True)
        If Err <> 0 Then Return Err

        Dim Sequence(4 * Size - 1) As HW_DLLS.SOAR.AF_A717TxSequenceEntry
        Dim i As Integer = 0
        For Each TxSubFrame As TxSubFrame In _TxSubFrameCollection
            For Each SequenceItem As SequenceItem In TxSubFrame.SequenceItems
                If SequenceItem.TransmitItem IsNot Nothing Then Sequence(i).word_index = System.Convert.ToUInt16(SequenceItem.TransmitItem.Number)
                Sequence(i).sync_pattern = System.Convert.ToUInt16(SequenceItem.SyncPattern)
                i += 1
            Next
        Next
        Return HW_DLLS.SOAR.WAF_A717TxSetSequence(Handle, _TxChannel.Number, HWSet, Sequence)
    End Function

    Public Sub SaveValues() Implements ISet.SaveValues
        _TransmitItemCollection.SaveValues()
    End Sub

    Public Sub RevertToSaveValues() Implements ISet.RevertToSaveValues
        _TransmitItemCollection.RevertToSaveValues()
    End Sub

    Public Sub Delete() Implements ISet.Delete
        Dim Index As Integer = Number
        _TxChannel.Sets.Remove(Me)
        ' _LastActiveSet keeps naming the same set once the sets after this one move up.
        With _TxChannel.Sets
            If Index = ._LastActiveSet Then
                ._LastActiveSet = -1
            ElseIf Index >= 0 And Index < ._LastActiveSet Then
                ._LastActiveSet -= 1
            End If
        End With
        ' The first remaining set takes over when the active one goes.
        If _Active And _TxChannel.Sets.Count > 0 Then _TxChannel.Sets(0).MakeActive()
    End Sub

    ''' <summary>
    ''' Copies name, comment, transmit values and the sequence of a set of a channel with the same
    ''' word rate. Transmit items are matched by number.
    ''' </summary>
    Public Sub Copy(ByVal Source As [Set])
        _Name = Source.Name
        _Comment = Source.Comment
        For Each SourceItem As TransmitItem In Source.TransmitItems
            _TransmitItemCollection(SourceItem.Number).FunctionRef = SourceItem.FunctionRef
            _TransmitItemCollection(SourceItem.Number).Raw = SourceItem.Raw
        Next
        For Each SourceSubFrame As TxSubFrame In Source.SubFrames
            For Each SourceItem As SequenceItem In SourceSubFrame.SequenceItems
                With _TxSubFrameCollection(SourceSubFrame.Number)(SourceItem.Number)
                    If SourceItem.TransmitItem IsNot Nothing Then .TransmitItem = _TransmitItemCollection(SourceItem.TransmitItem.Number)
                    .SyncPattern = SourceItem.SyncPattern
                End With
            Next
        Next
    End Sub

    Public Overrides Function ToString() As String
        ' Unnamed sets are shown 1-based: index 0 shows as "Set 1".
        If _Name = "" Then Return "Set " + CStr(Number + 1)
        Return _Name
    End Function

    ''' <summary>
    ''' Saves the set's transmit items (only those with a value) and its four subframes.
    ''' </summary>
    Friend Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
        With xmlwr
            .WriteStartElement("set")
            .WriteAttributeString("name", _Name)
            If _Active Then .WriteElementString("active", CStr(_Active))
            If _Comment <> "" Then .WriteElementString("comment", _Comment)
            For Each TransmitItem As TransmitItem In _TransmitItemCollection
                TransmitItem.SaveXML(xmlwr)
            Next
            For Each TxSubFrame As TxSubFrame In _TxSubFrameCollection
                TxSubFrame.SaveXML(xmlwr)
            Next
            .WriteEndElement()
        End With
    End Sub

    ''' <summary>
    ''' The reader must be on the "set" start element; it reads until the matching end tag.
    ''' </summary>
    Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
        With xmlrd
            _Name = .GetAttribute("name")
            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                While .LocalName <> "set"
                    Select Case .LocalName
                        Case "active"
                            If CBool(.ReadString) Then MakeActive()
                        Case "comment"
                            _Comment = .ReadString
                        Case "ti"
                            _TransmitItemCollection(CInt(.GetAttribute("n"))).LoadXML(xmlrd)
                        Case "subframe"
                            _TxSubFrameCollection(CType(CInt(.GetAttribute("number")), SUBFRAME_TYPE)).LoadXML(xmlrd)
                    End Select
                    .Read()
                End While
            End If
        End With
    End Sub

End Class

''' <summary>
''' The sets of an A717 Tx channel. _CurrentHWSet is the hardware set (0 or 1) the next load goes
''' into; _LastActiveSet is the number of the set held in it, or -1.
''' </summary>
Public Class SetCollection
    Implements IEnumerable

    Friend _TxChannel As TxChannel
    Private _ArrayList As New ArrayList
    Friend _LastActiveSet As Integer = -1
    Friend _CurrentHWSet As Integer = 0

    ''' <summary>
    ''' An invalid index returns Nothing instead of raising, which the enumerator relies on.
    ''' </summary>
    Default Public ReadOnly Property [Set](ByVal Index As Integer) As [Set]
        Get
            Try
                Return CType(_ArrayList.Item(Index), [Set])
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>The first active set, or Nothing if none is active.</summary>
    Public ReadOnly Property ActiveSet() As [Set]
        Get
            For Each s As [Set] In _ArrayList
                If s.Active = True Then
                    Return s
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _ArrayList.Count
        End Get
    End Property

    Public Sub New(ByRef TxChannel As TxChannel)
        _TxChannel = TxChannel
    End Sub

    Public Function Add(Optional ByVal Name As String = "") As [Set]
        Dim s As New [Set](_TxChannel, Name)
        _ArrayList.Add(s)
        Return s
    End Function

    Public Sub Remove(ByRef [Set] As [Set])
        Me._ArrayList.Remove([Set])
    End Sub

    Public Function IndexOf(ByRef se As [Set]) As Integer
        Return _ArrayList.IndexOf(se)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New SetEnumerator(Me)
    End Function

    Protected Class SetEnumerator
        Implements IEnumerator

        Private _Pos As Integer = -1
        Private _Sets As SetCollection

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _Sets.Set(_Pos)
            End Get
        End Property

        Public Sub New(ByVal Sets As SetCollection)
            _Sets = Sets
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If _Pos < (_Sets.Count - 1) Then
                _Pos += 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Pos = -1
        End Sub

    End Class

End Class
End Namespace
