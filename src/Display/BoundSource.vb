' Keeps a capped, ordered list of BoundSource entries for one page item, each pairing a data
' source with a format byte, and tracks one of them as active by position. Add and Remove raise a
' before-event whose handlers can cancel the change, then an after-event once the list has
' changed. GetDataSourceString and GetDataSourceObject turn a data source into a comma-separated
' string and back. The first field is the data source type and the rest are the keys that the
' parsing side uses to walk the hardware tree reached through the page item's page group.
' Enumeration goes through a nested enumerator that reads the list by position.
Namespace Display
    Public Class BoundSourceCollection
        Implements System.Collections.IEnumerable

        ''' <summary>
        ''' Owning page item, used only by GetDataSourceObject to reach the hardware object through
        ''' its page and page group.
        ''' </summary>
        Private _PageItem As PageItem.Base
        Private _ArrayList As ArrayList = New ArrayList
        ''' <summary>
        ''' Stored as a position rather than a reference, so it can point past the end once items
        ''' are removed; readers check it against Count.
        ''' </summary>
        Private _ActiveIndex As Integer = 0
        ''' <summary>
        ''' Friend, so other code in the assembly can change the cap after construction; Add
        ''' compares against it on every call.
        ''' </summary>
        Friend _MaxCount As Byte

        Public Event BoundSourceBeforeAdd(ByRef BoundSource As BoundSource, ByRef Cancel As Boolean)
        Public Event BoundSourceAfterAdd(ByRef BoundSource As BoundSource)
        Public Event BoundSourceAfterRemove()
        Public Event BoundSourceBeforeRemove(ByRef BoundSource As BoundSource, ByRef Cancel As Boolean)

        ''' <summary>
        ''' An index at or past Count yields Nothing rather than throwing.
        ''' </summary>
        Default Public ReadOnly Property [BoundSource](ByVal Index As Integer) As BoundSource
            Get
                If Index < _ArrayList.Count Then
                    Return _ArrayList(Index)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Yields Nothing when the list is empty or the stored index is out of range, for example
        ''' after Clear.
        ''' </summary>
        Public ReadOnly Property ActiveBoundSource() As BoundSource
            Get
                If _ActiveIndex < _ArrayList.Count Then
                    Return _ArrayList(_ActiveIndex)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _ArrayList.Count
            End Get
        End Property

        Public ReadOnly Property MaxCount() As Byte
            Get
                Return _MaxCount
            End Get
        End Property

        Sub New(ByRef PageItem As PageItem.Base, ByVal MaxCount As Byte)
            _PageItem = PageItem
            _MaxCount = MaxCount
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New ActionEnumerator(Me)
        End Function

        ''' <summary>
        ''' Reads the collection live through its indexer and Count, so items added during a For
        ''' Each are also visited.
        ''' </summary>
        Protected Class ActionEnumerator
            Implements System.Collections.IEnumerator

            ''' <summary>
            ''' Starts before the first element, as IEnumerator requires, so the first MoveNext
            ''' moves to position 0.
            ''' </summary>
            Private _Pos As Integer = -1
            Private _BoundSources As BoundSourceCollection

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Current = _BoundSources.BoundSource(_Pos)
                End Get
            End Property

            Public Sub New(ByVal BoundSources As BoundSourceCollection)
                _BoundSources = BoundSources
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' With 3 items, MoveNext succeeds while _Pos is -1, 0 or 1 and moves it to 0, 1 or
                ' 2, then returns False at 2.
                If _Pos < (_BoundSources.Count - 1) Then
                    _Pos = _Pos + 1
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub

        End Class

        ''' <summary>
        ''' Swaps in a new empty list without raising any remove events and without resetting
        ''' _ActiveIndex, so ActiveBoundSource returns Nothing until enough items are added again.
        ''' </summary>
        Public Sub Clear()
            _ArrayList = New ArrayList
        End Sub

        ''' <summary>
        ''' Returns Nothing when the cap is reached: with MaxCount 2 and two items, nothing is
        ''' built. If a BeforeAdd handler cancels, the new item is still returned but is not in the
        ''' list. Handlers get the item ByRef, so a handler that replaces it changes what is stored
        ''' and returned.
        ''' </summary>
        Public Function Add(ByRef DataSource As Data.BaseDataSource, Optional ByVal DataSourceFormat As Byte = 0) As BoundSource
            Dim NewItem As BoundSource = Nothing
            If _MaxCount > _ArrayList.Count Then
                NewItem = New BoundSource(Me, DataSource, DataSourceFormat)
                Dim Cancel As Boolean
                ' Cancel starts False, so the item is added unless some handler sets it.
                RaiseEvent BoundSourceBeforeAdd(NewItem, Cancel)
                If Cancel = False Then
                    _ArrayList.Add(NewItem)
                    RaiseEvent BoundSourceAfterAdd(NewItem)
                End If
            End If
            Return NewItem
        End Function

        ''' <summary>
        ''' ArrayList.Remove drops only the first matching entry and does nothing if none matches,
        ''' but the after-event is raised either way once the change was not cancelled.
        ''' </summary>
        Public Sub Remove(ByRef BoundSource As BoundSource)
            Dim Cancel As Boolean
            RaiseEvent BoundSourceBeforeRemove(BoundSource, Cancel)
            If Cancel = False Then
                _ArrayList.Remove(BoundSource)
                RaiseEvent BoundSourceAfterRemove()
                ' The active index is not shifted when an earlier item goes. With items A, B, C
                ' and C active (index 2), removing A leaves index 2 past the end, so it falls back
                ' to 0 (B). Removing C instead also resets it to 0 (A).
                If _ActiveIndex >= _ArrayList.Count Then
                    _ActiveIndex = 0
                End If
            End If
        End Sub

        ''' <summary>
        ''' Routes through the reference overload so the same events and active-index handling
        ''' apply. An index at or past Count is ignored.
        ''' </summary>
        Public Sub Remove(ByVal Index As Integer)
            If Index < _ArrayList.Count Then
                Me.Remove(_ArrayList(Index))
            End If
        End Sub

        ''' <summary>
        ''' Appends through Add, so the cap and the add events apply and entries past MaxCount are
        ''' dropped. Existing entries are kept, not cleared.
        ''' </summary>
        Public Sub Copy(ByVal Source As BoundSourceCollection)
            For Each bs As BoundSource In Source
                Me.Add(bs.DataSource, bs.DataSourceFormat)
            Next
        End Sub

        Public Function IndexOf(ByRef BoundSource As BoundSource) As Integer
            Return _ArrayList.IndexOf(BoundSource)
        End Function

        ''' <summary>
        ''' A BoundSource that is not in the list leaves the active index unchanged.
        ''' </summary>
        Public Sub SetActiveBoundSource(ByRef BoundSource As BoundSource)
            Dim Index As Integer = _ArrayList.IndexOf(BoundSource)
            If Index <> -1 Then
                _ActiveIndex = Index
            End If
        End Sub

        ''' <summary>
        ''' Field order per type must match the positions GetDataSourceString's partner reads.
        ''' Example: an A429 label on channel 1, label 5, format 2 gives "type,flow,1,5,2". Only
        ''' labels, A717 words and M1553 data words and messages carry the format byte. Data items
        ''' do not: the A429 data item instead ends with its SDI.
        ''' </summary>
        Friend Function GetDataSourceString(ByVal DataSource As Data.BaseDataSource, ByVal DataSourceFormat As Byte) As String
            Dim retString As String = DataSource.DataSourceType & ","

            Select Case DataSource.DataSourceType
                Case Data.DATASOURCE_TYPE.A429_DATAITEM
                    Dim Label As A429.Label = DataSource.Message
                    Dim DataItem As A429.DataItem = DataSource.DataItem
                    ' Flow comes from the data item's own label, while the channel and label
                    ' number come from DataSource.Message.
                    retString += DataItem.Label.Flow & "," & Label.Channel.Number & "," & Label.Number & "," & DataItem.Number & "," & CType(DataSource, A429.DataSource).SDI
                Case Data.DATASOURCE_TYPE.A429_LABEL
                    Dim Label As A429.Label = DataSource.Message
                    retString += Label.Flow & "," & Label.Channel.Number & "," & Label.Number & "," & DataSourceFormat
                Case Data.DATASOURCE_TYPE.A717_DATAITEM
                    Dim Word As A717.Word = DataSource.Message
                    Dim DataItem As A717.DataItem = DataSource.DataItem
                    retString += DataItem.Word.Flow & "," & Word.Channel.Number & "," & Word.SubFrame.Number & "," & Word.Number & "," & DataItem.Number
                Case Data.DATASOURCE_TYPE.A717_WORD
                    Dim Word As A717.Word = DataSource.Message
                    retString += Word.Flow & "," & Word.Channel.Number & "," & Word.SubFrame.Number & "," & Word.Number & "," & DataSourceFormat
                Case Data.DATASOURCE_TYPE.M1553_DATAITEM
                    Dim BaseMsg As M1553.BaseMessage = DataSource.Message
                    Dim DataItem As M1553.DataItem = DataSource.DataItem
                    ' For mode messages the fourth key field holds the mode code instead of the
                    ' subaddress. GetDataSourceObject relies on this when it indexes ModeMessages
                    ' with that field.
                    If BaseMsg.MessageType = M1553.MESSAGE_TYPE.MODE Then
                        Dim ModeMessage As M1553.ModeMessage = CType(BaseMsg, M1553.ModeMessage)
                        retString += BaseMsg.RT.Channel.Number & "," & BaseMsg.RT.Number & "," & BaseMsg.MessageType & "," & ModeMessage.ModeCode & "," & DataItem.Number
                    Else
                        retString += BaseMsg.RT.Channel.Number & "," & BaseMsg.RT.Number & "," & BaseMsg.MessageType & "," & BaseMsg.SubAddress & "," & DataItem.Number
                    End If
                Case Data.DATASOURCE_TYPE.M1553_DATAWORD
                    Dim BaseMsg As M1553.BaseMessage = DataSource.Message
                    Dim DataWords As M1553.DataWordCollection = BaseMsg.DataWords
                    Dim M1553Source As M1553.DataSource = CType(DataSource, M1553.DataSource)
                    ' Reads the message type through DataWords.Message rather than BaseMsg, but
                    ' the keys written are the same ones used for the data item and message cases,
                    ' plus the word number and format.
                    If DataWords.Message.MessageType = M1553.MESSAGE_TYPE.MODE Then
                        Dim ModeMessage As M1553.ModeMessage = CType(DataWords.Message, M1553.ModeMessage)
                        retString += ModeMessage.RT.Channel.Number & "," & ModeMessage.RT.Number & "," & ModeMessage.MessageType & "," & ModeMessage.ModeCode & "," & M1553Source.WordNumber & "," & DataSourceFormat
                    Else
                        retString += DataWords.Message.RT.Channel.Number & "," & DataWords.Message.RT.Number & "," & DataWords.Message.MessageType & "," & DataWords.Message.SubAddress & "," & M1553Source.WordNumber & "," & DataSourceFormat
                    End If
                Case Data.DATASOURCE_TYPE.M1553_MESSAGE
                    Dim BaseMsg As M1553.BaseMessage = DataSource.Message
                    If BaseMsg.MessageType = M1553.MESSAGE_TYPE.MODE Then
                        Dim ModeMessage As M1553.ModeMessage = CType(BaseMsg, M1553.ModeMessage)
                        retString += BaseMsg.RT.Channel.Number & "," & BaseMsg.RT.Number & "," & BaseMsg.MessageType & "," & ModeMessage.ModeCode & "," & DataSourceFormat
                    Else
                        retString += BaseMsg.RT.Channel.Number & "," & BaseMsg.RT.Number & "," & BaseMsg.MessageType & "," & BaseMsg.SubAddress & "," & DataSourceFormat
                    End If
            End Select

            Return retString
        End Function

        ''' <summary>
        ''' Reverses GetDataSourceString by splitting on commas and walking the hardware collections
        ''' with the fields as keys. For data item types DataSourceFormat is not assigned, so the
        ''' caller's value is kept. If the type matches no case, neither ByRef argument is touched.
        ''' </summary>
        Friend Sub GetDataSourceObject(ByVal DataSourceString As String, ByRef DataSource As Data.BaseDataSource, ByRef DataSourceFormat As Byte)
            ' The page item must already be attached to a page and page group, because the
            ' hardware root is reached through them.
            Dim HW As HW = _PageItem.Page.PageGroup.HW
            Dim str As String() = DataSourceString.Split(",")

            Try
                Select Case str(0)
                    Case Data.DATASOURCE_TYPE.A429_DATAITEM
                        ' For A429 and A717 entries the second field is the flow. For M1553
                        ' entries it is the channel number, and the message type comes third.
                        If str(1) = FLOW_TYPE.RX Then
                            ' The sixth field, the SDI for A429 data items, selects which value of
                            ' the data item is bound.
                            DataSource = HW.A429_RxChannels(str(2)).Labels(CInt(str(3))).DataItems(CInt(str(4))).Value(str(5))
                        Else
                            DataSource = HW.A429_TxChannels(str(2)).Labels(CInt(str(3))).DataItems(CInt(str(4))).Value(str(5))
                        End If
                    Case Data.DATASOURCE_TYPE.A429_LABEL
                        If str(1) = FLOW_TYPE.RX Then
                            DataSource = HW.A429_RxChannels(str(2)).Labels(CInt(str(3))).Value
                        Else
                            DataSource = HW.A429_TxChannels(str(2)).Labels(CInt(str(3))).Value
                        End If
                        DataSourceFormat = CByte(str(4))
                    Case Data.DATASOURCE_TYPE.A717_DATAITEM
                        If str(1) = FLOW_TYPE.RX Then
                            ' A717 words are located by two keys taken from the string: subframe
                            ' first, then word number.
                            DataSource = HW.A717_RxChannels(str(2)).Words(str(3), str(4)).DataItems(CInt(str(5))).Value
                        Else
                            DataSource = HW.A717_TxChannels(str(2)).Words(str(3), str(4)).DataItems(CInt(str(5))).Value
                        End If
                    Case Data.DATASOURCE_TYPE.A717_WORD
                        If str(1) = FLOW_TYPE.RX Then
                            DataSource = HW.A717_RxChannels(str(2)).Words(str(3), str(4)).Value
                        Else
                            DataSource = HW.A717_TxChannels(str(2)).Words(str(3), str(4)).Value
                        End If
                        DataSourceFormat = CByte(str(5))
                    Case Data.DATASOURCE_TYPE.M1553_DATAITEM
                        Dim t As String = str(3)
                        Select Case t
                            Case M1553.MESSAGE_TYPE.RX
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).RxMessages(str(4)).DataItems(CInt(str(5))).Value
                            Case M1553.MESSAGE_TYPE.TX
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).TxMessages(str(4)).DataItems(CInt(str(5))).Value
                            Case M1553.MESSAGE_TYPE.MODE
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).ModeMessages(CInt(str(4))).DataItems(CInt(str(5))).Value
                        End Select
                    Case Data.DATASOURCE_TYPE.M1553_DATAWORD
                        Dim t As String = str(3)
                        Select Case t
                            Case M1553.MESSAGE_TYPE.RX
                                ' The fifth field here is the word number inside the message's
                                ' data words. The format follows in the seventh field.
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).RxMessages(str(4)).DataWords.WordValue(str(5))
                            Case M1553.MESSAGE_TYPE.TX
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).TxMessages(str(4)).DataWords.WordValue(str(5))
                            Case M1553.MESSAGE_TYPE.MODE
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).ModeMessages(CInt(str(4))).DataWords.WordValue(str(5))
                        End Select
                        DataSourceFormat = CByte(str(6))
                    Case Data.DATASOURCE_TYPE.M1553_MESSAGE
                        Dim t As String = str(3)
                        Select Case t
                            Case M1553.MESSAGE_TYPE.RX
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).RxMessages(str(4)).Value
                            Case M1553.MESSAGE_TYPE.TX
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).TxMessages(str(4)).Value
                            Case M1553.MESSAGE_TYPE.MODE
                                DataSource = HW.M1553_Channels(str(1)).RTs(str(2)).ModeMessages(CInt(str(4))).Value
                        End Select
                        DataSourceFormat = CByte(str(5))

                End Select
            Catch ex As Exception
                DataSource = Nothing
                DataSourceFormat = 0
            End Try

        End Sub
    End Class

    ''' <summary>
    ''' One binding entry: a data source and a format byte that display code can use to choose how
    ''' it is shown. It keeps a reference to the collection that created it.
    ''' </summary>
    Public Class BoundSource

        Private _BoundSourceCollection As BoundSourceCollection
        Private _DataSource As Data.BaseDataSource
        Private _DataSourceFormat As Byte

        Public Property DataSource() As Data.BaseDataSource
            Get
                Return _DataSource
            End Get

            Set(ByVal Value As Data.BaseDataSource)
                _DataSource = Value
            End Set
        End Property

        Public Property DataSourceFormat() As Byte
            Get
                Return _DataSourceFormat
            End Get

            Set(ByVal Value As Byte)
                _DataSourceFormat = Value
            End Set
        End Property

        Sub New(ByRef BoundSourceCollection As BoundSourceCollection, ByRef DataSource As Data.BaseDataSource, Optional ByVal DataSourceFormat As Byte = 0)
            _BoundSourceCollection = BoundSourceCollection
            _DataSource = DataSource
            _DataSourceFormat = DataSourceFormat
        End Sub

        ''' <summary>
        ''' Copies only the data source and format. The collection link stays as set at
        ''' construction.
        ''' </summary>
        Public Sub Copy(ByVal Source As BoundSource)
            With Source
                _DataSource = .DataSource
                _DataSourceFormat = .DataSourceFormat
            End With
        End Sub

        ''' <summary>
        ''' Returns Nothing rather than an empty string when no data source is bound.
        ''' </summary>
        Public Overrides Function ToString() As String
            If _DataSource IsNot Nothing Then
                Return _DataSource.ToString()
            Else
                Return Nothing
            End If
        End Function

    End Class


End Namespace
