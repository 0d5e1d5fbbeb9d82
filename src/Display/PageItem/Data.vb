' Defines two page items built on the shared Base fields: a Panel, which owns a collection of
' child page items and acts as their container, and a Picture, which adds an image reference and a
' size mode. Each constructor calls Initialise first and then sets defaults, taking the foreground
' colour and font from the parent container. SaveXML writes one "pageitem" element and leaves out
' any value that still equals its constructor default. LoadXML reads that element back, so any
' element that is missing keeps its default. A Panel writes its children inside its own element,
' and on load it creates each nested child through its collection and hands the reader to that
' child's LoadXML.
Imports Zeus_Data

Namespace Display.PageItem

    Partial Public Class Panel
        Inherits Base
        Implements IContainer

        ''' <summary>
        ''' Children owned by this panel. It is created in the constructor with Me as owner, before
        ''' Initialise runs, and is never replaced afterwards.
        ''' </summary>
        Private _PageItems As PageItemCollection

        ReadOnly Overloads Property Parent() As IContainer Implements IContainer.Parent
            Get
                Return MyBase.Parent
            End Get
        End Property

        Public Overrides ReadOnly Property Page() As Display.Page Implements IContainer.Page
            Get
                Return MyBase.Page
            End Get
        End Property

        Overloads Property Location() As Point
            Get
                Return _Location
            End Get
            Set(ByVal Value As Point)
                _Location = Value
            End Set
        End Property

        ''' <summary>
        ''' Absolute position on the page, found by adding this item's offset to each ancestor's
        ''' offset up to the page. For example, location (10,5) inside a panel whose PageLocation is
        ''' (20,30) gives (30,35).
        ''' </summary>
        ReadOnly Overloads Property PageLocation() As Point Implements IContainer.PageLocation
            Get
                'check the parent
                If _Parent Is Nothing Then
                    ' An item whose parent reference has been cleared has no position it can
                    ' report.
                    Throw New Exception("Parent no longer exists.")
                End If

                'If the parent is the page const
                If TypeOf _Parent Is Display.Page Then
                    ' The page is the root, so an offset from it is already a page position.
                    Return _Location
                Else
                    Return New Point(_Parent.PageLocation.X + _Location.X, _Parent.PageLocation.Y + _Location.Y)
                End If
            End Get
        End Property

        Overloads Property BackColour() As Color Implements IContainer.BackColour
            Get
                Return MyBase.BackColour
            End Get
            Set(ByVal Value As Color)
                MyBase.BackColour = Value
            End Set
        End Property

        Overloads Property ForeColour() As Color Implements IContainer.ForeColour
            Get
                Return MyBase.ForeColour
            End Get
            Set(ByVal Value As Color)
                MyBase.ForeColour = Value
            End Set
        End Property

        Overloads Property Font() As Font Implements IContainer.Font
            Get
                Return MyBase.Font
            End Get
            Set(ByVal Value As Font)
                MyBase.Font = Value
            End Set
        End Property

        ReadOnly Property PageItems() As PageItemCollection Implements IContainer.PageItems
            Get
                Return _PageItems
            End Get
        End Property

        ''' <summary>
        ''' The index is passed straight to the collection, so range checking is the collection's.
        ''' </summary>
        ReadOnly Property PageItem(ByVal Index As Integer) As Base
            Get
                Return _PageItems(Index)
            End Get
        End Property

        Public Sub New(ByRef Container As IContainer, Optional ByVal Name As String = "")
            ' The collection exists before Initialise runs, so the panel can already act as a
            ' container at that point.
            _PageItems = New PageItemCollection(Me)

            Initialise(Container, CONTROL_TYPE.PANEL, 0, Name)

            _BackColour = Color.Transparent
            ' _Parent is read only after Initialise, which must have set it. SaveXML compares
            ' against these inherited values to decide whether to write forecolour and font.
            _ForeColour = _Parent.ForeColour

            ' SaveXML omits a border width of 1 and a black border colour. Any change to these
            ' defaults must be matched there, or saved files will load with different values.
            _BorderWidth = 1
            _BorderColour = Color.Black

            _Font = _Parent.Font
            _Text = ""
            _TextAlign = ContentAlignment.MiddleCenter
            _TabStop = False
            _TabIndex = 0
        End Sub

        ''' <summary>
        ''' Copies the Base state through BaseCopy. If the source is also a Panel, it then appends
        ''' one new child of the same ControlType for each source child and copies into it, so
        ''' nested panels are copied recursively. Children this panel already holds are kept, and
        ''' the copies are added after them.
        ''' </summary>
        Public Overrides Sub Copy(ByVal Source As Base)
            Dim Item As Base
            Dim i As Base
            Dim Source2 As Panel

            BaseCopy(Source)
            If TypeOf Source Is Panel Then
                Source2 = Source
                For Each i In Source2.PageItems
                    Item = _PageItems.Add(i.ControlType, "")
                    Item.Copy(i)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Name and type are attributes. Size and location are always written. Every other value is
        ''' written only when it differs from the constructor default. Enum and number values go out
        ''' as their numeric text.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
            Dim clr As ColorConverter = New ColorConverter
            Dim fnt As FontConverter = New FontConverter
            Dim i As Base

            With xmlwr
                .WriteStartElement("pageitem")

                .WriteAttributeString("name", _Name)
                .WriteAttributeString("type", _ControlType)

                If _Text <> "" Then
                    .WriteElementString("text", _Text)
                End If

                If _TextAlign <> ContentAlignment.MiddleCenter Then
                    .WriteElementString("textalign", _TextAlign)
                End If

                ' A font equal to the parent's is not written, so on load the item takes the
                ' parent's font again through its constructor.
                If Not _Font.Equals(_Parent.Font) Then
                    .WriteElementString("font", fnt.ConvertToString(_Font))
                End If

                ' Written as "width,height", for example "120,40". LoadXML splits this on the
                ' comma.
                .WriteElementString("size", _Size.Width & "," & _Size.Height)
                .WriteElementString("location", _Location.X & "," & _Location.Y)

                If _Anchor <> AnchorStyles.None Then
                    .WriteElementString("anchor", _Anchor)
                End If

                If Not _ForeColour.Equals(_Parent.ForeColour) Then
                    .WriteElementString("forecolour", clr.ConvertToString(_ForeColour))
                End If

                If Not _BackColour.Equals(Color.Transparent) Then
                    .WriteElementString("backcolour", clr.ConvertToString(_BackColour))
                End If

                If Not _BorderColour.Equals(Color.Black) Then
                    .WriteElementString("bordercolour", clr.ConvertToString(_BorderColour))
                End If

                If _BorderWidth <> 1 Then
                    .WriteElementString("borderwidth", _BorderWidth)
                End If

                ' Enabled and Visible are written only when False, and Locked and TabStop only
                ' when True, each the opposite of its default.
                If Not _Enabled Then
                    .WriteElementString("enabled", _Enabled.ToString())
                End If

                If Not _Visible Then
                    .WriteElementString("visible", _Visible.ToString())
                End If

                If _Locked Then
                    .WriteElementString("locked", _Locked.ToString())
                End If

                If _TabStop Then
                    .WriteElementString("tabstop", _TabStop.ToString())
                End If

                If _TabIndex <> 0 Then
                    .WriteElementString("tabindex", _TabIndex)
                End If

                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If

                ' Children are written after this panel's own values and before its end tag.
                ' LoadXML depends on this nesting to tell a child's element from the panel's
                ' closing tag.
                For Each i In _PageItems
                    i.SaveXML(xmlwr)
                Next

                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Expects the reader to be on this item's start "pageitem" element. It reads the
        ''' attributes, then steps node by node and dispatches on LocalName until it meets the
        ''' closing "pageitem" tag. ReadString leaves the reader on the value element's end tag,
        ''' which the Read at the bottom of the loop moves past.
        ''' </summary>
        Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
            Dim clr As ColorConverter = New ColorConverter
            Dim fnt As FontConverter = New FontConverter
            Dim item As Base
            Dim args() As String
            With xmlrd
                _Name = .GetAttribute("name")
                _ControlType = .GetAttribute("type")

                ' A self-closing element has no content to read, so every value except name and
                ' type keeps its constructor default.
                If Not .IsEmptyElement And .IsStartElement Then
                    'Second call is need from a compatability with 1.0 files as they include the following statement
                    '         <pageitem name="item_0"> !THIS LINE!
                    'If we do not do the second read we also raise an error of a badly formed XML file. In later
                    'files this XML line seems to have been omited and the READ below reads the start tag of the
                    'next PageItem.
                    .Read() 'Step onto the next node
                    ' Only an end tag named "pageitem" ends the loop. A start tag with that name
                    ' is a nested child and goes to the "pageitem" case.
                    Do Until .LocalName = "pageitem" And Not .IsStartElement 'Continues until we reach the end element
                        Select Case .LocalName
                            ' Nodes with no local name, such as whitespace or text, are passed
                            ' over.
                            Case ""
                            Case "text"
                                _Text = .ReadString
                            Case "font"
                                _Font = fnt.ConvertFromString(.ReadString)
                            Case "size"
                                ' For "120,40", args becomes {"120","40"}, and each string is
                                ' converted implicitly to Integer for the Size. A value with no
                                ' comma fails on args(1).
                                args = .ReadString.Split(",")
                                _Size = New Size(args(0), args(1))
                            Case "location"
                                args = .ReadString.Split(",")
                                _Location = New Point(args(0), args(1))
                            Case "anchor"
                                ' The stored numeric text is converted implicitly back to the enum
                                ' type, and likewise for textalign below.
                                _Anchor = .ReadString
                            Case "forecolour"
                                _ForeColour = clr.ConvertFromString(.ReadString)
                            Case "backcolour"
                                _BackColour = clr.ConvertFromString(.ReadString)
                            Case "bordercolour"
                                _BorderColour = clr.ConvertFromString(.ReadString)
                            Case "borderwidth"
                                _BorderWidth = .ReadString
                            Case "textalign"
                                _TextAlign = .ReadString
                            Case "enabled"
                                ' The text "False" written by SaveXML converts back to the Boolean
                                ' False.
                                _Enabled = .ReadString
                            Case "visible"
                                _Visible = .ReadString
                            Case "locked"
                                _Locked = .ReadString
                            Case "tabstop"
                                _TabStop = .ReadString
                            Case "tabindex"
                                _TabIndex = .ReadString
                            Case "comment"
                                _Comment = .ReadString
                            Case "pageitem"
                                ' The child is created through the collection using the type and
                                ' name from its own attributes. It then reads its whole element
                                ' and returns with the reader on its closing "pageitem" tag. The
                                ' following Read moves off that tag so the loop does not take it
                                ' for this panel's end.
                                item = _PageItems.Add(.GetAttribute("type"), .GetAttribute("name"))
                                item.LoadXML(xmlrd)
                                .Read()
                        End Select
                        .Read() 'Step onto the next node
                        If .LocalName = "" Then .Read()
                        'Gets past the blank which is created when the LoadXML routine recurs.
                    Loop 'Finshed reading this element
                End If
            End With
        End Sub

    End Class

    'A picture pageitem
    Partial Public Class Picture
        Inherits Base

        ''' <summary>
        ''' Stored as a Byte and saved as its number, so STRETCH is written as "1". Changing these
        ''' numbers would change what existing saved files mean.
        ''' </summary>
        Enum SIZE_MODE As Byte
            NORMAL = 0
            STRETCH = 1
            CENTER = 2
            AUTOSIZE = 3
            TILE = 4
        End Enum

        ''' <summary>
        ''' The image reference is kept only as text. SaveXML writes it only when it is not empty.
        ''' </summary>
        Private _Image As String
        Private _SizeMode As SIZE_MODE = SIZE_MODE.NORMAL

        ''' <summary>
        ''' Uses the same defaults as Panel except for a gray border. It creates no child
        ''' collection, so a Picture cannot contain other items.
        ''' </summary>
        Public Sub New(ByRef Container As IContainer, Optional ByVal Name As String = "")
            Initialise(Container, CONTROL_TYPE.PICTURE, 0, Name)

            _BackColour = Color.Transparent
            _ForeColour = _Parent.ForeColour

            _BorderWidth = 1
            ' SaveXML omits the border colour when it is gray, so this default and that check must
            ' stay in step.
            _BorderColour = Color.Gray

            _Font = _Parent.Font
            _Text = ""
            _TextAlign = ContentAlignment.MiddleCenter
            _TabStop = False
            _TabIndex = 0
        End Sub

        Property Image() As String
            Get
                Return _Image
            End Get
            Set(ByVal Value As String)
                _Image = Value
            End Set
        End Property

        Property SizeMode() As SIZE_MODE
            Get
                Return _SizeMode
            End Get
            Set(ByVal Value As SIZE_MODE)
                _SizeMode = Value
            End Set
        End Property

        ''' <summary>
        ''' Image and SizeMode are copied only when the source is also a Picture. Any other source
        ''' gives only the Base state.
        ''' </summary>
        Public Overrides Sub Copy(ByVal Source As Base)
            BaseCopy(Source)
            If TypeOf Source Is Picture Then
                Dim Source2 As Picture = Source
                _Image = Source2.Image
                _SizeMode = Source2.SizeMode
            End If
        End Sub

        ''' <summary>
        ''' Uses the same element layout and default-skipping rules as Panel, plus image and
        ''' sizemode. It writes no children, so the end tag follows straight after the values.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
            Dim clr As ColorConverter = New ColorConverter
            Dim fnt As FontConverter = New FontConverter

            With xmlwr
                .WriteStartElement("pageitem")

                .WriteAttributeString("name", _Name)
                .WriteAttributeString("type", _ControlType)

                If _Text <> "" Then
                    .WriteElementString("text", _Text)
                End If

                If _TextAlign <> ContentAlignment.MiddleCenter Then
                    .WriteElementString("textalign", _TextAlign)
                End If

                If Not _Font.Equals(_Parent.Font) Then
                    .WriteElementString("font", fnt.ConvertToString(_Font))
                End If

                .WriteElementString("size", _Size.Width & "," & _Size.Height)
                .WriteElementString("location", _Location.X & "," & _Location.Y)

                If _Anchor <> AnchorStyles.None Then
                    .WriteElementString("anchor", _Anchor)
                End If

                If Not _ForeColour.Equals(_Parent.ForeColour) Then
                    .WriteElementString("forecolour", clr.ConvertToString(_ForeColour))
                End If

                If Not _BackColour.Equals(Color.Transparent) Then
                    .WriteElementString("backcolour", clr.ConvertToString(_BackColour))
                End If

                If Not _BorderColour.Equals(Color.Gray) Then
                    .WriteElementString("bordercolour", clr.ConvertToString(_BorderColour))
                End If

                If _BorderWidth <> 1 Then
                    .WriteElementString("borderwidth", _BorderWidth)
                End If

                If Not _Enabled Then
                    .WriteElementString("enabled", _Enabled.ToString())
                End If

                If Not _Visible Then
                    .WriteElementString("visible", _Visible.ToString())
                End If

                If _Locked Then
                    .WriteElementString("locked", _Locked.ToString())
                End If

                If _TabStop Then
                    .WriteElementString("tabstop", _TabStop.ToString())
                End If

                If _TabIndex <> 0 Then
                    .WriteElementString("tabindex", _TabIndex)
                End If

                If _Image <> "" Then
                    .WriteElementString("image", _Image)
                End If

                If _SizeMode <> SIZE_MODE.NORMAL Then
                    .WriteElementString("sizemode", _SizeMode)
                End If

                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If

                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Works like Panel.LoadXML without child handling. The type attribute goes through CInt,
        ''' so a non-numeric type throws here.
        ''' </summary>
        Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
            Dim clr As ColorConverter = New ColorConverter
            Dim fnt As FontConverter = New FontConverter
            With xmlrd
                _Name = .GetAttribute("name")
                _ControlType = CInt(.GetAttribute("type"))
                If Not .IsEmptyElement And .IsStartElement Then
                    .Read() 'Step onto the next node
                    ' Any node named "pageitem" ends the loop, start or end. A Picture expects no
                    ' nested items, so the first such node is taken as its own closing tag.
                    Do Until .LocalName = "pageitem" 'Continues until we reach the end element
                        Select Case .LocalName
                            Case "text"
                                _Text = .ReadString
                            Case "font"
                                _Font = fnt.ConvertFromString(.ReadString)
                            Case "size"
                                Dim args() As String = .ReadString.Split(",")
                                _Size = New Size(args(0), args(1))
                            Case "location"
                                Dim args() As String = .ReadString.Split(",")
                                _Location = New Point(args(0), args(1))
                            Case "anchor"
                                _Anchor = .ReadString
                            Case "forecolour"
                                _ForeColour = clr.ConvertFromString(.ReadString)
                            Case "backcolour"
                                _BackColour = clr.ConvertFromString(.ReadString)
                            Case "bordercolour"
                                _BorderColour = clr.ConvertFromString(.ReadString)
                            Case "borderwidth"
                                _BorderWidth = .ReadString
                            Case "image"
                                _Image = .ReadString
                            Case "sizemode"
                                ' The numeric text converts implicitly to SIZE_MODE. For example,
                                ' "2" becomes CENTER.
                                _SizeMode = .ReadString
                            Case "textalign"
                                _TextAlign = .ReadString
                            Case "enabled"
                                _Enabled = .ReadString
                            Case "visible"
                                _Visible = .ReadString
                            Case "locked"
                                _Locked = .ReadString
                            Case "tabstop"
                                _TabStop = .ReadString
                            Case "tabindex"
                                _TabIndex = .ReadString
                            Case "comment"
                                _Comment = .ReadString
                        End Select
                        .Read() 'Step onto the next node
                    Loop 'Finshed reading this element
                End If
            End With
        End Sub

    End Class
End Namespace
