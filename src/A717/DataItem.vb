' Represents one A717 data item inside a Word: its decoded value lives in a DataSource created
' with it, and its position in the parent word's DataItems list is its number. Besides the
' decoding settings inherited from BaseDataItem, it can copy settings from another item, move
' itself within the parent's list and write a compact attribute-only form through Serialise.
' SaveXML and LoadXML save and reload its definition and triggers. SaveXML writes child elements
' by conversion type, and LoadXML sets name and type and then only the properties whose elements
' it finds, leaving the rest as they were.
Namespace A717

Public Class DataItem : Inherits DorbeRen.Data.BaseDataItem

#Region "Variables"
    ' Internal
    Friend _Parent As Word
    ''' <summary>
    ''' Created in the constructor with this item as its owner, so each item has its own value
    ''' holder.
    ''' </summary>
    Friend _Value As DataSource
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property BusType() As BUS_TYPE
        Get
            Return DorbeRen.BUS_TYPE.A717
        End Get
    End Property

    Public ReadOnly Property Value() As DataSource
        Get
            Return _Value
        End Get
    End Property

    Public ReadOnly Property Word() As Word
        Get
            Return _Parent
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            ' Worked out on each read from the parent's list, so it changes when earlier items are
            ' deleted or moved.
            Return _Parent.DataItems.IndexOf(Me)
        End Get
    End Property

    Friend Overrides ReadOnly Property XMLRepresentation() As String
        Get
            ' Joins bus type, flow, channel number, subframe, word index and item number with commas.
            ' Channel and item numbers are list positions, so this string changes whenever
            ' channels or items are reordered.
            Return BUS_TYPE.A717 & "," & _Parent.Flow & "," & _Parent.Channel.Number & "," & _Parent.SubFrame.Number & "," & _Parent.Index & "," & Number
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New(ByRef Parent As Word, ByVal ID As String)
        _Parent = Parent
        _ID = ID
        _Value = New DataSource(Me)
    End Sub

#End Region

#Region "Public Methods"

    Public Sub SetRefreshable(ByVal Refreshable As Boolean)
        ' Refreshable is set on the parent Word, so it applies to every item in that word, not
        ' only this one.
        _Parent.Refreshable = Refreshable
    End Sub

    Public Sub Serialise(ByRef xml As System.Text.StringBuilder)
        ' Apostrophes in the name become backticks because the attribute values are delimited by
        ' single quotes. Raw value and display value are written as they are.
        xml.AppendFormat("<DI Name='{0}' V='{1}' DV='{2}'", Name.Replace("'", "`"), _Value.Raw, _Value.DisplayValue)
        ' U is added only when Units is non-empty, and SecurityElement.Escape turns <, >, &,
        ' double quote and apostrophe into XML entities.
        If Units <> "" Then xml.AppendFormat(" U='{0}'", System.Security.SecurityElement.Escape(Units))
        xml.Append("/>")
    End Sub

    Public Sub Reset()
        ' Blanks the value by writing the DataSource's fields directly: empty display text, value
        ' 0 and raw -1.
        With _Value : ._DisplayValue = "" : ._Value = 0 : ._Raw = -1 : End With
    End Sub

    Public Sub Delete()
        _Parent.DataItems.Remove(Me)
    End Sub

    Public Sub Move(ByVal Direction As MOVE_DIRECTION)
        ' Position is the current index. Each case removes the entry there and inserts _ID at the
        ' target slot; an item already at the requested end is left where it is.
        Dim Position As Integer = Number
        If _Parent Is Nothing Then Exit Sub
        With _Parent.DataItems
            Select Case Direction
                Case MOVE_DIRECTION.UP
                    If (Position <> 0) Then
                        ._ArrayList.RemoveAt(Position)
                        ._ArrayList.Insert(Position - 1, _ID)
                    End If
                Case MOVE_DIRECTION.DOWN
                    If (Position <> (_Parent.DataItems.Count - 1)) Then
                        ._ArrayList.RemoveAt(Position)
                        ' With 4 items and Position 2, the entry is removed and reinserted at 3,
                        ' which makes it last.
                        ._ArrayList.Insert(Position + 1, _ID)
                    End If
                Case MOVE_DIRECTION.TOP
                    If (Position <> 0) Then
                        ._ArrayList.RemoveAt(Position)
                        ._ArrayList.Insert(0, _ID)
                    End If
                Case MOVE_DIRECTION.BOTTOM
                    If (Position <> (_Parent.DataItems.Count - 1)) Then
                        ._ArrayList.RemoveAt(Position)
                        ' After RemoveAt, .Count is one less, so inserting at .Count appends: with
                        ' 4 items and Position 1, the list drops to 3 and the entry goes in at 3,
                        ' the end.
                        ._ArrayList.Insert(.Count, _ID)
                    End If
            End Select
        End With
    End Sub

    Public Sub Copy(ByVal Source As DataItem)
        ' Copies the definition settings but not the current value.
        With Source
            Name = .Name
            MSBPos = .MSBPos
            SignPos = .SignPos
            Length = .Length
            ConversionType = .ConversionType
            MSBWeight = .MSBWeight
            Precision = .Precision
            Units = .Units
            Comment = .Comment
            Visible = .Visible
            PositivePrefix = .PositivePrefix
            NegativePrefix = .NegativePrefix
            EnumText = .EnumText
            Try
                ' Triggers are added after any this item already holds, each rebuilt with this
                ' item as owner; a failure here is swallowed, so the settings above stay copied.
                Me._TriggersEnabled = Source.TriggersEnabled
                Dim trigger As Data.Trigger
                For Each trigger In Source.Triggers
                    Me._Triggers.Add(New Data.Trigger(Me, trigger.Comparitor, trigger.ComparitorValue, trigger.Text))
                Next
            Catch ex As Exception

            End Try
        End With
    End Sub

