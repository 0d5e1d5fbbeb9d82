Imports System.ComponentModel

Namespace A717
''' <summary>
''' A717 SubFrame collection class.
''' </summary>
''' <remarks>Counting from 0 to 3 - coupled with ArrinC7 (SetSubFramePointer and SFN 1 to 4)</remarks>
Public Class TxSubFrameCollection
    Implements IEnumerable

#Region "Private Variables"


    ''' <summary>The Set  object to which this collection belongs.</summary>
    Friend _Set As [Set]

    ''' <summary>Create an array to hold the subframes</summary>
    Friend _TxSubFrames(3) As TxSubFrame

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Our constructor
    ''' </summary>
    ''' <param name="Set">The Set to which this collection belongs.</param>
    ''' <remarks></remarks>
    Sub New(ByRef [Set] As [Set])

        Dim cnt As Integer

        _Set = [Set]

        ' There are always exactly four subframes, numbered 0 to 3 and created up front, so Count
        ' is always 4.
        For cnt = 0 To 3
            _TxSubFrames(cnt) = New TxSubFrame(_Set, cnt)
        Next

    End Sub

#End Region

#Region "Properties"


    Default Public ReadOnly Property SubFrame(ByVal Index As SUBFRAME_TYPE) As TxSubFrame

        Get
            Try
                ' The SUBFRAME_TYPE value is used directly as the array position, and out-of-range
                ' values return Nothing instead of throwing.
                Return _TxSubFrames(CInt(Index))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Count of Subframes in the collection.
    ''' </summary>
    ''' <value>Integer number.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Return _TxSubFrames.Length
        End Get
    End Property


#End Region

#Region "Enumerator and Index Methods"

    Protected Class SetEnumerator
        Implements IEnumerator

        Private _Pos As Integer = -1
        Private _SubFrames As TxSubFrameCollection

        Public Sub New(ByVal SubFrames As TxSubFrameCollection)
            _SubFrames = SubFrames
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Steps through all four slots in order. Current converts the position back to
            ' SUBFRAME_TYPE for the indexer.
            If _Pos < _SubFrames.Count - 1 Then
                _Pos = _Pos + 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return _SubFrames(CType(_Pos, SUBFRAME_TYPE))
            End Get
        End Property
    End Class

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New SetEnumerator(Me)
    End Function

    ''' <summary>
    ''' The four subframes stay as they are; their sequence items are resized by the caller after
    ''' it has read the barker code from the old ones.
    ''' </summary>
    Public Sub Resize(Optional ByVal Refreshable As Boolean = False)
    End Sub

    Public Function IndexOf(ByRef sf As TxSubFrame) As Integer

        Dim i As Integer
        For i = 0 To _TxSubFrames.Length - 1
            ' Matches by reference, not by subframe number, and returns -1 for a subframe from
            ' another collection.
            If sf Is _TxSubFrames(i) Then
                Return i
            End If
        Next i

        'It cant be found
        Return -1

    End Function

#End Region

End Class
End Namespace
