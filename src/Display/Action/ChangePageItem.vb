' Action that shows or hides another page item on the same page. ResolveActionParameters turns the
' stored pipe-delimited text into the target item and a show flag. CheckValidity confirms the
' target is still on its page, and SaveXML writes the target's number and the flag.
Option Explicit On
Option Strict On

Imports DorbeRen.DEVICE

Namespace Display.Action


    Public Class ChangePageItem

        Inherits Base


#Region " Interface "

        Public Sub New(ByRef PageItem As DorbeRen.Display.PageItem.Base)

            _PageItem = PageItem
            _Type = ACTION_TYPE.CHANGE_PAGEITEM
            _Enabled = True

        End Sub

        ''' <summary>
        ''' If the target is still in its page's item list, the method exits. Otherwise execution
        ''' falls through to the trap label, and a null target raises an error that lands there too;
        ''' the trap clears the target and disables the action.
        ''' </summary>
        Public Overrides Sub CheckValidity()

            On Error GoTo ERR_TRAP

            If _PageItemToChange.Page.PageItems.IndexOf(_PageItemToChange) <> -1 Then Exit Sub

ERR_TRAP:
            _PageItemToChange = Nothing
            _Enabled = False

        End Sub

        Public Overrides Sub Copy(ByVal Source As DorbeRen.Display.Action.Base)

            With DirectCast(Source, ChangePageItem)
                _Enabled = .Enabled
                _XMLAction = ._XMLAction
                ' The copy shares the source's target page item object. DirectCast throws if
                ' Source is not a ChangePageItem.
                _PageItemToChange = DirectCast(.PageItemToChange, PageItem.Base)
                _Show = .Show
            End With

        End Sub

        Public Overrides Function ToString() As String

            If _PageItemToChange Is Nothing Then
                Return "Change Page Item: Not Specified"
            End If

            If _Show Then
                Return "Show Page Item: " & _PageItemToChange.Name
            Else
                Return "Hide Page Item: " & _PageItemToChange.Name
            End If

        End Function

        Friend Overrides Sub ResolveActionParameters()

            Dim HW As HW

            HW = _PageItem.Page.PageGroup.HW

            On Error GoTo ERR_TRAP

            ' Defaults are restored first, so a failure before field 2 is parsed leaves the flag
            ' True.
            _PageItemToChange = Nothing
            _Show = True

            Dim str As String
            Dim StrArray() As String

            str = _XMLAction
            StrArray = str.Split("|"c)

            str = Trim(StrArray(1))
            ' Field 1 is an integer index into this action's own page's item list. Field 2 is
            ' parsed with CBool, so it accepts the "True" or "False" written by SaveXML, or a
            ' number.
            _PageItemToChange = _PageItem.Page.PageItems(CInt(str))

            str = Trim(StrArray(2))
            _Show = CBool(str)

            Exit Sub

ERR_TRAP:
            _Enabled = False

        End Sub

        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

            With xmlwr

                .WriteStartElement("action")

                'Changed to write "type" as an Int.
                .WriteAttributeString("type", CStr(_Type))

                .WriteStartElement("parameter")
                If Not _PageItemToChange Is Nothing Then
                    'Changed to write "Number" as an Int.
                    .WriteString(CStr(_PageItemToChange.Number))
                End If
                .WriteEndElement()

                .WriteStartElement("parameter")
                ' CStr writes the flag as True or False, which CBool reads back.
                .WriteString(CStr(_Show))
                .WriteEndElement()

                .WriteEndElement()

            End With

        End Sub

#End Region


#Region " Properties "


        ''' <summary>
        ''' Typed as Object, but the setter casts to a page item, so a value of any other type
        ''' throws.
        ''' </summary>
        Public Property PageItemToChange() As Object
            Get
                Return _PageItemToChange
            End Get
            Set(ByVal Value As Object)
                _PageItemToChange = DirectCast(Value, PageItem.Base)
            End Set
        End Property


        Public Property Show() As Boolean
            Get
                Return _Show
            End Get
            Set(ByVal Value As Boolean)
                _Show = Value
            End Set
        End Property


#End Region


#Region " Member Variables "


        Private _PageItemToChange As PageItem.Base
        Private _Show As Boolean = True

#End Region

    End Class


End Namespace
