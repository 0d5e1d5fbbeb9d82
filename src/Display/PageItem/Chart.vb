' Defines a chart page item that adds grid, axis, legend, marker and rotation settings to the
' shared page-item state inherited from Base. The constructor sets chart defaults, Copy clones
' them from another chart, and SaveXML and LoadXML store them as one "pageitem" element. SaveXML
' leaves out most values that still equal the constructor defaults. LoadXML therefore depends on
' the constructor having run first, so that every value missing from the XML keeps its default.
' All methods read and write Base's fields directly.
Imports Zeus_Data.XMLDatabase.XMLCore

Namespace Display.PageItem
Public Class Chart
    Inherits Base

#Region "Types"
    ''' <summary>
    ''' Saved in "gridstyle" as its numeric value and turned back into the enum by implicit
    ''' conversion on load.
    ''' </summary>
    Enum GRID_STYLE As Byte
        NONE = 0
        HORIZONTAL = 1
        VERTICAL = 2
        BOTH = 3
    End Enum

    Enum LEGEND_POSITION As Byte
        LEFT = 0
        RIGHT = 1
        TOP = 2
        BOTTOM = 3
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' These initial values must match the literals SaveXML compares against. If one changes
    ''' without the other, a default value would be written needlessly, or a saved value would be
    ''' lost on reload.
    ''' </summary>
    Dim _GridColour As Color = Color.Green
    Dim _GridStyle As GRID_STYLE = GRID_STYLE.BOTH
    ''' <summary>
    ''' Has no initializer and is set in the constructor. SaveXML calls Equals on it, so it must not
    ''' be Nothing when saving.
    ''' </summary>
    Dim _AxisFont As Font
    Dim _XAxisSpan As Integer = 10000
    Dim _XAxisReverse As Boolean = False
    Dim _Rotate As Boolean = False
    Dim _LegendVisible As Boolean = True
    Dim _MarkersVisible As Boolean = False
#End Region

#Region "Properties"
    Public Property GridColour() As Color
        Get
            Return _GridColour
        End Get
        Set(ByVal Value As Color)
            _GridColour = Value
        End Set
    End Property

    Public Property GridStyle() As GRID_STYLE
        Get
            Return _GridStyle
        End Get
        Set(ByVal Value As GRID_STYLE)
            _GridStyle = Value
        End Set
    End Property

    Public Property AxisFont() As Font
        Get
            Return _AxisFont
        End Get
        Set(ByVal Value As Font)
            _AxisFont = Value
        End Set
    End Property

    Public Property XAxisSpan() As Integer
        Get
            Return _XAxisSpan
        End Get
        Set(ByVal Value As Integer)
            _XAxisSpan = Value
        End Set
    End Property

    Public Property XAXisReverse() As Boolean
        Get
            Return _XAxisReverse
        End Get
        Set(ByVal Value As Boolean)
            _XAxisReverse = Value
        End Set
    End Property

    Public Property Rotate() As Boolean
        Get
            Return _Rotate
        End Get
        Set(ByVal Value As Boolean)
            _Rotate = Value
        End Set
    End Property

    Public Property LegendVisible() As Boolean
        Get
            Return _LegendVisible
        End Get
        Set(ByVal Value As Boolean)
            _LegendVisible = Value
        End Set
    End Property

    Public Property MarkersVisible() As Boolean
        Get
            Return _MarkersVisible
        End Get
        Set(ByVal Value As Boolean)
            _MarkersVisible = Value
        End Set
    End Property
#End Region

#Region "Initialise"

    ''' <summary>
    ''' Base.Initialise must run first, because the lines after it read _Parent to find the default
    ''' fonts.
    ''' </summary>
    Public Sub New(ByRef Container As IContainer, Optional ByVal Name As String = "")

        MyBase.Initialise(Container, CONTROL_TYPE.CHART, 8, Name)

        _BackColour = Color.Black
        _ForeColour = Color.White
        _BorderWidth = 0
        _BorderColour = Color.Transparent
        ' A chart font equal to the parent's font is not written by SaveXML, so after a reload the
        ' chart takes whatever font the parent has.
        _Font = _Parent.Font
        _Text = "Chart"
        _TextAlign = ContentAlignment.MiddleCenter
        _TabStop = True
        _TabIndex = 0

        ' SaveXML compares the axis font against this same page caption font, so an unchanged axis
        ' font is not stored.
        _AxisFont = _Parent.Page.CaptionFont

    End Sub

    ''' <summary>
    ''' Base state is copied for any source. The chart-only fields change only when the source is a
    ''' Chart; otherwise they keep their current values. The Font reference is shared with the
    ''' source rather than cloned.
    ''' </summary>
    Public Overrides Sub Copy(ByVal Source As Base)

        MyBase.BaseCopy(Source)

        If TypeOf Source Is Chart Then
            With CType(Source, Chart)
                _GridColour = .GridColour
                _GridStyle = .GridStyle
                _AxisFont = .AxisFont
                _XAxisSpan = .XAxisSpan
                _XAxisReverse = .XAXisReverse
                _Rotate = .Rotate
                _LegendVisible = .LegendVisible
                _MarkersVisible = .MarkersVisible
            End With
        End If

    End Sub

