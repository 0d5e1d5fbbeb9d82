' Defines a text box page item whose displayed text comes from its own stored string, or from the
' active bound source once any data source is bound. Beyond the shared page item state, it saves
' conditional-formatting rules and bound data sources into the pageitem element. It reads them
' back in the same flat node loop used for the other fields. The constructor defaults (white
' background, steel blue one-pixel border, right-aligned text, tab stop on) are the values SaveXML
' treats as implied, so the constructor, SaveXML and LoadXML must change together.
Imports System.Drawing
Imports System.Xml

Namespace Display.PageItem
Public Class Textbox
    Inherits Base

    Public Overrides Property Text() As String
        Get
            ' With no bound sources the stored text is returned; otherwise the active source's
            ' display value replaces it, and the setter writes only _Text, so assigning Text while
            ' bound does not change what the getter returns.
            If _BoundSources.Count = 0 Then
                Return _Text
            Else
                Return (_BoundSources.ActiveBoundSource.DataSource.DisplayValue(0))
            End If
        End Get
        Set(ByVal Value As String)
            _Text = Value
        End Set
    End Property

#Region "Constructor"
    Public Sub New(ByRef Container As IContainer, Optional ByVal Name As String = "")

        Initialise(Container, CONTROL_TYPE.TEXTBOX, 1, Name)
        _BackColour = Color.White
        _ForeColour = _Parent.ForeColour
        _BorderColour = Color.SteelBlue
        _BorderWidth = 1
        _Font = _Parent.Font
        _Text = ""
        ' Right alignment and TabStop True differ from the shape defaults, which is why SaveXML
        ' here tests MiddleRight and writes tabstop only when it is False.
        _TextAlign = ContentAlignment.MiddleRight
        _TabStop = True
        _TabIndex = 0

    End Sub
