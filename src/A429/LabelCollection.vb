' Holds the 256 labels of one channel. They are created in order, so a label's list position
' equals its number, 0 to 255, and any label can be reached by that number as an integer or as an
' octal string. The bulk methods for logging, refresh, counter reset and reinitialise walk the
' list through the nested enumerator and pass the call on to each label. The enumerator reads
' every label back through the integer indexer. Refresh also uses the channel's hardware object,
' which is captured at construction.
Namespace A429
Public Class LabelCollection
    Implements IEnumerable

    Private _HW As HW
    Private _Channel As BaseChannel
    Private _ArrayList As New ArrayList

    ''' <summary>
    ''' An index outside 0 to 255 is caught and returns Nothing instead of raising an exception.
    ''' </summary>
    Default Public ReadOnly Property Label(ByVal Index As Integer) As Label
        Get
            Try
                Return CType(_ArrayList.Item(Index), Label)
            Catch e As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads the string as octal digits from the rightmost one, weighting each by a rising power of
    ''' 8. For example, "377" gives 7 + 7*8 + 3*64 = 255. A non-digit character, or a result outside
    ''' the list, is caught and returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Label(ByVal Octal As String) As Label
        Get
            Try
                Dim Position As Long
                Dim N As Long
                For J As Integer = Len(Octal) To 1 Step -1
                    Position += 8 ^ N * CInt(Mid(Octal, J, 1))
                    N += 1
                Next
                Return CType(_ArrayList.Item(CInt(Position)), Label)
            Catch e As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _ArrayList.Count
        End Get
    End Property

    ''' <summary>
    ''' Each label gets its loop index as its number, which keeps list position and label number
    ''' aligned for both indexers.
    ''' </summary>
    Public Sub New(ByRef Channel As BaseChannel, Optional ByVal Refreshable As Boolean = False)
        _HW = Channel._HW
        _Channel = Channel
        For I As Integer = 0 To 255
            _ArrayList.Add(New Label(_Channel, I, "", Refreshable))
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New LabelEnumerator(Me)
    End Function

    Public Sub SetLogging(ByVal Logging As Boolean)
        Dim _Label As Label
        For Each _Label In Me
            _Label.Logged = Logging
        Next
    End Sub

    ''' <summary>
    ''' Does nothing while the hardware is idle. If refresh is not already enabled, it is switched
    ''' on only for the loop and switched off afterwards, so a setting already on is left on.
    ''' </summary>
    Public Sub Refresh()
        If _HW.State = HW_STATE.IDLE Then Exit Sub
        Dim Done As Boolean = False
        If Not _HW.RefreshEnabled Then
            _HW.RefreshEnabled = True
            Done = True
        End If
        Dim _Label As Label
        For Each _Label In Me
            _Label.Refresh()
        Next
        If Done Then _HW.RefreshEnabled = False
    End Sub

    Public Sub ResetCounters()
        Dim _Label As Label
        For Each _Label In Me
            _Label.ResetCounters()
        Next
    End Sub

    Public Sub Reinitialise()
        Dim _Label As Label
        For Each _Label In Me
            _Label.Reinitialise()
        Next
    End Sub


    ''' <summary>
    ''' Starts before position 0, so the first MoveNext lands on the first label.
    ''' </summary>
    Protected Class LabelEnumerator
        Implements IEnumerator
        Private _Labels As LabelCollection
        Private _Pos As Integer = -1

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _Labels(_Pos)
            End Get
        End Property

        Public Sub New(ByVal Labels As LabelCollection)
            _Labels = Labels
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' Count is read on each call, and the last successful move leaves the position at
            ' Count - 1.
            If _Pos < _Labels.Count - 1 Then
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

End Class
End Namespace
