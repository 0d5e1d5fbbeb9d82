' Keeps the ordered lists behind a display package: groups of pages, the pages in each group, and
' the items on a page. Each collection wraps an ArrayList whose position is the element's number.
' Each one hands out elements through a default indexer that returns Nothing for a bad index, and
' enumerates through a nested cursor that reads that indexer. PageGroup reaches back through its
' HW to the package's group list to find its own number, reorder itself and delete itself. It also
' drives XML save and load for itself and its pages, creating each page through its
' PageCollection.
Namespace Display
''' <summary>
''' Items are created here rather than passed in, so each one is built with the container this
''' collection was given.
''' </summary>
Public Class PageItemCollection
    Implements IEnumerable

    Private _Container As IContainer
    ''' <summary>
    ''' Friend, so code in the same assembly can read or reorder the list directly without going
    ''' through Add and Remove.
    ''' </summary>
    Friend _ArrayList As New ArrayList


    ''' <summary>
    ''' The cursor starts before the first item. MoveNext compares against the live Count on each
    ''' call, so removing items while iterating shortens the walk instead of raising an error.
    ''' </summary>
    Protected Class PageItemEnumerator
        Implements IEnumerator

        Private _Pos As Integer = -1
        Private _PageItems As PageItemCollection

        Public Sub New(ByVal PageItems As PageItemCollection)
            _PageItems = PageItems
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _Pos < _PageItems.Count - 1 Then
                _Pos = _Pos + 1
                Return True
            End If
            Return False
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Reads through the default indexer, so a position that is out of range after the
                ' list shrinks yields Nothing rather than an exception.
                Return _PageItems(_Pos)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Any exception from the list is swallowed and Nothing is returned, such as for an index below
    ''' 0 or at or past Count, so callers must check for Nothing.
    ''' </summary>
    Default Public ReadOnly Property PageItem(ByVal Index As Integer) As PageItem.Base
        Get
            Try
                Return _ArrayList.Item(Index)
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

    Public Sub New(ByRef Container As IContainer)
        _Container = Container
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return (New PageItemEnumerator(Me))
    End Function

    Public Sub RemoveAll()
        _ArrayList.RemoveRange(0, _ArrayList.Count)
    End Sub

    ''' <summary>
    ''' Picks the concrete item class from ControlType, builds it against this collection's
    ''' container with the given name, appends it and returns it, so its index is the Count before
    ''' the call.
    ''' </summary>
    Public Overloads Function Add(ByVal ControlType As CONTROL_TYPE, Optional ByVal Name As String = "") As PageItem.Base
        Dim pi As PageItem.Base
        Select Case ControlType
            Case CONTROL_TYPE.LABEL
                pi = New PageItem.Label(_Container, Name)
            Case CONTROL_TYPE.BUTTON
                pi = New PageItem.Button(_Container, Name)
            Case CONTROL_TYPE.TEXTBOX
                pi = New PageItem.Textbox(_Container, Name)
            Case CONTROL_TYPE.PANEL
                pi = New PageItem.Panel(_Container, Name)
            Case CONTROL_TYPE.SHAPE
                pi = New PageItem.Shape(_Container, Name)
            Case CONTROL_TYPE.PICTURE
                pi = New PageItem.Picture(_Container, Name)
            Case CONTROL_TYPE.CHART
                pi = New PageItem.Chart(_Container, Name)
            Case CONTROL_TYPE.LED
                pi = New PageItem.LED(_Container, Name)
        End Select

        _ArrayList.Add(pi)
        Return pi
    End Function

    ''' <summary>
    ''' Removes the first entry equal to PageItem and does nothing if it is absent. The index
    ''' overload instead throws for an out-of-range index.
    ''' </summary>
    Public Overloads Sub Remove(ByRef PageItem As PageItem.Base)
        _ArrayList.Remove(PageItem)
    End Sub
    Public Overloads Sub Remove(ByVal Index As Integer)
        _ArrayList.RemoveAt(Index)
    End Sub

    ''' <summary>
    ''' Returns -1 when the item is not in the list.
    ''' </summary>
    Public Function IndexOf(ByRef pi As PageItem.Base) As Integer
        IndexOf = _ArrayList.IndexOf(pi)
    End Function
End Class

