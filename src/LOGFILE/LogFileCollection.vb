' Holds an ordered list of LogFile objects that all share the HW given to the constructor, and
' hands them out by index, by their Active flag, or through For Each. Add builds each LogFile from
' that HW and a file name, so callers never construct entries themselves. Enumeration uses a
' nested enumerator that reads through the collection's own indexer and checks the live Count on
' every step.
Imports System.Runtime.InteropServices
Namespace LOGFILE
Public Class LogFileCollection
    Implements System.Collections.IEnumerable

#Region "Variables"
    Friend _HW As HW
    Private _ArrayList As New ArrayList
#End Region

#Region "Properties"
    ''' <summary>
    ''' The empty Catch swallows out-of-range indexes and failed casts, so the getter falls through
    ''' and returns Nothing instead of throwing.
    ''' </summary>
    Default Public Overloads ReadOnly Property LogFile(ByVal Index As Integer) As LogFile
        Get
            Try
                Return CType(Me._ArrayList.Item(Index), LogFile)
            Catch ex As Exception
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the first LogFile in list order whose Active is True; if none is active the loop
    ''' ends and the getter returns Nothing.
    ''' </summary>
    Public ReadOnly Property ActiveLogFile() As LogFile
        Get
            For Each log_file As LogFile In Me._ArrayList
                If log_file.Active Then
                    Return log_file
                End If
            Next
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return Me._ArrayList.Count
        End Get
    End Property
#End Region

#Region "Constructors/Destructors"
    Sub New(ByRef HW As HW)
        Me._HW = HW
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Duplicate file names are not checked; each call appends a new LogFile at the end, so its
    ''' index equals the Count before the call.
    ''' </summary>
    Public Function Add(ByVal FileName As String) As LogFile
        Dim log_file As New LogFile(Me._HW, FileName)
        Me._ArrayList.Add(log_file)
        Return log_file
    End Function
    Public Overloads Sub Remove(ByVal Index As Integer)
        Me._ArrayList.RemoveAt(Index)
    End Sub
    ''' <summary>
    ''' ArrayList.Remove takes out only the first match and does nothing if the item is not in the
    ''' list.
    ''' </summary>
    Public Overloads Sub Remove(ByVal LogFile As LogFile)
        Me._ArrayList.Remove(LogFile)
    End Sub
    Public Sub RemoveAll()
        Me._ArrayList.Clear()
    End Sub
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New LogFileEnumerator(Me)
    End Function
#End Region

#Region "LogFileEnumerator"
    Protected Class LogFileEnumerator : Implements IEnumerator

#Region "Variables"
        ''' <summary>
        ''' -1 means before the first item, so MoveNext must be called before Current is read.
        ''' </summary>
        Private _Pos As Integer = -1
        Private _LogFiles As LogFileCollection
#End Region

#Region "Overrides"
        ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return Me._LogFiles(Me._Pos)
            End Get
        End Property
#End Region

#Region "Constructors/Destructors"
        Sub New(ByVal Logfiles As LogFileCollection)
            Me._LogFiles = Logfiles
        End Sub
#End Region

#Region "Methods"
        Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Compares against the live Count; with 3 items _Pos goes 0, 1, 2 and the fourth call
            ' returns False.
            If Me._Pos < Me._LogFiles.Count - 1 Then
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
