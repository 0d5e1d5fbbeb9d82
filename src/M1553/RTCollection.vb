' Holds the 32 RT objects of one channel, created with addresses 0 to 31, and passes
' collection-wide actions (logging, refresh, counter reset, reinitialisation) to each of them in
' turn. Every For Each over the collection goes through the nested enumerator. That enumerator
' reads the indexer by position, so RTs are always visited in address order. Refresh also controls
' the hardware's refresh flag for the length of one sweep.
Namespace M1553
    Public Class RTCollection
        Implements System.Collections.IEnumerable

        ''' <summary>
        ''' Set by the constructor and passed to every RT it creates; Refresh reads the hardware
        ''' state and refresh flag through it.
        ''' </summary>
        Friend _Channel As Channel
        Private _ArrayList As New System.Collections.ArrayList

        Default Public ReadOnly Property RT(ByVal Index As Integer) As RT
            Get
                ' An index outside 0 to Count-1 returns Nothing instead of throwing, so callers
                ' must test the result.
                Try
                    Return CType(_ArrayList(Index), RT)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public Sub New(ByRef Channel As Channel, Optional ByVal Refreshable As Boolean = False)

            _Channel = Channel
            ' Addresses start at 0, and the loop stops when x reaches 32, so the collection always
            ' holds exactly 32 RTs.
            Dim x As Integer = 0
            Do
                _ArrayList.Add(New RT(_Channel, x, "", Refreshable))
                x = x + 1
            Loop Until x = 32

        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New RTEnumerator(Me)
        End Function

        Public Sub SetLogging(ByVal Logging As Boolean)
            Dim oRT As RT
            For Each oRT In Me
                oRT.SetLogging(Logging)
            Next
        End Sub

        Public Sub Refresh(Optional ByVal RTInfoOnly As Boolean = False)
            Dim StartedHere As Boolean = False

            ' While the hardware is idle nothing is read, and the refresh flag is left alone.
            If _Channel._HW.State <> HW_STATE.IDLE Then
                'start refreshing hardware values every RT in a bg thread
                If _Channel._HW.RefreshEnabled = False Then
                    _Channel._HW.RefreshEnabled = True
                    StartedHere = True
                End If

                Dim oRT As RT
                For Each oRT In Me
                    oRT.Refresh(RTInfoOnly)
                Next oRT

                ' Only the call that switched refresh on switches it off again, so a sweep run
                ' inside an outer refresh leaves the outer caller's setting as it was.
                If StartedHere Then _Channel._HW.RefreshEnabled = False
            End If
        End Sub

        Public Sub ResetCounters()
            Dim oRT As RT
            For Each oRT In Me
                oRT.ResetCounters()
            Next
        End Sub

        Public Sub Reinitialise()
            Dim oRT As RT
            For Each oRT In Me
                oRT.Reinitialise()
            Next
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return CInt(_ArrayList.Count)
            End Get
        End Property

        '----------------------------------------------------------------------------------


#Region "Enumerator"

        '-------------------------------------------------------------------------------------------
        Protected Class RTEnumerator
            Implements System.Collections.IEnumerator

            Private Pos As Integer = -1
            Private _RTs As RTCollection

            Public Sub New(ByVal RTs As RTCollection)
                MyBase.New()
                _RTs = RTs
            End Sub

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return _RTs.RT(Pos)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Pos starts at -1, so the first MoveNext lands on index 0; with 32 RTs the last
                ' call that returns True moves Pos to 31.
                If Pos < _RTs.Count - 1 Then
                    Pos = Pos + 1
                    Return True
                End If
                Return False
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                Pos = -1
            End Sub

        End Class

#End Region

    End Class
End Namespace
