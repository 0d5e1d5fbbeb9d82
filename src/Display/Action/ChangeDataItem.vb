' Action that targets one bus data item, optionally with a set, plus a tag and a value string, and
' persists them as XML. ResolveActionParameters parses the stored pipe-delimited action text into
' live objects on the page group's hardware. CheckValidity later confirms those objects are still
' held by their parent collections, and SaveXML writes the four parameters back out. A failure
' after the error trap is set disables the action instead of raising an error.
Option Explicit On
Option Strict On

Imports DorbeRen.DEVICE

Namespace Display.Action


    Public Class ChangeDataItem

        Inherits Base


#Region " Interface "

        Public Sub New(ByRef PageItem As DorbeRen.Display.PageItem.Base)

            _PageItem = PageItem
            _Type = ACTION_TYPE.CHANGE_DATAITEM
            _Enabled = True

        End Sub

        ''' <summary>
        ''' Confirms that the data item, and the set when present, are still members of the
        ''' collections that own them. A missing membership, a null data item or any runtime error
        ''' clears both references and disables the action.
        ''' </summary>
        Public Overrides Sub CheckValidity()

            Dim DataItem1 As A429.DataItem
            Dim DataItem7 As A717.DataItem
            Dim DataItem2 As M1553.DataItem
            Dim Set1 As A429.Set
            Dim Set2 As A717.Set
            Dim Set3 As M1553.BusController.Set
            Dim Set4 As M1553.RTEmulator.Set

            On Error GoTo ERR_TRAP

            ' Cases are tested in order. TypeOf is False for Nothing, so a null item reaches the
            ' last case. A data item of any other type matches no case and passes unchecked.
            Select Case True

                Case TypeOf _DataItem Is A429.DataItem
                    DataItem1 = DirectCast(_DataItem, A429.DataItem)
                    If DataItem1.Label.DataItems.IndexOf(DataItem1) <> -1 Then
                        _DataItem = DataItem1
                    Else
                        GoTo ERR_TRAP
                    End If

                Case TypeOf _DataItem Is A717.DataItem
                    DataItem7 = DirectCast(_DataItem, A717.DataItem)
                    If DataItem7.Word.DataItems.IndexOf(DataItem7) <> -1 Then
                        _DataItem = DataItem7
                    Else
                        GoTo ERR_TRAP
                    End If

                Case TypeOf _DataItem Is M1553.DataItem
                    DataItem2 = DirectCast(_DataItem, M1553.DataItem)
                    If DataItem2.Message.DataItems.IndexOf(DataItem2) <> -1 Then
                        _DataItem = DataItem2
                    Else
                        GoTo ERR_TRAP
                    End If

                Case _DataItem Is Nothing
                    GoTo ERR_TRAP

            End Select

            ' The set is optional: Nothing skips this block and leaves the action enabled.
            If Not _Set Is Nothing Then

                Select Case True

                    Case TypeOf _Set Is A429.Set
                        Set1 = DirectCast(_Set, A429.Set)
                        If Set1.Channel.Sets.IndexOf(Set1) <> -1 Then
                            _Set = Set1
                        Else
                            GoTo ERR_TRAP
                        End If

                    Case TypeOf _Set Is A717.Set
                        Set2 = DirectCast(_Set, A717.Set)
                        If Set2.Channel.Sets.IndexOf(Set2) <> -1 Then
                            _Set = Set2
                        Else
                            GoTo ERR_TRAP
                        End If

                    Case TypeOf _Set Is M1553.BusController.Set
                        Set3 = DirectCast(_Set, M1553.BusController.Set)
                        If Set3.Channel.BusController.Sets.IndexOf(Set3) <> -1 Then
                            _Set = Set3
                        Else
                            GoTo ERR_TRAP
                        End If

                    Case TypeOf _Set Is M1553.RTEmulator.Set
                        Set4 = DirectCast(_Set, M1553.RTEmulator.Set)
                        If Set4.RT.EmulationSets.IndexOf(Set4) <> -1 Then
                            _Set = Set4
                        Else
                            GoTo ERR_TRAP
                        End If

                End Select

            End If

            Exit Sub

' Reached either by GoTo from a failed membership check or by On Error from any runtime error.
ERR_TRAP:
            _DataItem = Nothing
            _Set = Nothing
            _Enabled = False

        End Sub

        ''' <summary>
        ''' Copies references, so the copy shares the same data item and set objects as the source.
        ''' The owning page item and the action type stay as this instance's constructor set them.
        ''' DirectCast throws if Source is not a ChangeDataItem.
        ''' </summary>
        Public Overrides Sub Copy(ByVal Source As DorbeRen.Display.Action.Base)

            With DirectCast(Source, ChangeDataItem)
                _Enabled = .Enabled
                _XMLAction = ._XMLAction
                _DataItem = .DataItem
                _Set = .[Set]
                _Tag = .Tag
                _Value = .Value
            End With

        End Sub

        Public Overrides Function ToString() As String

            If _DataItem Is Nothing Then
                Return "Change Data Item: Not Specified"
            End If

            Return "Change " & _DataItem.BusType.ToString & " Data Item: " & _DataItem.Name & " (" & _Value & ")"

        End Function

        Friend Overrides Sub ResolveActionParameters()

            Dim HW As HW

            ' Read before the error trap is set, so a failure reaching the hardware here
            ' propagates to the caller instead of disabling the action.
            HW = _PageItem.Page.PageGroup.HW

            On Error GoTo ERR_TRAP

            ' Cleared first so that an early failure leaves no stale references from a previous
            ' resolution.
            _DataItem = Nothing
            _Set = Nothing
            _Value = ""

            Dim BusType As String
            Dim str As String
            Dim StrArray() As String
            Dim SubArray() As String

            str = _XMLAction
            ' Field 0 is not read. Fields 1 to 4 hold the data item path, the optional set path,
            ' the tag and the value. A missing field or a non-numeric index raises an error that
            ' disables the action and keeps whatever was resolved before it.
            StrArray = str.Split("|"c)

            str = Trim(StrArray(1))
            SubArray = str.Split(","c)
            BusType = SubArray(0)

            ' Path elements are comma-separated, and the first one picks the bus. For A429 the
            ' second element selects receive (0) or transmit (anything else), followed by the
            ' channel, an entry in that channel and the data item. For example, "1,0,2,5,3"
            ' resolves to HW.A429_RxChannels(2)(5).DataItems(3).
            If BusType = "1" Then

                If CInt(SubArray(1)) = 0 Then
                    _DataItem = HW.A429_RxChannels(CInt(SubArray(2)))(CInt(SubArray(3))).DataItems(CInt(SubArray(4)))
                Else
                    _DataItem = HW.A429_TxChannels(CInt(SubArray(2)))(CInt(SubArray(3))).DataItems(CInt(SubArray(4)))
                End If

            ElseIf BusType = "2" Then

                ' For A717 the fourth element is cast to a subframe type and, together with the
                ' fifth, picks a word. For example, "2,1,0,3,4,1" resolves to
                ' A717_TxChannels(0).Words(subframe 3, 4).DataItems(1).
                If CInt(SubArray(1)) = 0 Then
                    _DataItem = HW.A717_RxChannels(CInt(SubArray(2))).Words(CType(CInt(SubArray(3)), A717.SUBFRAME_TYPE), CInt(SubArray(4))).DataItems(CInt(SubArray(5)))
                Else
                    _DataItem = HW.A717_TxChannels(CInt(SubArray(2))).Words(CType(CInt(SubArray(3)), A717.SUBFRAME_TYPE), CInt(SubArray(4))).DataItems(CInt(SubArray(5)))
                End If

            ElseIf BusType = "0" Then

                ' For M1553 the fourth element picks the message kind: 0 uses the default indexer,
                ' 1 uses TxMessages and 2 uses ModeMessages keyed by mode code. Any other value,
                ' or an unknown bus type, leaves the data item Nothing without an error, and
                ' CheckValidity then treats it as invalid.
                Select Case CInt(SubArray(3))
                    Case 0
                        _DataItem = HW.M1553_Channels(CInt(SubArray(1)))(CInt(SubArray(2)))(CInt(SubArray(4)))(CInt(SubArray(5)))
                    Case 1
                        _DataItem = HW.M1553_Channels(CInt(SubArray(1)))(CInt(SubArray(2))).TxMessages(CInt(SubArray(4)))(CInt(SubArray(5)))
                    Case 2
                        _DataItem = HW.M1553_Channels(CInt(SubArray(1)))(CInt(SubArray(2))).ModeMessages(CType(CInt(SubArray(4)), M1553.MODE_CODES))(CInt(SubArray(5)))
                End Select

            End If

            str = Trim(StrArray(2))
            ' An empty set field leaves _Set as Nothing.
            If str <> "" Then
                SubArray = str.Split(","c)
                BusType = SubArray(0)

                If BusType = "1" Then
                    _Set = HW.A429_TxChannels(CInt(SubArray(1))).Sets(CInt(SubArray(2)))
                ElseIf BusType = "2" Then
                    _Set = HW.A717_TxChannels(CInt(SubArray(1))).Sets(CInt(SubArray(2)))
                ElseIf BusType = "0" Then
                    ' An M1553 set path with three elements is a bus controller set indexed by the
                    ' third element. A longer path goes through the channel's second-level indexer
                    ' to an emulation set.
                    If SubArray.Length = 3 Then
                        _Set = HW.M1553_Channels(CInt(SubArray(1))).BusController(CInt(SubArray(2)))
                    Else
                        _Set = HW.M1553_Channels(CInt(SubArray(1)))(CInt(SubArray(2))).EmulationSets(CInt(SubArray(3)))
                    End If
                End If
            End If


            ' Fields 3 and 4 are taken as trimmed text with no further checking.
            str = Trim(StrArray(3))
            _Tag = str

            str = Trim(StrArray(4))
            _Value = str

            Exit Sub