#End Region

    Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
        ' Unnamed items are not written, so they are absent after a reload.
        With xmlwr
            If Name <> "" Then
                .WriteStartElement("dataitem")
                .WriteAttributeString("type", ConversionType)
                .WriteAttributeString("name", Name)
                .WriteElementString("msb", MSBPos)
                .WriteElementString("length", Length)
                ' Visible is written only when False. LoadXML sets Visible only when it finds the
                ' element, so an item saved as visible keeps whatever Visible it had before
                ' loading.
                If Visible = False Then .WriteElementString("visible", Visible)
                Select Case ConversionType
                    ' These types get no weight, precision, units, sign or prefix elements.
                    Case CONVERSION_TYPE.CV_HEX, _
                        CONVERSION_TYPE.CV_LAT, _
                        CONVERSION_TYPE.CV_LONG, _
                        CONVERSION_TYPE.CV_BIT18_0_05, _
                        CONVERSION_TYPE.CV_BIT14_0_5, _
                        CONVERSION_TYPE.CV_PLUS100, _
                        CONVERSION_TYPE.CV_DATE_FLT_LEG, _
                        CONVERSION_TYPE.CV_BCD_TIME, _
                        CONVERSION_TYPE.CV_BIN_TIME, _
                        CONVERSION_TYPE.CV_DATE, _
                        CONVERSION_TYPE.CV_DECIMAL, _
                        CONVERSION_TYPE.CV_BINARY
                        ' Don't write any additional child elements
                    Case CONVERSION_TYPE.CV_UNSIGNED_BIN, _
                        CONVERSION_TYPE.CV_BCD_NO_SIGN
                        If MSBWeight <> 0 Then .WriteElementString("msbweight", MSBWeight)
                        .WriteElementString("precision", Precision)
                        If Units <> "" Then .WriteElementString("units", Units)
                    ' Signed BCD writes precision, units and prefixes, but no sign position or
                    ' weight.
                    Case CONVERSION_TYPE.CV_BCD_SSM_SIGN
                        .WriteElementString("precision", Precision)
                        If Units <> "" Then .WriteElementString("units", Units)
                        If PositivePrefix <> "" Then .WriteElementString("positiveprefix", PositivePrefix)
                        If NegativePrefix <> "" Then .WriteElementString("negativeprefix", NegativePrefix)

                    Case CONVERSION_TYPE.CV_DISCRETE, _
                        CONVERSION_TYPE.CV_ENUM
                        If EnumText <> "" Then .WriteElementString("enumtext", EnumText)

                    ' All other types write the full set, with sign and weight left out when zero.
                    Case Else

                        If SignPos <> 0 Then .WriteElementString("sign", SignPos)
                        If MSBWeight <> 0 Then .WriteElementString("msbweight", MSBWeight)
                        .WriteElementString("precision", Precision)
                        If Units <> "" Then .WriteElementString("units", Units)
                        If PositivePrefix <> "" Then .WriteElementString("positiveprefix", PositivePrefix)
                        If NegativePrefix <> "" Then .WriteElementString("negativeprefix", NegativePrefix)

                End Select
                If Comment <> "" Then .WriteElementString("comment", Comment)

                ' The triggers block is written when there are triggers or when triggers are
                ' enabled, so an enabled flag with an empty list is still saved and reloaded.
                If Me._Triggers.Count > 0 Or _TriggersEnabled = True Then
                    .WriteStartElement("triggers")
                    .WriteAttributeString("enabled", _TriggersEnabled)
                    For i As Integer = 0 To _Triggers.Count - 1
                        .WriteStartElement("trigger")
                        .WriteAttributeString("comparitor", _Triggers(i).Comparitor)
                        .WriteAttributeString("comparitorvalue", _Triggers(i).ComparitorValue)
                        .WriteAttributeString("text", _Triggers(i).Text)
                        xmlwr.WriteEndElement()
                    Next
                    .WriteEndElement()
                End If

                xmlwr.WriteEndElement() ' dataitem
            End If
        End With
    End Sub

    Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
        With xmlrd
            Me.Name = .GetAttribute("name")
            Me.ConversionType = .GetAttribute("type")

            ' A self-closing dataitem gets only name and type; otherwise the reader is moved onto
            ' its first child.
            If (.IsEmptyElement = False) And (.IsStartElement) Then
                .Read() ' Get past 'dataitem'
                ' Loops until the reader reaches the closing dataitem tag; each ReadString takes
                ' an element's text, and the Read at the bottom moves to the next node.
                While .LocalName <> "dataitem"
                    Select Case .LocalName
                        Case "msb" : Me.MSBPos = .ReadString
                        Case "sign" : Me.SignPos = .ReadString
                        Case "length" : Me.Length = .ReadString
                        Case "msbweight" : Me.MSBWeight = .ReadString
                        Case "precision" : Me.Precision = .ReadString
                        Case "units" : Me.Units = .ReadString
                        Case "visible" : Me.Visible = .ReadString
                        Case "positiveprefix" : Me.PositivePrefix = .ReadString
                        Case "negativeprefix" : Me.NegativePrefix = .ReadString
                        Case "enumtext" : Me.EnumText = .ReadString
                        Case "comment" : Me.Comment = .ReadString
                        Case "triggers"
                            ' GetAttribute returns Nothing when enabled is absent, and then the
                            ' enabled flag keeps its previous value.
                            If .IsStartElement And (.GetAttribute("enabled") Is Nothing = False) Then
                                Me._TriggersEnabled = .GetAttribute("enabled")
                            End If
                        Case "trigger"
                            ' Triggers are added after any already held, one per trigger element,
                            ' built from its three attributes.
                            Me._Triggers.Add(New Data.Trigger(Me, .GetAttribute("comparitor"), .GetAttribute("comparitorvalue"), .GetAttribute("text")))
                    End Select
                    .Read()
                End While
            End If
        End With
    End Sub

End Class

End Namespace
