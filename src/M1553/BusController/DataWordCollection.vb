' Creates a fixed run of DataWord objects for one TransmitItem, numbered 0 to WordCount - 1 so
' each word's WordNumber equals its index. It offers lookup by index, a count, enumeration through
' a nested enumerator, SaveValues to snapshot every word, and DataWordsAreSet to tell whether any
' word differs from the default. There is no add or remove, so the count set at construction
' stays.
Imports System.Runtime.InteropServices
Namespace M1553.BusController
Public Class DataWordCollection
    Implements System.Collections.IEnumerable

#Region "Variables"
    Friend _TransmitItem As TransmitItem
    Private _ArrayList As New ArrayList
#End Region

#Region "Properties"
    Default Public Overloads ReadOnly Property DataWord(ByVal Index As Integer) As DataWord
        Get
            Try
                ' Any failure, such as an index outside 0 to Count - 1, yields Nothing.
                Return CType(Me._ArrayList.Item(Index), DataWord)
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
    Sub New(ByRef TransmitItem As TransmitItem, ByVal WordCount As Integer)
        Me._TransmitItem = TransmitItem
        ' A WordCount of 0 or less runs no iterations and leaves the collection empty.
        For i As Integer = 0 To WordCount - 1
            Me._ArrayList.Add(New DataWord(Me._TransmitItem, i))
        Next
    End Sub
#End Region

#Region "Methods"
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New DataWordEnumerator(Me)
    End Function
    Public Sub SaveValues()
        For Each DataWord As DataWord In Me._ArrayList
            DataWord.SaveValue()
        Next
    End Sub
    Public Function DataWordsAreSet() As Boolean
        ' Returns True at the first word whose raw is nonzero or whose parity is not GOOD; with
        ' every word at 0 and GOOD, or with no words, the loop ends and the function returns
        ' False.
        For Each Word As DataWord In Me
            If Not CInt(Word.Raw) = 0 Or Not Word.Parity = PARITY.GOOD Then
                Return True
            End If
        Next
    End Function
#End Region

#Region "DataWordEnumerator"
    Protected Class DataWordEnumerator : Implements IEnumerator

#Region "Variables"
        ''' <summary>
        ''' -1 means before the first word, so MoveNext must run before Current is read.
        ''' </summary>
        Private _Pos As Integer = -1
        Private _DataWords As DataWordCollection
#End Region

#Region "Overrides"
        ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return Me._DataWords(Me._Pos)
            End Get
        End Property
#End Region

#Region "Constructors/Destructors"
        Sub New(ByVal DataWords As DataWordCollection)
            Me._DataWords = DataWords
        End Sub
#End Region

#Region "Methods"
        Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Compares against the live Count on every call.
            If Me._Pos < Me._DataWords.Count - 1 Then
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
