' Keeps one Word per slot of a subframe, sized from the owning channel's SubFrameSize, and passes
' collection-wide actions (logging, refresh, counter reset, reinitialisation) to every held Word.
' The constructor takes the channel's HW and the subframe, then calls Resize to build the list.
' The list only follows a later SubFrameSize change when Resize runs again. Enumeration goes
' through the nested enumerator, which indexes the live list.
Imports DorbeRen.Data

Namespace A717
    Public Class WordCollection
        Implements IEnumerable

#Region "Private Members"
        Private _HW As HW
        Private _SubFrame As SubFrame
        Private _Words As New ArrayList
#End Region

#Region " Enumerator "
        ''' <summary>
        ''' Walks the owning collection by index; the position starts at -1 so the first MoveNext
        ''' lands on slot 0.
        ''' </summary>
        Protected Class WordEnumerator
            Implements IEnumerator

#Region "Private Members"
            Private _Pos As Integer = -1
            Private _Words As WordCollection
#End Region

#Region "Constructor"
            Public Sub New(ByVal Words As WordCollection)
                _Words = Words
            End Sub
#End Region

#Region "Public Members"
            Public Overloads Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Count is read on every call, so the bound follows the collection as it is at
                ' that moment.
                If _Pos < (_Words.Count - 1) Then
                    _Pos += 1
                    Return True
                Else
                    Return False
                End If
            End Function

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return CType(_Words(_Pos), Word)
                End Get
            End Property

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub
#End Region

        End Class
#End Region

#Region " Public Members "

        Public Sub New(ByRef SubFrame As SubFrame, Optional ByVal Refreshable As Boolean = False)
            _HW = SubFrame.Channel._HW
            _SubFrame = SubFrame
            Resize(Refreshable)
        End Sub

        ''' <summary>
        ''' Grows or shrinks the list to SubFrameSize and keeps existing Words in place. Example:
        ''' going from 2 to 4 adds Words at indexes 2 and 3; going from 4 to 2 removes at index 2
        ''' twice.
        ''' </summary>
        Public Sub Resize(Optional ByVal Refreshable As Boolean = False)
            Dim Added As Boolean = False
            Dim Removed As Boolean = False
            Dim Max As Integer
            ' Loops to the larger of the two sizes so growth or shrinkage is handled in one pass.
            If _SubFrame.Channel.SubFrameSize > _Words.Count Then
                Max = _SubFrame.Channel.SubFrameSize
            Else
                Max = _Words.Count
            End If
            Dim i As Integer
            For i = 0 To Max - 1
                'Add new Words
                If i >= _Words.Count And Not Removed Then
                    Added = True
                    _Words.Add(New Word(_SubFrame, i, "", Refreshable))
                End If
                'Delete Words that don't fit anymore
                If i >= _SubFrame.Channel.SubFrameSize And Not Added Then
                    Removed = True
                    ' Removes at the first surplus index each time; later items shift down into
                    ' it.
                    _Words.RemoveAt(_SubFrame.Channel.SubFrameSize)
                End If
            Next
        End Sub


        Default Public ReadOnly Property Word(ByVal Index As Integer) As Word
            Get
                ' An out-of-range index yields Nothing instead of throwing, so callers must test
                ' the result.
                Try
                    Return _Words(Index)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _Words.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New WordEnumerator(Me)
        End Function

        Public Sub SetLogging(ByVal Logging As Boolean)
            ' set logging status
            Dim Word As Word
            For Each Word In Me
                Word.Logged = Logging
            Next
        End Sub

        ''' <summary>
        ''' Refreshes Words only while the hardware is not idle. If refresh was off, it is switched
        ''' on for the loop and off again afterwards, so the HW setting ends as it began.
        ''' </summary>
        Public Sub Refresh()
            Dim WasEnabled As Boolean = False
            If _HW.State <> HW_STATE.IDLE Then 'Extra Caution
                If Not _HW.RefreshEnabled Then
                    _HW.RefreshEnabled = True
                    WasEnabled = True
                End If
                Dim Word As Word
                For Each Word In Me
                    Word.Refresh()
                Next
                If WasEnabled Then _HW.RefreshEnabled = False
            End If
        End Sub

        Public Sub ResetCounters()
            Dim Word As Word
            For Each Word In Me
                Word.ResetCounters()
            Next
        End Sub

        Public Sub Reinitialise()
            Dim Word As Word
            For Each Word In Me
                Word.Reinitialise()
            Next
        End Sub

        ''' <summary>
        ''' Returns -1 when the Word is not in the list.
        ''' </summary>
        Public Function IndexOf(ByRef Word As Word) As Integer
            Return _Words.IndexOf(Word)
        End Function

#End Region

    End Class

End Namespace
