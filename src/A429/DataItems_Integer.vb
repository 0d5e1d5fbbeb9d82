' Wraps decoded bus data for display: DataSource serves either one data item's value at one SDI
' slot or a whole label's raw word or SSM, DataItemCollection keeps a label's data items in order
' with lookup by ID, and DataItem holds the settings of one field within a label. Each DataItem
' owns five DataSource objects, one per SDI slot, and reaches back through its parent Label's
' collection for its position, for moving and for deleting. The collection stores IDs in an
' ArrayList for order and the items in a Hashtable keyed by ID, so both must change together.
' DataItem also writes itself as an XML fragment and saves or loads its settings through
' XmlTextWriter and XmlTextReader.
Option Explicit On

Imports DorbeRen.Data

Namespace A429
Public Class DataSource
    Inherits BaseDataSource

    'INPUT FORMATS
    Public Enum DISPLAY_TYPE As Byte
        ''' <summary>
        ''' Format codes passed as a Byte to Value, DisplayValue, GetRange and IsFormatableType when
        ''' the source is a whole label.
        ''' </summary>
        RAW = 0
        [SSM]
    End Enum

    'GENERAL
    Private _SDI As SDI_VALUES = SDI_VALUES.SDI_ANY

#Region "PROPERTIES"

    Public Overrides ReadOnly Property Editable() As Boolean
        Get
            ' Only a transmit label is editable; any other flow falls through and the property
            ' returns the Boolean default, False.
            With CType(_Message, BaseLabel)
                If .Flow = FLOW_TYPE.TX Then Return True
            End With
        End Get
    End Property

    Public Overrides ReadOnly Property DataSourceType() As Data.DATASOURCE_TYPE
        Get
            Return _DataSourceType
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property Value(Optional ByVal Format As Byte = 0) As Double
        Get
            ' For a data item the stored decoded value is returned whatever the format; for a
            ' label nothing is returned until a message has arrived, so the Double default 0 comes
            ' back.
            Select Case _DataSourceType
                Case DATASOURCE_TYPE.A429_DATAITEM
                    Return _Value
                Case DATASOURCE_TYPE.A429_LABEL
                    With CType(_Message, BaseLabel)
                        If .MsgCount > 0 Then
                            Select Case Format
                                Case DISPLAY_TYPE.RAW : Return .Raw
                                ' The SSM comes back as its numeric code, which GetRange bounds to
                                ' 0 through 3.
                                Case DISPLAY_TYPE.SSM : Return CByte(.SSM)
                            End Select
                        End If
                    End With
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayValue(Optional ByVal Format As Byte = 0) As String
        Get
            Select Case _DataSourceType
                Case DATASOURCE_TYPE.A429_DATAITEM
                    Return _DisplayValue
                Case DATASOURCE_TYPE.A429_LABEL
                    With CType(_Message, BaseLabel)
                        If .MsgCount > 0 Then
                            Select Case Format
                                ' The Long raw word is turned into its decimal text by implicit
                                ' conversion.
                                Case DISPLAY_TYPE.RAW : Return .Raw
                                Case DISPLAY_TYPE.SSM

                                    Dim di As Label

                                    ' An SDI label carries its SSM names on the Label it belongs
                                    ' to, so the names are looked up there.
                                    If TypeOf CType(_Message, BaseLabel) Is SDILabel Then
                                        di = CType(CType(_Message, BaseLabel), SDILabel).Label
                                    Else
                                        di = CType(CType(_Message, BaseLabel), Label)
                                    End If
                                    ' When no name is defined for this SSM code, the first four
                                    ' characters of the enum member's name are dropped and the
                                    ' remainder is shown.
                                    If di.SSMName(CType(CType(_Message, BaseLabel), BaseLabel).SSM) = "" Then
                                        Return Mid$(CType(CType(_Message, BaseLabel), BaseLabel).SSM.ToString(), 5)
                                    Else
                                        Return di.SSMName(CType(.SSM, SSM_VALUES))
                                    End If
                            End Select
                        End If
                    End With
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Raw() As Long
        Get
            Select Case _DataSourceType
                Case DATASOURCE_TYPE.A429_DATAITEM
                    ' The stored raw value is set to -1 by DataItem.Reset.
                    Return _Raw
                Case DATASOURCE_TYPE.A429_LABEL
                    With CType(_Message, BaseLabel)
                        Return .Raw
                    End With
            End Select
        End Get
    End Property

    Public ReadOnly Property SDI() As SDI_VALUES
        Get
            Return _SDI
        End Get
    End Property