#End Region

    ''' <summary>
    ''' Only the shared state is copied through BaseCopy; this class declares no fields of its own.
    ''' </summary>
    Public Overrides Sub Copy(ByVal Source As Base)

        Me.BaseCopy(Source)

    End Sub

#Region "Save/Load"
    Friend Overrides Sub SaveXML(ByRef xmlwr As XmlTextWriter)

        Dim cc As New ColorConverter
        Dim fc As New FontConverter

        With xmlwr ' start pageitem

            .WriteStartElement("pageitem")
            .WriteAttributeString("name", _Name)
            .WriteAttributeString("type", _ControlType)

            If _Text <> "" Then
                .WriteElementString("text", _Text)
            End If
            If _TextAlign <> ContentAlignment.MiddleRight Then
                .WriteElementString("textalign", _TextAlign)
            End If
            If Not (_Font.Equals(_Parent.Font)) Then
                .WriteElementString("font", fc.ConvertToString(_Font))
            End If

            .WriteElementString("size", CStr(_Size.Width) & "," & CStr(_Size.Height))
            .WriteElementString("location", CStr(_Location.X) & "," & CStr(_Location.Y))
            If _Anchor <> Windows.Forms.AnchorStyles.None Then
                .WriteElementString("anchor", _Anchor)
            End If
            If Not (_ForeColour.Equals(_Parent.ForeColour)) Then
                .WriteElementString("forecolour", cc.ConvertToString(_ForeColour))
            End If
            If Not (_BackColour.Equals(Color.White)) Then
                .WriteElementString("backcolour", cc.ConvertToString(_BackColour))
            End If
            If Not (_BorderColour.Equals(Color.SteelBlue)) Then
                .WriteElementString("bordercolour", cc.ConvertToString(_BorderColour))
            End If
            If _BorderWidth <> 1 Then
                .WriteElementString("borderwidth", _BorderWidth)
            End If
            If _Enabled = False Then
                .WriteElementString("enabled", _Enabled.ToString)
            End If
            If _Visible = False Then
                .WriteElementString("visible", _Visible.ToString)
            End If
            If _Locked Then
                .WriteElementString("locked", _Locked.ToString)
            End If
            If _TabStop = False Then
                .WriteElementString("tabstop", _TabStop.ToString)
            End If
            If _TabIndex <> 0 Then
                .WriteElementString("tabindex", _TabIndex)
            End If

            ' formatting
            If (_Formats.Count > 0) Or (_FormattingEnabled = True) Then
                ' The block is written when rules exist or formatting is switched on, so an
                ' enabled flag with no rules still survives a save; each rule becomes an empty
                ' format element carrying its four values as attributes.
                .WriteStartElement("formatting")
                ' The flag is written through implicit conversion as True or False, which LoadXML
                ' reads back with CBool.
                .WriteAttributeString("enabled", _FormattingEnabled)
                For i As Integer = 0 To (_Formats.Count - 1)

                    .WriteStartElement("format")
                    .WriteAttributeString("comparitor", _Formats.Item(i).Comparitor)
                    .WriteAttributeString("comparitorvalue", _Formats.Item(i).ComparitorValue)
                    .WriteAttributeString("attribute", _Formats.Item(i).Attribute)
                    .WriteAttributeString("attributevalue", _Formats.Item(i).AttributeValue)
                    .WriteEndElement()

                Next
                .WriteEndElement() ' end /formatting
            End If

            ' sources
            Dim bs As BoundSource
            ' Each bound source becomes one datasource string built by _BoundSources, written in
            ' collection order; LoadXML adds them back in the order read.
            For Each bs In _BoundSources
                .WriteElementString("datasource", _BoundSources.GetDataSourceString(bs.DataSource, bs.DataSourceFormat))
            Next

            If _Comment <> "" Then
                .WriteElementString("comment", _Comment)
            End If

            .WriteEndElement() ' end /pageitem

        End With

    End Sub

    Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

        Dim cc As New ColorConverter
        Dim fc As New FontConverter

        With xmlrd

            _Name = .GetAttribute("name")
            _ControlType = CInt(.GetAttribute("type"))

            ' Self-closing elements skip the loop and leave the constructor values in place.
            If .IsEmptyElement = False And .IsStartElement = True Then
                .Read() ' read the next element

                Dim txt As String
                Dim parse() As String

                ' The loop is flat: the formatting element, its format children and its closing
                ' tag all pass through the same Select, and it ends only at the closing pageitem
                ' tag.
                While Not (.LocalName = "pageitem")

                    Select Case .LocalName
                        Case "text"
                            _Text = .ReadString()
                        Case "font"
                            _Font = fc.ConvertFromString(.ReadString())
                        Case "size"
                            txt = .ReadString()
                            parse = txt.Split(","c)
                            _Size = New Size(CInt(parse(0)), CInt(parse(1)))
                        Case "location"
                            txt = .ReadString()
                            parse = txt.Split(","c)
                            _Location = New Point(CInt(parse(0)), CInt(parse(1)))
                        Case "anchor"
                            _Anchor = CInt(.ReadString())
                        Case "forecolour"
                            _ForeColour = cc.ConvertFromString(.ReadString())
                        Case "backcolour"
                            _BackColour = cc.ConvertFromString(.ReadString())
                        Case "bordercolour"
                            _BorderColour = cc.ConvertFromString(.ReadString())
                        Case "borderwidth"
                            _BorderWidth = CByte(.ReadString())
                        Case "textalign"
                            _TextAlign = CInt(.ReadString())
                        Case "enabled"
                            _Enabled = CBool(.ReadString())
                        Case "visible"
                            _Visible = CBool(.ReadString())
                        Case "locked"
                            _Locked = CBool(.ReadString())
                        Case "tabstop"
                            _TabStop = CBool(.ReadString())
                        Case "tabindex"
                            _TabIndex = CInt(.ReadString())

                        Case "datasource"
                            Dim src As Data.BaseDataSource
                            Dim srcfmt As Byte
                            ' GetDataSourceObject is handed src and srcfmt to fill from the saved
                            ' string; only a non-Nothing result is added, so a string that does
                            ' not resolve to a source is dropped and the item loads with fewer
                            ' bindings.
                            _BoundSources.GetDataSourceObject(.ReadString(), src, srcfmt)
                            If Not (src Is Nothing) Then
                                _BoundSources.Add(src, srcfmt)
                            End If

                        Case "comment"
                            _Comment = .ReadString()

                        Case "formatting"

                            ' The closing formatting tag also reaches this case; IsStartElement is
                            ' False there, so only the opening tag sets the flag, and only when it
                            ' carries the enabled attribute.
                            If .IsStartElement And Not (.GetAttribute("enabled") Is Nothing) Then
                                _FormattingEnabled = CBool(.GetAttribute("enabled"))
                            End If

                        Case "format"
                            ' Format elements are empty, so the attributes are read directly
                            ' without ReadString; comparitor and attribute must fit in a Byte and
                            ' comparitorvalue must parse as a Double, or the load throws.
                            _Formats.Add(New PageItem.Format(Me, CByte(.GetAttribute("comparitor")), _
                                                                CDbl(.GetAttribute("comparitorvalue")), _
                                                                CByte(.GetAttribute("attribute")), _
                                                                .GetAttribute("attributevalue")))
                    End Select

                    ' Steps past the current node; after ReadString this moves beyond the child's
                    ' end tag to the next node.
                    .Read()

                End While
            End If

        End With

    End Sub
#End Region


End Class
End Namespace