''' <summary>
''' Owns the page groups of a package. Unlike the page and item lists, clearing it also disposes
''' every group.
''' </summary>
Public Class PageGroupCollection
    Implements IEnumerable

    Private _HW As HW
    Friend _ArrayList As New System.Collections.ArrayList

    Protected Class PageGroupEnumerator
        Implements IEnumerator

        Private _Pos As Integer = -1
        Private _PageGroups As PageGroupCollection

        Public Sub New(ByVal PageGroups As PageGroupCollection)
            _PageGroups = PageGroups
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _Pos < _PageGroups.Count - 1 Then
                _Pos = _Pos + 1
                Return True
            End If
            Return False
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return _PageGroups(_Pos)
            End Get
        End Property
    End Class

    Default Public ReadOnly Property PageGroup(ByVal Index As Integer) As PageGroup
        Get
            Try
                Return _ArrayList.Item(Index)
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

    Public Sub New(ByRef HW As HW)
        _HW = HW
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return (New PageGroupEnumerator(Me))
    End Function

    ''' <summary>
    ''' Takes each group off the front before disposing it, so the list never holds a disposed
    ''' group. It loops until Count reaches 0, so an empty list does nothing.
    ''' </summary>
    Public Sub Clear()
        While _ArrayList.Count > 0
            Dim pg As PageGroup
            pg = _ArrayList.Item(0)
            _ArrayList.RemoveAt(0)
            pg.Dispose()
            pg = Nothing
        End While
    End Sub


    ''' <summary>
    ''' The new group is appended, so its Number is the Count before the call.
    ''' </summary>
    Public Overloads Function Add(Optional ByVal Name As String = "") As PageGroup
        Dim pg As New PageGroup(_HW, Name)
        _ArrayList.Add(pg)
        Add = pg
    End Function

    ''' <summary>
    ''' Only drops the entry; unlike Clear, the group is not disposed here.
    ''' </summary>
    Public Overloads Sub Remove(ByRef PageGroup As PageGroup)
        _ArrayList.Remove(PageGroup)
    End Sub
    Public Overloads Sub Remove(ByVal Index As Integer)
        _ArrayList.RemoveAt(Index)
    End Sub

    Public Function IndexOf(ByRef pg As PageGroup) As Integer
        IndexOf = _ArrayList.IndexOf(pg)
    End Function