ERR_TRAP:
            _Enabled = False

        End Sub

        ''' <summary>
        ''' Writes an action element with the type as its integer value, then four parameter
        ''' elements in the same order that ResolveActionParameters reads fields 1 to 4. A missing
        ''' data item or set still writes an empty element, so the later parameters keep their
        ''' positions.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

            With xmlwr

                .WriteStartElement("action")

                'Changed to write "type" as an Int.
                .WriteAttributeString("type", CStr(_Type))

                .WriteStartElement("parameter")
                If Not _DataItem Is Nothing Then
                    .WriteString(_DataItem.XMLRepresentation)
                End If
                .WriteEndElement()

                .WriteStartElement("parameter")
                If Not _Set Is Nothing Then
                    .WriteString(_Set.XMLRepresentation)
                End If
                .WriteEndElement()

                .WriteStartElement("parameter")
                .WriteString(_Tag)
                .WriteEndElement()

                .WriteStartElement("parameter")
                .WriteString(_Value)
                .WriteEndElement()

                .WriteEndElement()

            End With

        End Sub

#End Region


#Region " Properties "

        Public Property DataItem() As Data.BaseDataItem
            Get
                Return _DataItem
            End Get
            Set(ByVal Value As Data.BaseDataItem)
                _DataItem = Value
            End Set
        End Property

        Public Property [Set]() As ISet
            Get
                Return _Set
            End Get
            Set(ByVal Value As ISet)
                _Set = Value
            End Set
        End Property

        Public Property Tag() As String
            Get
                Return _Tag
            End Get
            Set(ByVal Value As String)
                _Tag = Value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return _Value
            End Get
            Set(ByVal Value As String)
                _Value = Value
            End Set
        End Property

#End Region


#Region " Member Variables "

        Private _DataItem As Data.BaseDataItem
        Private _Set As ISet
        Private _Tag As String
        Private _Value As String

#End Region

    End Class


End Namespace
