' Defines a page item drawn as a circle, rounded rectangle, line or free line. It adds a shape
' kind, a line thickness and a fill colour to the state it shares with other page items. The
' constructor sets a transparent, borderless, non-tab-stop baseline. SaveXML writes a pageitem
' element that leaves out values still at their defaults, and LoadXML walks that element and
' overwrites only the fields it finds, so these defaults must agree in all three places. Copy
' duplicates the shared state through BaseCopy and then the shape fields.
Imports System.Drawing
Imports System.Xml

Namespace Display.PageItem
Public Class Shape
    Inherits Base

    ''' <summary>
    ''' Members are saved by their integer position (CIRCLE is 0, FREE_LINE is 4) and read back with
    ''' CInt, so inserting or reordering members changes the meaning of saved items.
    ''' </summary>
    Public Enum SHAPE_TYPE
        CIRCLE
        ROUNDED_RECTANGLE
        HORIZONTAL_LINE
        VERTICAL_LINE
        FREE_LINE
    End Enum

#Region "Properties"

    Private _Type As SHAPE_TYPE = SHAPE_TYPE.CIRCLE
    Public Property Type() As SHAPE_TYPE
        Get
            Return _Type
        End Get
        Set(ByVal Value As SHAPE_TYPE)
            _Type = Value
        End Set
    End Property

    ''' <summary>
    ''' The default of 2 is mirrored in SaveXML, which omits the element at this value; changing
    ''' only one of them makes saved items that left it out reload with a different thickness.
    ''' </summary>
    Private _LineThickness As Byte = 2
    Public Property LineThickness() As Byte
        Get
            Return _LineThickness
        End Get
        Set(ByVal Value As Byte)
            _LineThickness = Value
        End Set
    End Property

    Private _FillColor As Color = Color.Transparent
    Public Property FillColor() As Color
        Get
            Return _FillColor
        End Get
        Set(ByVal Value As Color)
            _FillColor = Value
        End Set
    End Property

#End Region

#Region "Constructor"
    Public Sub New(ByRef Container As IContainer, Optional ByVal Name As String = "")

        ' The values assigned below are the baseline that SaveXML compares against; fore colour
        ' and font are taken from _Parent, so an item that never overrides them follows its
        ' container's settings.
        Initialise(Container, CONTROL_TYPE.SHAPE, 0, Name)

        _BackColour = Color.Transparent
        _FillColor = Color.Transparent
        _ForeColour = _Parent.ForeColour
        _BorderWidth = 0
        _BorderColour = Color.Transparent
        _Font = _Parent.Font
        _Text = ""
        _TextAlign = ContentAlignment.MiddleCenter
        _TabStop = False
        _TabIndex = 0

    End Sub
#End Region

    Public Overrides Sub Copy(ByVal Source As Base)

        Me.BaseCopy(Source)

        ' BaseCopy has already taken the shared state; the shape fields come only from another
        ' Shape, so copying from a different kind of page item leaves this item's type, thickness
        ' and fill unchanged.
        If TypeOf (Source) Is Shape Then

            With DirectCast(Source, Shape)

                _Type = .Type
                _LineThickness = .LineThickness
                _FillColor = .FillColor

            End With

        End If

    End Sub

#Region "Save/Load"
    Friend Overrides Sub SaveXML(ByRef xmlwr As XmlTextWriter)

        Dim cc As New ColorConverter
        Dim fc As New FontConverter

        With xmlwr ' start pageitem

            .WriteStartElement("pageitem")
            .WriteAttributeString("name", _Name)
            .WriteAttributeString("type", _ControlType)

            ' Each optional element is written only when it differs from its default value, which
            ' keeps the element short and relies on LoadXML leaving unmentioned fields alone.
            If _Text <> "" Then
                .WriteElementString("text", _Text)
            End If
            If _TextAlign <> ContentAlignment.MiddleCenter Then
                .WriteElementString("textalign", _TextAlign)
            End If
            ' Font and fore colour are compared with the parent's current values, so an item that
            ' matches its parent saves neither and picks up the parent's values again when it is
            ' rebuilt.
            If Not (_Font.Equals(_Parent.Font)) Then
                .WriteElementString("font", fc.ConvertToString(_Font))
            End If

            ' Size and location are always written as comma-separated pairs such as 120,40, which
            ' LoadXML splits on the comma.
            .WriteElementString("size", CStr(_Size.Width) & "," & CStr(_Size.Height))
            .WriteElementString("location", CStr(_Location.X) & "," & CStr(_Location.Y))
            If _Anchor <> Windows.Forms.AnchorStyles.None Then
                .WriteElementString("anchor", _Anchor)
            End If
            If Not (_ForeColour.Equals(_Parent.ForeColour)) Then
                .WriteElementString("forecolour", cc.ConvertToString(_ForeColour))
            End If
            If Not (_BackColour.Equals(Color.Transparent)) Then
                .WriteElementString("backcolour", cc.ConvertToString(_BackColour))
            End If
            If Not (_BorderColour.Equals(Color.Transparent)) Then
                .WriteElementString("bordercolour", cc.ConvertToString(_BorderColour))
            End If
            If _BorderWidth <> 0 Then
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
            If _TabStop Then
                .WriteElementString("tabstop", _TabStop.ToString)
            End If
            If _TabIndex <> 0 Then
                .WriteElementString("tabindex", _TabIndex)
            End If

            .WriteElementString("type", _Type)
            If _LineThickness <> 2 Then
                .WriteElementString("linethickness", _LineThickness)
            End If
            If Not (_FillColor.Equals(Color.Transparent)) Then
                .WriteElementString("fillcolor", cc.ConvertToString(_FillColor))
            End If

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

            ' A self-closing pageitem has no children, so the loop is skipped and every field
            ' keeps the value it already held.
            If .IsEmptyElement = False And .IsStartElement = True Then
                .Read() ' read the next element

                Dim txt As String
                Dim parse() As String

                ' Reads node by node until the closing pageitem tag; ReadString consumes each
                ' child's text, and nodes that match no case, such as whitespace, are stepped over
                ' by the Read at the end.
                While Not (.LocalName = "pageitem")

                    Select Case .LocalName
                        Case "text"
                            _Text = .ReadString()
                        Case "font"
                            _Font = fc.ConvertFromString(.ReadString())
                        Case "size"
                            txt = .ReadString()
                            parse = txt.Split(","c)
                            ' For 120,40, parse holds 120 and 40 and the size becomes 120 by 40; a
                            ' value with no comma fails at parse(1).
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
                        Case "type"
                            ' The stored integer is converted straight back to SHAPE_TYPE, so it
                            ' depends on the enum order above.
                            _Type = CInt(.ReadString())
                        Case "linethickness"
                            _LineThickness = CByte(.ReadString())
                        Case "fillcolor"
                            _FillColor = cc.ConvertFromString(.ReadString())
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
                        Case "comment"
                            _Comment = .ReadString()
                    End Select

                    .Read()

                End While
            End If

        End With

    End Sub
#End Region

End Class
End Namespace