#End Region

    'NEW A429 VARIABLE
    Public Sub New(ByRef di As DataItem, Optional ByVal SDI As SDI_VALUES = SDI_VALUES.SDI_ANY)
        ' _Message is the item's parent label, so GetAge and Editable on a data item source report
        ' on the whole label.
        _Message = di._Parent
        _DataItem = di
        _SDI = SDI
        _DataSourceType = DATASOURCE_TYPE.A429_DATAITEM
    End Sub

    Public Sub New(ByRef lb As BaseLabel)
        _Message = lb
        ' A label source takes its SDI from an SDILabel; a plain label matches any SDI.
        If TypeOf lb Is SDILabel Then
            _SDI = CType(lb, SDILabel).SDI
        Else
            _SDI = SDI_VALUES.SDI_ANY
        End If
        _DataSourceType = DATASOURCE_TYPE.A429_LABEL
    End Sub


    Public Overrides Function GetAge() As DATA_AGE
        With CType(_Message, BaseLabel)
            ' Fresh data needs both the received status and at least one message; otherwise any
            ' nonzero age marks the data as old, and neither gives NO_DATA.
            If .Status = LABEL_STATUS.DATA_RECEIVED And .MsgCount > 0 Then
                Return DATA_AGE.NEW_DATA
            ElseIf .Age > 0 Then
                Return DATA_AGE.OLD_DATA
            End If
        End With
        Return DATA_AGE.NO_DATA
    End Function

    Public Overrides Function IsFormatableType(ByVal Format As Byte) As Boolean
        ' Only the raw word of a label is treated as formatable; formats that no case matches fall
        ' through to the Boolean default, False.
        Select Case _DataSourceType
            Case DATASOURCE_TYPE.A429_DATAITEM
                Return False
            Case DATASOURCE_TYPE.A429_LABEL
                Select Case Format
                    Case A429.DataSource.DISPLAY_TYPE.RAW
                        Return True
                    Case A429.DataSource.DISPLAY_TYPE.SSM
                        Return False
                End Select
        End Select
    End Function

    Public Overrides Sub GetRange(ByRef MinValue As Double, ByRef MinDisplayValue As String, ByRef MaxValue As Double, ByRef MaxDisplayValue As String, Optional ByVal Format As Byte = 0)
        Select Case _DataSourceType
            Case DATASOURCE_TYPE.A429_DATAITEM
                ' A data item source reports the range worked out by its DataItem, and Format is
                ' ignored.
                CType(_DataItem, DataItem).GetRange(MinValue, MinDisplayValue, MaxValue, MaxDisplayValue)
            Case DATASOURCE_TYPE.A429_LABEL
                Select Case Format
                    Case A429.DataSource.DISPLAY_TYPE.RAW
                        MinValue = 0
                        MinDisplayValue = "0"
                        ' 4294967295 is 2^32 - 1, the largest value a 32-bit word can hold.
                        MaxValue = 4294967295.0
                        MaxDisplayValue = "4294967295"
                    Case A429.DataSource.DISPLAY_TYPE.SSM
                        ' An SDI label takes its SSM names from the label it belongs to.
                        Dim lb As Label = If(TypeOf _Message Is SDILabel, CType(_Message, SDILabel).Label, CType(_Message, Label))
                        ' The SSM is a two-bit field, so its codes run from 0 to 3 and the display
                        ' ends are the label's names for codes 0 and 3.
                        MinValue = 0
                        MinDisplayValue = lb.SSMName(CType(0, SSM_VALUES))
                        MaxValue = 3
                        MaxDisplayValue = lb.SSMName(CType(3, SSM_VALUES))
                End Select
        End Select
    End Sub

End Class

''' <summary>
''' Items are kept in two structures: _ArrayList holds the IDs in display order and _HashTable maps
''' each ID to its DataItem.
''' </summary>
Public Class DataItemCollection
    Implements System.Collections.IEnumerable

