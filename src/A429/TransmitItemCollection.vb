' Keeps an ordered list of TransmitItem objects for one [Set], keyed by a Label object paired with
' an SDI value. Both Add overloads first scan for an item with that key and hand it back instead
' of adding a second one, so callers should keep the returned item. Items are looked up by list
' index, by the same Label object, or by label number.
Namespace A429

    Public Class TransmitItemCollection
        Implements System.Collections.IEnumerable

        Friend _Set As [Set]
        Private _ArrayList As New ArrayList()

        Public Sub New(ByRef [Set] As [Set])
            _Set = [Set]
        End Sub

        ''' <summary>
        ''' The candidate item is built first, then the list is searched by Label reference and SDI.
        ''' On a match the existing item is returned unchanged and the candidate, with its SSM and
        ''' Raw, is dropped. Example: adding the same Label twice with SDI_ANY leaves one entry.
        ''' </summary>
        Public Overloads Function Add(ByRef Label As Label, Optional ByVal SDI As SDI_VALUES = SDI_VALUES.SDI_ANY, Optional ByVal SSM As SSM_VALUES = SSM_VALUES.SSM_ANY, Optional ByVal Raw As Long = Nothing) As TransmitItem
            Dim ti_new As New TransmitItem(_Set, Label, SDI, SSM)
            ' Raw is narrowed from Long to UInt32, so a value outside 0 to 4294967295 throws
            ' OverflowException here, before any search.
            ti_new.Raw = CType(Raw, UInt32)

            Dim ti As TransmitItem
            For Each ti In _ArrayList
                If ti.Label Is ti_new.Label And ti.SDI = ti_new.SDI Then
                    Return ti
                End If
            Next

            _ArrayList.Add(CObj(ti_new))

            Return ti_new
        End Function

        Public Overloads Function Add(ByRef ti As TransmitItem) As TransmitItem

            Dim t_temp As TransmitItem
            For Each t_temp In _ArrayList
                If t_temp.Label Is ti.Label And t_temp.SDI = ti.SDI Then
                    Return t_temp
                End If
            Next


            _ArrayList.Add(ti)

            Return ti
        End Function

        Public Sub Remove(ByRef TransmitItem As DorbeRen.A429.TransmitItem)
            _ArrayList.Remove(TransmitItem)
        End Sub

        Public Sub Remove(ByVal Index As Integer)
            _ArrayList.RemoveAt(Index)
        End Sub

        Public ReadOnly Property TransmitItem(ByVal Index As Integer) As DorbeRen.A429.TransmitItem
            Get
                Try
                    ' An out-of-range index makes ArrayList throw, and the Catch turns that into
                    ' Nothing. SetEnumerator.Current reads items through this getter.
                    Return CType(_ArrayList.Item(Index), DorbeRen.A429.TransmitItem)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Matches on Label.Number rather than Label identity, and SDI must be exactly equal, so
        ''' asking with SDI_ANY finds only items stored with SDI_ANY. The first match in list order
        ''' wins; Nothing is returned when none matches.
        ''' </summary>
        Public ReadOnly Property TransmitItem(ByVal LabelNumber As Integer, ByVal SDI As SDI_VALUES) As DorbeRen.A429.TransmitItem
            Get
                Dim ti_temp As DorbeRen.A429.TransmitItem
                For Each ti_temp In _ArrayList
                    If ti_temp.Label.Number = LabelNumber And ti_temp.SDI = SDI Then
                        Return ti_temp
                    End If
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _ArrayList.Count
            End Get
        End Property

        Protected Class SetEnumerator : Implements System.Collections.IEnumerator

            Private _Pos As Integer = -1
            Private _TransmitItems As TransmitItemCollection

            ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Current = _TransmitItems.TransmitItem(_Pos)
                End Get
            End Property

            Public Sub New(ByVal TransmitItems As TransmitItemCollection)
                _TransmitItems = TransmitItems
            End Sub


            ''' <summary>
            ''' Advances while a next index exists, comparing against the live Count, so items
            ''' removed during a loop shift what later steps return.
            ''' </summary>
            Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                If _Pos < _TransmitItems.Count - 1 Then
                    _Pos += 1
                    Return True
                Else
                    Return False
                End If
            End Function

            Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub
        End Class

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New TransmitItemCollection.SetEnumerator(Me)
        End Function

        Public Sub ClearAll()
            ' Swaps in a fresh list rather than clearing the old one, so the items themselves are
            ' untouched.
            _ArrayList = New ArrayList()
        End Sub

        ''' <summary>
        ''' Returns the item with the same Label object and SDI, or Nothing, rather than a Boolean.
        ''' </summary>
        Public Function Contains(ByRef Label As Label, ByRef SDI As SDI_VALUES) As TransmitItem
            Dim ti_new As TransmitItem
            For Each ti_new In _ArrayList
                If ti_new.Label Is Label And ti_new.SDI = SDI Then
                    Return ti_new
                End If
            Next
            Return Nothing
        End Function

        Public Sub SaveValues()
            Dim ti As TransmitItem
            For Each ti In _ArrayList
                ti.SaveValue()
            Next
        End Sub

        Public Sub RevertToSaveValues()
            Dim ti As TransmitItem
            For Each ti In _ArrayList
                ti.RevertToSaveValue()
            Next
        End Sub

        Public Function IndexOf(ByRef TransmitItem As DorbeRen.A429.TransmitItem) As Integer
            Return _ArrayList.IndexOf(TransmitItem)
        End Function
    End Class

End Namespace
