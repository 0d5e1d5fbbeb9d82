' Implements a button page item that adds an ordered list of actions and an optional hot key to
' the shared page-item state. A new button takes its font and fore colour from its parent. SaveXML
' writes only the settings that differ from the constructor's defaults, so LoadXML relies on the
' constructor having set them first. Loading creates each action from its type code and lets that
' action read its own element. ResolveActionParameters must then run to turn each action's stored
' text into live settings.
Imports DorbeRen.Display.Action

Namespace Display.PageItem

    Public Class Button
        Inherits Base
        'Members 
        Private _HotKey As Keys = -1
        Private _Actions As ActionCollection
        'Accessors
        Public Property HotKey() As Keys
            Get
                Return _HotKey
            End Get
            Set(ByVal Value As Keys)
                _HotKey = Value
            End Set
        End Property

        Public ReadOnly Property Actions() As ActionCollection
            Get
                Return _Actions
            End Get
        End Property

        Default Public ReadOnly Property Action(ByVal Index As Integer) As Display.Action.Base
            Get
                Return _Actions(Index)
            End Get
        End Property
        'Constructor
        Public Sub New(ByRef Container As IContainer, Optional ByVal Name As String = "")
            ' A capacity of 0 means a button holds no bound sources. Font and fore colour are
            ' taken from the parent at construction time.
            Initialise(Container, CONTROL_TYPE.BUTTON, 0, Name)
            _BackColour = Color.Transparent
            _ForeColour = _Parent.ForeColour
            _BorderWidth = 0
            _BorderColour = Color.Transparent
            _Font = _Parent.Font
            _Text = "Button"
            _TextAlign = ContentAlignment.MiddleCenter
            _TabStop = True
            _TabIndex = 0
            _Actions = New ActionCollection(Me)
        End Sub
        'Methods
        Public Overrides Sub Copy(ByVal Source As Base)
            BaseCopy(Source)

            ' Button settings are copied only from another button. Each action is recreated by its
            ' type and then copied, so the new button gets its own action objects, added after any
            ' it already has.
            If TypeOf Source Is Button Then
                Dim NewSource As Button
                NewSource = CType(Source, Button)
                _HotKey = NewSource.HotKey
                For Each s As Display.Action.Base In NewSource.Actions
                    Dim NewAction As Display.Action.Base
                    NewAction = _Actions.Add(s.Type)
                    NewAction.Copy(s)
                Next
            End If

        End Sub
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
            Dim cc As New ColorConverter
            Dim fc As New FontConverter

            With xmlwr
                .WriteStartElement("pageitem")
                .WriteAttributeString("name", _Name)
                ' CStr of an enum writes its numeric value, which LoadXML converts back with
                ' CType.
                .WriteAttributeString("type", CStr(_ControlType))

                ' Each optional element is written only when it differs from the constructor
                ' default, so loading into a freshly constructed button restores the saved state.
                If _Text <> "Button" Then .WriteElementString("text", _Text)
                If _TextAlign <> ContentAlignment.MiddleCenter Then .WriteElementString("textalign", CStr(_TextAlign))
                ' Font and fore colour are compared with the parent. A button that matched its
                ' parent when saved takes the parent's values again when it is reconstructed.
                If Not _Font.Equals(_Parent.Font) Then .WriteElementString("font", fc.ConvertToString(_Font))
                .WriteElementString("size", CStr(_Size.Width) & "," & CStr(_Size.Height))
                .WriteElementString("location", CStr(_Location.X) & "," & CStr(_Location.Y))
                If _Anchor <> 0 Then .WriteElementString("anchor", CStr(_Anchor))
                If Not _ForeColour.Equals(_Parent.ForeColour) Then .WriteElementString("forecolour", cc.ConvertToString(_ForeColour))
                If Not _BackColour.Equals(Color.Transparent) Then .WriteElementString("backcolour", cc.ConvertToString(_BackColour))
                If Not _BorderColour.Equals(Color.Transparent) Then .WriteElementString("bordercolour", cc.ConvertToString(_BorderColour))
                If _BorderWidth <> 0 Then .WriteElementString("borderwidth", CStr(_BorderWidth))
                If Not _Enabled Then .WriteElementString("enabled", CStr(_Enabled))
                If Not _Visible Then .WriteElementString("visible", CStr(_Visible))
                If _Locked Then .WriteElementString("locked", CStr(_Locked))
                If Not _TabStop Then .WriteElementString("tabstop", CStr(_TabStop))
                If _TabIndex <> 0 Then .WriteElementString("tabindex", CStr(_TabIndex))
                ' -1 marks that no hot key is set.
                If _HotKey <> -1 Then .WriteElementString("hotkey", CStr(_HotKey))
                If _Actions.Count > 0 Then
                    .WriteStartElement("actions")
                    For Each a As Display.Action.Base In _Actions
                        a.SaveXML(xmlwr)
                    Next
                    xmlwr.WriteEndElement()
                End If
                If _Comment <> "" Then .WriteElementString("comment", _Comment)
                .WriteEndElement()
            End With

        End Sub

        Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
            Dim NewAction As Display.Action.Base
            Dim cc As New ColorConverter
            Dim fc As New FontConverter

            With xmlrd
                _Name = .GetAttribute("name")
                _ControlType = CType(.GetAttribute("type"), CONTROL_TYPE)

                ' The reader starts on the pageitem start element. The loop reads child elements
                ' until it reaches the pageitem end tag, and an empty element has no children to
                ' read.
                If Not .IsEmptyElement And .IsStartElement() Then
                    .Read()
                    Do Until .LocalName = "pageitem"
                        Select Case .LocalName
                            ' ReadString consumes the element text, and the Read at the bottom of
                            ' the loop moves to the next node.
                            Case "text" : _Text = .ReadString()
                            Case "font" : _Font = CType(fc.ConvertFromString(.ReadString()), Font)
                            ' Stored as "width,height" or "x,y", for example "150,20". A missing
                            ' part or a non-numeric part raises.
                            Case "size" : With .ReadString.Split(",") : _Size = New Size(CInt(.GetValue(0)), CInt(.GetValue(1))) : End With
                            Case "location" : With .ReadString.Split(",") : _Location = New Point(CInt(.GetValue(0)), CInt(.GetValue(1))) : End With
                            Case "anchor" : _Anchor = CType(CInt(.ReadString()), AnchorStyles)
                            Case "forecolour" : _ForeColour = CType(cc.ConvertFromString(.ReadString()), Color)
                            Case "backcolour" : _BackColour = CType(cc.ConvertFromString(.ReadString()), Color)
                            Case "bordercolour" : _BorderColour = CType(cc.ConvertFromString(.ReadString()), Color)
                            Case "borderwidth" : _BorderWidth = CByte(.ReadString())
                            Case "textalign" : _TextAlign = CType(CInt(.ReadString()), ContentAlignment)
                            Case "enabled" : _Enabled = CBool(.ReadString())
                            Case "visible" : _Visible = CBool(.ReadString())
                            Case "locked" : _Locked = CBool(.ReadString())
                            Case "tabstop" : _TabStop = CBool(.ReadString())
                            Case "tabindex" : _TabIndex = CInt(.ReadString())
                            Case "hotkey" : _HotKey = CType(CInt(.ReadString()), System.Windows.Forms.Keys)
                            Case "actions"
                                If Not .IsEmptyElement And .IsStartElement() Then
                                    .Read()
                                    ' Reads actions the same way until the actions end tag. Each
                                    ' action element creates an action of its stored type, which
                                    ' then reads its own contents.
                                    Do Until xmlrd.LocalName = "actions"
                                        Select Case .LocalName
                                            Case "action"
                                                NewAction = _Actions.Add(CType(.GetAttribute("type"), ACTION_TYPE))
                                                NewAction.LoadXML(xmlrd)
                                        End Select
                                        .Read()
                                    Loop
                                End If
                            Case "comment" : _Comment = .ReadString()
                        End Select
                        .Read()
                    Loop
                End If
            End With
        End Sub
        ''' <summary>
        ''' The package's page groups must exist by the time this runs, because GotoPage looks pages
        ''' up by index there. An action that fails to resolve disables itself.
        ''' </summary>
        Friend Sub ResolveActionParameters()
            For Each act As Display.Action.Base In _Actions
                act.ResolveActionParameters()
            Next
        End Sub
    End Class

End Namespace
