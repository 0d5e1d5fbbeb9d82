' Represents one page of a page group: it holds the page's colours, fonts, background image,
' comment and error-flag setting, plus a collection of page items. It can reorder itself among its
' group's pages, copy another page, and write itself to or read itself from XML. Its position is
' never stored. Number is worked out from the page's index in the group's Pages list, so Move,
' ToString, LoadXML's ID and XMLRepresentation all rely on the page being in that list.
' ResolveActionParameters walks the item tree, including items nested inside container items, and
' has each button resolve its action parameters.
Imports DorbeRen.Display.PageItem
Imports System.Drawing.Color
Imports System.Drawing.Font

Namespace Display
Public Class Page
    Implements IContainer

    ''' <summary>
    ''' When no ID is given, one is built from a "#", the group number, a "#", the group's current
    ''' page count, a "#", and then the current second, minute, hour, day, month and year joined
    ''' with no separators.
    ''' </summary>
    Sub New(ByRef PageGroup As PageGroup, Optional ByVal Name As String = "", Optional ByVal ID As String = "")

        _PageGroup = PageGroup

        _Name = Name

        If ID = "" Then
            _ID = "#" & _PageGroup.Number & "#" & _PageGroup.Pages.Count & "#" & Now.Second & Now.Minute & Now.Hour & Now.Day & Now.Month & Now.Year
        Else
            _ID = ID
        End If

    End Sub

#Region "Declarations"

    ''' <summary>
    ''' LoadXML replaces this with the "groupNumber,pageNumber" form, the same text
    ''' XMLRepresentation returns.
    ''' </summary>
    Protected _ID As String
    Private _PageGroup As PageGroup

    Private _Name As String
    ''' <summary>
    ''' These defaults are repeated in SaveXML's comparisons, so a default changed here must also be
    ''' changed there.
    ''' </summary>
    Private _BackColour As System.Drawing.Color = System.Drawing.Color.LightGray
    Private _ForeColour As System.Drawing.Color = System.Drawing.Color.Black
    Private _Font As System.Drawing.Font = New Font("Arial", 20, FontStyle.Bold)
    Private _BackgroundImage As String = ""
    Private _CaptionForeColour As System.Drawing.Color = Color.Black
    Private _CaptionFont As System.Drawing.Font = New Font("Arial", 12, FontStyle.Regular)
    Private _Comment As String
    Private _DisplayErrorFlags As Boolean = True

    ''' <summary>
    ''' The collection is created with this page as its owner, so items can reach the page through
    ''' it.
    ''' </summary>
    Private _PageItems As New PageItemCollection(Me)

#End Region

#Region "Methods"

    ''' <summary>
    ''' After removal, Number no longer finds this page in the group's list.
    ''' </summary>
    Public Sub Delete()
        _PageGroup.Pages.Remove(Me)
    End Sub

    ''' <summary>
    ''' Moves the page inside the group's underlying list by removing it at its current index and
    ''' inserting it again. The index is read before removal. For example, a page at index 2 moved
    ''' UP is removed at 2 and inserted at 1. A move that would leave the page where it is does
    ''' nothing.
    ''' </summary>
    Public Sub Move(ByVal Direction As MOVE_DIRECTION)
        Dim I As Integer = Me.Number
        If _PageGroup IsNot Nothing Then
            With _PageGroup.Pages
                Select Case Direction
                    Case MOVE_DIRECTION.UP
                        If I <> 0 Then
                            ._ArrayList.RemoveAt(I)
                            ._ArrayList.Insert(I - 1, Me)
                        End If

                    Case MOVE_DIRECTION.DOWN
                        If I <> _PageGroup.Pages.Count - 1 Then
                            ._ArrayList.RemoveAt(I)
                            ._ArrayList.Insert(I + 1, Me)
                        End If

                    Case MOVE_DIRECTION.TOP
                        If I <> 0 Then
                            ._ArrayList.RemoveAt(I)
                            ._ArrayList.Insert(0, Me)
                        End If

                    Case MOVE_DIRECTION.BOTTOM
                        If I <> _PageGroup.Pages.Count - 1 Then
                            ._ArrayList.RemoveAt(I)
                            ' After RemoveAt the count is one lower, so inserting at .Count puts
                            ' the page last. With four pages, the page is removed and then
                            ' inserted at index 3.
                            ._ArrayList.Insert(.Count, Me)
                        End If

                End Select
            End With
        End If
    End Sub

    ''' <summary>
    ''' Copies the style settings, then adds one new, unnamed item of the same control type for each
    ''' item on the source page and lets that item copy itself from the source item. Items already
    ''' on this page are kept, and the copies are added after them. Font fields are assigned by
    ''' reference, so both pages end up sharing the same Font objects.
    ''' </summary>
    Public Sub Copy(ByVal Source As Page)
        With Source

            _Name = .Name
            _BackColour = .BackColour
            _ForeColour = .ForeColour
            _Font = .Font
            _BackgroundImage = .BackgroundImage
            _CaptionForeColour = .CaptionForeColour
            _CaptionFont = .CaptionFont
            _Comment = .Comment
            _DisplayErrorFlags = .DisplayErrorFlags

            Dim PageItem As PageItem.Base, CopyPageItem As PageItem.Base
            For Each CopyPageItem In Source.PageItems
                PageItem = _PageItems.Add(CopyPageItem.ControlType, "")
                With CopyPageItem
                    PageItem.Copy(CopyPageItem)
                End With
            Next

        End With
    End Sub