#Region "VARIABLE"
    ''' <summary>
    ''' Counter for the "#n" IDs given out by Add(Name); it only grows, so IDs stay unique even
    ''' after items are removed.
    ''' </summary>
    Private _ID As Integer = 0
    Private _Parent As Label

    ''' <summary>
    ''' Friend so that DataItem.Move can reorder IDs in place without touching the Hashtable.
    ''' </summary>
    Friend _ArrayList As New ArrayList
    Private _HashTable As New Hashtable
#End Region

#Region "PROPERTIES"

    Default Public ReadOnly Property DataItem(ByVal Index As Integer) As DataItem
        Get
            Try
                ' Looks the ID up by position, then the item by ID; an out-of-range index throws
                ' inside the Try and gives Nothing.
                Return CType(_HashTable(_ArrayList(Index)), DataItem)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Default Public ReadOnly Property DataItem(ByVal ID As String) As DataItem
        Get
            Try
                ' A missing ID is not an error for a Hashtable indexer and also yields Nothing.
                Return CType(_HashTable(ID), DataItem)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _ArrayList.Count
        End Get
    End Property

    Public ReadOnly Property VisibleCount() As Integer
        Get
            Dim di As DataItem
            Dim cnt As Integer = 0

            ' Walks through DataItemEnumerator, which reads items by position through the default
            ' Integer indexer.
            For Each di In Me
                If di.Visible Then
                    cnt += 1
                End If
            Next
            Return cnt
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean
        Get
            Dim di As DataItem

            For Each di In Me
                With di
                    ' A single enabled item with at least one trigger is enough to return True.
                    If .TriggersEnabled AndAlso .Triggers.Count > 0 Then
                        Return True
                    End If
                End With
            Next
            Return False
        End Get
    End Property

#End Region

#Region "CLASSES"

    Protected Class DataItemEnumerator
        Implements System.Collections.IEnumerator

        Private _DataItems As DataItemCollection
        ''' <summary>
        ''' Starts before the first item, so the first MoveNext moves to position 0.
        ''' </summary>
        Private _Pos As Integer = -1

        Public Sub New(ByVal DataItems As DataItemCollection)
            _DataItems = DataItems
        End Sub

        '**** IEnumerator.Current ****

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _DataItems(_Pos)
            End Get
        End Property

        '**** IEnumerator.MoveNext ****

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' Count is read on every call, so removing items during a For Each changes where the
            ' walk stops.
            If _Pos < _DataItems.Count - 1 Then
                _Pos = _Pos + 1
                Return True
            Else
                Return False
            End If
        End Function

        '**** IEnumerator.Reset ****

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Pos = -1
        End Sub
    End Class

#End Region

#Region "FUNCTIONS/SUBROUTINES"

    Public Sub New(ByRef Parent As Label)
        _Parent = Parent
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New DataItemEnumerator(Me)
    End Function

    Public Sub Clear()
        ' Both stores are cleared together so that the order list never points to a missing item.
        _HashTable.Clear()
        _ArrayList.Clear()
    End Sub

    Public Function Add(ByVal DataItem As DataItem) As DataItem
        Try
            ' The Hashtable is filled first, so a duplicate ID throws before the order list
            ' changes, and the caller gets Nothing.
            _HashTable.Add(DataItem.ID, DataItem)
            _ArrayList.Add(DataItem.ID)
            Return DataItem
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Add(Optional ByVal Name As String = "") As DataItem
        ' Add is used as the return variable here; the final line passes it to the DataItem
        ' overload, which registers it under an ID such as "#0", "#1".
        Add = New DataItem(_Parent, "#" & CStr(_ID))
        _ID += 1
        Add.Name = Name
        Return Add(Add)
    End Function

    Public Function Add(ByVal Name As String, ByVal ID As Long, ByVal MSBPos As Integer, ByVal SignPos As Integer, ByVal Length As Integer, ByVal MSBWeight As Double, ByVal ConvType As CONVERSION_TYPE, ByVal Precision As Integer, ByVal Units As String, ByVal EnumText As String, ByVal PositivePrefix As String, ByVal NegativePrefix As String) As DataItem
        ' The caller's number becomes the ID, so adding a number that is already present gives
        ' Nothing and leaves the collection unchanged.
        Add = New DataItem(_Parent, CStr(ID))
        With Add
            .Name = Name
            .MSBPos = MSBPos
            .SignPos = SignPos
            .Length = Length
            .ConversionType = ConvType
            .MSBWeight = MSBWeight
            .Precision = Precision
            .Units = Units
            .EnumText = EnumText
            .PositivePrefix = PositivePrefix
            .NegativePrefix = NegativePrefix
        End With
        Return Add(Add)
    End Function

    Public Sub Remove(ByVal Index As Integer)
        ' The ID has to be read from the order list before RemoveAt drops it; an index out of
        ' range throws from ArrayList.
        _HashTable.Remove(CType(_ArrayList(Index), String))
        _ArrayList.RemoveAt(Index)
    End Sub

    Public Sub Remove(ByVal ID As String)
        ' Removing an ID that is not present leaves both stores unchanged.
        _HashTable.Remove(ID)
        _ArrayList.Remove(ID)
    End Sub

    Public Sub Remove(ByRef DataItem As DataItem)
        ' Number is the item's current index, so this calls the Integer overload.
        Remove(DataItem.Number)
    End Sub

    Public Sub Serialise(ByRef xml As System.Text.StringBuilder, ByVal Indent As Integer, ByVal SDI As SDI_VALUES)
        If _ArrayList.Count > 0 Then
            Dim Pos As Integer

            For Pos = 0 To _ArrayList.Count - 1
                ' Writes Indent tab characters, then the item's fragment, with each item on its
                ' own line in display order.
                xml.Append(ControlChars.Tab, Indent)
                _HashTable(_ArrayList(Pos)).Serialise(xml, SDI)
                xml.Append(ControlChars.CrLf)
            Next
        End If
    End Sub

    Public Sub Reset()
        Dim pos As Integer

        If _ArrayList.Count > 0 Then
            For pos = 0 To _ArrayList.Count - 1
                ' Each item is reached through the Hashtable in display order and clears its five
                ' SDI values.
                _HashTable(_ArrayList(pos)).Reset()
            Next
        End If
    End Sub

