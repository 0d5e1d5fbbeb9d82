' Provides the state and behaviour shared by every page item: appearance, layout, tab order, bound
' data sources and formats, plus the item's place in a tree of containers that ends at a Page.
' Each item holds its parent container. Number, PageLocation, Page, NestLevel, Move and Delete all
' work by reading that parent or changing its PageItems list. Derived classes call Initialise from
' their constructors to set parent, control type, name and bound-source capacity. They use
' BaseCopy inside Copy and supply their own XML save and load. Format records a comparison and an
' attribute setting kept in the Formats list.
Namespace Display.PageItem

    Public MustInherit Class Base
        'Members
        Protected _ControlType As CONTROL_TYPE = CONTROL_TYPE.TEXTBOX
        Protected _Name As String = ""
        Protected _Text As String = ""
        Protected _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
        Protected _Font As Font = New Font("Arial", 12, FontStyle.Regular)
        Protected _Size As Size = New Size(150, 20)
        Protected _Location As Point = New Point(0, 0)
        Protected _Anchor As AnchorStyles = 0
        Protected _ForeColour As Color = Color.Black
        Protected _BackColour As Color = Color.White
        Protected _BorderColour As Color = Color.Black
        Protected _BorderWidth As Byte = 1
        Protected _Enabled As Boolean = True
        Protected _Visible As Boolean = True
        Protected _Locked As Boolean = False
        Protected _TabStop As Boolean = True
        Protected _TabIndex As Integer = 0
        Protected _Tag As Object = Nothing
        Protected _Comment As String = ""
        Protected _FormattingEnabled As Boolean = False
        Protected _Formats As New ArrayList
        Protected _Parent As IContainer
        ''' <summary>
        ''' Created with capacity 0; Initialise sets the real maximum for each item type.
        ''' </summary>
        Protected _BoundSources As New BoundSourceCollection(Me, 0)

        'Accessors
        Public ReadOnly Property Number() As Integer
            Get
                ' Zero-based position in the parent's PageItems list. It changes whenever Move or
                ' Delete reorders that list, and it needs a parent to be set.
                Return _Parent.PageItems.IndexOf(Me)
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
        Public Overridable Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal Value As String)
                _Text = Value
            End Set
        End Property
        Public Property TextAlign() As ContentAlignment
            Get
                Return _TextAlign
            End Get
            Set(ByVal Value As ContentAlignment)
                _TextAlign = Value
            End Set
        End Property
        Public ReadOnly Property ControlType() As CONTROL_TYPE
            Get
                Return _ControlType
            End Get
        End Property
        Public Property Font() As Font
            Get
                Return _Font
            End Get
            Set(ByVal Value As Font)
                _Font = Value
            End Set
        End Property
        Public Property Size() As Size
            Get
                Return _Size
            End Get
            Set(ByVal Value As Size)
                _Size = Value
            End Set
        End Property
        Public Property Location() As Point
            Get
                Return _Location
            End Get
            Set(ByVal Value As Point)
                _Location = Value
            End Set
        End Property
        Public ReadOnly Property PageLocation() As Point
            Get
                ' Offsets are summed up the tree until a Page parent is reached. Example: an item
                ' at (5,5) inside a container whose page location is (100,40) returns (105,45).
                If TypeOf _Parent Is Display.Page Then
                    Return _Location
                Else
                    Return New Point(_Parent.PageLocation.X + _Location.X, _Parent.PageLocation.Y + _Location.Y)
                End If
            End Get
        End Property
        Public Property Anchor() As AnchorStyles
            Get
                Return _Anchor
            End Get
            Set(ByVal Value As AnchorStyles)
                _Anchor = Value
            End Set
        End Property
        Public Property ForeColour() As Color
            Get
                Return _ForeColour
            End Get
            Set(ByVal Value As Color)
                _ForeColour = Value
            End Set
        End Property
        Public Property BackColour() As Color
            Get
                Return _BackColour
            End Get
            Set(ByVal Value As Color)
                _BackColour = Value
            End Set
        End Property
        Public Property BorderColour() As Color
            Get
                Return _BorderColour
            End Get
            Set(ByVal Value As Color)
                _BorderColour = Value
            End Set
        End Property
        Public Property BorderWidth() As Byte
            Get
                Return _BorderWidth
            End Get
            Set(ByVal Value As Byte)
                ' Values above 10 are ignored and the old width is kept.
                If (Value >= 0) And (Value <= 10) Then _BorderWidth = Value
            End Set
        End Property
        Public Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
        End Property
        Public Property Visible() As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal Value As Boolean)
                _Visible = Value
            End Set
        End Property
        Public Property Locked() As Boolean
            Get
                Return _Locked
            End Get
            Set(ByVal Value As Boolean)
                _Locked = Value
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
        Public Property FormattingEnabled() As Boolean
            Get
                Return _FormattingEnabled
            End Get
            Set(ByVal Value As Boolean)
                _FormattingEnabled = Value
            End Set
        End Property
        Public ReadOnly Property Formats() As ArrayList
            Get
                Return _Formats
            End Get
        End Property
        Public ReadOnly Property Parent() As IContainer
            Get
                Return _Parent
            End Get
        End Property
        Public Overridable ReadOnly Property Page() As Display.Page
            Get
                Dim i As IContainer
                i = _Parent
                ' Walks up parent links until a Page is found. If a Nothing parent is met first,
                ' reading its Parent raises.
                Do Until TypeOf i Is Display.Page
                    i = i.Parent
                Loop
                Return CType(i, Display.Page)
            End Get
        End Property
        Public Property TabStop() As Boolean
            Get
                Return _TabStop
            End Get
            Set(ByVal Value As Boolean)
                _TabStop = Value
            End Set
        End Property
        Public Property TabIndex() As Integer
            Get
                Return _TabIndex
            End Get
            Set(ByVal Value As Integer)
                _TabIndex = Value
            End Set
        End Property
        Public Property Tag() As Object
            Get
                Return _Tag
            End Get
            Set(ByVal Value As Object)
                _Tag = Value
            End Set
        End Property
        Public ReadOnly Property BoundSources() As BoundSourceCollection
            Get
                Return _BoundSources
            End Get
        End Property
        Public ReadOnly Property NestLevel() As Integer
            Get
                ' Counts container hops between this item and its page: 0 when the parent is the
                ' page, 1 inside one container, and so on. Each intermediate parent must also be a
                ' Base for the cast to succeed.
                Dim i As Integer = 0
                Dim oTempParent As Base
                oTempParent = Me
                Do Until TypeOf oTempParent.Parent Is Display.Page
                    oTempParent = CType(oTempParent.Parent, Base)
                    i += 1
                Loop
                Return i
            End Get
        End Property
        'Methods
        Public Sub Delete()
            ' Only removes the item from its parent's list; _Parent is left set.
            _Parent.PageItems.Remove(Me)
        End Sub

        Public Sub Move(ByVal Direction As MOVE_DIRECTION)
            Dim i As Integer
            i = Number
            If Not _Parent Is Nothing Then
                With _Parent.PageItems
                    ' Each case removes the item and reinserts it directly in the underlying
                    ' ArrayList, so list order, and with it Number, changes. Example: for A,B,C,
                    ' moving C up removes index 2 and inserts at 1, giving A,C,B.
                    Select Case Direction
                        Case MOVE_DIRECTION.UP
                            'Can't move up 1 if already at first index
                            If Not i = 0 Then
                                'Remove the item from it's current location & insert it 1 above
                                ._ArrayList.RemoveAt(i)
                                ._ArrayList.Insert(i - 1, Me)
                            End If
                        Case MOVE_DIRECTION.DOWN
                            'Move the item 1 below it's current location
                            'Cant move down if already at last index
                            If Not i = _Parent.PageItems.Count - 1 Then
                                'Remove the item from it's current location & insert it 1 below
                                ._ArrayList.RemoveAt(i)
                                ._ArrayList.Insert(i + 1, Me)
                            End If
                        Case MOVE_DIRECTION.TOP
                            'Move the item to the top (ie index 0)
                            'Can't move to top if already at first index
                            If Not i = 0 Then
                                'Remove the item from it's current location & insert it at the top
                                ._ArrayList.RemoveAt(i)
                                ._ArrayList.Insert(0, Me)
                            End If
                        Case MOVE_DIRECTION.BOTTOM
                            'Move the item to the bottom (last index)
                            'Can't move down if already at last index
                            If Not i = _Parent.PageItems.Count - 1 Then
                                'Remove the item from it's current location & insert it at the bottom
                                ._ArrayList.RemoveAt(i)
                                ' The count is read after the removal, so inserting at it places
                                ' the item last.
                                ._ArrayList.Insert(.Count, Me)
                            End If
                    End Select
                End With
            End If
        End Sub

        Public Sub GetBoundSourceTypeCounts(ByRef A429Count As Integer, ByRef A717Count As Integer, ByRef M1553Count As Integer)
            ' Adds to the caller's counters instead of resetting them, so callers must start them
            ' at zero. Bound sources on any other bus type are not counted.
            For Each bs As BoundSource In _BoundSources
                Select Case bs.DataSource.Message.BusType
                    Case BUS_TYPE.A429
                        A429Count += 1
                    Case BUS_TYPE.A717
                        A717Count += 1
                    Case BUS_TYPE.M1553
                        M1553Count += 1
                End Select
            Next
            ' Containers recurse into their children, so the totals cover the whole subtree.
            If TypeOf (Me) Is IContainer Then
                For Each pi As Base In CType(Me, IContainer).PageItems
                    pi.GetBoundSourceTypeCounts(A429Count, A717Count, M1553Count)
                Next
            End If
        End Sub

        Public Overrides Function ToString() As String
            If _Name = "" Then
                ' An unnamed item shows its proper-cased control type and its one-based position.
                ' Example: TEXTBOX at index 2 gives "Textbox 3".
                Return StrConv(_ControlType.ToString, VbStrConv.ProperCase) & " " & CStr(Number + 1)
            Else
                Return _Name
            End If
        End Function

        Protected Sub Initialise(ByRef Container As IContainer, ByVal Controltype As CONTROL_TYPE, ByVal MaxBoundSourceCount As Integer, Optional ByVal Name As String = "")
            _Parent = Container
            _ControlType = Controltype
            _Name = Name
            ' CByte raises an overflow for a MaxBoundSourceCount outside 0 to 255.
            _BoundSources._MaxCount = CByte(MaxBoundSourceCount)
        End Sub
        Protected Sub BaseCopy(ByVal Source As Base)
            ' Copies appearance, layout, state and comment but not name, parent or control type,
            ' so the copy keeps its own identity within its own container.
            _Text = Source.Text
            _TextAlign = Source.TextAlign
            _Font = Source.Font
            _Size = Source.Size
            _Location = Source.Location
            _Anchor = Source.Anchor
            _ForeColour = Source.ForeColour
            _BackColour = Source.BackColour
            _BorderColour = Source.BorderColour
            _BorderWidth = Source.BorderWidth
            _Enabled = Source.Enabled
            _Visible = Source.Visible
            _Locked = Source.Locked
            _TabStop = Source.TabStop
            _TabIndex = Source.TabIndex
            _Comment = Source.Comment
            'Don't copy the tag property
            If Source.BoundSources.MaxCount = _BoundSources.MaxCount Then
                For Each bs As BoundSource In Source.BoundSources
                    _BoundSources.Add(bs.DataSource, bs.DataSourceFormat)
                Next
            End If
            Try
                ' FormattingEnabled is copied before the loop, so it survives even if the loop
                ' fails.
                _FormattingEnabled = Source.FormattingEnabled
                For Each f As Format In Source.Formats
                    ' Each format is rebuilt with this item as its parent, which requires the item
                    ' to be a Textbox. For any other item type the cast raises on the first format
                    ' and the Catch swallows it, so no formats are copied.
                    _Formats.Add(New Format(CType(Me, Textbox), f.Comparitor, f.ComparitorValue, f.Attribute, f.AttributeValue))
                Next
            Catch ex As Exception
            End Try

        End Sub
        'Virtuals
        Public Overridable Sub ClearBoundSources()
            ' The base version clears only this item's own bound sources, not those of child
            ' items.
            _BoundSources.Clear()
        End Sub
        ''' <summary>
        ''' Each item type supplies its own Copy, SaveXML and LoadXML; Button's Copy starts by
        ''' calling BaseCopy.
        ''' </summary>
        Public MustOverride Sub Copy(ByVal Source As Base)
        Friend MustOverride Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
        Friend MustOverride Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)


    End Class

    ''' <summary>
    ''' Stores a comparison operator and a numeric threshold together with an attribute selector and
    ''' a string value for that attribute, owned by a Textbox. The code here only constructs and
    ''' reads these values.
    ''' </summary>
    Public Class Format
        Private _Parent As Textbox
        Private _Comparitor As FORMAT_COMPARITOR
        Private _ComparitorValue As Double
        Private _Attribute As FORMAT_ATTRIBUTE
        Private _AttributeValue As String

        Public Property Comparitor() As FORMAT_COMPARITOR
            Get
                Return _Comparitor
            End Get
            Set(ByVal Value As FORMAT_COMPARITOR)
                _Comparitor = Value
            End Set
        End Property
        Public Property ComparitorValue() As Double
            Get
                Return _ComparitorValue
            End Get
            Set(ByVal Value As Double)
                _ComparitorValue = Value
            End Set
        End Property
        Public Property Attribute() As FORMAT_ATTRIBUTE
            Get
                Return _Attribute
            End Get
            Set(ByVal Value As FORMAT_ATTRIBUTE)
                _Attribute = Value
            End Set
        End Property
        Public Property AttributeValue() As String
            Get
                Return _AttributeValue
            End Get
            Set(ByVal Value As String)
                _AttributeValue = Value
            End Set
        End Property

        ''' <summary>
        ''' The values are stored as given; no check ties AttributeValue to the chosen Attribute.
        ''' </summary>
        Public Sub New(ByRef Parent As Textbox, ByVal Comparitor As FORMAT_COMPARITOR, ByVal ComparitorValue As Double, ByVal Attribute As FORMAT_ATTRIBUTE, ByVal AttributeValue As String)
            _Parent = Parent
            _Comparitor = Comparitor
            _ComparitorValue = ComparitorValue
            _Attribute = Attribute
            _AttributeValue = AttributeValue
        End Sub

        Public Enum FORMAT_COMPARITOR
            [EQUALS]
            [NOT_EQUALS]
            [EQUAL_OR_GREATER]
            [EQUAL_OR_LESS]
            [GREATER]
            [LESS]
        End Enum

        Public Enum FORMAT_ATTRIBUTE
            [BACKCOLOUR]
            [FORECOLOUR]
            [BORDERCOLOUR]
            [FONT]
            [VISIBLE]
        End Enum
    End Class

End Namespace