#End Region

#Region "XML"
    Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

        Dim Converter As New ColorConverter
        Dim FontConverter As New Drawing.FontConverter

        With xmlwr
            .WriteStartElement("pageitem")

            .WriteAttributeString("name", _Name)
            .WriteAttributeString("type", _ControlType)

            ' Each element below is written only when its value differs from the constructor
            ' default, which LoadXML restores simply by skipping the element.
            If _Text <> "Chart" Then .WriteElementString("text", _Text)
            If _TextAlign <> ContentAlignment.MiddleCenter Then .WriteElementString("textalign", _TextAlign)
            If Not _Font.Equals(_Parent.Font) Then .WriteElementString("font", FontConverter.ConvertToString(_Font))
            ' Size and location are always written as two comma-joined numbers, for example
            ' "200,150", which LoadXML splits apart again.
            .WriteElementString("size", _Size.Width & "," & _Size.Height)
            .WriteElementString("location", _Location.X & "," & _Location.Y)
            If _Anchor <> 0 Then .WriteElementString("anchor", _Anchor)
            If Not _ForeColour.Equals(Color.White) Then .WriteElementString("forecolour", Converter.ConvertToString(_ForeColour))
            If Not _BackColour.Equals(Color.Black) Then .WriteElementString("backcolour", Converter.ConvertToString(_BackColour))
            If Not _BorderColour.Equals(Color.Transparent) Then .WriteElementString("bordercolour", Converter.ConvertToString(_BorderColour))
            If _BorderWidth <> 0 Then .WriteElementString("borderwidth", _BorderWidth)
            If Not _Enabled Then .WriteElementString("enabled", _Enabled.ToString)
            If Not _Visible Then .WriteElementString("visible", _Visible.ToString)
            If _Locked Then .WriteElementString("locked", _Locked.ToString)
            If Not _TabStop Then .WriteElementString("tabstop", _TabStop.ToString)
            ' The integer is used as a condition, so a tab index of 0 is treated as False and not
            ' written.
            If _TabIndex Then .WriteElementString("tabindex", _TabIndex)

            If Not _GridColour.Equals(Color.Green) Then .WriteElementString("gridcolour", Converter.ConvertToString(_GridColour))
            If _GridStyle <> GRID_STYLE.BOTH Then .WriteElementString("gridstyle", _GridStyle)
            If Not _AxisFont.Equals(_Parent.Page.CaptionFont) Then .WriteElementString("axisfont", FontConverter.ConvertToString(_AxisFont))
            If _XAxisSpan <> 10000 Then .WriteElementString("xaxisspan", _XAxisSpan)
            If _XAxisReverse Then .WriteElementString("xaxisreverse", _XAxisReverse.ToString)
            If _Rotate Then .WriteElementString("rotate", _Rotate.ToString)
            If Not _LegendVisible Then .WriteElementString("legendvisible", _LegendVisible.ToString)
            If _MarkersVisible Then .WriteElementString("markersvisible", _MarkersVisible.ToString)

            ' One "datasource" element is written per bound source, in collection order. LoadXML
            ' re-adds them in the order it reads them.
            Dim BoundSource As BoundSource
            For Each BoundSource In _BoundSources
                .WriteElementString("datasource", _BoundSources.GetDataSourceString(BoundSource.DataSource, _
                    BoundSource.DataSourceFormat))
            Next

            If _Comment <> "" Then .WriteElementString("comment", _Comment)

            .WriteEndElement()
        End With

    End Sub

    ''' <summary>
    ''' Expects the reader to be on the pageitem start element. It reads the attributes, then walks
    ''' the child elements until it reaches a node named "pageitem", which is the closing tag.
    ''' Element names it does not recognise fall through the Select Case and are ignored.
    ''' </summary>
    Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

        Dim Converter As New ColorConverter
        Dim FontConverter As New Drawing.FontConverter

        With xmlrd
            _Name = .GetAttribute("name")
            _ControlType = CType(.GetAttribute("type"), CONTROL_TYPE)

            ' A self-closing pageitem has no children and no end tag, so the loop is skipped and
            ' every property keeps its constructor default.
            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                'move to next element here so we allow for the "no element clause"

                While Not .LocalName = "pageitem"
                    Select Case .LocalName
                        Case "text" : _Text = .ReadString
                        Case "textalign" : _TextAlign = .ReadString
                        Case "font" : _Font = FontConverter.ConvertFromString(.ReadString)
                        ' "200,150" splits into {"200","150"}, which are converted implicitly to
                        ' integers to give a Size of 200 by 150.
                        Case "size" : Dim Temp() As String = .ReadString.Split(",") : _Size = New Size(Temp(0), Temp(1))
                        Case "location" : Dim Temp() As String = .ReadString.Split(",") : _Location = New Point(Temp(0), Temp(1))
                        Case "anchor" : _Anchor = .ReadString
                        Case "forecolour" : _ForeColour = Converter.ConvertFromString(.ReadString)
                        Case "backcolour" : _BackColour = Converter.ConvertFromString(.ReadString)
                        Case "bordercolour" : _BorderColour = Converter.ConvertFromString(.ReadString)
                        Case "borderwidth" : _BorderWidth = .ReadString
                        Case "enabled" : _Enabled = .ReadString
                        Case "visible" : _Visible = .ReadString
                        Case "locked" : _Locked = .ReadString
                        Case "tabstop" : _TabStop = .ReadString
                        Case "tabindex" : _TabIndex = .ReadString
                        Case "datasource"
                            Dim DataSource As Data.BaseDataSource
                            Dim DataSourceFormat As Byte
                            ' The stored string is resolved back into a data source object and
                            ' format. Entries that resolve to Nothing are dropped instead of being
                            ' added.
                            _BoundSources.GetDataSourceObject(.ReadString, DataSource, DataSourceFormat)
                            If Not DataSource Is Nothing Then _BoundSources.Add(DataSource, DataSourceFormat)
                        Case "comment" : _Comment = .ReadString

                        Case "gridcolour" : _GridColour = Converter.ConvertFromString(.ReadString)
                        ' The numeric value is converted back into the enum, so "1" becomes
                        ' HORIZONTAL.
                        Case "gridstyle" : _GridStyle = .ReadString
                        Case "axisfont" : _AxisFont = FontConverter.ConvertFromString(.ReadString)
                        Case "xaxisspan" : _XAxisSpan = .ReadString
                        ' Booleans were written with ToString, as "True" or "False", and are
                        ' converted back implicitly.
                        Case "xaxisreverse" : _XAxisReverse = .ReadString
                        Case "rotate" : _Rotate = .ReadString
                        Case "legendvisible" : _LegendVisible = .ReadString
                        Case "markersvisible" : _MarkersVisible = .ReadString
                    End Select
                    ' Moves past the element just handled, so the loop test sees the next node's
                    ' name. The loop stops once the pageitem end tag is reached.
                    .Read()
                End While
            End If
        End With

    End Sub
#End Region

End Class
End Namespace