End Class
''' <summary>
''' A named, commented, ordered set of pages. Its number in the package is its position in the HW
''' package's group list, not a stored value, so moving or removing other groups changes it.
''' </summary>
Public Class PageGroup
    Implements IDisposable

    Private _HW As HW
    Private _Name As String
    Private _Comment As String = ""
    Private _Pages As PageCollection

    ''' <summary>
    ''' Looked up on each call, and returns -1 while this group is not in the package's list, for
    ''' example after Delete.
    ''' </summary>
    Public ReadOnly Property Number() As Integer
        Get
            Return _HW.Package.PageGroups.IndexOf(Me)
        End Get
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal Value As String)
            _Comment = Value
        End Set
    End Property

    Public ReadOnly Property Pages() As PageCollection
        Get
            Return _Pages
        End Get
    End Property
    Default Public ReadOnly Property Page(ByVal Index As Integer) As Page
        Get
            Return _Pages(Index)
        End Get
    End Property
    Public ReadOnly Property HW() As HW
        Get
            Return _HW
        End Get
    End Property

    ''' <summary>
    ''' The page collection only stores a back-reference to this group, so it can be created before
    ''' _HW is assigned.
    ''' </summary>
    Public Sub New(ByRef HW As HW, Optional ByVal Name As String = "")
        _Pages = New PageCollection(Me)
        _HW = HW
        _Name = Name
    End Sub
    ''' <summary>
    ''' Removes this group from the package list without disposing it, and its pages stay attached
    ''' to it.
    ''' </summary>
    Public Sub Delete()
        _HW.Package.PageGroups.Remove(Me)
    End Sub

    ''' <summary>
    ''' Reorders this group in the package list by removing it and reinserting it. With four groups
    ''' and this one at index 2, UP puts it at 1, DOWN at 3 and TOP at 0. BOTTOM inserts at .Count
    ''' taken after the removal, which is 3, the new last slot. A group already at the requested end
    ''' is left in place.
    ''' </summary>
    Public Sub Move(ByVal Direction As MOVE_DIRECTION)
        If _HW.Package IsNot Nothing Then
            ' Number also goes through the package, so it is read only after the Package check.
            Dim Index As Integer = Me.Number
            With _HW.Package.PageGroups
                Select Case Direction
                    Case MOVE_DIRECTION.UP
                        If Index <> 0 Then
                            ._ArrayList.RemoveAt(Index)
                            ._ArrayList.Insert(Index - 1, Me)
                        End If
                    Case MOVE_DIRECTION.DOWN
                        If Index <> _HW.Package.PageGroups.Count - 1 Then
                            ._ArrayList.RemoveAt(Index)
                            ._ArrayList.Insert(Index + 1, Me)
                        End If
                    Case MOVE_DIRECTION.TOP
                        If Index <> 0 Then
                            ._ArrayList.RemoveAt(Index)
                            ._ArrayList.Insert(0, Me)
                        End If
                    Case MOVE_DIRECTION.BOTTOM
                        If Index <> _HW.Package.PageGroups.Count - 1 Then
                            ._ArrayList.RemoveAt(Index)
                            ._ArrayList.Insert(.Count, Me)
                        End If
                End Select
            End With
        End If
    End Sub

    ''' <summary>
    ''' Copies name and comment, then appends a copy of each source page. Pages already in this
    ''' group are kept, so copying into a non-empty group adds to it.
    ''' </summary>
    Public Sub Copy(ByVal Source As PageGroup)
        Dim sp, dp As Page

        With Source
            _Name = .Name
            _Comment = .Comment
            For Each sp In Source.Pages
                ' Each page is created empty, owned by this group through the page collection, and
                ' then filled by Page.Copy.
                dp = _Pages.Add("")
                dp.Copy(sp)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Unnamed groups show their one-based position, so the group at index 0 shows as Page Group 1,
    ''' and one outside the list shows as Page Group 0.
    ''' </summary>
    Public Overrides Function ToString() As String
        If _Name = "" Then
            ToString = "Page Group " & CStr(Me.Number + 1)
        Else
            ToString = _Name
        End If
    End Function

    ''' <summary>
    ''' Only drops the references to the HW and the pages. It neither removes the group from the
    ''' package nor disposes the pages; afterwards Number throws and Pages returns Nothing.
    ''' </summary>
    Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
        _HW = Nothing
        _Pages = Nothing
    End Sub


    ''' <summary>
    ''' Writes one pagegroup element with the name as an attribute, an optional comment child, then
    ''' each page in list order, which is the order LoadXML re-adds them.
    ''' </summary>
    Friend Sub SaveXML(ByRef xmlwr As Xml.XmlTextWriter)
        With xmlwr
            .WriteStartElement("pagegroup")
            .WriteAttributeString("name", _Name)
            ' An empty comment is omitted, and LoadXML then keeps the default empty string.
            If _Comment <> "" Then
                .WriteElementString("comment", _Comment)
            End If

            Dim p As Page
            For Each p In Me.Pages
                p.SaveXML(xmlwr)
            Next

            .WriteEndElement()
        End With
    End Sub

    ''' <summary>
    ''' Expects the reader on the pagegroup start tag and reads children until it reaches a node
    ''' named pagegroup again, the matching end tag. An empty element sets only the name.
    ''' </summary>
    Friend Sub LoadXML(ByRef xmlrd As Xml.XmlTextReader)
        Dim Page As Page
        With xmlrd
            _Name = .GetAttribute("name")

            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                Do Until .LocalName = "pagegroup"
                    Select Case .LocalName
                        Case "comment"
                            _Comment = .ReadString
                        Case "page"
                            ' Each page is added under its name attribute and then reads its own
                            ' content, and the Read below advances from wherever Page.LoadXML
                            ' leaves the reader.
                            Page = Me.Pages.Add(.GetAttribute("name"))
                            Page.LoadXML(xmlrd)
                    End Select
                    .Read()
                Loop
            End If
        End With
    End Sub

    ''' <summary>
    ''' Hands each page its own item list, so parameters are resolved one page at a time.
    ''' </summary>
    Friend Sub ResolveActionParameters()
        Dim p As Page
        For Each p In Me.Pages
            p.ResolveActionParameters(p.PageItems)
        Next
    End Sub
End Class

''' <summary>
''' Pages of one group; every page is built with that group as its owner.
''' </summary>
Public Class PageCollection
    Implements IEnumerable

    Private _PageGroup As PageGroup
    Friend _ArrayList As New System.Collections.ArrayList

    Protected Class PageEnumerator
        Implements IEnumerator

        Private _Pos As Integer = -1
        Private _Pages As PageCollection

        Public Sub New(ByVal Pages As PageCollection)
            _Pages = Pages
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _Pos < _Pages.Count - 1 Then
                _Pos = _Pos + 1
                Return True
            End If
            Return False
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _Pos = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return _Pages(_Pos)
            End Get
        End Property
    End Class

    Default Public ReadOnly Property Page(ByVal Index As Integer) As Page
        Get
            Try
                Return _ArrayList.Item(Index)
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

    Public Sub New(ByRef PageGroup As PageGroup)
        _PageGroup = PageGroup
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return (New PageEnumerator(Me))
    End Function

    ''' <summary>
    ''' Drops all pages without disposing them.
    ''' </summary>
    Public Sub Clear()
        _ArrayList.RemoveRange(0, _ArrayList.Count)
    End Sub

    ''' <summary>
    ''' Appends a new page built with the owning group, name and ID, so its index is the Count
    ''' before the call.
    ''' </summary>
    Public Overloads Function Add(Optional ByVal Name As String = "", Optional ByVal ID As String = "") As Page
        Dim p As New Page(_PageGroup, Name, ID)
        _ArrayList.Add(p)
        Add = p
    End Function

    Public Overloads Sub Remove(ByRef Page As Page)
        _ArrayList.Remove(Page)
    End Sub
    Public Overloads Sub Remove(ByVal Index As Integer)
        _ArrayList.RemoveAt(Index)
    End Sub

    Public Function IndexOf(ByRef p As Page) As Integer
        IndexOf = _ArrayList.IndexOf(p)
    End Function
End Class
End Namespace
