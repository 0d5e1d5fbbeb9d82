' Models one minor cycle of a [Set]: a name plus an ordered SequenceItemCollection of transmit
' slots. Number is not stored but looked up each time from this cycle's position in the set's
' MinorCycles list, so it changes whenever cycles are moved, added or removed. UsedPeriod totals
' the transmit times of its slots for comparison with the set-wide period. Move reorders by
' editing the collection's ArrayList directly, and SaveXML and LoadXML persist the name and each
' slot, where slots refer to transmit items by number within the same set.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.ComponentModel
Namespace M1553.BusController
Public Class MinorCycle

#Region "Variables"
    Friend _Set As [Set]
    Private _Name As String
    Private _SequenceItemCollection As SequenceItemCollection
#End Region

#Region "Properties"
    <Category("Set")> _
    Public ReadOnly Property Number() As Integer
        Get
            ' IndexOf gives -1 once this cycle is no longer in its set's list, e.g. after Delete.
            Return Me._Set.MinorCycles.IndexOf(Me)
        End Get
    End Property
    <Category("General")> _
    Public ReadOnly Property Period() As Integer
        Get
            ' Every cycle of a set reports the same period, taken from the set.
            Return Me._Set.MinorCyclePeriod
        End Get
    End Property

    <Category("General")> _
    Public ReadOnly Property UsedPeriod() As Double
        Get
            ' Sequence items with no transmit item add nothing. The total is summed as Decimal and
            ' returned as Double.
            Dim Total As Decimal = 0
            For Each SequenceItem As SequenceItem In Me._SequenceItemCollection
                If SequenceItem.TransmitItem IsNot Nothing Then Total += CType(SequenceItem.TransmitItem.TransmitTime, Decimal)
            Next
            Return CDbl(Total)
        End Get
    End Property
    <Category("General")> _
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property SequenceItems() As SequenceItemCollection
        Get
            Return Me._SequenceItemCollection
        End Get
    End Property
    <Browsable(False)> _
    Default Public ReadOnly Property Item(ByVal Index As Integer) As SequenceItem
        Get
            Return Me._SequenceItemCollection(Index)
        End Get
    End Property
    Public ReadOnly Property [Set]() As [Set]
        Get
            Return Me._Set
        End Get
    End Property
#End Region

#Region "Constructors/Destructors"
    Sub New(ByRef [Set] As [Set], Optional ByVal Name As String = "")
        Me._Set = [Set]
        Me._Name = Name
        Me._SequenceItemCollection = New SequenceItemCollection(Me)
    End Sub
#End Region

#Region "Methods"
    Public Sub Delete()
        Me._Set.MinorCycles.Remove(Me)
    End Sub
    Public Sub Move(ByVal Direction As MOVE_DIRECTION)
        'Store the current index
        Dim CurrentIndex As Integer = Me.Number
        'Check that there is a set loaded
        If Not Me._Set Is Nothing Then
            'Check which direction user wanted to move...
            With Me._Set.MinorCycles
                Select Case Direction

                    Case MOVE_DIRECTION.UP
                        ' Example: cycles [A, B, C], moving C up: index 2 is removed giving [A,
                        ' B], then C is inserted at 1 giving [A, C, B].
                        If Not CurrentIndex = 0 Then
                            'Move the gach up
                            ._ArrayList.RemoveAt(CurrentIndex)
                            ._ArrayList.Insert(CurrentIndex - 1, Me)
                        End If
                    Case MOVE_DIRECTION.DOWN
                        ' The last cycle cannot move down; e.g. B at 1 in [A, B, C] is removed
                        ' giving [A, C] and inserted at 2 giving [A, C, B].
                        If Not CurrentIndex = Me._Set.MinorCycles.Count - 1 Then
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
                        If Not CurrentIndex = Me._Set.MinorCycles.Count - 1 Then
                            'Move the gach to the bottom
                            ._ArrayList.RemoveAt(CurrentIndex)
                            ' After RemoveAt the count is one less than before, so inserting at
                            ' .Count appends at the end.
                            ._ArrayList.Insert(.Count, Me)
                        End If

                End Select
            End With
        End If
    End Sub
    ''' <summary>
    ''' Copies are appended to any existing slots; each new slot starts blank and SequenceItem.Copy
    ''' rebuilds its transmit item in this cycle's set.
    ''' </summary>
    Public Sub Copy(ByVal Source As MinorCycle)
        With Source
            Me._Name = .Name
            For Each seqitem As SequenceItem In Source.SequenceItems
                Dim newseqitem As SequenceItem = Me._SequenceItemCollection.Add()
                newseqitem.Copy(seqitem)
            Next
        End With
    End Sub
    Public Overrides Function ToString() As String
        If Me._Name = "" Then
            ' Unnamed cycles show their 1-based position, e.g. index 0 shows "Minor Cycle 1", so
            ' the label shifts when the cycle moves.
            Return "Minor Cycle " & CStr(Me.Number + 1)
        Else
            Return Me._Name
        End If
    End Function
    Friend Sub SaveXML(ByRef xmlwr As XmlTextWriter)
        With xmlwr
            .WriteStartElement("minorcycle")
            .WriteAttributeString("name", Me._Name)
            For Each seqitem As SequenceItem In Me._SequenceItemCollection
                seqitem.SaveXML(xmlwr)
            Next
            .WriteEndElement()
        End With
    End Sub
    Friend Sub LoadXML(ByRef xmlrd As XmlTextReader)
        With xmlrd
            Me._Name = .GetAttribute("name")
            ' An empty element has no children to read. Otherwise the reader moves forward until
            ' the next node named minorcycle, taken as the closing tag.
            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                Do Until .LocalName = "minorcycle"
                    Select Case .LocalName
                        Case "sequenceitem"
                            ' The transmititem attribute is used as an index into the set's
                            ' TransmitItems, so those must be loaded first; the bus value is cast
                            ' to BUS_HALF. Other element names are skipped.
                            Me._SequenceItemCollection.Add(Me._Set.TransmitItems(CInt(.GetAttribute("transmititem"))), CType(CInt(.GetAttribute("bus")), BUS_HALF))
                    End Select
                    .Read()
                Loop
            End If
        End With
    End Sub
#End Region

End Class
End Namespace
