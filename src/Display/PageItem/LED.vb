' Defines a page item that draws an LED with a bezel, active and inactive colours and a blink
' option, on top of the shared properties kept by PageItem.Base. The constructor sets defaults,
' some of them taken from the parent. SaveXML writes a pageitem element holding only the values
' that differ from those defaults. LoadXML walks the child elements of that element and sets just
' the fields it finds. Copy brings over the base fields and, when the source is also an LED, the
' LED fields, so the defaults here and the comparisons in SaveXML must be changed together.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports DorbeRen.Data

Namespace Display.PageItem
    Public Class LED
        Inherits PageItem.Base

        ''' <summary>
        ''' Saved as its byte value, for example SUNKEN as 2, so these numbers must stay fixed for
        ''' saved pages to load the same way; RAISED is the default and is not written.
        ''' </summary>
        Public Enum BEZEL_STYLE As Byte
            NONE = 0
            RAISED = 1
            SUNKEN = 2
        End Enum

        ''' <summary>
        ''' Saved as its byte value like BEZEL_STYLE; ELLIPSE is the default and is left out of the
        ''' saved element.
        ''' </summary>
        Public Enum LED_STYLE As Byte
            RECTANGLE = 0
            ELLIPSE = 1
            DIAMOND = 2
        End Enum

        ''' <summary>
        ''' Has no initialiser; the constructor sets it to the parent's back colour, and SaveXML
        ''' writes it only when it no longer matches that colour.
        ''' </summary>
        Private _BezelColour As Color
        ''' <summary>
        ''' Each initial value below is the default that SaveXML tests against, so changing one here
        ''' without the matching test in SaveXML changes which elements get written.
        ''' </summary>
        Private _BezelStyle As BEZEL_STYLE = BEZEL_STYLE.RAISED
        Private _BezelThickness As Byte = 2
        Private _Style As LED_STYLE = LED_STYLE.ELLIPSE
        Private _ActiveColour As Color = Color.Lime
        Private _InactiveColour As Color = Color.Gray
        Private _BlinkWhenActive As Boolean = False

