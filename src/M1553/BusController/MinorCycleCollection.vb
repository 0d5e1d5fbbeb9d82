' Keeps the ordered list of MinorCycle objects for one [Set]; list order defines each cycle's
' Number. The constructor can pre-create cycles named "Minor Cycle 1" up to "Minor Cycle n".
' _ArrayList is Friend because MinorCycle.Move reorders it directly, and enumeration runs through
' a nested enumerator that reads via the indexer.
Imports System.Runtime.InteropServices
Namespace M1553.BusController
Public Class MinorCycleCollection
    Implements System.Collections.IEnumerable
#Region "Variables"
    Friend _Set As [Set]
    Friend _ArrayList As New ArrayList
#End Region

#Region "Properties"
    Default Public Overloads ReadOnly Property MinorCycle(ByVal Index As Integer) As MinorCycle
        Get
            Try
                ' Any failure, such as an index out of range, yields Nothing.
                Return CType(Me._ArrayList.Item(Index), MinorCycle)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return Me._ArrayList.Count
        End Get
    End Property
#End Region

#Region "Constructors/Destructors"
    Sub New(ByRef [Set] As [Set], Optional ByVal MinorCycleCount As Integer = 0)
        Me._Set = [Set]
        ' The default 0 creates no cycles; e.g. 3 creates cycles named "Minor Cycle 1" to "Minor
        ' Cycle 3".
        For i As Integer = 1 To MinorCycleCount
            Me.Add("Minor Cycle " & CStr(i))
        Next
    End Sub
#End Region

#Region "Methods"
    Public Function Add(Optional ByVal Name As String = "") As MinorCycle
        ' Each new cycle is bound to this collection's set and placed last.
        Dim MinorCycle As New MinorCycle(Me._Set, Name)
        Me._ArrayList.Add(MinorCycle)
        Return MinorCycle
    End Function
    Public Overloads Sub Remove(ByRef MinorCycle As MinorCycle)
        ' Removes only the first occurrence and does nothing if the cycle is absent.
        Me._ArrayList.Remove(MinorCycle)
    End Sub
    Public Overloads Sub Remove(ByVal Index As Integer)
        Me._ArrayList.RemoveAt(Index)
    End Sub
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New MinorCycleEnumerator(Me)
    End Function
    Public Sub Clear()
        ' A new list replaces the old one, so any reference to the previous ArrayList still sees
        ' the old items.
        Me._ArrayList = New ArrayList
    End Sub
    Public Function IndexOf(ByRef mc As m1553.BusController.MinorCycle) As Integer
        ' Returns -1 when the cycle is not present; MinorCycle.Number passes this on unchanged.
        Return Me._ArrayList.IndexOf(mc)
    End Function
#End Region

#Region "MinorCycleEnumerator"
    Protected Class MinorCycleEnumerator : Implements IEnumerator

#Region "Variables"
        ''' <summary>
        ''' -1 means before the first cycle, so MoveNext must run before Current is read.
        ''' </summary>
        Private _Pos As Integer = -1
        Private _MinorCycles As MinorCycleCollection
#End Region

#Region "Overrides"
        ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return Me._MinorCycles(Me._Pos)
            End Get
        End Property
#End Region

#Region "Constructors/Destructors"
        Sub New(ByVal MinorCycles As MinorCycleCollection)
            Me._MinorCycles = MinorCycles
        End Sub
#End Region

#Region "Methods"
        Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Compares against the live Count on every call.
            If Me._Pos < Me._MinorCycles.Count - 1 Then
                Me._Pos += 1
                Return True
            Else
                Return False
            End If
        End Function
        Sub Reset() Implements IEnumerator.Reset
            Me._Pos = -1
        End Sub
#End Region

    End Class
#End Region

End Class
End Namespace
