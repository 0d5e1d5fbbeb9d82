' One slot in a MinorCycle, pointing to a TransmitItem and naming the bus half it is sent on. The
' constructor accepts a transmit item only if its set number and channel number match the cycle's
' set; otherwise the slot is left empty. Number and TransmitValid are computed from the slot's
' position in the parent cycle, and TransmitValid checks whether the time used up to and including
' this slot fits in the set's minor cycle period. Copy rebuilds an equivalent transmit item from
' this cycle's own channel RTs, and SaveXML writes the transmit item number and bus.
Imports System.Math
Imports System.Xml
Namespace M1553.BusController
Public Class SequenceItem

#Region "Variables"
    Private _MinorCycle As MinorCycle
    Private _TransmitItem As TransmitItem
#End Region

#Region "Properties"
    Public ReadOnly Property Number() As Integer
        Get
            ' Gives -1 once this slot has been removed from its cycle.
            Return Me._MinorCycle.SequenceItems.IndexOf(Me)
        End Get
    End Property
    Public Property TransmitItem() As TransmitItem
        Get
            Return Me._TransmitItem
        End Get
        Set(ByVal Value As TransmitItem)
            Me._TransmitItem = Value
        End Set
    End Property
    ''' <summary>
    ''' Auto-property whose backing field _Bus is written directly by the constructor and Copy;
    ''' starts as BUS_HALF.A.
    ''' </summary>
    Public Property Bus() As BUS_HALF = BUS_HALF.A
    Public ReadOnly Property TransmitValid() As Boolean
        Get
            Dim total As Double = 0
            ' Running total over slots 0 to Number; e.g. transmit times 30, 40, 50 with period
            ' 100: slot 0 totals 30 and slot 1 totals 70, both valid, slot 2 totals 120 and is
            ' invalid. Empty slots add nothing.
            For i As Integer = 0 To Me.Number
                If Not Me._MinorCycle(i).TransmitItem Is Nothing Then
                    total += Me._MinorCycle(i).TransmitItem.TransmitTime
                End If
            Next
            ' A total exactly equal to the period still counts as valid.
            If total <= Me._MinorCycle._Set.MinorCyclePeriod Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property MinorCycle() As MinorCycle
        Get
            Return Me._MinorCycle
        End Get
    End Property
#End Region

#Region "Constructors/Destructors"
    Sub New(ByRef MinorCycle As MinorCycle, ByRef TransmitItem As TransmitItem, ByVal Bus As BUS_HALF)
        'Validate that the transmit item is valid for the minor cycle
        If Not TransmitItem Is Nothing Then
            ' Both the set number and the channel number must match; on a mismatch the slot is
            ' still created, only with no transmit item.
            If TransmitItem._Set.Number = MinorCycle._Set.Number And TransmitItem._Set._Channel.Number = MinorCycle._Set._Channel.Number Then
                'it is
                Me._TransmitItem = TransmitItem
            Else
                'sorry...
                Me._TransmitItem = Nothing
            End If
        End If
        ' The bus is stored even when the transmit item was rejected.
        Me._Bus = Bus
        Me._MinorCycle = MinorCycle
    End Sub
#End Region