#Region "Public Properties"
        Public Property BezelColour() As Color
            Get
                Return _BezelColour
            End Get
            Set(ByVal value As Color)
                _BezelColour = value
            End Set
        End Property

        Public Property BezelStyle() As BEZEL_STYLE
            Get
                Return _BezelStyle
            End Get
            Set(ByVal value As BEZEL_STYLE)
                _BezelStyle = value
            End Set
        End Property

        Public Property BezelThickness() As Byte
            Get
                Return _BezelThickness
            End Get
            Set(ByVal value As Byte)
                _BezelThickness = value
            End Set
        End Property

        Public Property Style() As LED_STYLE
            Get
                Return _Style
            End Get
            Set(ByVal value As LED_STYLE)
                _Style = value
            End Set
        End Property

        Public Property ActiveColour() As Color
            Get
                Return _ActiveColour
            End Get
            Set(ByVal value As Color)
                _ActiveColour = value
            End Set
        End Property

        Public Property InactiveColour() As Color
            Get
                Return _InactiveColour
            End Get
            Set(ByVal value As Color)
                _InactiveColour = value
            End Set
        End Property

        Public Property BlinkWhenActive() As Boolean
            Get
                Return _BlinkWhenActive
            End Get
            Set(ByVal value As Boolean)
                _BlinkWhenActive = value
            End Set
        End Property

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Sets the defaults for a new LED after the shared setup in Initialise. The lines that
        ''' read _Parent depend on what that call has set, so they must stay after it.
        ''' </summary>
        Public Sub New(ByRef Container As IContainer, Optional ByVal Name As String = "")
            Call Initialise(Container, CONTROL_TYPE.LED, 1, Name)
            _BackColour = Color.Transparent
            _ForeColour = _Parent.ForeColour
            _BorderWidth = 0
            _BorderColour = Color.Transparent
            _Font = _Parent.Font
            _Text = ""
            _TextAlign = ContentAlignment.MiddleCenter
            _TabStop = False
            _TabIndex = 0
            _BezelColour = _Parent.BackColour
            ' Unlike the other defaults, the 20 by 20 size is always written by SaveXML.
            _Size = New Size(20, 20)
        End Sub

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Copies the shared fields through BaseCopy first, then the LED fields.
        ''' </summary>
        Public Overrides Sub Copy(ByVal Source As Base)
            Call BaseCopy(Source)
            ' A source of another item type supplies only the base fields, and this item's LED
            ' fields keep their current values.
            If Source.ControlType = CONTROL_TYPE.LED Then
                With DirectCast(Source, LED)
                    _BezelColour = .BezelColour
                    _BezelStyle = .BezelStyle
                    _BezelThickness = .BezelThickness
                    _Style = .Style
                    _ActiveColour = .ActiveColour
                    _InactiveColour = .InactiveColour
                    _BlinkWhenActive = .BlinkWhenActive
                End With
            End If
        End Sub

        ''' <summary>
        ''' Builds one pageitem element with the name and type as attributes and a child element for
        ''' each value that differs from its default.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
            Dim colconv As New ColorConverter
            Dim fontconv As New FontConverter
            With xmlwr
                .WriteStartElement("pageitem")
                .WriteAttributeString("name", _Name)
                ' The control type is written as its integer, and LoadXML reads it back with CInt.
                .WriteAttributeString("type", CStr(_ControlType))

                If Me._Text <> "" Then
                    .WriteElementString("text", _Text)
                End If
                If _TextAlign <> ContentAlignment.MiddleCenter Then
                    .WriteElementString("textalign", CInt(_TextAlign))
                End If
                ' Font, fore colour and bezel colour are compared with the parent's current
                ' values. An item left at the parent's value is saved without them. When it is
                ' loaded into an item that still holds the parent's values, it follows whatever
                ' the parent has at that point.
                If _Font.Equals(_Parent.Font) = False Then
                    .WriteElementString("font", fontconv.ConvertToString(_Font))
                End If
                ' Size and location are always written as comma-separated text, for example width
                ' 20 and height 20 give "20,20", which LoadXML splits on the comma.
                .WriteElementString("size", _Size.Width & "," & _Size.Height)
                .WriteElementString("location", _Location.X & "," & _Location.Y)
                ' The anchor flags are written as one integer, for example Top with Left gives 1 +
                ' 4 = 5.
                If _Anchor <> AnchorStyles.None Then
                    .WriteElementString("anchor", CInt(_Anchor))
                End If
                If _ForeColour.Equals(_Parent.ForeColour) = False Then
                    .WriteElementString("forecolour", colconv.ConvertToString(_ForeColour))
                End If
                If _BackColour.Equals(Color.Transparent) = False Then
                    .WriteElementString("backcolour", colconv.ConvertToString(_BackColour))
                End If
                If _BorderColour.Equals(Color.Transparent) = False Then
                    .WriteElementString("bordercolour", colconv.ConvertToString(_BorderColour))
                End If
                If _BorderWidth <> 0 Then
                    .WriteElementString("borderwidth", _BorderWidth)
                End If
                ' Enabled and Visible are written only when False, and Locked and TabStop only
                ' when True, each as "True" or "False", which CBool reads back.
                If _Enabled = False Then
                    .WriteElementString("enabled", _Enabled.ToString)
                End If
                If _Visible = False Then
                    .WriteElementString("visible", _Visible.ToString)
                End If
                If _Locked Then
                    .WriteElementString("locked", _Locked.ToString)
                End If
                If _TabStop Then
                    .WriteElementString("tabstop", _TabStop.ToString)
                End If
                If _TabIndex <> 0 Then
                    .WriteElementString("tabindex", _TabIndex)
                End If
                If _BezelColour.Equals(_Parent.BackColour) = False Then
                    .WriteElementString("bezelcolour", colconv.ConvertToString(_BezelColour))
                End If
                ' Enum values are written as byte numbers, for example LED_STYLE.DIAMOND as 2.
                If _BezelStyle <> BEZEL_STYLE.RAISED Then
                    .WriteElementString("bezelstyle", CByte(_BezelStyle))
                End If
                If _BezelThickness <> 2 Then
                    .WriteElementString("bezelthickness", _BezelThickness)
                End If
                If _Style <> LED_STYLE.ELLIPSE Then
                    .WriteElementString("style", CByte(_Style))
                End If
                If _ActiveColour.Equals(Color.Lime) = False Then
                    .WriteElementString("activecolour", colconv.ConvertToString(_ActiveColour))
                End If
                If _InactiveColour.Equals(Color.Gray) = False Then
                    .WriteElementString("inactivecolour", colconv.ConvertToString(_InactiveColour))
                End If
                If _BlinkWhenActive Then
                    .WriteElementString("blinkwhenactive", _BlinkWhenActive.ToString)
                End If
                ' Writes one datasource element per bound source, each holding the string built
                ' from its source and format; LoadXML turns each one back into a bound source.
                For Each bds As BoundSource In _BoundSources
                    .WriteElementString("datasource", _BoundSources.GetDataSourceString(bds.DataSource, bds.DataSourceFormat))
                Next
                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If
                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Expects the reader to be on the pageitem start element; name and type come from its
        ''' attributes. For a non-empty element, each child is then handled in turn until the reader
        ''' reaches the pageitem end tag. ReadString takes an element's text, and the Read at the
        ''' bottom of the loop moves on, so whitespace, end tags and unknown element names fall
        ''' through the Select and are skipped. Fields with no element keep the values they already
        ''' hold.
        ''' </summary>
        Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
            Dim colconv As New ColorConverter
            Dim fontconv As New FontConverter
            Dim ds As BaseDataSource = Nothing
            Dim dsf As Byte
            With xmlrd
                _Name = .GetAttribute("name")
                _ControlType = CInt(.GetAttribute("type"))
                ' A self-closing pageitem element has no children, so only the name and type are
                ' set.
                If .IsEmptyElement = False And .IsStartElement Then
                    .Read()
                    Do Until .LocalName = "pageitem"
                        Select Case .LocalName
                            Case "text"
                                _Text = .ReadString
                            Case "font"
                                _Font = DirectCast(fontconv.ConvertFromString(.ReadString), Font)
                            Case "size"
                                ' CType of the one-character string gives the comma as a Char;
                                ' "20,20" splits into "20" and "20", each parsed with CInt.
                                Dim parms() As String = .ReadString.Split(CType(",", Char))
                                _Size = New Size(CInt(parms(0)), CInt(parms(1)))
                            Case "location"
                                Dim parms() As String = .ReadString.Split(CType(",", Char))
                                _Location = New Point(CInt(parms(0)), CInt(parms(1)))
                            Case "anchor"
                                _Anchor = CInt(.ReadString)
                            Case "forecolour"
                                _ForeColour = CType(colconv.ConvertFromString(.ReadString), Color)
                            Case "backcolour"
                                _BackColour = CType(colconv.ConvertFromString(.ReadString), Color)
                            Case "bordercolour"
                                _BorderColour = CType(colconv.ConvertFromString(.ReadString), Color)
                            Case "borderwidth"
                                _BorderWidth = CByte(.ReadString)
                            Case "textalign"
                                _TextAlign = CType(CInt(.ReadString), ContentAlignment)
                            Case "enabled"
                                _Enabled = CBool(.ReadString)
                            Case "visible"
                                _Visible = CBool(.ReadString)
                            Case "locked"
                                _Locked = CBool(.ReadString)
                            Case "tabstop"
                                _TabStop = CBool(.ReadString)
                            Case "tabindex"
                                _TabIndex = CInt(.ReadString)
                            Case "comment"
                                _Comment = .ReadString
                            Case "bezelcolour"
                                _BezelColour = CType(colconv.ConvertFromString(.ReadString), Color)
                            Case "bezelstyle"
                                _BezelStyle = CType(CByte(.ReadString), BEZEL_STYLE)
                            Case "bezelthickness"
                                _BezelThickness = CByte(.ReadString)
                            Case "style"
                                _Style = CType(CByte(.ReadString), LED_STYLE)
                            Case "activecolour"
                                _ActiveColour = CType(colconv.ConvertFromString(.ReadString), Color)
                            Case "inactivecolour"
                                _InactiveColour = CType(colconv.ConvertFromString(.ReadString), Color)
                            Case "blinkwhenactive"
                                _BlinkWhenActive = CBool(.ReadString)
                            Case "datasource"
                                ' ds is tested after the call, so a string that leaves ds as
                                ' Nothing adds no bound source.
                                _BoundSources.GetDataSourceObject(.ReadString, ds, dsf)
                                If ds IsNot Nothing Then Call _BoundSources.Add(ds, dsf)
                        End Select
                        .Read()
                    Loop
                End If
            End With
        End Sub
#End Region

    End Class


End Namespace
