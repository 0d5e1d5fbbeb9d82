' Defines two actions that a button can carry. One switches logging on or off and the other jumps
' to a page. Both are built on the shared action base, which holds the owning page item, a type
' code, an enabled flag and the raw XML text. An action is constructed with its page item, and
' ResolveActionParameters then turns the stored text into a Boolean or a Page reference.
' CheckValidity, ToString and SaveXML work from that resolved value. Failures inside the
' error-handled regions disable the action instead of raising.
Namespace Display.Action

    Public Class SetLogging
        Inherits Base
        'Fields
        Private _Start As Boolean = True
        'Accessors
        Public Property Start() As Boolean
            Get
                Return _Start
            End Get
            Set(ByVal Value As Boolean)
                _Start = Value
            End Set
        End Property
        'Constructor
        Public Sub New(ByRef PageItem As Display.PageItem.Base)
            _PageItem = PageItem
            _Type = ACTION_TYPE.SET_LOGGING
            _Enabled = True
        End Sub
        'Methods
        Public Overrides Sub CheckValidity()
            On Error GoTo InActionError
            Exit Sub
InActionError:
            _Enabled = False
        End Sub
        ''' <summary>
        ''' Casts the source to SetLogging, so passing another action type raises an invalid cast.
        ''' The raw XML text is copied as well, so a later resolve gives the same result as on the
        ''' source.
        ''' </summary>
        Public Overrides Sub Copy(ByVal Source As Base)
            Dim NewSource As SetLogging
            NewSource = CType(Source, SetLogging)
            _Enabled = NewSource.Enabled
            _XMLAction = NewSource._XMLAction
            _Start = NewSource.Start
        End Sub
        Public Overrides Function ToString() As String
            If _Start Then
                Return "Start Logging"
            Else
                Return "Stop Logging"
            End If
        End Function
        Friend Overrides Sub ResolveActionParameters()
            Dim oHW As HW
            ' This lookup comes before On Error, so a broken page item, page, page group or HW
            ' chain raises to the caller instead of disabling the action.
            oHW = _PageItem.Page.PageGroup.HW
            On Error GoTo InActionError
            ' Reset first, so any failure below leaves logging off and the handler disables the
            ' action. Example: "x| True" splits into s(1) = " True", which is trimmed and
            ' converted by CBool to True. Text with no '|' has no s(1) and jumps to the handler.
            _Start = False
            Dim s() As String = _XMLAction.Split(CChar("|"))
            Dim Param As String = Trim(s(1))
            _Start = CBool(Param)
            Exit Sub
InActionError:
            _Enabled = False
        End Sub

        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
            With xmlwr
                .WriteStartElement("action")
                .WriteAttributeString("type", CStr(_Type))
                .WriteStartElement("parameter")
                ' CStr of a Boolean writes True or False as the parameter text.
                .WriteString(CStr(_Start))
                .WriteEndElement()
                .WriteEndElement()
            End With
        End Sub
    End Class

    Public Class GotoPage
        Inherits Base
        'Fields
        Private _Page As Display.Page
        'Accessors
        Public Property Page() As Display.Page
            Get
                Return _Page
            End Get
            Set(ByVal Value As Display.Page)
                _Page = Value
            End Set
        End Property
        'Constructor
        Public Sub New(ByRef PageItem As Display.PageItem.Base)
            _PageItem = PageItem
            _Type = ACTION_TYPE.GOTO_PAGE
            _Enabled = True
        End Sub
        'Methods
        Public Overrides Sub CheckValidity()
            On Error GoTo InActionError
            ' If _Page is Nothing, IndexOf raises and lands in the handler. If the page is no
            ' longer in its group, the If falls through into the same lines. Both cases clear the
            ' page and disable the action.
            If Not _Page.PageGroup.Pages.IndexOf(_Page) = -1 Then Exit Sub
InActionError:
            _Page = Nothing
            _Enabled = False
        End Sub
        Public Overrides Sub Copy(ByVal Source As Base)
            Dim NewSource As GotoPage
            NewSource = CType(Source, GotoPage)
            _Enabled = NewSource.Enabled
            _XMLAction = NewSource._XMLAction
            _Page = NewSource.Page
        End Sub
        Public Overrides Function ToString() As String
            If _Page Is Nothing Then
                Return "Goto Page: Not Found"
            Else
                Return "Goto Page: " & _Page.Name
            End If
        End Function
        Friend Overrides Sub ResolveActionParameters()
            Dim oHW As HW
            oHW = _PageItem.Page.PageGroup.HW
            On Error GoTo InActionError
            ' Cleared first so a failed lookup leaves no page. Example: "x|2,5" selects page 5 of
            ' page group 2 in the package. A missing comma, a non-numeric part or an out-of-range
            ' index jumps to the handler.
            _Page = Nothing
            Dim s() As String = _XMLAction.Split(CChar("|"))
            Dim Param As String = Trim(s(1))
            Dim playerID() As String = Param.Split(CChar(","))
            _Page = oHW.Package.PageGroups(CInt(playerID(0))).Pages(CInt(playerID(1)))
            Exit Sub
InActionError:
            _Enabled = False
        End Sub

        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
            With xmlwr
                .WriteStartElement("action")
                .WriteAttributeString("type", CStr(_Type))
                .WriteStartElement("parameter")
                ' The parameter element is written empty when no page is resolved.
                If Not _Page Is Nothing Then .WriteString(_Page.XMLRepresentation)
                .WriteEndElement()
                .WriteEndElement()
            End With
        End Sub
    End Class

End Namespace
