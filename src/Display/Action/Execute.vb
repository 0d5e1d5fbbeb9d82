' Action that holds a command string taken from the stored pipe-delimited text and written back as
' the single parameter of its XML action element. An empty command makes the action invalid.
Option Explicit On
Option Strict On

Imports DorbeRen.DEVICE

Namespace Display.Action


    Public Class Execute

        Inherits Base


#Region " Interface "

        Public Sub New(ByRef PageItem As DorbeRen.Display.PageItem.Base)

            _PageItem = PageItem
            _Type = ACTION_TYPE.EXECUTE
            _Enabled = True

        End Sub

        Public Overrides Sub CheckValidity()

            On Error GoTo ERR_TRAP

            ' A Nothing command compares equal to the empty string in Visual Basic, so it also
            ' falls through to the trap label. The trap resets the command to empty and disables
            ' the action.
            If _Command <> "" Then Exit Sub

ERR_TRAP:
            _Command = ""
            _Enabled = False

        End Sub

        Public Overrides Sub Copy(ByVal Source As ACTION.Base)

            With DirectCast(Source, Execute)
                _Enabled = .Enabled
                _XMLAction = ._XMLAction
                _Command = .Command
            End With

        End Sub

        Public Overrides Function ToString() As String

            If _Command = "" Then
                Return "Execute: Not Specified"
            End If

            Return "Execute: " & _Command

        End Function

        Friend Overrides Sub ResolveActionParameters()

            Dim HW As HW

            ' Read before the error trap is set, so a failure here propagates to the caller.
            HW = _PageItem.Page.PageGroup.HW

            On Error GoTo ERR_TRAP

            ' Reset first, so if field 1 is missing, the error disables the action and the command
            ' stays empty.
            _Command = ""

            Dim str As String
            Dim StrArray() As String

            str = _XMLAction
            StrArray = str.Split("|"c)

            str = Trim(StrArray(1))
            ' Field 1, trimmed, is the whole command. Text after a further pipe character lands in
            ' later fields and is not read.
            _Command = str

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
                .WriteString(_Command)
                .WriteEndElement()

                .WriteEndElement()

            End With

        End Sub

#End Region


#Region " Properties "


        Public Property Command() As String
            Get
                Return _Command
            End Get
            Set(ByVal Value As String)
                _Command = Value
            End Set
        End Property


#End Region


#Region " Member Variables "

        Private _Command As String = ""

#End Region


    End Class


End Namespace