#End Region

    Public Function IndexOf(ByRef di As A429.DataItem) As Integer
        ' Returns -1 when the item's ID is not in this collection.
        Return _ArrayList.IndexOf(di.ID)
    End Function
End Class


Public Class DataItem
    Inherits Data.BaseDataItem

#Region "VARIABLE"
    Friend _Parent As Label
    ''' <summary>
    ''' Five slots indexed by SDI value, filled in the constructor with one DataSource per slot.
    ''' </summary>
    Friend _Value(4) As DataSource      'Data values for Standard conversions
#End Region

#Region "PROPERTIES"

    Public Overrides ReadOnly Property BusType() As BUS_TYPE
        Get
            Return BUS_TYPE.A429
        End Get
    End Property

    Public ReadOnly Property Value(Optional ByVal SDI As SDI_VALUES = SDI_VALUES.SDI_ANY) As DataSource
        Get
            ' The SDI enum value is used directly as the array index, so it must fall within 0 to
            ' 4.
            Return _Value(SDI)
        End Get
    End Property


    Public ReadOnly Property Label() As Label
        Get
            Return _Parent
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            ' Position is looked up each time from the parent's order list, so it follows Move and
            ' removals.
            Return _Parent.DataItems.IndexOf(Me)
        End Get
    End Property

    Friend Overrides ReadOnly Property XMLRepresentation() As String
        Get
            ' Comma-separated key built from bus type code, label flow code, channel number, label
            ' number and this item's index in the label.
            Return CType(BUS_TYPE.A429, Byte).ToString & "," & CType(_Parent.Flow, Byte).ToString() & "," & _Parent.Channel.Number.ToString & "," & _Parent.Number.ToString & "," & Number.ToString
        End Get
    End Property

#End Region

#Region "SUBROUTINES/FUNCTIONS"

    Public Sub New(ByRef Parent As Label, ByVal ID As String)
        ' _Parent has to be set before the loop, because each DataSource constructor reads
        ' di._Parent.
        _Parent = Parent
        _ID = ID

        For pos As Integer = 0 To _Value.Length - 1
            ' Slot pos gets a DataSource whose SDI is pos cast to SDI_VALUES.
            _Value(pos) = New DataSource(Me, CType(pos, SDI_VALUES))
        Next
    End Sub

    Public Sub SetRefreshable(ByVal Refreshable As Boolean)
        _Parent.Refreshable = Refreshable
    End Sub

    Public Sub Serialise(ByRef xml As System.Text.StringBuilder, ByVal SDI As SDI_VALUES)
        ' Single quotes in the name become backticks so that they cannot end the attribute; V and
        ' DV are this SDI slot's decoded value and text.
        xml.AppendFormat("<DI Name='{0}' V='{1}' DV='{2}'", Name.Replace("'", "`"), _Value(SDI).Value(0), _Value(SDI).DisplayValue(0))
        ' Units are escaped for XML because they go inside an attribute.
        If Me.Units <> "" Then xml.AppendFormat(" U='{0}'", System.Security.SecurityElement.Escape(Units))
        xml.Append("/>")
    End Sub

    Public Sub Reset()
        Dim sdi As Integer

        ' Covers all five SDI slots created in the constructor.
        For sdi = 0 To 4
            With _Value(sdi)
                ._DisplayValue = ""
                ._Value = 0
                ._Raw = -1
            End With
        Next
    End Sub

    Public Sub Delete()
        ' Removes by current index through the collection, dropping both the ID and the Hashtable
        ' entry.
        _Parent.DataItems.Remove(Me)
    End Sub

    '-----------------------------------------------------------------
    ' NAME: Move
    ' AIM: Moves Data Item Up or Down
    '-----------------------------------------------------------------    
    Public Sub Move(ByVal Direction As MOVE_DIRECTION)
        ' Moves only the ID within the order list; the Hashtable entry stays as it is. Example:
        ' order a,b,c,d with b at 1 and DOWN removes b to give a,c,d, then inserts at 2 to give
        ' a,c,b,d.
        Dim Position As Integer = Me.Number

        ' Position was already read through _Parent above, so that lookup runs before this check.
        If Not _Parent Is Nothing Then
            With Me._Parent.DataItems
                Select Case Direction
                    Case MOVE_DIRECTION.UP
                        If Position <> 0 Then
                            ._ArrayList.RemoveAt(Position)
                            ._ArrayList.Insert(Position - 1, _ID)
                        End If

                    Case MOVE_DIRECTION.DOWN
                        If Position <> _Parent.DataItems.Count - 1 Then
                            ._ArrayList.RemoveAt(Position)
                            ._ArrayList.Insert(Position + 1, _ID)
                        End If

                    Case MOVE_DIRECTION.TOP
                        If Position <> 0 Then
                            ._ArrayList.RemoveAt(Position)
                            ._ArrayList.Insert(0, _ID)
                        End If

                    Case MOVE_DIRECTION.BOTTOM
                        If Position <> _Parent.DataItems.Count - 1 Then
                            ._ArrayList.RemoveAt(Position)
                            ' After RemoveAt, Count is one less, so inserting at Count puts the ID
                            ' last.
                            ._ArrayList.Insert(.Count, _ID)
                        End If
                End Select
            End With
        End If
    End Sub

    ''' <summary>
    ''' Copies every setting from Source but keeps this item's own ID and parent.
    ''' </summary>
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

            Try
                ' Copied triggers are added after any triggers this item already has; if a copy
                ' throws, the loop stops silently and the triggers added so far stay.
                Me._TriggersEnabled = Source.TriggersEnabled
                For Each trg As DorbeRen.Data.Trigger In Source.Triggers
                    ' Each copy is a new Trigger bound to this item rather than a shared
                    ' reference.
                    Me._Triggers.Add(New DorbeRen.Data.Trigger(Me, trg.Comparitor, trg.ComparitorValue, trg.Text))
                Next
            Catch ex As Exception
            End Try
        End With
    End Sub

