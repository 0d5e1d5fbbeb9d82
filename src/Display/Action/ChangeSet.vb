' Action that makes one bus set active or resets it. ResolveActionParameters parses the stored
' pipe-delimited text into a live set on the page group's hardware and an optional change kind.
' CheckValidity checks that the set is still owned by its channel or remote terminal, and SaveXML
' writes both back as parameters. A failure after the error trap is set disables the action.
Option Explicit On
Option Strict On

Imports DorbeRen.DEVICE


Namespace Display.Action


    Public Class ChangeSet

        Inherits Base


#Region " Interface "

        Public Sub New(ByRef PageItem As DorbeRen.Display.PageItem.Base)

            _PageItem = PageItem
            _Type = ACTION_TYPE.CHANGE_SET
            _Enabled = True

        End Sub

        ''' <summary>
        ''' Here the set is required: Nothing, a set no longer in its owning collection, or any
        ''' runtime error clears it and disables the action. A set of a type not listed matches no
        ''' case and passes.
        ''' </summary>
        Public Overrides Sub CheckValidity()

            Dim Set1 As A429.Set
            Dim Set2 As A717.Set
            Dim Set3 As M1553.BusController.Set
            Dim Set4 As M1553.RTEmulator.Set

            On Error GoTo ERR_TRAP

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

                Case _Set Is Nothing
                    GoTo ERR_TRAP

            End Select

            Exit Sub

ERR_TRAP:
            _Set = Nothing
            _Enabled = False

        End Sub

        ''' <summary>
        ''' The copy shares the source's set object. DirectCast throws if Source is not a ChangeSet.
        ''' </summary>
        Public Overrides Sub Copy(ByVal Source As Base)

            With DirectCast(Source, ChangeSet)
                _Enabled = .Enabled
                _XMLAction = ._XMLAction
                _Set = .[Set]
                _ChangeType = .ChangeType
            End With

        End Sub

        Public Overrides Function ToString() As String

            Dim SetName As String

            ' A missing set still produces a label, so the change kind stays visible.
            If _Set Is Nothing Then
                SetName = "Set: Not Found"
            Else
                SetName = _Set.BusType.ToString & " Set: " & _Set.Name
            End If

            ' Only the two enumeration values have a text. Any other value cast into the field
            ' matches no case, and the function returns Nothing.
            Select Case _ChangeType

                Case CHANGE_TYPE.MAKE_ACTIVE
                    Return "Make Active " & SetName

                Case CHANGE_TYPE.RESET
                    Return "Reset " & SetName

            End Select

        End Function

        Friend Overrides Sub ResolveActionParameters()

            Dim HW As HW

            ' Read before the error trap is set, so a failure here propagates to the caller.
            HW = _PageItem.Page.PageGroup.HW

            On Error GoTo ERR_TRAP

            _Set = Nothing

            Dim BusType As String
            Dim str As String
            Dim StrArray() As String
            Dim SubArray() As String


            str = _XMLAction
            StrArray = str.Split("|"c)

            ' Field 1 is the set path. For example, "1,2,4" resolves to
            ' HW.A429_TxChannels(2).Sets(4), and "2,…" takes the same shape for A717. For "0", a
            ' three-element path picks a bus controller set and a longer one picks an emulation
            ' set. An unknown bus type leaves the set Nothing.
            str = Trim(StrArray(1))
            SubArray = str.Split(","c)
            BusType = SubArray(0)

            If BusType = "1" Then
                _Set = HW.A429_TxChannels(CInt(SubArray(1))).Sets(CInt(SubArray(2)))
            ElseIf BusType = "2" Then
                _Set = HW.A717_TxChannels(CInt(SubArray(1))).Sets(CInt(SubArray(2)))
            ElseIf BusType = "0" Then
                If SubArray.Length() = 3 Then
                    _Set = HW.M1553_Channels(CInt(SubArray(1))).BusController(CInt(SubArray(2)))
                Else
                    _Set = HW.M1553_Channels(CInt(SubArray(1)))(CInt(SubArray(2))).EmulationSets(CInt(SubArray(3)))
                End If
            End If

            ' The change kind field is optional: with only two fields, the previous value is kept,
            ' which is MAKE_ACTIVE by default. The field is read as a byte and cast, so "1" gives
            ' RESET. Text outside 0 to 255 raises an error that disables the action.
            If StrArray.Length > 2 Then
                str = Trim(StrArray(2))
                _ChangeType = CType(CByte(str), CHANGE_TYPE)
            End If

            Exit Sub

ERR_TRAP:
            _Enabled = False

        End Sub

        ''' <summary>
        ''' Writes the set path and the change kind as its byte value, matching the fields 1 and 2
        ''' that ResolveActionParameters reads. A missing set still writes an empty parameter
        ''' element.
        ''' </summary>
        Friend Overrides Sub SaveXML(ByRef xmlwr As System.Xml.XmlTextWriter)

            With xmlwr

                .WriteStartElement("action")

                'Changed to write "type" as an Int.
                .WriteAttributeString("type", CStr(_Type))

                .WriteStartElement("parameter")
                If Not _Set Is Nothing Then
                    .WriteString(_Set.XMLRepresentation)
                End If
                .WriteEndElement()

                .WriteStartElement("parameter")
                'Changed to write "_ChangeType" as a Byte.
                .WriteString(CStr(_ChangeType))
                .WriteEndElement()

                .WriteEndElement()

            End With

        End Sub


#End Region


#Region " Properties "

        Public Property [Set]() As ISet
            Get
                Return _Set
            End Get
            Set(ByVal Value As ISet)
                _Set = Value
            End Set
        End Property

        Public Property ChangeType() As CHANGE_TYPE
            Get
                Return _ChangeType
            End Get
            Set(ByVal Value As CHANGE_TYPE)
                _ChangeType = Value
            End Set
        End Property

#End Region


#Region " Member Variables "

        Private _Set As ISet
        Private _ChangeType As CHANGE_TYPE = CHANGE_TYPE.MAKE_ACTIVE

#End Region


#Region " Enumerations "

        ''' <summary>
        ''' Byte-based, so the value round-trips through CStr when saved and CByte when resolved.
        ''' </summary>
        Public Enum CHANGE_TYPE As Byte
            MAKE_ACTIVE = 0
            RESET = 1
        End Enum

#End Region

    End Class


End Namespace
