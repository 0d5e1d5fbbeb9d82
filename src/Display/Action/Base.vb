Option Explicit On
Option Strict On

Imports DorbeRen.DEVICE


Namespace Display.Action


    ''' <summary>
    ''' Abstract base for actions attached to a page item, holding the owning item, action type,
    ''' enabled flag and raw parameter text. LoadXML flattens an action element's inner XML into a
    ''' pipe-separated string in _XMLAction, while saving, copying, validity checks and parameter
    ''' resolution are left to each derived class.
    ''' </summary>
    Public MustInherit Class Base

        ''' <summary>
        ''' Only valid when the owning page item is a Button; any other page item makes DirectCast
        ''' throw.
        ''' </summary>
        Sub Delete()

            Dim OwnerButton As PageItem.Button

            OwnerButton = DirectCast(_PageItem, PageItem.Button)
            ' Removes this action from the button's Actions collection, but _PageItem still points
            ' at the button.
            OwnerButton.Actions.Remove(Me)

        End Sub


#Region " Interface "

        Public Sub New()

            ' New actions start enabled.
            _Enabled = True

        End Sub


        Public MustOverride Sub CheckValidity()

        Public MustOverride Sub Copy(ByVal Source As ACTION.Base)

        Friend MustOverride Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

        Friend MustOverride Sub ResolveActionParameters()

        Friend Sub LoadXML(ByRef xmlrd As System.Xml.XmlTextReader)

            ' ReadInnerXml returns the element's inner markup and moves the reader past the
            ' element.
            _XMLAction = xmlrd.ReadInnerXml
            _XMLAction = _XMLAction.Replace(vbCrLf, "").Replace(vbLf, "")
            _XMLAction = _XMLAction.Replace("<parameter>", "|")
            _XMLAction = _XMLAction.Replace("<parameter", "|")
            _XMLAction = _XMLAction.Replace("</parameter>", "")
            _XMLAction = _XMLAction.Replace("/>", "")
            ' Decoding comes after tag stripping, so an escaped "&lt;parameter&gt;" inside a value
            ' is left intact.
            _XMLAction = System.Net.WebUtility.HtmlDecode(_XMLAction)

        End Sub

#End Region


#Region " Properties "


        Public ReadOnly Property Type() As ACTION_TYPE
            Get
                Return _Type
            End Get
        End Property

        Public ReadOnly Property PageItem() As PageItem.Base
            Get
                Return _PageItem
            End Get
        End Property

        Public Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
        End Property

#End Region


#Region " Member Variables "


        Protected _PageItem As PageItem.Base
        Protected _Type As ACTION_TYPE
        Protected _Enabled As Boolean
        Protected _XMLAction As String

#End Region

    End Class


End Namespace