#End Region

#Region "Properties"

    Public Overrides Function ToString() As String
        If _Name = "" Then
            ' Number is zero-based, so an unnamed page at index 0 shows as "Page 1".
            ToString = "Page " & Number + 1
        Else
            ToString = _Name
        End If
    End Function

    ''' <summary>
    ''' A page is the top of the container chain, so it has no parent.
    ''' </summary>
    Public ReadOnly Property Parent() As IContainer Implements IContainer.Parent
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Items that reach their page through IContainer get the page itself here.
    ''' </summary>
    Public ReadOnly Property Page() As Page Implements IContainer.Page
        Get
            Return Me
        End Get
    End Property

#End Region

#Region "Xml Serialization"

    ''' <summary>
    ''' Writes one "page" element. Its attributes must come before any child element. Colours and
    ''' optional strings are written only when they differ from the defaults, while both fonts are
    ''' always written. Page items are nested inside the element, and each item writes itself.
    ''' </summary>
    Friend Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)
        Dim Converter As New System.Drawing.ColorConverter
        Dim FontConverter As New System.Drawing.FontConverter

        With xmlwr
            .WriteStartElement("page")

            .WriteAttributeString("name", _Name)

            ' The attribute appears only when the setting is False; the default True is left out.
            If _DisplayErrorFlags = False Then
                .WriteAttributeString("displayerrorflags", _DisplayErrorFlags)
            End If

            If Not _BackColour.Equals(Color.LightGray) Then
                .WriteElementString("backcolour", Converter.ConvertToString(_BackColour))
            End If
            If Not _ForeColour.Equals(Color.Black) Then
                .WriteElementString("forecolour", Converter.ConvertToString(_ForeColour))
            End If
            .WriteElementString("font", FontConverter.ConvertToString(_Font))

            If _BackgroundImage <> "" Then
                .WriteElementString("backgroundimage", _BackgroundImage)
            End If

            If Not _CaptionForeColour.Equals(Color.Black) Then
                .WriteElementString("captionforecolour", Converter.ConvertToString(_CaptionForeColour))
            End If
            .WriteElementString("captionfont", FontConverter.ConvertToString(_CaptionFont))


            If _Comment <> "" Then
                .WriteElementString("comment", _Comment)
            End If
            Dim Pi As PageItem.Base
            For Each Pi In _PageItems
                Pi.SaveXML(xmlwr)
            Next

            .WriteEndElement()
        End With
    End Sub

    ''' <summary>
    ''' Expects the reader to be on the page's start element, so the attributes can be read first.
    ''' If the displayerrorflags attribute is missing, the default True is kept. The loop reads
    ''' child elements until it meets the closing "page" element and skips any name it doesn't know.
    ''' Each pageitem's LoadXML must read its own content fully, or the loop would misread the
    ''' item's inner elements.
    ''' </summary>
    Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)
        Dim Converter As New System.Drawing.ColorConverter
        Dim FontConverter As New System.Drawing.FontConverter
        Dim Pi As PageItem.Base

        With xmlrd
            _Name = .GetAttribute("name")

            If .GetAttribute("displayerrorflags") IsNot Nothing Then
                _DisplayErrorFlags = CBool(.GetAttribute("displayerrorflags"))
            End If

            ' An empty page element has no children or end tag, so the loop is skipped.
            If Not .IsEmptyElement And .IsStartElement Then
                .Read()
                Do While .LocalName <> "page"
                    Select Case .LocalName
                        Case "backcolour"
                            _BackColour = Converter.ConvertFromString(.ReadString)
                        Case "forecolour"
                            _ForeColour = Converter.ConvertFromString(.ReadString)
                        Case "font"
                            _Font = FontConverter.ConvertFromString(.ReadString)

                        Case "backgroundimage"
                            _BackgroundImage = .ReadString

                        Case "captionforecolour"
                            _CaptionForeColour = Converter.ConvertFromString(.ReadString)
                        Case "captionfont"
                            _CaptionFont = FontConverter.ConvertFromString(.ReadString)

                        Case "comment"
                            _Comment = .ReadString
                        Case "pageitem"
                            ' The item is created from its type and name attributes before it
                            ' reads the rest of its content.
                            Pi = _PageItems.Add(.GetAttribute("type"), .GetAttribute("name"))
                            Pi.LoadXML(xmlrd)
                    End Select
                    .Read()
                Loop
            End If

            ' The page must already be in the group's list when this runs. For example, the third
            ' page of group 0 gets "0,2".
            _ID = _PageGroup.Number & "," & Me.Number
        End With
    End Sub

    ''' <summary>
    ''' Recurses into any item that is itself a container, so buttons at every depth are reached.
    ''' </summary>
    Friend Sub ResolveActionParameters(ByVal pgi As PageItemCollection)
        For Each Pi As PageItem.Base In pgi
            If Pi.ControlType = CONTROL_TYPE.BUTTON Then
                CType(Pi, DorbeRen.Display.PageItem.Button).ResolveActionParameters()
            End If
            If TypeOf Pi Is IContainer Then
                Me.ResolveActionParameters(CType(Pi, IContainer).PageItems)
            End If
        Next
    End Sub
#End Region

#Region "Shared Properties"
    Public Property ID() As String
        Get
            ID = _ID
        End Get
        Set(ByVal Value As String)
            _ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Calculated on each call from the page's index in the group's list, so it changes whenever
    ''' pages are reordered.
    ''' </summary>
    Public ReadOnly Property Number() As Integer
        Get
            Return _PageGroup.Pages.IndexOf(Me)
        End Get
    End Property
    Public Property Name() As String
        Get
            Name = _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property BackColour() As System.Drawing.Color Implements IContainer.BackColour
        Get
            BackColour = _BackColour
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _BackColour = Value
        End Set
    End Property

    Public Property ForeColour() As System.Drawing.Color Implements IContainer.ForeColour
        Get
            ForeColour = _ForeColour
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _ForeColour = Value
        End Set
    End Property

    Public Property CaptionForeColour() As System.Drawing.Color
        Get
            CaptionForeColour = _CaptionForeColour
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _CaptionForeColour = Value
        End Set
    End Property


    Public Property [Font]() As System.Drawing.Font Implements IContainer.Font
        Get
            [Font] = _Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            _Font = Value
        End Set
    End Property

    Public Property CaptionFont() As System.Drawing.Font
        Get
            CaptionFont = _CaptionFont
        End Get
        Set(ByVal Value As System.Drawing.Font)
            _CaptionFont = Value
        End Set
    End Property


    Public Property BackgroundImage() As String
        Get
            BackgroundImage = _BackgroundImage
        End Get
        Set(ByVal Value As String)
            _BackgroundImage = Value
        End Set
    End Property

    Public Property Comment() As String
        Get
            Comment = _Comment
        End Get
        Set(ByVal Value As String)
            _Comment = Value
        End Set
    End Property

    Public ReadOnly Property PageItems() As PageItemCollection Implements IContainer.PageItems
        Get
            PageItems = _PageItems
        End Get
    End Property

    Public ReadOnly Property PageItem(ByVal Index As Integer) As DorbeRen.Display.PageItem.Base
        Get
            Return _PageItems(Index)
        End Get
    End Property

    Public ReadOnly Property PageGroup() As PageGroup
        Get
            Return _PageGroup
        End Get
    End Property

    ''' <summary>
    ''' A page always reports the origin. The setter stores nothing, so assigning a value has no
    ''' effect.
    ''' </summary>
    Public Property Location() As System.Drawing.Point
        Get
            Return New System.Drawing.Point(0, 0)
        End Get
        Set(ByVal Value As System.Drawing.Point)

        End Set
    End Property

    Public ReadOnly Property PageLocation() As System.Drawing.Point Implements IContainer.PageLocation
        Get
            Return New System.Drawing.Point(0, 0)
        End Get
    End Property

    Public Property DisplayErrorFlags() As Boolean
        Get
            DisplayErrorFlags = _DisplayErrorFlags
        End Get
        Set(ByVal Value As Boolean)
            _DisplayErrorFlags = Value
        End Set
    End Property


    ''' <summary>
    ''' Uses the same "groupNumber,pageNumber" format that LoadXML gives the ID.
    ''' </summary>
    Friend ReadOnly Property XMLRepresentation() As String
        Get
            Return _PageGroup.Number & "," & Me.Number
        End Get
    End Property


#End Region

End Class
End Namespace