#Region "Methods"
    Public Sub Delete()
        Me._MinorCycle.SequenceItems.Remove(Me)
        ' The set's PurgeTransmitItems is called only after this slot has left the cycle's list.
        Me._MinorCycle.Set.PurgeTransmitItems()
    End Sub
    Public Sub Move(ByVal Direction As MOVE_DIRECTION)
        'Store the current index
        Dim CurrentIndex As Integer = Me.Number
        'Check that there is a minor cycle loaded
        If Not Me._MinorCycle Is Nothing Then
            'Check which direction user wanted to move...
            With Me._MinorCycle.SequenceItems
                Select Case Direction

                    Case MOVE_DIRECTION.UP
                        ' Example: slots [A, B, C], moving B up: index 1 is removed giving [A, C],
                        ' then B is inserted at 0 giving [B, A, C].
                        If Not CurrentIndex = 0 Then
                            'Move the gach up
                            ._ArrayList.RemoveAt(CurrentIndex)
                            ._ArrayList.Insert(CurrentIndex - 1, Me)
                        End If
                    Case MOVE_DIRECTION.DOWN
                        If Not CurrentIndex = Me._MinorCycle.SequenceItems.Count - 1 Then
                            'Move the gach down
                            ._ArrayList.RemoveAt(CurrentIndex)
                            ._ArrayList.Insert(CurrentIndex + 1, Me)
                        End If

                    Case MOVE_DIRECTION.TOP
                        If CurrentIndex <> 0 Then
                            'Move the gach to the top
                            ._ArrayList.RemoveAt(CurrentIndex)
                            ._ArrayList.Insert(0, Me)
                        End If

                    Case MOVE_DIRECTION.BOTTOM
                        If Not CurrentIndex = Me._MinorCycle.SequenceItems.Count - 1 Then
                            'Move the gach to the bottom
                            ._ArrayList.RemoveAt(CurrentIndex)
                            ' After RemoveAt the count is one less, so inserting at .Count appends
                            ' at the end.
                            ._ArrayList.Insert(.Count, Me)
                        End If

                End Select
            End With
        End If
    End Sub
    Public Sub Copy(ByVal Source As SequenceItem)
        ' A slot with no transmit item is copied as empty, keeping only its bus.
        If Source.TransmitItem Is Nothing Then
            Me._TransmitItem = Nothing
            Me._Bus = Source.Bus
            Exit Sub
        End If
        With Source
            'Create the source
            Dim source_item As BaseMessage
            ' Messages are looked up in this cycle's channel by the source's RT number and
            ' subaddress, or mode code for mode messages, so the copy points at this channel's
            ' objects; a source of none of the three types leaves source_item Nothing.
            Select Case True

                Case TypeOf (.TransmitItem.Source) Is RxMessage
                    source_item = Me._MinorCycle.Set.Channel.RTs(.TransmitItem.Source.RT.Number).RxMessages(.TransmitItem.Source.SubAddress)

                Case TypeOf (.TransmitItem.Source) Is TxMessage
                    source_item = Me._MinorCycle.Set.Channel.RTs(.TransmitItem.Source.RT.Number).TxMessages(.TransmitItem.Source.SubAddress)

                Case TypeOf (.TransmitItem.Source) Is ModeMessage
                    Dim source_mode As ModeMessage = CType(.TransmitItem.Source, ModeMessage)
                    source_item = Me._MinorCycle.Set.Channel.RTs(.TransmitItem.Source.RT.Number).ModeMessages(source_mode.ModeCode)

            End Select
            'Create the destination
            Dim destination_item As BaseMessage
            Select Case True

                Case TypeOf (.TransmitItem.Destination) Is RxMessage
                    destination_item = Me._MinorCycle.Set.Channel.RTs(.TransmitItem.Destination.RT.Number).RxMessages(.TransmitItem.Destination.SubAddress)

                Case TypeOf (.TransmitItem.Destination) Is TxMessage
                    destination_item = Me._MinorCycle.Set.Channel.RTs(.TransmitItem.Destination.RT.Number).TxMessages(.TransmitItem.Destination.SubAddress)

                Case TypeOf (.TransmitItem.Destination) Is ModeMessage
                    Dim destination_mode As ModeMessage = CType(.TransmitItem.Destination, ModeMessage)
                    destination_item = Me._MinorCycle.Set.Channel.RTs(.TransmitItem.Destination.RT.Number).ModeMessages(destination_mode.ModeCode)

            End Select
            ' Each copy adds a new TransmitItem to this set with the source's parity and word
            ' count; data word values are not carried over here.
            Dim transmit As TransmitItem = Me._MinorCycle.Set.TransmitItems.Add(source_item, destination_item, .TransmitItem.Parity, .TransmitItem.WordCount)
            Me._TransmitItem = transmit
            'Now set it's bus
            Me._Bus = Source.Bus
        End With
    End Sub
    Public Overrides Function ToString() As String
        ' An empty slot shows as "Unknown".
        If Me._TransmitItem Is Nothing Then
            Return "Unknown"
        Else
            Return Me._TransmitItem.Name
        End If
    End Function
    Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
        With xmlwr
            .WriteStartElement("sequenceitem")
            ' Only the transmit item's number is written, -1 for none. MinorCycle.LoadXML resolves
            ' it through the set's TransmitItems indexer, so numbering must match on load.
            .WriteAttributeString("transmititem", If(Me._TransmitItem Is Nothing, -1, Me._TransmitItem.Number))
            ' The bus is written as the enum's numeric value; MinorCycle.LoadXML reads it back
            ' with CInt and casts it to BUS_HALF.
            .WriteAttributeString("bus", Me._Bus)
            .WriteEndElement()
        End With
    End Sub
#End Region

End Class
End Namespace
