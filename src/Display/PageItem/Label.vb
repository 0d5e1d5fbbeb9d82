' Defines a plain text page item that adds no properties of its own to PageItem.Base, so it only
' sets defaults and saves and loads the shared fields. The constructor sets the text to "Label",
' top-left alignment and transparent colours, and takes font and fore colour from the parent.
' SaveXML writes a pageitem element holding only the values that differ from those defaults, plus
' the size and location, which are always written. LoadXML reads the same element back and sets
' only the fields whose child elements appear. It saves no data sources, and any datasource
' element is skipped on load.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml

Namespace Display.PageItem

    Public Class Label
        Inherits PageItem.Base

        ''' <summary>
        ''' The text "Label" and TopLeft alignment set here are the defaults SaveXML compares
        ''' against, so a change here needs the same change there. The reads of _Parent must stay
        ''' after Initialise.
        ''' </summary>
        Public Sub New(ByRef Container As IContainer, Optional ByVal Name As String = "")
            Call Initialise(Container, CONTROL_TYPE.LABEL, 0, Name)
            _BackColour = Color.Transparent
            _ForeColour = _Parent.ForeColour
            _BorderWidth = 0
            _BorderColour = Color.Transparent
            _Font = _Parent.Font
            _Text = "Label"
            _TextAlign = ContentAlignment.TopLeft
            _TabStop = False
            _TabIndex = 0
        End Sub

#Region "Public Methods"
        ''' <summary>
        ''' Label has no fields of its own, so copying the shared base fields is the whole copy,
        ''' whatever the type of the source.
        ''' </summary>
        Public Overrides Sub Copy(ByVal Source As Base)
            Call BaseCopy(Source)
        End Sub

        ''' <summary>
        ''' Writes the same shared elements in the same order as the LED item, but compares text
        ''' with "Label" and alignment with TopLeft instead of an empty string and MiddleCenter.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
            Dim colconv As New ColorConverter
            Dim fontconv As New FontConverter
            With xmlwr
                .WriteStartElement("pageitem")
                .WriteAttributeString("name", _Name)
                .WriteAttributeString("type", CStr(_ControlType))

                If Me._Text <> "Label" Then
                    .WriteElementString("text", _Text)
                End If
                ' Alignment is written as its ContentAlignment number, for example MiddleCenter as
                ' 32.
                If _TextAlign <> ContentAlignment.TopLeft Then
                    .WriteElementString("textalign", CInt(_TextAlign))
                End If
                If _Font.Equals(_Parent.Font) = False Then
                    .WriteElementString("font", fontconv.ConvertToString(_Font))
                End If
                .WriteElementString("size", _Size.Width & "," & _Size.Height)
                .WriteElementString("location", _Location.X & "," & _Location.Y)
                ' Anchor flags go out as one integer, for example Top with Left as 5.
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
                ' when True, so each element records a departure from the default.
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
                If _Comment <> "" Then
                    .WriteElementString("comment", _Comment)
                End If
                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Follows the same walk as the LED item: attributes come from the start element, then each
        ''' child is read until the pageitem end tag. Element names outside this list, including
        ''' datasource, fall through and are skipped by the Read at the end of the loop.
        ''' </summary>
        Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
            Dim colconv As New ColorConverter
            Dim fontconv As New FontConverter
            With xmlrd
                _Name = .GetAttribute("name")
                _ControlType = CInt(.GetAttribute("type"))
                If .IsEmptyElement = False And .IsStartElement Then
                    .Read()
                    Do Until .LocalName = "pageitem"
                        Select Case .LocalName
                            Case "text"
                                _Text = .ReadString
                            Case "font"
                                _Font = DirectCast(fontconv.ConvertFromString(.ReadString), Font)
                            Case "size"
                                ' "40,15" splits into "40" and "15", which become width 40 and
                                ' height 15.
                                Dim parms() As String = .ReadString.Split(CType(",", Char))
                                _Size = New Size(CInt(parms(0)), CInt(parms(1)))
                            Case "location"
                                Dim parms() As String = .ReadString.Split(CType(",", Char))
                                _Location = New Point(CInt(parms(0)), CInt(parms(1)))
                            Case "anchor"
                                ' The saved integer goes straight back into _Anchor, so 5 restores
                                ' Top with Left.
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
                                ' The integer is cast back to ContentAlignment, so 32 restores
                                ' MiddleCenter.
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
                        End Select
                        .Read()
                    Loop
                End If
            End With
        End Sub
#End Region

    End Class


End Namespace
