' Holds the actions attached to a page item and an older action class that keeps its arguments in
' a loose object array and saves them to and loads them from XML. ActionCollection builds each
' action from an ACTION_TYPE, binds it to the owning page item, and exposes it by index and
' through a nested enumerator. OLdAction collects parameters through AddParameter; SaveXML writes
' each one as a typed "parameter" element, storing objects as comma-separated reference numbers.
' LoadXML reads those elements back, and GetParameterObject resolves object references through the
' page, page group, hardware and package reachable from the page item, so that chain must already
' be in place before loading.
Namespace Display

#Region "Action Collection"
    Public Class ActionCollection
        Implements IEnumerable

        ''' <summary>
        ''' Owning page item, handed to every action that Add creates.
        ''' </summary>
        Private _PageItem As PageItem.Base
        Private _ArrayList As New ArrayList

        ''' <summary>
        ''' An index outside the list is caught and gives Nothing instead of an exception; the
        ''' enumerator's Current relies on this.
        ''' </summary>
        Default Public ReadOnly Property Action(ByVal Index As Integer) As Action.Base
            Get
                Try
                    Return CType(_ArrayList.Item(Index), Action.Base)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return (_ArrayList.Count)
            End Get
        End Property

        Public Sub New(ByRef PageItem As PageItem.Base)
            _PageItem = PageItem
        End Sub

        Public Sub CheckValidity()

            Dim _Action As Action.Base
            For Each _Action In _ArrayList
                _Action.CheckValidity()
            Next

        End Sub

        ''' <summary>
        ''' The enumerator keeps the collection rather than the list, so it reads the live Count and
        ''' items on every step.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New ActionEnumerator(Me)
        End Function

        Public Sub Clear()
            ' Replaces the list instead of emptying it, so enumerators created earlier see the
            ' new, empty list.
            _ArrayList = New ArrayList
        End Sub

        ''' <summary>
        ''' Creates the action for the given type with this collection's page item, appends it, and
        ''' returns it so the caller can fill in its settings.
        ''' </summary>
        Public Function Add(ByVal Type As ACTION_TYPE) As Action.Base
            Dim NewAction As Action.Base
            Select Case Type
                Case ACTION_TYPE.CHANGE_SET
                    NewAction = New Action.ChangeSet(_PageItem)
                Case ACTION_TYPE.GOTO_PAGE
                    NewAction = New Action.GotoPage(_PageItem)
                Case ACTION_TYPE.EXECUTE
                    NewAction = New Action.Execute(_PageItem)
                Case ACTION_TYPE.CHANGE_PAGEITEM
                    NewAction = New Action.ChangePageItem(_PageItem)
                Case ACTION_TYPE.SET_LOGGING
                    NewAction = New Action.SetLogging(_PageItem)
                Case ACTION_TYPE.CHANGE_DATAITEM
                    NewAction = New Action.ChangeDataItem(_PageItem)
                Case Else

            End Select
            _ArrayList.Add(NewAction)
            Return NewAction
        End Function

        Public Sub Remove(ByRef Action As Action.Base)
            _ArrayList.Remove(Action)
        End Sub

        Public Sub Remove(ByVal Index As Integer)
            _ArrayList.RemoveAt(Index)
        End Sub

        Public Function IndexOf(ByRef ac As Action.Base) As Integer
            Return _ArrayList.IndexOf(ac)
        End Function

        Protected Class ActionEnumerator
            Implements System.Collections.IEnumerator

            ''' <summary>
            ''' Starts at -1 so the first MoveNext lands on index 0.
            ''' </summary>
            Private _Pos As Integer
            Private _Actions As ActionCollection

            Public Sub New(ByVal Actions As ActionCollection)
                _Pos = -1
                _Actions = Actions
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Count is read on every call; with 2 actions, positions 0 and 1 return True and
                ' the third call returns False, leaving the position at 1.
                If _Pos < _Actions.Count - 1 Then
                    _Pos = _Pos + 1
                    Return (True)
                Else
                    Return (False)
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Pos = -1
            End Sub

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return (_Actions.Action(_Pos))
                End Get
            End Property

        End Class

    End Class
#End Region

#Region "Old Action Class"
    Public Class OLdAction

        Private Enum PARAMETER_TYPE
            [STRING] = 0
            NUMBER = 1
            [BOOLEAN] = 2
            [OBJECT] = 3
        End Enum

        Private _PageItem As PageItem.Base

        Private _Type As ACTION_TYPE
        Property Type() As ACTION_TYPE
            Get
                Return _Type
            End Get
            Set(ByVal Value As ACTION_TYPE)
                _Type = Value
            End Set
        End Property

        'Parameters
        Private _Parameters() As Object
        ''' <summary>
        ''' Index must lie within the array made by AddParameter; an empty or cleared array has no
        ''' valid index.
        ''' </summary>
        Property Parameters(ByVal Index As Integer) As Object
            Get
                Return (_Parameters(Index))
            End Get
            Set(ByVal Value As Object)
                _Parameters(Index) = Value
            End Set
        End Property
        Public ReadOnly Property Parameters() As Object()
            Get
                Return (_Parameters)
            End Get
        End Property

#Region "Constructor"
        Public Sub New(ByRef PageItem As PageItem.Base, ByVal Type As ACTION_TYPE)
            _PageItem = PageItem
            _Type = Type
        End Sub
#End Region

#Region "Add Parameter"
        ''' <summary>
        ''' Grows the array by one and writes the new last slot: with no array, ReDim (0) gives
        ''' length 1 and slot 0; with length 1, ReDim (1) gives length 2 and slot 1.
        ''' </summary>
        Public Sub AddParameter(ByRef Obj As Object)
            If _Parameters Is Nothing Then
                ReDim Preserve _Parameters(0)
            Else
                ReDim Preserve _Parameters(_Parameters.Length)
            End If
            _Parameters(_Parameters.Length - 1) = Obj
        End Sub
#End Region

#Region "Clear Parameters"
        Public Sub ClearParameters()
            _Parameters = Nothing
        End Sub
#End Region

#Region "Delete"
        Public Sub Delete()
            Dim Btn As PageItem.Button
            Btn = CType(_PageItem, PageItem.Button)
        End Sub
#End Region

#Region "To String"
        Public Overrides Function ToString() As String
            ' Any failure, such as no parameters, a missing index or a late-bound member the
            ' object lacks, jumps to Out and appends "(Invalid Parameters)" to the label already
            ' chosen.
            On Error GoTo Out
            Dim Str As String
            Select Case _Type
                Case ACTION_TYPE.CHANGE_SET
                    Str = "Change Set"
                    ' The late-bound .RT and .Channel calls depend on the concrete set type; an RT
                    ' emulator set is shown by its RT, and other sets by their channel.
                    If TypeOf _Parameters(0) Is M1553.RTEmulator.Set Then
                        Return (Str & " (" & _Parameters(0).RT.ToString & ">" & _Parameters(0).ToString & ")")
                    Else
                        Return (Str & " (" & _Parameters(0).Channel.ToString & ">" & _Parameters(0).ToString & ")")
                    End If
                Case ACTION_TYPE.GOTO_PAGE
                    Str = "Goto Page"
                    Return (Str & " (" & _Parameters(0).ToString & ")")
                Case ACTION_TYPE.EXECUTE
                    Str = "Execute"
                    Return (Str & " (" & _Parameters(0).ToString & ")")
                Case ACTION_TYPE.CHANGE_PAGEITEM
                    ' Parameter 1 set to 0 means show; any other value means hide.
                    If _Parameters(1) = 0 Then
                        Str = "Show Page Item"
                        Return (Str & " (" & _Parameters(0).ToString & ")")
                    Else
                        Str = "Hide Page Item"
                        Return (Str & " (" & _Parameters(0).ToString & ")")
                    End If

                Case ACTION_TYPE.SET_LOGGING
                    ' Parameter 0 set to 0 means start logging; any other value means stop.
                    If _Parameters(0) = 0 Then
                        Str = "Start Logging"
                    Else
                        Str = "Stop Logging"
                    End If
                    Return Str
                Case ACTION_TYPE.CHANGE_DATAITEM

            End Select
            Exit Function
Out:        Return Str & " (Invalid Parameters)"
        End Function
#End Region

#Region "XML"

        Friend Sub SaveXML(ByRef xmlwr As Xml.XmlTextWriter)
            Dim bc As New System.Drawing.ColorConverter
            Dim fc As New System.Drawing.FontConverter
            With xmlwr
                .WriteStartElement("action")
                ' The action type is written as its numeric enum value, and LoadXML reads it back
                ' with CInt.
                .WriteAttributeString("type", _Type)

                If Not _Parameters Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _Parameters.Length - 1
                        GetParameterXML(xmlwr, _Parameters(i))
                    Next
                End If

                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Expects the reader to be on the action's start element. Parameters are appended to any
        ''' that are already held, in document order.
        ''' </summary>
        Friend Sub LoadXML(ByRef xmlrd As Xml.XmlTextReader)
            Dim P As Object
            With xmlrd
                ' The type is set first because GetParameterObject chooses its lookup by _Type.
                _Type = CInt(.GetAttribute("type"))
                If Not .IsEmptyElement And .IsStartElement Then
                    .Read()
                    ' Reads node by node until it reaches the closing "action" element, handling
                    ' only "parameter" elements.
                    While .LocalName <> "action"
                        Dim strElementName As String = .LocalName
                        Select Case strElementName
                            Case "parameter"
                                Select Case .GetAttribute("type")
                                    ' The type attribute is compared with the enum's number as
                                    ' text, for example "1" for NUMBER.
                                    Case CStr(PARAMETER_TYPE.STRING)
                                        AddParameter(xmlrd.ReadString)
                                    Case CStr(PARAMETER_TYPE.NUMBER)
                                        ' Numbers always come back as Integer, even when they were
                                        ' saved from a Long.
                                        AddParameter(CInt(xmlrd.ReadString))
                                    Case CStr(PARAMETER_TYPE.BOOLEAN)
                                        AddParameter(CBool(xmlrd.ReadString))
                                    Case CStr(PARAMETER_TYPE.OBJECT)
                                        AddParameter(GetParameterObject(xmlrd.ReadString))
                                End Select
                        End Select
                        .Read()
                    End While
                End If
            End With
        End Sub

        ''' <summary>
        ''' A Nothing parameter writes no element. A type not listed below writes a "parameter"
        ''' element with no type attribute, which LoadXML adds nothing for.
        ''' </summary>
        Private Sub GetParameterXML(ByRef xmlwr As Xml.XmlTextWriter, ByVal p As Object)
            If p Is Nothing Then Exit Sub
            xmlwr.WriteStartElement("parameter")
            Select Case True
                Case TypeOf p Is String
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.STRING)
                    xmlwr.WriteString(p)
                Case TypeOf p Is Long Or TypeOf p Is Integer
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.NUMBER)
                    xmlwr.WriteString(p)
                Case TypeOf p Is Boolean
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.BOOLEAN)
                    xmlwr.WriteString(CStr(CBool(p)))
                Case TypeOf p Is A429.Set
                    Dim Set429 As A429.Set
                    Set429 = CType(p, A429.Set)
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.OBJECT)
                    ' Object references start with a bus prefix: 1 for A429, 2 for A717 and 0 for
                    ' 1553. A429 set 5 on channel 3 is written as "1,3,5".
                    xmlwr.WriteString("1," & Set429.Channel.Number & "," & Set429.Number)
                Case TypeOf p Is A717.Set
                    Dim Set717 As A717.Set
                    Set717 = CType(p, A717.Set)
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.OBJECT)
                    xmlwr.WriteString("2," & Set717.Channel.Number & "," & Set717.Number)
                Case TypeOf p Is M1553.BusController.Set
                    Dim SetBC As M1553.BusController.Set
                    SetBC = CType(p, M1553.BusController.Set)
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.OBJECT)
                    xmlwr.WriteString("0," & SetBC.Channel.Number & "," & SetBC.Number)
                Case TypeOf p Is M1553.RTEmulator.Set
                    Dim SetRT As M1553.RTEmulator.Set
                    SetRT = CType(p, M1553.RTEmulator.Set)
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.OBJECT)
                    ' RT emulator sets write four fields (bus, channel, RT, set), so on load they
                    ' can be told apart from three-field bus controller sets by field count.
                    xmlwr.WriteString("0," & SetRT.RT.Channel.Number & "," & SetRT.RT.Number & "," & SetRT.Number)
                Case TypeOf p Is Display.Page
                    Dim Page As Display.Page
                    Page = CType(p, Display.Page)
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.OBJECT)
                    ' Pages are stored as "page group number,page number".
                    xmlwr.WriteString(Page.PageGroup.Number & "," & Page.Number)
                Case TypeOf p Is PageItem.Base
                    Dim pi As PageItem.Base
                    pi = CType(p, PageItem.Base)
                    xmlwr.WriteAttributeString("type", PARAMETER_TYPE.OBJECT)
                    ' Page items store only their number and are resolved inside the page of this
                    ' action's page item.
                    xmlwr.WriteString(pi.Number)
            End Select
            xmlwr.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Splits the saved reference on commas and looks it up according to the action type. Any
        ''' conversion or lookup error, or a type or bus that is not handled, ends at Err and gives
        ''' Nothing.
        ''' </summary>
        Private Function GetParameterObject(ByVal XMLStr As String) As Object
            Dim HW As HW
            HW = _PageItem.Page.PageGroup.HW
            On Error GoTo Err
            Dim XML() As String
            XML = XMLStr.Split(","c)
            Select Case _Type
                Case ACTION_TYPE.CHANGE_SET
                    ' The leading field is compared with the BUS_TYPE members to pick the channel
                    ' list.
                    Select Case XML(0)
                        Case BUS_TYPE.A429
                            Return HW.A429_TxChannels(CInt(XML(1))).Sets(CInt(XML(2)))
                        Case BUS_TYPE.A717
                            Return HW.A717_TxChannels(CInt(XML(1))).Sets(CInt(XML(2)))
                        Case BUS_TYPE.M1553
                            ' Three fields mean a bus controller set and four fields mean an RT
                            ' emulation set, matching what GetParameterXML writes.
                            If XML.Length = 3 Then
                                Return HW.M1553_Channels(CInt(XML(1))).BusController(CInt(XML(2)))
                            Else
                                Return HW.M1553_Channels(CInt(XML(1)))(CInt(XML(2))).EmulationSets(CInt(XML(3)))
                            End If
                    End Select
                Case ACTION_TYPE.GOTO_PAGE
                    Return HW.Package.PageGroups(CInt(XML(0))).Pages(CInt(XML(1)))
                Case ACTION_TYPE.CHANGE_PAGEITEM
                    Return (_PageItem.Page.PageItems(CInt(XML(0))))
            End Select
Err:        Return Nothing
        End Function

#End Region

    End Class
#End Region

End Namespace
