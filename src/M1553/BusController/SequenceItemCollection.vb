Namespace M1553.BusController
    ''' <summary>
    ''' Provides a collection of messages that occur within a 1553 main cycle, which are sequenced into groups that occur within each minor cycle.
    ''' </summary>
    ''' 
    ''' <remarks></remarks>

    Public Class SequenceItemCollection
        Implements System.Collections.IEnumerable

        Friend _MinorCycle As MinorCycle

        Friend _ArrayList As New ArrayList()

        ''' <summary>
        ''' The individual sequence item selected within a minor cycle.
        ''' </summary>
        ''' 
        ''' <value>An individual sequence item selected within a minor cycle.</value>
        ''' 
        ''' <remarks></remarks>

        Default Public ReadOnly Property SequenceItem(ByVal Index As Integer) As SequenceItem
            Get
                ' An out-of-range Index returns Nothing rather than throwing. The enumerator reads
                ' items through this property.
                Try
                    SequenceItem = _ArrayList.Item(Index)
                Catch e As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The number of individual sequence items within a minor cycle.
        ''' </summary>
        ''' 
        ''' <value>The number of individual sequence items within a minor cycle.</value>
        ''' 
        ''' <remarks></remarks>

        Public ReadOnly Property Count() As Integer
            Get
                Count = _ArrayList.Count
            End Get
        End Property

        Public Sub New(ByRef MinorCycle As MinorCycle)
            _MinorCycle = MinorCycle
        End Sub

        ''' <summary>
        ''' Creates a new 1553 bus controller sequence item within a minor cycle.
        ''' </summary>
        ''' 
        ''' Creates a new Sequence Item at the end of the specified Minor Cycle
        '''
        ''' Arguments:
        ''' TransmitItem = Reference to the TransmitItem for which this Sequence Item will
        '''                represent a transmission or reception.
        ''' Bus = The bus half that the signal will be present during this transmission or reception
        ''' 
        ''' Return: The SequenceItem object reference.
        ''' 
        ''' <remarks></remarks>

        Public Function Add(ByRef TransmitItem As TransmitItem, ByVal Bus As BUS_HALF) As SequenceItem
            Dim MI As New SequenceItem(_MinorCycle, TransmitItem, Bus)

            _ArrayList.Add(MI)
            Add = MI
        End Function

        Public Function Add(ByRef TransmitItem As TransmitItem) As SequenceItem
            Dim bus As BUS_HALF

            ' When no bus is given, a new item reuses the bus half of the last item in this minor
            ' cycle. The first item defaults to BUS_HALF.A.
            If _ArrayList.Count > 0 Then
                bus = CType(_ArrayList.Item(_ArrayList.Count - 1).Bus, BUS_HALF)
            Else
                bus = BUS_HALF.A
            End If

            Dim MI As New SequenceItem(_MinorCycle, TransmitItem, bus)
            _ArrayList.Add(MI)

            Add = MI
        End Function

        Public Function Add() As SequenceItem
            ' Creates an item with no transmit item. LoadSet leaves such items out of the hardware
            ' schedule.
            Dim MI As New SequenceItem(_MinorCycle, Nothing, BUS_HALF.A)
            _ArrayList.Add(MI)

            Add = MI
        End Function

        ''' <summary>
        ''' Removes the specified sequence item from the minor cycle.
        ''' </summary>
        ''' 
        ''' <param name="SequenceItem">The sequence item to be removed.</param>
        ''' 
        ''' <remarks></remarks>

        Public Sub Remove(ByRef SequenceItem As SequenceItem)
            _ArrayList.Remove(SequenceItem)
        End Sub

        ''' <summary>
        ''' Removes the nth (=index) sequence item from the minor cycle.
        ''' </summary>
        ''' 
        ''' <param name="Index">The identifying index of the sequence item to be removed.</param>
        ''' 
        ''' <remarks></remarks>

        Public Sub Remove(ByVal Index As Integer)
            _ArrayList.RemoveAt(Index)
        End Sub

        Protected Class SetEnumerator
            Implements System.Collections.IEnumerator

            Private _Pos As Integer = -1
            Private _SequenceItems As SequenceItemCollection

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Current = _SequenceItems.SequenceItem(_Pos)
                End Get
            End Property

            Public Sub New(ByVal SequenceItems As SequenceItemCollection)
                _SequenceItems = SequenceItems
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Count is read on every MoveNext, so enumeration follows the live list rather
                ' than a snapshot.
                If _Pos < _SequenceItems.Count - 1 Then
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

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New SetEnumerator(Me)
        End Function

        ''' <summary>
        ''' Removes all entries from the 1553 item collection.
        ''' </summary>
        ''' 
        ''' <remarks></remarks>

        Public Sub Clear()
            ' The list is replaced rather than emptied, so anything that took _ArrayList
            ' beforehand still holds the old items.
            _ArrayList = New ArrayList()
        End Sub

        Function IndexOf(ByRef SequenceItem As SequenceItem) As Integer
            ' Returns -1 when the item is not in this minor cycle.
            Return _ArrayList.IndexOf(SequenceItem)
        End Function

    End Class
End Namespace