#End Region

#Region "LOAD/SAVE XML"

    Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
        Dim Pos As Integer

        ' Items without a name are never written, so they are lost on a save and reload.
        With xmlwr
            If Name <> "" Then
                .WriteStartElement("dataitem")
                ' Attribute values given as numbers are turned into strings by implicit
                ' conversion.
                .WriteAttributeString("type", CType(ConversionType, Integer))
                .WriteAttributeString("name", Name)
                .WriteElementString("msb", MSBPos)
                .WriteElementString("length", Length)
                ' Only False is written; when LoadXML finds no visible element it leaves Visible
                ' as it already is.
                If Not Visible Then .WriteElementString("visible", CStr(Visible))

                ' Only the elements that this conversion type uses are written; the Case Else
                ' branch writes every numeric setting, including the sign position.
                Select Case ConversionType
                    Case CONVERSION_TYPE.CV_DISCRETE, CONVERSION_TYPE.CV_ENUM
                        If EnumText <> "" Then .WriteElementString("enumtext", EnumText)
                    Case CONVERSION_TYPE.CV_UNSIGNED_BIN, CONVERSION_TYPE.CV_BCD_NO_SIGN
                        If MSBWeight <> 0 Then .WriteElementString("msbweight", MSBWeight.ToString)
                        .WriteElementString("precision", Precision)
                        If Units <> "" Then .WriteElementString("units", Units)

                    Case CONVERSION_TYPE.CV_BCD_SSM_SIGN
                        .WriteElementString("precision", Precision)
                        If Units <> "" Then .WriteElementString("units", Units)
                        If PositivePrefix <> "" Then .WriteElementString("positiveprefix", PositivePrefix)
                        If NegativePrefix <> "" Then .WriteElementString("negativeprefix", NegativePrefix)

                    Case CONVERSION_TYPE.CV_HEX, CONVERSION_TYPE.CV_LAT, CONVERSION_TYPE.CV_LONG, _
                    CONVERSION_TYPE.CV_BIT18_0_05, CONVERSION_TYPE.CV_BIT14_0_5, CONVERSION_TYPE.CV_PLUS100, _
                    CONVERSION_TYPE.CV_DATE_FLT_LEG, CONVERSION_TYPE.CV_BCD_TIME, CONVERSION_TYPE.CV_BIN_TIME, _
                    CONVERSION_TYPE.CV_DATE, CONVERSION_TYPE.CV_DECIMAL, CONVERSION_TYPE.CV_BINARY
                        'No specific elements

                    Case Else
                        If SignPos <> 0 Then .WriteElementString("sign", SignPos.ToString)
                        If MSBWeight <> 0 Then .WriteElementString("msbweight", MSBWeight.ToString)
                        .WriteElementString("precision", Precision)
                        If Units <> "" Then .WriteElementString("units", Units)
                        If PositivePrefix <> "" Then .WriteElementString("positiveprefix", PositivePrefix)
                        If NegativePrefix <> "" Then .WriteElementString("negativeprefix", NegativePrefix)
                End Select
                If Comment <> "" Then .WriteElementString("comment", Comment)

                ' The block is written when there are triggers or when triggers are enabled with
                ' none defined, so that the enabled flag survives a reload.
                If _Triggers.Count > 0 Or _TriggersEnabled Then
                    .WriteStartElement("triggers")
                    .WriteAttributeString("enabled", CType(_TriggersEnabled, String))
                    For Pos = 0 To _Triggers.Count - 1
                        .WriteStartElement("trigger")
                        .WriteAttributeString("comparitor", _Triggers(Pos).Comparitor)
                        .WriteAttributeString("comparitorvalue", _Triggers(Pos).ComparitorValue)
                        .WriteAttributeString("text", _Triggers(Pos).Text)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                End If
                .WriteEndElement()
            End If
        End With
    End Sub

    Friend Overrides Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
        With xmlrd
            ' The name and type attributes are read while the reader still sits on the dataitem
            ' start tag.
            Name = .GetAttribute("name")
            ConversionType = CType(CInt(.GetAttribute("type")), CONVERSION_TYPE)

            ' A self-closing dataitem has no children, so only the attributes are loaded.
            If Not .IsEmptyElement And .IsStartElement() Then
                .Read()
                ' Reads children until the reader reaches the closing dataitem tag; elements it
                ' does not know are passed over by the Read at the end of the loop.
                While .LocalName <> "dataitem"
                    Select Case .LocalName
                        Case "msb"
                            ' ReadString leaves the reader on the child's end tag, and the Read
                            ' below moves past it.
                            MSBPos = CInt(.ReadString)
                        Case "sign"
                            SignPos = CInt(.ReadString)
                        Case "length"
                            Length = CInt(.ReadString)
                        Case "msbweight"
                            MSBWeight = CDbl(.ReadString)
                        Case "precision"
                            Precision = CInt(.ReadString)
                        Case "units"
                            Units = .ReadString
                        Case "visible"
                            Visible = CType(.ReadString, Boolean)
                        Case "positiveprefix"
                            PositivePrefix = .ReadString
                        Case "negativeprefix"
                            NegativePrefix = .ReadString
                        Case "enumtext"
                            EnumText = .ReadString
                        Case "comment"
                            Comment = .ReadString
                        Case "triggers"
                            ' The triggers end tag has the same local name, and the IsStartElement
                            ' check keeps it from being read as a start.
                            If .IsStartElement() And Not .GetAttribute("enabled") Is Nothing Then
                                _TriggersEnabled = CType(.GetAttribute("enabled"), Boolean)
                            End If
                        Case "trigger"
                            ' Each trigger is stored as attributes, with the comparitor written as
                            ' a number and cast back to the FORMAT_COMPARITOR enum.
                            _Triggers.Add(New DorbeRen.Data.Trigger(Me, CType(CType(.GetAttribute("comparitor"), Byte), DorbeRen.Data.Trigger.FORMAT_COMPARITOR), CDbl(.GetAttribute("comparitorvalue")), .GetAttribute("text")))
                    End Select
                    .Read()
                End While
            End If
        End With
    End Sub
#End Region

End Class
End Namespace
