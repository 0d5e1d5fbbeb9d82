' Describes one value decoded from a 1553 message's data words: its word position, the conversion
' settings inherited from the base item, its triggers, and a DataSource holding the current
' reading. Each item belongs to one parent message and gets its index, identity string and refresh
' flag through that parent. Configuration round-trips through SaveXML and LoadXML, which must
' agree on element names and on which defaults are left out. Copy clones configuration and
' triggers but not the live reading.
Imports DorbeRen.M1553
Imports DorbeRen.Data

Namespace M1553
Public Class DataItem
	Inherits BaseDataItem

#Region "Declarations Section"
  Private _Parent As BaseMessage 'parent message
    ''' <summary>
    ''' When set, the item spans WordNumber and the following word, which Serialise shows as a pair.
    ''' </summary>
    Public DoubleWord As Boolean = False
    Private _WordNumber As Integer
    Friend _Value As DataSource
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property BusType() As BUS_TYPE
        Get
            BusType = BUS_TYPE.M1553
        End Get
    End Property
    Public ReadOnly Property Value() As DataSource
		Get
			Value = _Value
		End Get
	End Property
    Public ReadOnly Property Message() As M1553.BaseMessage
        Get
            Message = _Parent
        End Get
    End Property
    Public ReadOnly Property Number() As Integer
        Get
            ' Worked out on each read from the item's position in the parent's collection, so it
            ' changes whenever items are moved or deleted.
            Number = _Parent.DataItems.IndexOf(Me)
        End Get
    End Property
	Public Property WordNumber() As Integer
		Get
			WordNumber = _WordNumber
		End Get
		Set(ByVal NewWordNumber As Integer)
			' Values outside 0 to 31 are ignored without error. Accepted values are mirrored into
			' the DataSource so the two stay in step, which is why the constructor must create the
			' DataSource before this setter is used.
			If NewWordNumber >= 0 And NewWordNumber <= 31 Then
				_WordNumber = NewWordNumber
				Value._WordNumber = NewWordNumber
			End If
		End Set
	End Property
	Friend Overrides ReadOnly Property XMLRepresentation() As String
		Get
			' Builds a comma list of a leading 0, the channel number, the RT number, the message
			' type code, then the mode code for mode messages or the subaddress otherwise, and
			' finally the item index. For example, channel 1, RT 5, subaddress 3 and the third
			' item give 0,1,5,t,3,2, where t is the type code.
			If _Parent.MessageType = MESSAGE_TYPE.MODE Then
				XMLRepresentation = CType(0, Byte).ToString & "," & CType(_Parent.RT.Channel.Number, Integer).ToString & "," & CType(_Parent.RT.Number, Integer).ToString & "," & CType(_Parent.MessageType, Integer).ToString & "," & CType(CType(_Parent, ModeMessage).ModeCode, Integer).ToString & "," & _Parent.DataItems.IndexOf(Me).ToString
			Else
				XMLRepresentation = CType(0, Byte).ToString & "," & CType(_Parent.RT.Channel.Number, Integer).ToString & "," & CType(_Parent.RT.Number, Integer).ToString & "," & CType(_Parent.MessageType, Integer).ToString & "," & CType(_Parent.SubAddress, Integer).ToString & "," & _Parent.DataItems.IndexOf(Me).ToString
			End If
		End Get
	End Property
#End Region

#Region "Public Methods"

    Public Sub New(ByRef Parent As BaseMessage, ByVal ID As String)
        _Parent = Parent
        _ID = ID
		_Value = New DataSource(Me)
	End Sub
	''' <summary>
	''' The flag lives on the parent message, so changing it here affects every item of that
	''' message.
	''' </summary>
	Public Sub SetRefreshable(ByVal Refreshable As Boolean)
		_Parent.Refreshable = Refreshable
	End Sub

	Public Sub Serialise(ByRef xml As System.Text.StringBuilder)
		Dim wordnum As String
		If DoubleWord Then
			' Addition binds tighter than concatenation, so word 4 gives the text 4+5.
			wordnum = WordNumber & "+" & WordNumber + 1
		Else
			wordnum = WordNumber
		End If
		' Apostrophes in the name become backticks because attribute values are quoted with
		' apostrophes; only the DataSource's first value is written.
		xml.AppendFormat("<DI Name='{0}' W='{1}' V='{2}' DV='{3}'", Name.Replace("'", "`"), wordnum, _Value.Value(0), _Value.DisplayValue)
		If Units <> "" Then xml.AppendFormat(" U='{0}'", System.Security.SecurityElement.Escape(Units))
		xml.Append("/>")
	End Sub

	Public Sub Reset()
		' Clears only the live reading held in the DataSource, leaving the item's configuration
		' and triggers as they are.
		With _Value
			._DisplayValue = ""
			._Value = 0.0#
			._Raw = -1
		End With
	End Sub
	Public Sub Delete()
		_Parent.DataItems.Remove(Me)
	End Sub
    Public Sub Move(ByVal Direction As MOVE_DIRECTION)
        Dim i As Integer

        ' i is the current position, and each case does nothing when the item is already at the
        ' edge it would move towards.
        i = Number
        If Not _Parent Is Nothing Then
            With _Parent.DataItems

                Select Case Direction
                    Case MOVE_DIRECTION.UP
                        If i <> 0 Then
                            ._ArrayList.RemoveAt(i)
                            ._ArrayList.Insert(i - 1, _ID)
                        End If
                    Case MOVE_DIRECTION.DOWN
                        If i <> _Parent.DataItems.Count - 1 Then
                            ._ArrayList.RemoveAt(i)
                            ._ArrayList.Insert(i + 1, _ID)
                        End If
                    Case MOVE_DIRECTION.TOP
                        If i <> 0 Then
                            ._ArrayList.RemoveAt(i)
                            ._ArrayList.Insert(0, _ID)
                        End If
                    Case MOVE_DIRECTION.BOTTOM
                        If i <> _Parent.DataItems.Count - 1 Then
                            ._ArrayList.RemoveAt(i)
                            ' After the removal Count is one less, so inserting at Count places
                            ' the entry last.
                            ._ArrayList.Insert(.Count, _ID)
                        End If
                End Select

            End With
        End If

    End Sub
	Public Sub Copy(ByVal Source As DataItem)
		With Source
			Me.Name = .Name
			Me.MSBPos = .MSBPos
			Me.SignPos = .SignPos
			Me.Length = .Length
			Me.ConversionType = .ConversionType
			Me.MSBWeight = .MSBWeight
			Me.Precision = .Precision
			Me.Units = .Units
			Me.Comment = .Comment
			Me.Visible = .Visible
			Me.PositivePrefix = .PositivePrefix
			Me.NegativePrefix = .NegativePrefix
			Me.EnumText = .EnumText
			' Goes through the WordNumber setter, which also updates this item's DataSource.
			Me.WordNumber = .WordNumber
			Me.DoubleWord = .DoubleWord

			' Copied triggers are added to any this item already has, each rebuilt with this item
			' as its owner. An error part-way keeps the triggers copied so far and is not
			' reported.
			Try
				Me._TriggersEnabled = Source.TriggersEnabled
				Dim t As Trigger
				For Each t In Source.Triggers
					Me._Triggers.Add(New Trigger(Me, t.Comparitor, t.ComparitorValue, t.Text))
				Next
			Catch ex As Exception
			End Try

		End With
	End Sub
#End Region

#Region "XML Serialisation"
	Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
		' Unnamed items write nothing, so they are absent after a save and reload.
		With xmlwr
			If Me.Name <> "" Then
				xmlwr.WriteStartElement("dataitem")
				xmlwr.WriteAttributeString("type", Me.ConversionType)
				xmlwr.WriteAttributeString("name", Me.Name)
				xmlwr.WriteAttributeString("word", Me.WordNumber)
				' Defaults are left out: doubleword is written only when true, visible only when
				' false, and sign and msbweight only when non-zero, so a load leaves those
				' properties untouched when they are absent.
				If Me.DoubleWord Then xmlwr.WriteElementString("doubleword", Me.DoubleWord)
				xmlwr.WriteElementString("msb", Me.MSBPos)

				xmlwr.WriteElementString("length", Me.Length)
				If Not Me.Visible Then xmlwr.WriteElementString("visible", Me.Visible)

                ' The settings written depend on the conversion type: the listed types without
                ' elements keep only msb and length, and the unsigned types never write sign or
                ' prefixes.
                Select Case Me.ConversionType
                    Case CONVERSION_TYPE.CV_DISCRETE, CONVERSION_TYPE.CV_ENUM
                        If Me.EnumText <> "" Then xmlwr.WriteElementString("enumtext", Me.EnumText)
                    Case CONVERSION_TYPE.CV_DATE, CONVERSION_TYPE.CV_DATE_FLT_LEG, CONVERSION_TYPE.CV_LAT, CONVERSION_TYPE.CV_LONG, _
                    CONVERSION_TYPE.CV_HEX, CONVERSION_TYPE.CV_PLUS100, CONVERSION_TYPE.CV_BCD_TIME, CONVERSION_TYPE.CV_BIN_TIME, _
                    CONVERSION_TYPE.CV_BIT18_0_05, CONVERSION_TYPE.CV_DECIMAL, CONVERSION_TYPE.CV_BINARY, CONVERSION_TYPE.CV_BIT14_0_5
                        'no elements

                    'new model, v2.1
                    Case CONVERSION_TYPE.CV_UNSIGNED_BIN, CONVERSION_TYPE.CV_BCD_NO_SIGN
                        If Me.MSBWeight <> 0.0# Then xmlwr.WriteElementString("msbweight", Me.MSBWeight)
                        xmlwr.WriteElementString("precision", Me.Precision)
                        If Me.Units <> "" Then xmlwr.WriteElementString("units", Me.Units)
                    Case CONVERSION_TYPE.CV_BCD_SSM_SIGN '+ve/-ve prefix, precision, units
                        xmlwr.WriteElementString("precision", Me.Precision)
                        If Me.Units <> "" Then xmlwr.WriteElementString("units", Me.Units)
                        If Me.PositivePrefix <> "" Then xmlwr.WriteElementString("positiveprefix", Me.PositivePrefix)
                        If Me.NegativePrefix <> "" Then xmlwr.WriteElementString("negativeprefix", Me.NegativePrefix)
                    Case Else   'all other signed options
                        If Me.SignPos <> 0 Then xmlwr.WriteElementString("sign", Me.SignPos)
                        If Me.MSBWeight <> 0.0# Then xmlwr.WriteElementString("msbweight", Me.MSBWeight)
                        xmlwr.WriteElementString("precision", Me.Precision)

                        If Me.Units <> "" Then xmlwr.WriteElementString("units", Me.Units)

                        If Me.PositivePrefix <> "" Then xmlwr.WriteElementString("positiveprefix", Me.PositivePrefix)
                        If Me.NegativePrefix <> "" Then xmlwr.WriteElementString("negativeprefix", Me.NegativePrefix)

                End Select

                If Me.Comment <> "" Then xmlwr.WriteElementString("comment", Me.Comment)

                ' The block is written when there is at least one trigger or triggers are enabled,
                ' so an enabled flag with no triggers still survives a reload.
                If Me._Triggers.Count > 0 Or Me._TriggersEnabled Then
                    xmlwr.WriteStartElement("triggers")
                    xmlwr.WriteAttributeString("enabled", Me._TriggersEnabled)
                    For i As Integer = 0 To Me._Triggers.Count - 1
                        xmlwr.WriteStartElement("trigger")
                        xmlwr.WriteAttributeString("comparitor", Me._Triggers(i).Comparitor)
                        xmlwr.WriteAttributeString("comparitorvalue", Me._Triggers(i).ComparitorValue)
                        xmlwr.WriteAttributeString("text", Me._Triggers(i).Text)
                        xmlwr.WriteEndElement()
                    Next
                    xmlwr.WriteEndElement()
                End If

                xmlwr.WriteEndElement()
            End If
        End With
    End Sub
	Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
		Dim s As String
		With xmlrd
			' Expects the reader on the dataitem start element; the word number again goes through
			' the range-checked setter.
			ConversionType = .GetAttribute("type")
			Me.Name = .GetAttribute("name")
			WordNumber = .GetAttribute("word")

			' A self-closing dataitem has no children, so only its attributes are read.
			If Not .IsEmptyElement And .IsStartElement Then
				'if there is something in the element then assign the relevant attributes
				.Read()
				' Reads node by node up to the closing dataitem tag, matching child elements by
				' name and skipping any names not listed.
				While .LocalName <> "dataitem" 'it's finished
					s = .LocalName
					Select Case s
						Case "doubleword"
							Me.DoubleWord = CBool(xmlrd.ReadString)
						Case "msb"
							Me.MSBPos = CInt(xmlrd.ReadString)
						Case "sign"
							Me.SignPos = CInt(xmlrd.ReadString)
						Case "length"
							Me.Length = CInt(xmlrd.ReadString)
						Case "msbweight"
							Me.MSBWeight = CDbl(xmlrd.ReadString)
						Case "precision"
							Me.Precision = CInt(xmlrd.ReadString)
						Case "units"
							Me.Units = xmlrd.ReadString
						Case "visible"
							Me.Visible = CBool(xmlrd.ReadString)
						Case "positiveprefix"
							Me.PositivePrefix = xmlrd.ReadString
						Case "negativeprefix"
							Me.NegativePrefix = xmlrd.ReadString
						Case "enumtext"
							Me.EnumText = xmlrd.ReadString
						Case "comment"
							Me.Comment = xmlrd.ReadString
						Case "triggers"
							' The closing triggers tag has the same name, but IsStartElement is
							' false for it, so only the opening tag sets the enabled flag.
							If xmlrd.IsStartElement And xmlrd.GetAttribute("enabled") IsNot Nothing Then
                                _TriggersEnabled = CBool(xmlrd.GetAttribute("enabled"))
							End If
						Case "trigger"
                            ' The loop reaches trigger elements as it walks through the triggers
                            ' block, and each one adds a new trigger rather than replacing
                            ' existing ones.
                            _Triggers.Add(New Trigger(Me, CByte(xmlrd.GetAttribute("comparitor")), CDbl(xmlrd.GetAttribute("comparitorvalue")), xmlrd.GetAttribute("text")))
					End Select
					.Read()
				End While
			End If
		End With
	End Sub

#End Region

End Class
End Namespace
