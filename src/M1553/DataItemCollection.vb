' Keeps an ordered, ID-keyed set of DataItem objects for one message: a Hashtable maps each ID to
' its item and an ArrayList holds the IDs in insertion order. Positional access first reads an ID
' from the list and then looks it up in the table, so both structures must always change together;
' every add, remove and clear updates both. The nested enumerator walks positions through the
' default indexer. Serialisation and reset visit items in list order.
Option Explicit On 

Imports DorbeRen.Data
Imports DorbeRen.M1553

Namespace M1553
Public Class DataItemCollection : Implements IEnumerable

    ''' <summary>
    ''' Counter for generated IDs. It only grows; Clear does not reset it, so later generated IDs
    ''' keep counting upward.
    ''' </summary>
    Private _ID As Integer = 0
    Private _Parent As BaseMessage

    Friend _ArrayList As New ArrayList
    Private _HashTable As New Hashtable

    Protected Class DataItemEnumerator : Implements IEnumerator

        ''' <summary>
        ''' Starts at -1 so that the first MoveNext lands on position 0. Reading Current before that
        ''' makes the indexer fail internally and return Nothing.
        ''' </summary>
        Private _Pos As Integer = -1
        Private _DataItems As DataItemCollection

        Public Sub New(ByVal DataItems As DataItemCollection)
            _DataItems = DataItems
        End Sub

        Public Overloads Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' Count is read on every call, so removing items during a loop shortens the walk
            ' rather than running past the end.
            If _Pos < _DataItems.Count - 1 Then
                _Pos += 1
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
                Current = _DataItems(_Pos)
            End Get
        End Property
    End Class

    Public Default ReadOnly Property DataItem(ByVal Index As Integer) As DataItem
        Get
            Try
                ' Index to ID to item. An index out of range, or an ID missing from the table, is
                ' caught and gives Nothing instead of an exception.
                Return CType(_HashTable.Item(_ArrayList.Item(Index)), DataItem)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Default ReadOnly Property DataItem(ByVal ID As String) As DataItem
        Get
            Try
                Return CType(_HashTable.Item(ID), DataItem)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = _ArrayList.Count
        End Get
    End Property

    Public ReadOnly Property Count(ByVal WordNumber As Integer) As Integer
        Get
            Dim total As Integer
            Dim di As DataItem
            ' Full linear scan. For example, items with word numbers 1, 2, 2 give Count(2) = 2.
            For Each di In Me
                If di.WordNumber = WordNumber Then
                    total += 1
                End If
            Next
            Return total
        End Get
    End Property

    Public ReadOnly Property VisibleCount(ByVal WordNumber As Integer) As Integer
        Get
            Dim count As Integer = 0
            Dim di As DataItem
            For Each di In Me
                ' And does not short-circuit, so Visible is read even when the word number
                ' differs.
                If di.WordNumber = WordNumber And di.Visible Then
                    count += 1
                End If
            Next
            Return count
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean
        Get
            For Each di As DataItem In Me
                If di.TriggersEnabled Then
                    ' Returns at the first item that has triggers enabled and at least one trigger
                    ' defined.
                    If di.Triggers.Count > 0 Then Return True
                End If
            Next
            Return False
        End Get
    End Property

    Public Sub New(ByRef Parent As BaseMessage)
        _Parent = Parent
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = New DataItemEnumerator(Me)
    End Function

    Public Sub Clear()
        _HashTable.Clear()
        _ArrayList.Clear()
    End Sub

    Public Function Add(ByVal DataItem As DataItem) As DataItem
        Try
            ' The table insert comes first. A duplicate ID throws there and is caught, so the list
            ' is never left holding an ID the table lacks.
            _HashTable.Add(DataItem.ID, DataItem)
            _ArrayList.Add(DataItem.ID)
            Return DataItem
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Add(Optional ByVal Name As String = "") As DataItem
        ' Generated IDs take the form "#0", "#1" and so on. The counter advances even if the add
        ' below fails.
        Dim d As New DataItem(_Parent, "#" & _ID)
        _ID += 1
        d.Name = Name
        Return Add(d)
    End Function

    Public Function Add( _
    ByVal Name As String, ByVal ID As String, ByVal WordNumber As Integer, _
    ByVal DoubleWord As Boolean, ByVal MSBPos As Integer, _
    ByVal SignPos As Integer, ByVal Length As Integer, ByVal MSBWeight As Double, _
    ByVal ConvType As CONVERSION_TYPE, ByVal Precision As Integer, _
    ByVal Units As String, ByVal EnumText As String, _
    ByVal PositivePrefix As String, ByVal NegativePrefix As String) _
    As DataItem
        Dim d As New DataItem(_Parent, ID)
        With d
            .Name = Name
            .WordNumber = WordNumber
            .DoubleWord = DoubleWord
            .MSBPos = MSBPos
            .SignPos = SignPos
            .Length = Length
            .ConversionType = ConvType
            .MSBWeight = MSBWeight
            .Precision = Precision
            .Units = Units
            .EnumText = EnumText
            .PositivePrefix = PositivePrefix
            .NegativePrefix = NegativePrefix
        End With
        Return Add(d)
    End Function

    Public Sub Remove(ByVal Index As Integer)
        ' The ID must be read from the list before RemoveAt discards it, so the table entry goes
        ' first.
        _HashTable.Remove(_ArrayList.Item(Index))
        _ArrayList.RemoveAt(Index)
    End Sub

    Public Sub Remove(ByVal ID As String)
        _HashTable.Remove(ID)
        ' ArrayList.Remove drops the first matching ID and does nothing if the ID is absent.
        _ArrayList.Remove(ID)
    End Sub

    Public Sub Remove(ByRef DataItem As DataItem)
        Remove(DataItem.Number)
    End Sub

    Public Sub Serialise(ByRef xml As System.Text.StringBuilder, ByVal Indent As Integer)
        If _ArrayList.Count > 0 Then
            For i As Integer = 0 To _ArrayList.Count - 1
                xml.Append(ControlChars.Tab, Indent)
                ' Hashtable items are typed Object, so this call is resolved at run time. That
                ' works because Option Strict is not On in this file.
                _HashTable.Item(_ArrayList.Item(i)).Serialise(xml)
                xml.Append(ControlChars.CrLf)
            Next
        End If
    End Sub

    Public Sub Reset()
        If _ArrayList.Count > 0 Then
            For i As Integer = 0 To _ArrayList.Count - 1
                _HashTable.Item(_ArrayList.Item(i)).Reset()
            Next
        End If
    End Sub

    Public Function IndexOf(ByRef di As DataItem) As Integer
        ' Returns -1 when the item's ID is not in the collection.
        Return _ArrayList.IndexOf(di.ID)
    End Function

End Class
End Namespace
