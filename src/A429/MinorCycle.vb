' Represents one minor cycle inside a set: a name plus an ordered collection of sequence items,
' each tied to one of the set's transmit items. Its position in the set's minor cycle list serves
' as its number, so reordering that list renumbers it, and an unnamed cycle displays that number
' counting from one. SaveXML and LoadXML write and read the cycle as a minorcycle element with
' sequenceitem children. LoadXML resolves each item by index into the set's transmit items, so
' those must already be present.
Imports System.ComponentModel
Imports System.Xml
Namespace A429
Public Class MinorCycle

    Friend _Set As [Set]
    Private _Name As String
    Private _SequenceItemCollection As SequenceItemCollection

    ''' <summary>
    ''' The number is derived on every read from the set's list rather than stored, so it follows
    ''' any move or deletion of other cycles.
    ''' </summary>
    <CategoryAttribute("Set")> _
    Public ReadOnly Property Number() As Integer
        Get
            Return _Set.MinorCycles.IndexOf(Me)
        End Get
    End Property

    <CategoryAttribute("General")> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    <CategoryAttribute("General")> _
    Public ReadOnly Property Period() As Integer
        Get
            Return CInt(_Set.MinorCyclePeriod)
        End Get
    End Property

    ''' <summary>
    ''' Multiplies the item count by the first item's transmit time, which takes every item to share
    ''' that time. For example, 4 items of 0.5 give 2.0. An empty cycle returns 0.
    ''' </summary>
    <CategoryAttribute("General")> _
    Public ReadOnly Property UsedPeriod() As Double
        Get
            If _SequenceItemCollection.Count > 0 Then
                Return _SequenceItemCollection.Count * _SequenceItemCollection(0).TransmitItem.TransmitTime
            Else
                Return 0.0
            End If
        End Get
    End Property

    <BrowsableAttribute(False)> _
    Public ReadOnly Property SequenceItems() As SequenceItemCollection
        Get
            Return _SequenceItemCollection
        End Get
    End Property

    <BrowsableAttribute(False)> _
    Public ReadOnly Property SequenceItems(ByVal Index As Integer) As SequenceItem
        Get
            Return _SequenceItemCollection(Index)
        End Get
    End Property

    Public ReadOnly Property [Set]() As [Set]
        Get
            Return _Set
        End Get
    End Property

    Public Sub New(ByRef [Set] As [Set], Optional ByVal Name As String = "")
        _Set = [Set]
        _Name = Name
        _SequenceItemCollection = New SequenceItemCollection(Me)
    End Sub

    Public Sub Delete()
        _Set.MinorCycles.Remove(Me)
    End Sub

    ''' <summary>
    ''' Each move takes the cycle out of the set's underlying list and reinserts it. A move toward
    ''' an end the cycle already occupies is skipped. For BOTTOM, the insert index is the count
    ''' after removal, which places the cycle last.
    ''' </summary>
    Public Sub Move(ByVal Direction As MOVE_DIRECTION)

        Dim Index As Integer = Number
        If Not _Set Is Nothing Then
            With _Set.MinorCycles
                Select Case Direction
                    Case MOVE_DIRECTION.UP
                        If Index <> 0 Then
                            ._ArrayList.RemoveAt(Index)
                            ._ArrayList.Insert(Index - 1, Me)
                        End If

                    Case MOVE_DIRECTION.DOWN
                        If Index <> _Set.MinorCycles.Count - 1 Then
                            ._ArrayList.RemoveAt(Index)
                            ._ArrayList.Insert(Index + 1, Me)
                        End If

                    Case MOVE_DIRECTION.TOP
                        If Index <> 0 Then
                            ._ArrayList.RemoveAt(Index)
                            ._ArrayList.Insert(0, Me)
                        End If

                    Case MOVE_DIRECTION.BOTTOM
                        If Index <> _Set.MinorCycles.Count - 1 Then
                            ._ArrayList.RemoveAt(Index)
                            ._ArrayList.Insert(.Count, Me)
                        End If
                End Select
            End With
        End If

    End Sub

    ''' <summary>
    ''' The source's items are appended after any items this cycle already holds, each as a new item
    ''' filled by SequenceItem.Copy.
    ''' </summary>
    Public Sub Copy(ByVal Source As MinorCycle)
        Dim SourceItem As SequenceItem
        Dim DestItem As SequenceItem
        With Source
            _Name = .Name
            For Each SourceItem In Source.SequenceItems
                DestItem = _SequenceItemCollection.Add()
                DestItem.Copy(SourceItem)
            Next
        End With
    End Sub

    Public Overrides Function ToString() As String
        If _Name = "" Then
            ' With no name, the cycle at index 0 shows as "Minor Cycle 1".
            Return "Minor Cycle " & Number + 1
        Else
            Return _Name
        End If
    End Function

    Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
        With xmlwr
            .WriteStartElement("minorcycle")
            .WriteAttributeString("name", _Name)
            Dim ItemSeq As SequenceItem
            For Each ItemSeq In _SequenceItemCollection
                ItemSeq.SaveXML(xmlwr)
            Next
            .WriteEndElement()
        End With
    End Sub

    ''' <summary>
    ''' Expects the reader to be on the minorcycle start element. It then steps node by node until
    ''' it meets a node named minorcycle again, which is the end tag, turning each sequenceitem
    ''' element into an item.
    ''' </summary>
    Friend Sub LoadXML(ByRef xmlrd As XmlTextReader)
        Dim FuncRef As Byte = 0, FuncType As Byte = 0
        With xmlrd
            _Name = .GetAttribute("name")
            If Not .IsEmptyElement And .IsStartElement() Then
                .Read()
                While Not .LocalName = "minorcycle"
                    Select Case .LocalName
                        Case "sequenceitem"
                            ' If a funcref or functype attribute is missing, its value stays 0.
                            If Not .GetAttribute("funcref") = "" Then FuncRef = CByte(.GetAttribute("funcref"))
                            If Not .GetAttribute("functype") = "" Then FuncType = CByte(.GetAttribute("functype"))
                            _SequenceItemCollection.Add(_Set.TransmitItems(CInt(.GetAttribute("transmititem"))), FuncRef, FuncType)

                    End Select
                    ' Both values are cleared after every node, so one item's values never carry
                    ' into the next.
                    FuncRef = 0
                    FuncType = 0
                    .Read()
                End While
            End If
        End With
    End Sub

End Class
End Namespace
