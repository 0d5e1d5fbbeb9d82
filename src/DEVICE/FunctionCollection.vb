' Keeps up to 16 function objects for the hardware's active device, and each object's position in
' the list is the function number passed to the device calls. Clear and Remove reset the matching
' device slots through the SOAR calls before they drop list entries. LoadFunctions asks each
' stored function to load, in list order. The SetNotify property registers a callback, and the
' function number that comes back with it is routed to the object at that position. The enumerator
' and the indexer both read the live list by position.
Option Explicit On

Namespace DEVICE


    Public Class FunctionCollection

        Implements IEnumerable


#Region " Interface "

        ''' <summary>
        ''' Keeps the hardware object. Every device call in this class goes through its
        ''' ActiveDevice.Handle, so the active device must be set before Clear, Remove or SetNotify
        ''' are used.
        ''' </summary>
        Public Sub New(ByRef HW As HW)
            _HW = HW
        End Sub

        Public Sub Clear()

            Dim i As Integer

            ' For each stored position, clears the device data and writes zeroed, disabled
            ' parameters, and only then empties the list. With an empty list no device call is
            ' made.
            For i = 0 To _ArrayList.Count - 1
                HW_DLLS.SOAR.WAF_ClearFuncData(_HW.ActiveDevice.Handle, i)
                HW_DLLS.SOAR.WAF_FuncParameters(_HW.ActiveDevice.Handle, i, 0, False, False)
            Next

            _ArrayList.Clear()

        End Sub

        Public Function Add(ByVal Name As String, ByVal Mask As Integer, ByVal enabled As Boolean) As [Function]

            Dim NewFunc As [Function]

            ' The new object is built before the capacity check. When 16 are already held it is
            ' discarded and Nothing is returned, so callers must test the result.
            NewFunc = New [Function](Me, Name, Mask, enabled)
            If _ArrayList.Count < 16 Then
                _ArrayList.Add(NewFunc)
                Return NewFunc
            Else
                Return Nothing
            End If

        End Function


        Public Sub Remove(ByVal Index As Integer)

            ' An index at or past the end is ignored silently. Removing shifts every later
            ' function down one position, so their positions, and with them the numbers
            ' OnFuncNotify routes to them, change.
            If Index >= _ArrayList.Count Then Exit Sub

            HW_DLLS.SOAR.WAF_ClearFuncData(_HW.ActiveDevice.Handle, Index)
            HW_DLLS.SOAR.WAF_FuncParameters(_HW.ActiveDevice.Handle, Index, 0, False, False)
            _ArrayList.RemoveAt(Index)

        End Sub

        Public Function IndexOf(ByRef func As [Function]) As Integer

            Return _ArrayList.IndexOf(func)

        End Function

        Public Function LoadFunctions() As Integer

            Dim i As Integer
            Dim result As Integer
            ' Stops at the first function whose load result is non-zero and returns that result.
            ' When all return zero, or the list is empty, the function ends without a Return and
            ' yields 0.
            For i = 0 To _arraylist.Count - 1
                result = CInt(_arraylist.Item(i).LoadFunction())
                If result <> 0 Then Return result
            Next

        End Function

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

            Return New FunctionEnumerator(Me)

        End Function


#End Region


#Region " Properties "


        Default Public ReadOnly Property [Function](ByVal Index As Integer) As [Function]
            Get
                ' Any failure, such as an index outside 0 to Count - 1, returns Nothing instead of
                ' throwing.
                Try
                    Return CType(_arraylist.Item(Index), [Function])
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _arraylist.Count
            End Get
        End Property

        Public Property SetNotify() As Boolean

            Get
                ' Reports whether a callback is registered, judged only by whether a delegate is
                ' stored.
                If _FuncNotify Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End Get

            Set(ByVal Value As Boolean)

                ' The delegate is stored in the field before it is handed to the device, so a
                ' reference to it is held for as long as it stays registered. Turning off
                ' unregisters first and only then drops the reference.
                If Value = True Then
                    _FuncNotify = AddressOf Me.OnFuncNotify
                    HW_DLLS.SOAR.WAF_FuncNotify(_HW.ActiveDevice.Handle, _FuncNotify)
                Else
                    HW_DLLS.SOAR.WAF_FuncNotify(_HW.ActiveDevice.Handle, Nothing)
                    _FuncNotify = Nothing
                End If

            End Set

        End Property

#End Region


#Region " Functionality "

        Private Sub OnFuncNotify(ByVal [Function] As Short, ByVal Index As Integer, ByVal Word As UInteger)

            ' Routes the device's function number to the object at that list position. Numbers at
            ' or beyond Count are ignored.
            If [Function] < _ArrayList.Count Then _
                DirectCast(_ArrayList(CInt([Function])), [Function]).OnFuncNotify(Index, Word)

        End Sub


#End Region


#Region " Enumerator "


        Protected Class FunctionEnumerator
            Implements System.Collections.IEnumerator

            ''' <summary>
            ''' Starts before the first item, so MoveNext must be called before Current. Reading
            ''' Current at -1 goes through the indexer and yields Nothing.
            ''' </summary>
            Private _Pos As Integer = -1
            Private _Functions As FunctionCollection

            Public Sub New(ByVal Functions As FunctionCollection)
                _Functions = Functions
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Compares against the live Count on each call. For example, with 3 functions,
                ' positions 0, 1 and 2 are returned and the fourth call returns False.
                If _Pos < _Functions.Count - 1 Then
                    _Pos = _Pos + 1
                    Return True
                Else
                    Return False
                End If
            End Function

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return _Functions(_Pos)
                End Get
            End Property

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub

        End Class


#End Region


#Region " Member Variables "

        Friend _HW As HW
        Private _ArrayList As New ArrayList
        Private _FuncNotify As FuncNotify

#End Region

    End Class


End Namespace
