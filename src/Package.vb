Imports System.IO
Imports System.Xml
Imports System.Drawing

''' <summary>
''' Holds one package: summary fields, display page groups and, through the shared _HW object, the
''' A429, A717 and M1553 channel definitions. Open reads either a legacy database file (version 1,
''' through _Package) or the XML format. Refresh builds the objects from whichever was read, and
''' SavePackage writes them back. HasChanges finds unsaved edits by saving to a temp file and
''' comparing it with a backup taken on every successful Open and Save. Most methods return 0 on
''' success or a PACKAGE_ERROR value as an Integer.
''' </summary>
Public Class Package

    ''' <summary>
    ''' Values count up from 1 in declaration order: UNEXPECTED_LOAD_ERROR = 1, A429_DEF_LOAD_ERROR
    ''' = 2, M1553_DEF_LOAD_ERROR = 3, DISPLAY_DEF_LOAD_ERROR = 4, UNEXPECTED_SAVE_ERROR = 5,
    ''' A717_DEF_LOAD_ERROR = 6, FILENAME_NOT_SPECIFIED = 7 and OPEN_SAVE_FILE_ERROR = 8. No member
    ''' is 0, so 0 can mean success. The literal 1 returned by Refresh's error handler reads as
    ''' UNEXPECTED_LOAD_ERROR.
    ''' </summary>
    Public Enum PACKAGE_ERROR
        UNEXPECTED_LOAD_ERROR = 1
        A429_DEF_LOAD_ERROR
        M1553_DEF_LOAD_ERROR
        DISPLAY_DEF_LOAD_ERROR
        UNEXPECTED_SAVE_ERROR
        A717_DEF_LOAD_ERROR
        FILENAME_NOT_SPECIFIED
        OPEN_SAVE_FILE_ERROR
    End Enum

    ''' <summary>
    ''' Raised only by the Name setter. Close, [New] and Refresh write _Name directly, so loading,
    ''' creating or closing a package changes the name without firing this event.
    ''' </summary>
    Public Event NameChanged(ByRef sender As Object, ByVal name As String)

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and "" as equal. Setting "" on a freshly
            ' constructed package, whose _Name is still Nothing, raises no event, and assigning
            ' the current name again is also silent.
            If _Name <> Value Then     'Then it is changing so fire an event if subscribed to
                _Name = Value
                RaiseEvent NameChanged(Me, _Name)
            End If
        End Set
    End Property

    ''' <summary>
    ''' [New] sets this to Now, Refresh reads it from the file and Close resets it to the Date
    ''' default. SavePackage writes the field back unchanged, so it survives every save.
    ''' </summary>
    Public Overloads ReadOnly Property Created() As DateTime
        Get
            Return _Created
        End Get
    End Property

    ''' <summary>
    ''' Save stamps this with Now before writing, and Refresh reloads it from the file. The XML
    ''' writer records the time of writing rather than this field.
    ''' </summary>
    Public Overloads ReadOnly Property Modified() As DateTime
        Get
            Return _Modified
        End Get
    End Property

    Public Property Author() As String
        Get
            Return _Author
        End Get
        Set(ByVal Value As String)
            _Author = Value
        End Set
    End Property

    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(ByVal Value As String)
            _Company = Value
        End Set
    End Property

    Public Property Project() As String
        Get
            Return _Project
        End Get
        Set(ByVal Value As String)
            _Project = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property

    ''' <summary>
    ''' Notes, DefaultDeviceType and MRUAddin are read back only in the XML branch of Refresh. The
    ''' legacy branch fills only Name, Created, Modified, Author, Company, Project, Description and
    ''' MRUPage, and the legacy save call in SavePackage passes none of these three.
    ''' </summary>
    Public Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(ByVal Value As String)
            _Notes = Value
        End Set
    End Property

    Public Property DefaultDeviceType() As String
        Get
            Return _DefaultDeviceType
        End Get
        Set(ByVal Value As String)
            _DefaultDeviceType = Value
        End Set
    End Property

    ''' <summary>
    ''' Read back by both branches of Refresh, and always written as an element in the XML format,
    ''' even when empty.
    ''' </summary>
    Public Property MRUPage() As String
        Get
            Return _MRUPage
        End Get
        Set(ByVal Value As String)
            _MRUPage = Value
        End Set
    End Property

    ''' <summary>
    ''' Written to XML only when it holds text. A package saved without it reloads with MRUAddin at
    ''' the Nothing that Close left.
    ''' </summary>
    Public Property MRUAddin() As String
        Get
            Return _MRUAddin
        End Get
        Set(ByVal Value As String)
            _MRUAddin = Value
        End Set
    End Property

    ''' <summary>
    ''' Changed only by Open, by Save after a successful write, and by Close, which empties it. Open
    ''' sets it before Refresh runs, so Refresh can reopen the file. An empty value makes Save
    ''' without a filename return FILENAME_NOT_SPECIFIED and makes Refresh load nothing.
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property

    'Display
    Public ReadOnly Property PageGroups() As Display.PageGroupCollection
        Get
            ' The same collection instance lasts for the life of the object. Close,
            ' LoadDisplayDefs and the XML display branch of Refresh clear it in place rather than
            ' replacing it, so a reference held by a caller stays current.
            Return _PageGroups
        End Get
    End Property

    ''' <summary>
    ''' Default property: package(i) passes the index straight to the page group collection, so
    ''' range handling is whatever that collection does.
    ''' </summary>
    Default Public ReadOnly Property PageGroup(ByVal Index As Integer) As Display.PageGroup
        Get
            Return _PageGroups(Index)
        End Get
    End Property

    ''' <summary>
    ''' Every read writes the current state in the XML format to _TempFileName. It then compares
    ''' that file with _BackupFileName, the copy taken at the last successful Open or Save.
    ''' Different lengths mean changes; equal lengths are checked line by line. ZeusVersion is
    ''' written into the temp file, so passing a value other than the one used at the last save also
    ''' counts as a change.
    ''' </summary>
    Public ReadOnly Property HasChanges(ByVal ZeusVersion As String) As Boolean
        Get
            Dim CurrentFile As FileStream
            Dim BackupFile As FileStream
            Dim CurrentFileSR As StreamReader
            Dim BackupFileSR As StreamReader

            'Check for any changes made to the package
            Dim linenum As Integer = 0
            Dim Line1 As String
            Dim Line2 As String

            ' From here on any run-time error jumps to Err_Handler, and the property returns True.
            ' This includes an exception from SavePackage while writing the temp file, or a
            ' missing backup because nothing was ever opened or saved.
            On Error GoTo Err_Handler

            'Save the current package to a temp file
            Call SavePackage(_TempFileName, True, ZeusVersion)

            'Compare the file size of the temporary package with the backup package.
            'If the sizes differ then they are different
            If New FileInfo(_TempFileName).Length <> New FileInfo(_BackupFileName).Length Then
                ' Comparing lengths is a cheap first test. Equal lengths do not prove the files
                ' match, so the line comparison below still runs when this test passes.
                Return True
            End If

            'Otherwise open both file and compare line by line - we have to skip the package NAME and MODIFIED lines since name changes do not impact on the saved package
            CurrentFile = New FileStream(_TempFileName, FileMode.Open, FileAccess.Read)
            ' Both files are read as text, and each ReadLine returns Nothing once its file is
            ' exhausted.
            CurrentFileSR = New StreamReader(CurrentFile)
            BackupFile = New FileStream(_BackupFileName, FileMode.Open, FileAccess.Read)
            BackupFileSR = New StreamReader(BackupFile)
            Line1 = CurrentFileSR.ReadLine
            Line2 = BackupFileSR.ReadLine

            ' Line numbers start at 1 so they line up with the fixed layout SavePackage writes.
            linenum = 1

            'Compare the two files
            While Not Line1 Is Nothing
                If linenum <> 5 And linenum <> 1 Then
                    ' The loop is driven by the temp file only. If the backup runs out first,
                    ' Line2 is Nothing, which VB treats as equal to "" but unequal to any
                    ' non-empty line, so the extra content still shows as a change.
                    If Line1 <> Line2 Then
                        CurrentFileSR.Close()
                        BackupFileSR.Close()
                        Return True
                    End If
                End If

                'Increment the line number
                Line1 = CurrentFileSR.ReadLine
                ' Both readers advance together, keeping the line numbers of the two files
                ' aligned.
                Line2 = BackupFileSR.ReadLine
                linenum += 1
            End While

            'Clean up
            CurrentFileSR.Close()
            BackupFileSR.Close()
            CurrentFile.Close()
            BackupFile.Close()
            ' Reaching this point means every compared line matched. Leaving without setting the
            ' result returns the Boolean default, False.
            Exit Property

Err_Handler:
            Return True
        End Get
    End Property

    ''' <summary>
    ''' 0 after Close or [New], 1 for a legacy file, otherwise the parsed version attribute of the
    ''' root element; files written by SavePackage give 2. SavePackage treats 1 as the only case
    ''' where the legacy save path may be used.
    ''' </summary>
    Public Overloads ReadOnly Property Version() As Double
        Get
            Return _XMLVersion
        End Get
    End Property

    ''' <summary>
    ''' Returns the instance handed to the constructor. Close and Refresh change its contents but
    ''' never replace the reference.
    ''' </summary>
    Public ReadOnly Property HW() As DorbeRen.HW
        Get
            Return _HW
        End Get
    End Property

    Public ReadOnly Property Functions() As DorbeRen.DEVICE.FunctionCollection
        Get
            Return _FunctionCollection
        End Get
    End Property

    ''' <summary>
    ''' True exactly when the name is non-empty. Because VB compares Nothing as "", a package whose
    ''' name was never set is invalid, as is every package after Close.
    ''' </summary>
    Public ReadOnly Property Valid() As Boolean
        Get
            If _Name <> "" Then
                Valid = True
            Else
                Valid = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The same _HW instance goes to the page group and function collections, so all of them refer
    ''' to one shared object. Close dereferences it on every call, so the constructor must not be
    ''' given Nothing.
    ''' </summary>
    Public Sub New(ByRef HW As DorbeRen.HW)
        _HW = HW
        _PageGroups = New Display.PageGroupCollection(_HW)
        _FunctionCollection = New DEVICE.FunctionCollection(_HW)
    End Sub

    ''' <summary>
    ''' Closes whatever is open, clearing all channels, and starts an empty package stamped with the
    ''' current time. The name goes straight into the field, so NameChanged is not raised. _FileName
    ''' stays empty, so the first Save needs a filename. _XMLVersion stays 0, so saving uses the XML
    ''' format. With no Return statement the result is 0.
    ''' </summary>
    Public Function [New](ByVal PackageName As String) As Integer
        Me.Close()

        _Created = Now
        _Name = PackageName
    End Function

    ''' <summary>
    ''' Loads a package file by first reading the root element's version attribute. Version 1 files
    ''' go to _Package as a legacy database; any other version is left for Refresh to parse as XML.
    ''' KeepExistingChannels is passed to Close, so existing channel objects survive and Refresh can
    ''' reuse them by position. On success the file is copied to the HasChanges backup, and
    ''' Refresh's result is returned.
    ''' </summary>
    Public Function Open(ByVal FileName As String, Optional ByVal KeepExistingChannels As Boolean = False) As Integer
        Dim fs As FileStream
        Dim xr As XmlTextReader
        Dim x As XmlReader
        Dim RetVal As Integer

        ' Any error, such as a missing file or unreadable XML, goes to Err_Handler and returns
        ' UNEXPECTED_LOAD_ERROR (1).
        On Error GoTo Err_Handler

        'Close any open file
        Me.Close(KeepExistingChannels)

        'Read the version number from the XML file
        fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
        ' Close has already run, so a failure from here on leaves an empty package rather than the
        ' previous one. This reader is only used to fetch the version attribute from the root
        ' element.
        xr = New XmlTextReader(fs)
        ' With no resolver, the reader does not fetch any external resources the document refers
        ' to.
        xr.XmlResolver = Nothing
        x = xr
        x.MoveToContent()
        ' CDbl parses the attribute text using the current thread culture. SavePackage always
        ' writes "2.0" here.
        _XMLVersion = CDbl(x.GetAttribute("version"))
        'If no version specified then assume its version I (pre deadline update)
        If _XMLVersion = 0 Then _XMLVersion = 1
        ' The version reader and its stream are closed before the file is opened again by _Package
        ' or by Refresh.
        x.Close()
        x = Nothing
        fs.Close()

        'Load the Package stored in the database file
        If _XMLVersion = 1 Then
            ' The legacy loader reports failure as False, which becomes UNEXPECTED_LOAD_ERROR.
            ' _FileName then stays empty from Close, and no backup is taken.
            If _Package.Load(FileName) = False Then Return PACKAGE_ERROR.UNEXPECTED_LOAD_ERROR
        End If

        'If there are no errors then save the new filename and copy to backup
        _FileName = FileName
        ' _FileName must be set before Refresh, because the XML branch of Refresh reopens the file
        ' through the FileName property. FileCopy overwrites any earlier backup, and that backup
        ' is what HasChanges compares against.
        FileCopy(FileName, _BackupFileName)

        'Load the information from the file
        RetVal = Me.Refresh()

        ' 0 on success, otherwise Refresh's code: 1 for an unexpected error, or 2, 3, 4 or 6 from
        ' the legacy loaders.
        Return RetVal

' Only the version reader and its stream can be open here; both are closed before
' UNEXPECTED_LOAD_ERROR is returned.
Err_Handler:
        If Not xr Is Nothing Then xr.Close()
        If Not fs Is Nothing Then fs.Close()
        Return PACKAGE_ERROR.UNEXPECTED_LOAD_ERROR
    End Function

    ''' <summary>
    ''' Builds the in-memory package from the file named by _FileName. Legacy files are read from
    ''' _Package's tables by LoadA429Defs or LoadA717Defs, then LoadM1553Defs and LoadDisplayDefs.
    ''' XML files are streamed element by element, each channel and page group loading its own XML.
    ''' Channels are reused by position within each type and added when the file has more than _HW
    ''' holds. With no open file nothing is loaded. Returns 0, a loader's error code, or 1.
    ''' </summary>
    Public Function Refresh() As Integer
        Dim BaseCh As A429.BaseChannel
        Dim BaseCh2 As A717.BaseChannel
        Dim RxCh As M1553.Channel
        Dim PG As Display.PageGroup
        Dim PackageRow As DataRow
        Dim RxChannel As Integer
        Dim TxChannel As Integer
        Dim RxChannel2 As Integer
        Dim TxChannel2 As Integer
        Dim RxChannelM As Integer
        Dim fs As FileStream
        Dim xr As XmlTextReader
        Dim Call_Return As Integer

        On Error GoTo Err_Handler

        ' Sets the thread to en-GB so CDate and the other conversions here read the same
        ' day/month/year and number formats that SavePackage wrote under the same culture. The
        ' setting stays on the calling thread after this method returns.
        System.Threading.Thread.CurrentThread.CurrentCulture = _CultureInfo

        'Check if there is an open file and, if so, check if there is a channel configuration
        If _FileName <> "" Then

            ' Version 1 means Open handed the file to _Package; every other version is parsed as
            ' XML in the Else branch.
            If _XMLVersion = 1 Then

                ' CStr and CDate on a DBNull column raise an error, which lands in Err_Handler and
                ' returns 1.
                PackageRow = _Package.GetPackage
                With PackageRow
                    _Name = CStr(.Item("Name"))
                    _Created = CDate(.Item("Created"))
                    _Modified = CDate(.Item("Modified"))
                    _Author = CStr(.Item("Author"))
                    _Company = CStr(.Item("Company"))
                    _Project = CStr(.Item("Project"))
                    _Description = CStr(.Item("Description"))
                    _MRUPage = CStr(.Item("MRUPage"))
                End With

                'Check if package has ARINC429 definitions (all packages will have but, to save database hits, this will check if to load them)
                PackageRow = _Package.GetARINC429
                ' A missing ARINC429 row skips both loaders. Otherwise the IsA717 column picks
                ' one: null or False loads A429, True loads A717. The two kinds are never loaded
                ' together.
                If Not PackageRow Is Nothing Then

                    'Check if ARINC 717 or ARINC 429
                    If IsDBNull(PackageRow("IsA717")) OrElse Not PackageRow("IsA717") Then
                        Call_Return = LoadA429Defs()
                    Else
                        Call_Return = LoadA717Defs()
                    End If

                    ' A failed loader leaves a half-filled package, so Close wipes everything,
                    ' channels included because it is called with the default, before the loader's
                    ' code is returned.
                    If Call_Return <> 0 Then
                        Close()
                        Return Call_Return
                    End If
                End If

                'Check if package has MilStd1553 definitions
                If Not _Package.GetMILSTD1553 Is Nothing Then
                    ' Runs only when the package has a MILSTD1553 row. A failure is handled like
                    ' the ARINC loaders and returns M1553_DEF_LOAD_ERROR (3).
                    Call_Return = LoadM1553Defs()
                    If Call_Return <> 0 Then
                        Close()
                        Return Call_Return
                    End If
                End If

                'Call the Read Display Definitions in the file
                If Not _Package.GetDisplayDef Is Nothing Then
                    ' Same pattern for display definitions, returning DISPLAY_DEF_LOAD_ERROR (4)
                    ' on failure. LoadDisplayDefs clears the page groups itself before loading.
                    Call_Return = LoadDisplayDefs()
                    If Call_Return <> 0 Then
                        Close()
                        Return Call_Return
                    End If
                End If

            Else

                'Open the filestream
                fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
                ' The XML file is reopened read-only through the FileName property, which Open set
                ' just before calling this method.
                xr = New XmlTextReader(fs)
                xr.XmlResolver = Nothing

                With xr

                    'Return all white space
                    .WhitespaceHandling = WhitespaceHandling.All

                    'Skip past any unused XML tags
                    xr.MoveToContent()
                    ' MoveToContent puts the reader on the root package element, and Read steps to
                    ' its first child. The loop below therefore starts inside the root and ends on
                    ' the closing package tag.
                    .Read()

                    ' Because whitespace is reported, the reader also stops on whitespace nodes,
                    ' whose LocalName is empty. They match no Case and are passed over by the Read
                    ' at the bottom, as are elements with no Case such as zeusversion.
                    Do Until .LocalName = "package"
                        Select Case .LocalName
                            Case "name"
                                ' ReadString leaves the reader on the element's end tag, and the
                                ' Read at the bottom moves past it, so each summary element is
                                ' handled once.
                                _Name = xr.ReadString
                            Case "created"
                                'Dates of pre-release packages may not convert
                                On Error Resume Next
                                ' Under Resume Next, a date that CDate cannot parse leaves
                                ' _Created at the value Close set instead of ending the load.
                                _Created = CDate(xr.ReadString)
                                On Error GoTo Err_Handler
                            Case "modified"
                                On Error Resume Next
                                _Modified = CDate(xr.ReadString)
                                On Error GoTo Err_Handler
                            Case "author"
                                _Author = xr.ReadString
                            Case "company"
                                _Company = xr.ReadString
                            Case "project"
                                _Project = xr.ReadString
                            Case "description"
                                _Description = xr.ReadString
                            Case "notes"
                                _Notes = xr.ReadString
                            Case "defaultdevicetype"
                                _DefaultDeviceType = xr.ReadString
                            Case "mrupage"
                                _MRUPage = xr.ReadString
                            Case "mruaddin"
                                _MRUAddin = xr.ReadString
                            Case "channels"
                                ' An empty <channels/> element skips the block. Only a start tag
                                ' with content enters the inner loop.
                                If Not .IsEmptyElement And xr.IsStartElement Then
                                    .Read()

                                    ' The inner loop ends only on a node named channels. Each
                                    ' channel's LoadXML must therefore leave the reader within its
                                    ' own channel element so that the next Read carries on from
                                    ' there.
                                    Do Until .LocalName = "channels"
                                        Select Case .LocalName
                                            Case "channel"
                                                ' CType of an enum member to String gives its
                                                ' numeric value as text, so the type attribute is
                                                ' compared with those numbers. A type that matches
                                                ' no Case is skipped without error.
                                                Select Case .GetAttribute("type")

                                                    ' The flow attribute is compared numerically with 0.
                                                    ' "0" means Rx, any other number means Tx, and
                                                    ' non-numeric text raises an error that ends the
                                                    ' load with 1.
                                                    Case CType(PANEL_CHANNEL_TYPES.ARINC429, String)

                                                        'Get an existing channel or add a new one
                                                        If .GetAttribute("flow") = 0 Then
                                                            'Rx Channel
                                                            If _HW.A429_RxChannels.Count > RxChannel Then
                                                                ' Channels are matched by position within each type
                                                                ' and direction. Example: with two A429 Rx channels
                                                                ' already in _HW and three in the file, the first
                                                                ' two are reinitialised and reused and the third is
                                                                ' added. Existing channels beyond the file's count
                                                                ' are left as they are.
                                                                BaseCh = _HW.A429_RxChannels(RxChannel)
                                                                BaseCh.Reinitialise()
                                                            Else
                                                                ' A reused channel is not renamed here. A new
                                                                ' channel takes its name from the element's name
                                                                ' attribute.
                                                                BaseCh = _HW.A429_RxChannels.Add(.GetAttribute("name"), False)
                                                            End If
                                                            RxChannel = RxChannel + 1
                                                        Else
                                                            'Tx Channel
                                                            If _HW.A429_TxChannels.Count > TxChannel Then
                                                                BaseCh = _HW.A429_TxChannels(TxChannel)
                                                                BaseCh.Reinitialise()
                                                            Else
                                                                BaseCh = _HW.A429_TxChannels.Add(.GetAttribute("name"), False)
                                                            End If
                                                            TxChannel = TxChannel + 1
                                                        End If

                                                        ' The chosen channel reads its own definitions from
                                                        ' the current element.
                                                        BaseCh.LoadXML(xr)

                                                    Case CType(PANEL_CHANNEL_TYPES.ARINC717, String)

                                                        'Get an existing channel or add a new one
                                                        If .GetAttribute("flow") = 0 Then
                                                            'Rx Channel
                                                            If _HW.A717_RxChannels.Count > RxChannel2 Then
                                                                BaseCh2 = _HW.A717_RxChannels(RxChannel2)
                                                                BaseCh2.Reinitialise()
                                                            Else
                                                                ' New A717 channels start at word rate WR_64 before
                                                                ' their XML is loaded.
                                                                BaseCh2 = _HW.A717_RxChannels.Add(.GetAttribute("name"), False, A717.WORD_RATE.WR_64)
                                                            End If
                                                            RxChannel2 = RxChannel2 + 1
                                                        Else
                                                            'Tx Channel
                                                            If _HW.A717_TxChannels.Count > TxChannel2 Then
                                                                BaseCh2 = _HW.A717_TxChannels(TxChannel2)
                                                                BaseCh2.Reinitialise()
                                                            Else
                                                                BaseCh2 = _HW.A717_TxChannels.Add(.GetAttribute("name"), False, A717.WORD_RATE.WR_64)
                                                            End If
                                                            TxChannel2 = TxChannel2 + 1
                                                        End If

                                                        BaseCh2.LoadXML(xr)

                                                    Case CType(PANEL_CHANNEL_TYPES.MILSTD1553, String)
                                                        'Check if it already exists and add it if not
                                                        If _HW.M1553_Channels.Count > RxChannelM Then
                                                            ' M1553 channels have no Rx/Tx split, so a single
                                                            ' counter positions them.
                                                            RxCh = _HW.M1553_Channels(RxChannelM)
                                                            RxCh.Reinitialise()
                                                        Else
                                                            RxCh = _HW.M1553_Channels.Add(.GetAttribute("name"), False)
                                                        End If
                                                        RxChannelM = RxChannelM + 1

                                                        RxCh.LoadXML(xr)
                                                End Select
                                        End Select
                                        ' Moves past the node just handled. That includes end tags
                                        ' and whitespace between channel elements.
                                        .Read()
                                    Loop

                                End If

                            Case "display"
                                'Delete any existing display definitions
                                _PageGroups.Clear()

                                'Now load the new display definitions
                                If Not .IsEmptyElement And xr.IsStartElement Then
                                    ' The page groups were cleared above even when the display
                                    ' element is empty, so such a file leaves the package without
                                    ' pages.
                                    .Read()

                                    Do Until .LocalName = "display"
                                        Select Case .LocalName
                                            Case "pagegroup"
                                                ' Groups are added in file order under their name
                                                ' attribute, and each reads its own pages and items
                                                ' from the reader.
                                                PG = _PageGroups.Add(.GetAttribute("name"))
                                                PG.LoadXML(xr)
                                        End Select
                                        .Read()
                                    Loop

                                End If
                        End Select
                        ' One Read per pass, so a node that matches no Case is never revisited.
                        .Read()
                    Loop

                    ' Closing the reader inside the With happens before fs is closed below.
                    .Close()
                End With

                'Cleanup
                fs.Close()

                'Resolve PageGroup Action Parameters
                For Each PG In _PageGroups
                    ' Runs only after every page group has loaded, so an action can refer to a
                    ' group that appears later in the file. Only the XML branch does this step.
                    PG.ResolveActionParameters()
                Next
            End If
        End If

        'Refresh all active devices
        _HW.SaveValues()

        ' _HW.SaveValues runs on every successful path, including when no file is open.
        Return 0

' The value 1 equals UNEXPECTED_LOAD_ERROR. This path does not call Close, so content read before
' the error stays loaded.
Err_Handler:
        If Not xr Is Nothing Then xr.Close()
        If Not fs Is Nothing Then fs.Close()
        Return 1
    End Function

    ''' <summary>
    ''' Returns the object to an empty state: the summary fields are cleared, _HW is reinitialised,
    ''' the page groups are emptied and the version goes back to 0. With KeepExistingChannels True
    ''' the channel objects stay in _HW, so Refresh can reuse them by position; otherwise all five
    ''' channel collections are emptied. NameChanged is not raised, and the result is always 0.
    ''' </summary>
    Public Function Close(Optional ByVal KeepExistingChannels As Boolean = False) As Integer
        'Clear the synchronisation information
        _Name = ""
        _Created = Nothing
        _Modified = Nothing
        _Author = ""
        _Company = ""
        _Project = ""
        _Description = ""
        _Notes = ""
        _DefaultDeviceType = ""
        _MRUPage = Nothing
        _MRUAddin = Nothing
        _FileName = ""

        'Clear the configuration
        With _HW
            ' Reinitialise runs whether or not the channels are kept.
            .Reinitialise()

            If Not KeepExistingChannels Then
                .M1553_Channels.Clear()
                .A429_RxChannels.Clear()
                .A429_TxChannels.Clear()
                .A717_RxChannels.Clear()
                .A717_TxChannels.Clear()
            End If

            ' Page groups are always cleared, whatever KeepExistingChannels says.
            _PageGroups.Clear()
        End With

        'Call the garbage collector to make any DB connection active for deletion
        GC.Collect()

        ' Reset the XMLVersion
        _XMLVersion = 0

        ' With _XMLVersion reset, a later Save writes the XML format even if a legacy file had
        ' been open.
        Return 0
    End Function

    ''' <summary>
    ''' Saves to FileName or, when that is empty, to the current file. Example: after [New], Save()
    ''' with no argument returns FILENAME_NOT_SPECIFIED (7). UseLatestFormat False matters only for
    ''' legacy packages, which are then written back through _Package. With no final Return, a
    ''' successful save yields 0.
    ''' </summary>
    Public Function Save(Optional ByVal FileName As String = "", Optional ByVal UseLatestFormat As Boolean = True, Optional ByVal ZeusVersion As String = "") As Integer
        Dim ReturnVal As Integer

        'If no filename specified then use existing filename
        If FileName = "" Then FileName = _FileName
        ' Refusing only happens when both the argument and the current file name are empty;
        ' nothing is written in that case.
        If FileName = "" Then Return PACKAGE_ERROR.FILENAME_NOT_SPECIFIED

        'If filename at top level is specified then save it
        _Modified = Now()
        ' _Modified is stamped before the write, so it keeps the new time even if the write fails.
        ReturnVal = SavePackage(FileName, UseLatestFormat, ZeusVersion)
        If ReturnVal <> 0 Then
            Return ReturnVal
        Else
            ' Only a successful write changes the current file name and refreshes the HasChanges
            ' backup; on failure both stay as they were.
            _FileName = FileName
            FileCopy(FileName, _BackupFileName)
        End If

    End Function

    ''' <summary>
    ''' Writes the package in one of two forms. A legacy package with UseLatestFormat False goes
    ''' back through _Package. Every other case writes the XML read by Refresh: summary elements, a
    ''' channels element with all channels, and a display element with every page group. Returns 0
    ''' on success (no explicit Return), UNEXPECTED_SAVE_ERROR (5) or OPEN_SAVE_FILE_ERROR (8).
    ''' HasChanges also calls it to write the temp file.
    ''' </summary>
    Private Function SavePackage(ByVal FileName As String, ByVal UseLatestFormat As Boolean, ByVal ZeusVersion As String) As Integer
        Dim fs As FileStream
        Dim xw As XmlTextWriter
        Dim RxHarness As A429.RxChannel
        Dim TxHarness As A429.TxChannel
        Dim RxHarness2 As A717.RxChannel
        Dim TxHarness2 As A717.TxChannel
        Dim RxHarnessM As M1553.Channel
        Dim PG As Display.PageGroup

        ' Uses the same en-GB culture as Refresh, so the CStr dates written below are text that
        ' Refresh's CDate reads back.
        System.Threading.Thread.CurrentThread.CurrentCulture = _CultureInfo

        If _XMLVersion = 1 And UseLatestFormat = False Then
            'If file has been read in from an earlier version and a later version is not being saved then save the package structure to the database not the XML file
            _Package.Update_Package(_Name, _Author, _Company, _Description, "", FileName, 0, _Package.Locked, False, _Project)
            ' A False result from the legacy save becomes UNEXPECTED_SAVE_ERROR (5).
            If _Package.Save(FileName, -1) = False Then
                Return PACKAGE_ERROR.UNEXPECTED_SAVE_ERROR
            End If
        Else

            'Create the XML file to store the definitions
            Try
                ' FileMode.Create replaces any existing file. If the file cannot be opened, for
                ' example because of a bad path or no access, OPEN_SAVE_FILE_ERROR (8) is returned
                ' before anything is written.
                fs = New FileStream(FileName, FileMode.Create)
            Catch ex As Exception
                Return Package.PACKAGE_ERROR.OPEN_SAVE_FILE_ERROR
            End Try
            ' The writer uses UTF-8, and the declaration written below names that encoding.
            xw = New XmlTextWriter(fs, New System.Text.UTF8Encoding())

            'Add an identifier
            With xw
                .Formatting = Formatting.Indented
                'Write the StartDocument node indicating an XML 1.0 document using UTF-8 encoding
                .WriteStartDocument(True)
                'Write the package information
                .WriteStartElement("package")
                ' Always "2.0", so Open never takes the legacy path for a file saved here.
                .WriteAttributeString("version", PACKAGE_FORMAT_VERSION)
                .WriteElementString("name", _Name)
                .WriteElementString("created", CStr(_Created))
                ' Records the time of writing rather than _Modified. This is the line HasChanges
                ' skips.
                .WriteElementString("modified", CStr(Now))
                .WriteElementString("author", _Author)
                .WriteElementString("company", _Company)
                .WriteElementString("project", _Project)
                .WriteElementString("description", _Description)
                .WriteElementString("notes", _Notes)
                .WriteElementString("defaultdevicetype", _DefaultDeviceType)
                .WriteElementString("mrupage", _MRUPage)
                ' Omitted when empty, so reloading such a file leaves MRUAddin at the Nothing that
                ' Close set.
                If (_MRUAddin <> "" And Not _MRUAddin Is Nothing) Then
                    .WriteElementString("mruaddin", _MRUAddin)
                End If
                ' Refresh has no Case for this element, so it is stored but not read back.
                ' HasChanges still counts a different value as a change.
                .WriteElementString("zeusversion", ZeusVersion)

                'Start the Channels element
                .WriteStartElement("channels")

                'Write the channel definitions
                For Each RxHarness In _HW.A429_RxChannels
                    ' Channels are grouped by type in this order: A429 Rx, A429 Tx, A717 Rx, A717
                    ' Tx, M1553. Refresh keeps one counter per type and direction, so the order
                    ' within each group decides which existing channel each one loads into.
                    RxHarness.SaveXML(xw)
                Next

                For Each TxHarness In _HW.A429_TxChannels
                    TxHarness.SaveXML(xw)
                Next

                For Each RxHarness2 In _HW.A717_RxChannels
                    RxHarness2.SaveXML(xw)
                Next

                For Each TxHarness2 In _HW.A717_TxChannels
                    TxHarness2.SaveXML(xw)
                Next

                For Each RxHarnessM In _HW.M1553_Channels
                    RxHarnessM.SaveXML(xw)
                Next

                'End the Channels element
                .WriteEndElement()

                'Start the Display element
                .WriteStartElement("display")

                'Write the Display information
                For Each PG In _PageGroups
                    ' Page groups are written in collection order, which is the order Refresh adds
                    ' them back.
                    PG.SaveXML(xw)
                Next

                'End the Display element
                .WriteEndElement()

                'End the root element
                .WriteEndElement()

                'Write the end of the document, ensuring that all open ended tags are closed and the document is well formed according
                'to the XML 1.0 standards
                .WriteEndDocument()

                'Clean up
                .Close()
            End With
            ' The writer was closed inside the With; the underlying stream is closed here.
            fs.Close()
        End If

    End Function

    '----- LOADING A429 DEFINITIONS ------------
    Private Function LoadA429Defs() As Integer
        ' Fills the A429 channels in _HW from the legacy tables. Each channel row supplies a name
        ' and labels, with SDI names, SSM names and data items. Each Tx channel also gets bus
        ' settings and transmit sets, built down through minor cycles to transmit items and their
        ' preset values. Child rows come from _Package.GetChildRows by parent ID, ordered by Index
        ' where order matters. Any error stops the load and returns A429_DEF_LOAD_ERROR (2).
        Dim BaseChannel As A429.BaseChannel
        Dim TxChannel As A429.TxChannel
        Dim TxHarness As A429.Set
        Dim LabelEnable As A429.Label
        Dim MinorCycle As A429.MinorCycle
        Dim TxSequence As A429.TransmitItem
        Dim Channel As DataRow
        Dim LabelDef As DataRow
        Dim LabelChildren() As DataRow
        Dim MinorFrameChildren() As DataRow
        Dim MinorFrame As DataRow
        Dim MinorCycleChildren() As DataRow
        Dim MinorCycleRow As DataRow
        Dim ItemChildren() As DataRow
        Dim ItemRow As DataRow
        Dim ItemDataChildren() As DataRow
        Dim ItemData As DataRow
        Dim LabelRow As DataRow
        Dim LIChildren() As DataRow
        Dim LIChild As DataRow
        Dim LIDef As DataRow
        Dim Conversion As CONVERSION_TYPE
        Dim a() As String
        Dim Coeff1 As String
        Dim Coeff2 As String
        Dim LabelEnabled As Boolean
        Dim _SSM As A429.SSM_VALUES
        Dim _SDI As A429.SDI_VALUES
        Dim _Parity As PARITY
        Dim SSMValues() As String
        Dim Multiplexor As String

        ' One bad row ends the whole load here; the only per-row tolerance is the Extended column
        ' below.
        On Error GoTo Err_Handler

        ' Get all the data in one go into the application and
        ' cycle around the data to handle the interpretation of the A429 definitions
        For Each Channel In _Package.GetRows(Zeus_Data.Global.TABLENAME.M_A429_CHANNEL, "", "")
            'Work out which type of channel needs configuring
            If Channel.Item("Flow") = "Tx" Then
                ' The collection is indexed by the row's ChannelNo. Nothing is taken to mean the
                ' number does not exist yet, and a new unnamed channel is added.
                BaseChannel = _HW.A429_TxChannels(CInt(Channel.Item("ChannelNo")))

                'Add new channel if channel does not yet exist
                If BaseChannel Is Nothing Then
                    BaseChannel = _HW.A429_TxChannels.Add("", False)
                End If
            Else
                BaseChannel = _HW.A429_RxChannels(CInt(Channel.Item("ChannelNo")))

                'Add new channel if channel does not yet exist
                If BaseChannel Is Nothing Then
                    BaseChannel = _HW.A429_RxChannels.Add("", False)
                End If
            End If

            'First set the extension character
            On Error Resume Next 'Just in case this part of format was not implemented on an older file
            ' Under Resume Next, a missing Extended column, or a BaseChannel that is still
            ' Nothing, is passed over instead of ending the load.
            BaseChannel.ExtendedProperties = Channel.Item("Extended")
            On Error GoTo Err_Handler

            ' The rest of the row is processed only when a channel object was obtained above.
            If Not BaseChannel Is Nothing Then
                With BaseChannel
                    'Set the name, satisfying any observers
                    .Name = Channel.Item("Name")

                    'Get the label information from the package
                    LabelChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_A429_CHANNEL, Zeus_Data.Global.TABLENAME.M_A429_LABEL, CLng(Channel.Item("ID")), "")

                    ' GetChildRows may return Nothing, which is treated as a channel with no
                    ' labels.
                    If Not LabelChildren Is Nothing Then

                        'Load all the labels defined with the system channel
                        For Each LabelDef In LabelChildren

                            'Get the label
                            LabelEnable = .Labels(LabelDef.Item("Octal"))

                            ' A null Logged column means the label is not logged.
                            If Not IsDBNull(LabelDef("Logged")) Then
                                LabelEnabled = LabelDef("Logged")
                            Else
                                LabelEnabled = False '' Default the enable to false
                            End If

                            'The label must exist now
                            With LabelEnable
                                .Name = LabelDef.Item("Name")
                                .SDISpecified = LabelDef.Item("SDISpecified")
                                If .SDISpecified = True Then
                                    ' Columns Name00, Name01, Name10 and Name11 go to SDILabels 0
                                    ' to 3 in that order. An empty value or the text "<not set>"
                                    ' leaves that SDI name as it was.
                                    If (LabelDef.Item("Name00") <> "") And (LabelDef("Name00") <> "<not set>") Then .SDILabels(0).Name = LabelDef.Item("Name00")
                                    If (LabelDef.Item("Name01") <> "") And (LabelDef("Name01") <> "<not set>") Then .SDILabels(1).Name = LabelDef.Item("Name01")
                                    If (LabelDef.Item("Name10") <> "") And (LabelDef("Name10") <> "<not set>") Then .SDILabels(2).Name = LabelDef.Item("Name10")
                                    If (LabelDef.Item("Name11") <> "") And (LabelDef("Name11") <> "<not set>") Then .SDILabels(3).Name = LabelDef.Item("Name11")
                                End If

                                .Logged = LabelEnabled
                                .Comment = LabelDef.Item("Comment")

                                'Set the Label SSMs (if known)
                                If LabelDef.Item("SSM") <> "" Then
                                    ' The SSM column holds up to four names separated by ';', in
                                    ' SSM_VALUES order 0 to 3. Entries beyond the fourth are
                                    ' ignored.
                                    SSMValues = LabelDef.Item("SSM").split(";")

                                    ' Example: "Normal;;Test" sets SSM 0 to Normal, SSM 1 to ""
                                    ' and SSM 2 to Test, and leaves SSM 3 untouched because the
                                    ' array has three entries. The Else belongs to the inner If,
                                    ' so an empty entry clears that name.
                                    If SSMValues.Length > 0 Then If SSMValues(0) <> "" Then LabelEnable.SSMName(CType(0, A429.SSM_VALUES)) = SSMValues(0) Else LabelEnable.SSMName(CType(0, A429.SSM_VALUES)) = ""
                                    If SSMValues.Length > 1 Then If SSMValues(1) <> "" Then LabelEnable.SSMName(CType(1, A429.SSM_VALUES)) = SSMValues(1) Else LabelEnable.SSMName(CType(1, A429.SSM_VALUES)) = ""
                                    If SSMValues.Length > 2 Then If SSMValues(2) <> "" Then LabelEnable.SSMName(CType(2, A429.SSM_VALUES)) = SSMValues(2) Else LabelEnable.SSMName(CType(2, A429.SSM_VALUES)) = ""
                                    If SSMValues.Length > 3 Then If SSMValues(3) <> "" Then LabelEnable.SSMName(CType(3, A429.SSM_VALUES)) = SSMValues(3) Else LabelEnable.SSMName(CType(3, A429.SSM_VALUES)) = ""

                                End If
                            End With

                            'Get all the labelitems associated with this specific label definition
                            LIChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_A429_LABEL, Zeus_Data.Global.TABLENAME.M_A429_LABELITEM, CLng(LabelDef.Item("ID")), "")
                            If Not LIChildren Is Nothing Then

                                'Add all the LabelItems into the collection
                                For Each LIDef In LIChildren

                                    ' Helper.GetConversionType maps the stored ConvType text to a
                                    ' CONVERSION_TYPE.
                                    Conversion = Helper.GetConversionType(LIDef.Item("ConvType"))
                                    Coeff1 = LIDef.Item("ConvForm")

                                    ' For the three signed conversion types, ConvForm holds two
                                    ' values separated by '/'. The first becomes Multiplexor, the
                                    ' second Coeff2, and Coeff1 is passed empty. Example: "0.5/12"
                                    ' gives Multiplexor "0.5", Coeff2 "12" and Coeff1 "". For any
                                    ' other type the whole ConvForm is passed as Coeff1.
                                    If Conversion = CONVERSION_TYPE.CV_TWOSCOMP Or Conversion = CONVERSION_TYPE.CV_SIGNED_BIN Or Conversion = CONVERSION_TYPE.CV_BCD_SSM_SIGN Then
                                        a = Coeff1.Split("/")

                                        If a.Length > 0 Then
                                            Multiplexor = a(0)
                                        End If

                                        If a.Length > 1 Then
                                            Coeff2 = a(1)
                                        End If

                                        ' Clear Coeff 1
                                        Coeff1 = ""
                                    End If

                                    ' The label item's row ID is passed here. Later code uses that
                                    ' same ID, as text, to find this data item when Tx preset
                                    ' values are applied.
                                    LabelEnable.DataItems.Add(LIDef.Item("Name"), LIDef.Item("ID"), LIDef.Item("MSBPos"), LIDef.Item("Sign"), LIDef.Item("FieldLength"), LIDef.Item("MSBWeight"), Conversion, LIDef.Item("Precision"), LIDef.Item("Units"), Coeff1, Coeff2, Multiplexor)
                                Next
                            End If
                        Next
                    End If

                    'If transmit channel then get all the Tx messages stored against this channel
                    If Channel.Item("Flow") = "Tx" Then
                        ' Cast to more appropriate type
                        TxChannel = CType(BaseChannel, A429.TxChannel)

                        'Transmission information
                        If Channel.Item("FlowSpeed") = "High" Then
                            ' FlowSpeed "High" selects high bus speed; any other text selects low.
                            TxChannel.BusSpeed = A429.BUS_SPEED.HIGH
                        Else
                            TxChannel.BusSpeed = A429.BUS_SPEED.LOW
                        End If
                        ' Amplitude is stored in tenths: the column value times 10, rounded by
                        ' CByte with banker's rounding at .5. Example: 5.5 gives 55 and 1.25 gives
                        ' 12. A product that rounds above 255 overflows the Byte and ends the load
                        ' with A429_DEF_LOAD_ERROR.
                        TxChannel.Amplitude = CByte(CDbl(Channel.Item("Amplitude")) * 10)
                        TxChannel.SpeedControlKbps = CDbl(Channel.Item("TransSpeed"))

                        'Now for each Message add a Tx Harness
                        MinorFrameChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_PACKAGE, Zeus_Data.Global.TABLENAME.M_BC_SET, CLng(Channel.Item("TransmissionDefID")), "Index")
                        ' Transmit sets are child rows of the package table linked through the
                        ' channel's TransmissionDefID. They are ordered by Index, so sets are
                        ' added in their stored order.
                        If Not MinorFrameChildren Is Nothing Then

                            For Each MinorFrame In MinorFrameChildren
                                'Add a message to the collection
                                TxHarness = TxChannel.Sets.Add(MinorFrame.Item("Name"), 0)

                                ' Only sets whose Active column is true are made active; the
                                ' others are left as added.
                                If MinorFrame.Item("Active") Then TxHarness.MakeActive()
                                TxHarness.InterwordGap = MinorFrame.Item("InterwordGap")

                                'Set the parity
                                If MinorFrame.Item("Parity") = "Odd" Then
                                    ' A Parity of exactly "Odd" maps to PARITY.GOOD; every other
                                    ' value maps to BAD.
                                    TxHarness.Parity = PARITY.GOOD
                                Else
                                    TxHarness.Parity = PARITY.BAD
                                End If

                                'Set the minor cycle period
                                TxHarness.MinorCyclePeriod = MinorFrame.Item("Period")

                                'Now get the minor cycles linked to it
                                MinorCycleChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_SET, Zeus_Data.Global.TABLENAME.M_BC_MINOR, CLng(MinorFrame.Item("ID")), "Index")
                                ' Minor cycles come from the set's child rows, ordered by Index,
                                ' and are added in that order.
                                If Not MinorCycleChildren Is Nothing Then

                                    For Each MinorCycleRow In MinorCycleChildren

                                        'Add a minor cycle to the TxHarness
                                        MinorCycle = TxHarness.MinorCycles.Add(MinorCycleRow.Item("Name"))

                                        'Add a transmit item for each item specified
                                        ItemChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_MINOR, Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM, CLng(MinorCycleRow.Item("ID")), "Index")
                                        ' Minor cycle items are read in Index order, so the
                                        ' transmit sequence follows the stored order.
                                        If Not ItemChildren Is Nothing Then

                                            For Each ItemRow In ItemChildren

                                                'Get the label transmitted by this item
                                                LabelRow = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_A429_LABEL, CLng(ItemRow.Item("LabelID")))
                                                ' The item's LabelID names a label row. That row's
                                                ' Octal value selects the same Label object that the
                                                ' label section above configured on this channel.
                                                LabelEnable = TxChannel.Labels(LabelRow.Item("Octal"))

                                                'Select the appropriate SDI.
                                                Select Case ItemRow.Item("SDI")
                                                    ' The SDI codes "00" to "11" map to the matching
                                                    ' enum value; anything else, including empty text,
                                                    ' means SDI_ANY.
                                                    Case "00" : _SDI = A429.SDI_VALUES.SDI_00
                                                    Case "01" : _SDI = A429.SDI_VALUES.SDI_01
                                                    Case "10" : _SDI = A429.SDI_VALUES.SDI_10
                                                    Case "11" : _SDI = A429.SDI_VALUES.SDI_11
                                                    Case Else : _SDI = A429.SDI_VALUES.SDI_ANY
                                                End Select

                                                'Select the appropriate SSM.
                                                Select Case ItemRow.Item("SSM")
                                                    ' SSM codes are mapped the same way, with SSM_ANY as
                                                    ' the fallback.
                                                    Case "00" : _SSM = A429.SSM_VALUES.SSM_00
                                                    Case "01" : _SSM = A429.SSM_VALUES.SSM_01
                                                    Case "10" : _SSM = A429.SSM_VALUES.SSM_10
                                                    Case "11" : _SSM = A429.SSM_VALUES.SSM_11
                                                    Case Else : _SSM = A429.SSM_VALUES.SSM_ANY
                                                End Select

                                                'Select the appropriate Parity
                                                If Not IsDBNull(ItemRow.Item("Parity")) Then
                                                    ' Parity text is compared in lower case, so "Odd"
                                                    ' and "GOOD" both give good parity. Any other text,
                                                    ' or a null column, becomes -1 cast to PARITY, which
                                                    ' is passed on as TX_PARITY below.
                                                    Select Case LCase(ItemRow.Item("Parity"))
                                                        Case "odd", "good" : _Parity = PARITY.GOOD
                                                        Case "even", "bad" : _Parity = PARITY.BAD
                                                        Case Else : _Parity = CType(-1, PARITY)
                                                    End Select
                                                Else
                                                    _Parity = CType(-1, PARITY)
                                                End If

                                                'Add the new transmit item to the collection passing a reference to the label
                                                TxSequence = TxHarness.TransmitItems.Add(LabelEnable, _SDI, _SSM, 0)

                                                'Add the transmit item to the minor cycle
                                                MinorCycle.SequenceItems.Add(TxSequence, 0, CType(0, DEVICE.FUNCTION_SEQ_TYPE))

                                                'Finally get all the current values defined for this item
                                                ItemDataChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM, Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM_DATA, CLng(ItemRow.Item("ID")), "")

                                                ' The transmit item was created in the set and then
                                                ' referenced from the minor cycle, so both share one
                                                ' object. Each preset row leads to a
                                                ' receive-direction row whose parent is the label
                                                ' item. That item's ID, as text, finds the data item
                                                ' to set.
                                                If Not ItemDataChildren Is Nothing AndAlso ItemDataChildren.Length > 0 Then
                                                    For Each ItemData In ItemDataChildren
                                                        LIChild = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_A429_DIRECTION_RX, CLng(ItemData.Item("LabelDIReceiveID")))
                                                        TxSequence.SetValue(LabelEnable.DataItems(CStr(LIChild.Item("ID"))), ItemData.Item("Value"), _SSM, CType(_Parity, TX_PARITY))
                                                    Next
                                                Else
                                                    ' No values defined for this harness
                                                    TxSequence.SetValue(0, _SSM, CType(_Parity, TX_PARITY))
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                End With
            End If
        Next

        ' Reached only when every channel row loaded without error.
        Return 0 'All OK

' Any error anywhere in the load comes here and returns 2.
Err_Handler:
        Return PACKAGE_ERROR.A429_DEF_LOAD_ERROR
    End Function

    ''' <summary>
    ''' Fills the A717 channels in _HW from the same legacy tables the A429 loader reads; Refresh
    ''' picks between the two loaders with the package's IsA717 flag. Each label row is a word
    ''' addressed through its Octal value. Rx channels take sync words, word rate and sync policy
    ''' from the Extended column. Tx channels get transmit sets whose subframe slots point at
    ''' transmit items. Any error returns A717_DEF_LOAD_ERROR (6).
    ''' </summary>
    Private Function LoadA717Defs() As Integer
        Dim BaseChannel As A717.BaseChannel
        Dim Word As A717.Word
        Dim RxChannel As A717.RxChannel
        Dim TxChannel As A717.TxChannel
        Dim TxHarness As A717.Set
        Dim A717Configuration As String = ""
        Dim WordEnabled As Boolean
        Dim TxSequence As A717.TransmitItem
        Dim Sequence As A717.SequenceItem
        Dim Channel As DataRow
        Dim Harness As DataRow
        Dim LabelChild As DataRow
        Dim SubFrameChildren() As DataRow
        Dim SubFrame As DataRow
        Dim WordChildren() As DataRow
        Dim Word2 As DataRow
        Dim ItemChildren() As DataRow
        Dim ItemRow As DataRow
        Dim ItemDataChildren() As DataRow
        Dim ItemData As DataRow
        Dim Conversion As CONVERSION_TYPE
        Dim a() As String
        Dim Coeff1 As String
        Dim Coeff2 As String
        Dim Multiplexor As String

        On Error GoTo Err_Handler

        ' Get all the data in one go into the application and
        ' cycle around the data to handle the interpretation of the A717 definitions
        For Each Channel In _Package.GetRows(Zeus_Data.Global.TABLENAME.M_A429_CHANNEL, "", "")
            'Work out which type of channel needs configuring
            If Channel.Item("Flow") = "Tx" Then
                ' Indexed by ChannelNo as in the A429 loader. A missing channel is added with word
                ' rate WR_64.
                BaseChannel = _HW.A717_TxChannels(CInt(Channel.Item("ChannelNo")))

                'Add new channel if channel does not yet exist
                If BaseChannel Is Nothing Then
                    BaseChannel = _HW.A717_TxChannels.Add("", False, A717.WORD_RATE.WR_64)
                End If
            Else
                BaseChannel = _HW.A717_RxChannels(CInt(Channel.Item("ChannelNo")))

                'Add new channel if channel does not yet exist
                If BaseChannel Is Nothing Then
                    BaseChannel = _HW.A717_RxChannels.Add("", False, A717.WORD_RATE.WR_64)
                End If
            End If

            'First set the extension character
            On Error Resume Next    'Just in case this part of format was not implemented on an older file
            ' Under Resume Next, a missing Extended column leaves A717Configuration as it was
            ' instead of ending the load.
            A717Configuration = Channel.Item("Extended")
            On Error GoTo Err_Handler

            If Not BaseChannel Is Nothing Then
                With BaseChannel

                    'Set the name, satisfying any observers
                    .Name = Channel.Item("Name")

                    'If this is an Rx channel then set the subframe sync words
                    If Channel.Item("Flow") = "Rx" And A717Configuration <> "" Then
                        ' Extended is expected as six ';'-separated fields: four hexadecimal sync
                        ' words for subframes 1 to 4, the word rate, and the text True or False
                        ' for the sync policy. With fewer than six fields none of them is applied.
                        ' Example: "1A;2B;3C;4D;64;True" sets sync words 26, 43, 60 and 77, word
                        ' rate 64 and sync policy True.
                        RxChannel = CType(BaseChannel, A717.RxChannel)
                        a = A717Configuration.Split(";")

                        'Set the subframe sync words, word rate and sync policy
                        If a.Length >= 6 Then
                            ' The "&H" prefix makes CInt read the field as hexadecimal. CShort
                            ' then raises an overflow for values above 7FFF, which ends the load.
                            RxChannel(A717.SUBFRAME_TYPE.SUBFRAME_1) = CShort(CInt("&H" & a(0)))
                            RxChannel(A717.SUBFRAME_TYPE.SUBFRAME_2) = CShort(CInt("&H" & a(1)))
                            RxChannel(A717.SUBFRAME_TYPE.SUBFRAME_3) = CShort(CInt("&H" & a(2)))
                            RxChannel(A717.SUBFRAME_TYPE.SUBFRAME_4) = CShort(CInt("&H" & a(3)))
                            RxChannel.WordRate = CByte(CType(a(4), Integer))

                            'set the sync policy
                            If a(5) = "True" Then
                                ' Only the exact text "True" enables the policy; "true" or any
                                ' other text disables it.
                                RxChannel.SyncPolicy = True
                            Else
                                RxChannel.SyncPolicy = False
                            End If
                        End If
                    End If

                    'Get the word information from the package
                    SubFrameChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_A429_CHANNEL, Zeus_Data.Global.TABLENAME.M_A429_LABEL, CLng(Channel.Item("ID")), "")
                    If Not SubFrameChildren Is Nothing Then

                        ' Each label row under the channel describes one word.
                        For Each SubFrame In SubFrameChildren
                            'Get the word to work with
                            Word = .Words(CByte(CInt(SubFrame.Item("Octal")) \ 64), CInt(SubFrame.Item("Octal")) Mod 64)

                            If Not IsDBNull(SubFrame("Logged")) Then
                                ' A null Logged column means the word is not logged.
                                WordEnabled = SubFrame("Logged")
                            Else
                                WordEnabled = False 'Default the enable to false
                            End If

                            'The word must exist now
                            With Word
                                .Name = SubFrame.Item("Name")
                                .Logged = WordEnabled
                                .Comment = SubFrame.Item("Comment")
                            End With

                            'Get all the data items for this word
                            WordChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_A429_LABEL, Zeus_Data.Global.TABLENAME.M_A429_LABELITEM, CLng(SubFrame.Item("ID")), "")
                            If Not WordChildren Is Nothing Then
                                For Each Word2 In WordChildren
                                    Conversion = Helper.GetConversionType(Word2.Item("ConvType"))
                                    Coeff1 = Word2.Item("ConvForm")

                                    ' Signed conversion types split ConvForm into Multiplexor and
                                    ' Coeff2 exactly as the A429 loader does; other types pass
                                    ' ConvForm whole as Coeff1.
                                    If Conversion = CONVERSION_TYPE.CV_TWOSCOMP Or Conversion = CONVERSION_TYPE.CV_SIGNED_BIN Or Conversion = CONVERSION_TYPE.CV_BCD_SSM_SIGN Then
                                        a = Coeff1.Split("/")
                                        If a.Length > 0 Then
                                            Multiplexor = a(0)
                                        End If

                                        If a.Length > 1 Then
                                            Coeff2 = a(1)
                                        End If

                                        ' Clear Coeff 1
                                        Coeff1 = ""
                                    End If

                                    Word.DataItems.Add(Word2.Item("Name"), Word2.Item("ID"), Word2.Item("MSBPos"), Word2.Item("Sign"), Word2.Item("FieldLength"), Word2.Item("MSBWeight"), Conversion, Word2.Item("Precision"), Word2.Item("Units"), Coeff1, Coeff2, Multiplexor)
                                Next Word2
                            End If
                        Next SubFrame
                    End If

                    'If transmit channel then get all the Tx messages stored against this channel
                    If Channel.Item("Flow") = "Tx" Then
                        ' Cast to more appropriate type
                        TxChannel = CType(BaseChannel, A717.TxChannel)

                        'Now for each Message add a Tx Harness
                        SubFrameChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_PACKAGE, Zeus_Data.Global.TABLENAME.M_BC_SET, CLng(Channel.Item("TransmissionDefID")), "Index")
                        ' Transmit sets are found through the channel's TransmissionDefID and
                        ' added in Index order.
                        If Not SubFrameChildren Is Nothing Then
                            For Each SubFrame In SubFrameChildren
                                'Add a message of a particular format
                                TxHarness = TxChannel.Sets.Add(SubFrame.Item("Name"))

                                ' Only sets with the Active column true are made active.
                                If SubFrame.Item("Active") Then TxHarness.MakeActive()

                                'Get the interword gap
                                TxChannel.Amplitude = CType(SubFrame.Item("InterwordGap"), Byte)

                                'Now get the subframes linked to it
                                WordChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_SET, Zeus_Data.Global.TABLENAME.M_BC_MINOR, CLng(SubFrame.Item("ID")), "Index")

                                If Not WordChildren Is Nothing Then

                                    For Each Word2 In WordChildren

                                        'Get the items of the subframe
                                        ItemChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_MINOR, Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM, CLng(Word2.Item("ID")), "Index")
                                        If Not ItemChildren Is Nothing Then

                                            For Each ItemRow In ItemChildren

                                                'If the LabelID is null then the Tx/DI SKIP item has been selected else get the Label.
                                                If IsDBNull(ItemRow.Item("LabelID")) OrElse ItemRow.Item("LabelID") = -1 Then
                                                    ' A null LabelID or -1 marks a skip slot, which uses
                                                    ' transmit item 0 of the set instead of a word's
                                                    ' item.
                                                    TxSequence = TxHarness.TransmitItems(0)
                                                Else
                                                    Harness = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_A429_LABEL, CLng(ItemRow.Item("LabelID")))
                                                    ' The Octal value is split the same way as for the
                                                    ' words above, here on this Tx channel.
                                                    Word = TxChannel.Words(CByte(CInt(Harness.Item("Octal")) \ 64), CInt(Harness.Item("Octal")) Mod 64)

                                                    'Now get the transmit item for this word
                                                    TxSequence = TxHarness.TransmitItems(Word)
                                                End If

                                                'Get the sequence position in the subframe
                                                Sequence = TxHarness(CType(Word2.Item("Index"), A717.SUBFRAME_TYPE))(CInt(ItemRow.Item("Index")))
                                                ' The minor-cycle row's Index, cast to
                                                ' SUBFRAME_TYPE, picks the subframe, and the item
                                                ' row's Index picks the position inside it. The
                                                ' transmit item is assigned to that existing slot
                                                ' rather than appended.
                                                Sequence.TransmitItem = TxSequence

                                                'Select the appropriate Sync.
                                                Select Case ItemRow.Item("Bus")
                                                    ' The Bus column holds the sync pattern. "000" or
                                                    ' "NONE" means none, "101" and "111" select those
                                                    ' patterns, and any other text selects the long
                                                    ' pattern.
                                                    Case "000", "NONE" : Sequence.SyncPattern = A717.SYNC_PATTERN.SP_NONE
                                                    Case "101" : Sequence.SyncPattern = A717.SYNC_PATTERN.SP_101
                                                    Case "111" : Sequence.SyncPattern = A717.SYNC_PATTERN.SP_111
                                                    Case Else : Sequence.SyncPattern = A717.SYNC_PATTERN.SP_LONG
                                                End Select

                                                ' The WordCount column is stored as the transmit
                                                ' item's FunctionRef.
                                                TxSequence.FunctionRef = ItemRow.Item("WordCount")

                                                'Check if there are any changes to the current value
                                                ItemDataChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM, Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM_DATA, CLng(ItemRow.Item("ID")), "")
                                                ' Without preset rows the item gets a single value
                                                ' of 0. With preset rows, each one is applied to the
                                                ' data item found on the word through the receive
                                                ' row's parent ID.
                                                If Not ItemDataChildren Is Nothing AndAlso ItemDataChildren.Length > 0 Then
                                                    For Each ItemData In ItemDataChildren
                                                        LabelChild = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_A429_DIRECTION_RX, CLng(ItemData.Item("LabelDIReceiveID")))
                                                        TxSequence.SetValue(Word(CStr(LabelChild.Item("ID"))), ItemData.Item("Value"))
                                                    Next
                                                Else
                                                    ' No values defined for this harness
                                                    TxSequence.SetValue(0)
                                                End If
                                            Next ItemRow
                                        End If
                                    Next Word2
                                End If
                            Next SubFrame
                        End If
                    End If
                End With
            End If
        Next

        Return 0 'All OK

' Any error in the load returns 6.
Err_Handler:
        Return PACKAGE_ERROR.A717_DEF_LOAD_ERROR
    End Function

    '----- LOADING M1553 DEFINITIONS ------------
    Private Function LoadM1553Defs() As Integer
        ' Fills the single M1553 channel, index 0 of M1553_Channels, from the legacy tables. For
        ' each RT row it loads the mode-code, receive and transmit messages with their word names
        ' and data items. When the MILSTD1553 row enables them, it also builds bus controller sets
        ' down to transmit items with preset values, and RT emulation settings with emulated
        ' message values. Subaddresses 0 and 31 are treated as mode-code subaddresses throughout.
        ' Any error returns M1553_DEF_LOAD_ERROR (3).
        Dim WordIndex As Integer
        Dim Multiplexor As String
        Dim Coeff2 As String
        Dim DestSA As M1553.BaseMessage
        Dim SourceSA As M1553.BaseMessage
        Dim RxChannel As M1553.Channel
        Dim RxSA As M1553.RT
        Dim RxWordSet As M1553.DataWordCollection
        Dim SAText As M1553.BaseMessage
        Dim ModeCodeMsg As M1553.BaseMessage
        Dim ConvType As CONVERSION_TYPE
        Dim DWFlag As Boolean
        Dim WordLogged As Boolean
        Dim BCParity As PARITY
        Dim a() As String
        Dim lstrDescription As String
        Dim Direction As DataRow
        Dim SA As DataRow
        Dim Word As DataRow
        Dim LabelItem As DataRow
        Dim BCSource As DataRow
        Dim BCSource2 As DataRow
        Dim BCTarget As DataRow
        Dim BCTarget2 As DataRow
        Dim M1553Definition As DataRow
        Dim BCSet As DataRow
        Dim BCMinor As DataRow
        Dim BCItem As DataRow
        Dim Label_Data As DataRow
        Dim DIRow As DataRow
        Dim WordRow As DataRow
        Dim SAAlt As DataRow
        Dim RTRow As DataRow
        Dim FrameSeq1553 As DataRow
        Dim RTEMMsg As DataRow
        Dim MsgSA As DataRow
        Dim SAChildren() As DataRow
        Dim WordChildren() As DataRow
        Dim LabelChildren() As DataRow
        Dim DataChildren() As DataRow
        Dim TxSequence As M1553.BusController.TransmitItem
        Dim MinorCycle1553 As M1553.BusController.MinorCycle
        Dim Set1553 As M1553.BusController.Set
        Dim RTEMGenericSet As M1553.RTEmulator.Set
        Dim RTEMGenericMsg As M1553.RTEmulator.Message
        Dim SubAddr As Integer
        Dim BusHalf As M1553.BUS_HALF

        On Error GoTo Err_Handler

        ' Get the only MS1553 channel object
        RxChannel = _HW.M1553_Channels(0)

        ' Nothing here means no channel exists yet, so one is added.
        If RxChannel Is Nothing Then
            'If channel definition does not exist then create it
            RxChannel = _HW.M1553_Channels.Add("", False)
        End If

        If Not RxChannel Is Nothing Then

            ' The channel name is fixed, whatever the tables hold.
            RxChannel.Name = "MIL-STD 1553 Channel"

            'Get the RT information
            For Each Direction In _Package.GetRows(Zeus_Data.Global.TABLENAME.M_1553_RT_INDEX, "", "")
                ' Each RT row is applied to the object the channel's default indexer returns for
                ' its RTNumber, configured in place.
                With Direction
                    'Set the common parameters
                    RxSA = RxChannel(CInt(.Item("RTNumber")))
                    RxSA.Name = .Item("Name")
                    RxSA.Comment = .Item("Comment")

                    'Get the subaddresses under this RT record
                    SAChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_1553_RT_INDEX, Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, CLng(.Item("ID")), "")
                    If Not SAChildren Is Nothing Then
                        For Each SA In SAChildren
                            ' A null Logged column means not logged. The flag applies to every
                            ' message defined under the subaddress.
                            If Not IsDBNull(SA("Logged")) Then
                                WordLogged = SA("Logged")
                            Else
                                WordLogged = False 'Default the enable to false
                            End If

                            'Check if we are dealing with a mode code subaddress
                            If SA.Item("SubAddress") = 0 Or SA.Item("SubAddress") = 31 Then

                                'Get the mode messages and then iterate around the individual data items
                                WordChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, Zeus_Data.Global.TABLENAME.M_1553_WORDITEM, CLng(SA.Item("ID")), "")

                                ' In a mode-code subaddress each word row describes one mode
                                ' message. Its Index, cast to MODE_CODES, selects which message
                                ' gets the name and logging flag.
                                If Not WordChildren Is Nothing Then
                                    For Each Word In WordChildren
                                        RxSA.ModeMessages(CType(Word.Item("Index"), M1553.MODE_CODES)).Name = Word.Item("Name")
                                        RxSA.ModeMessages(CType(Word.Item("Index"), M1553.MODE_CODES)).Logged = WordLogged

                                        LabelChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_1553_WORDITEM, Zeus_Data.Global.TABLENAME.M_1553_DATAITEM, CLng(Word.Item("ID")), "")
                                        If Not LabelChildren Is Nothing Then
                                            For Each LabelItem In LabelChildren

                                                ConvType = Helper.GetConversionType(LabelItem.Item("ConvType"))
                                                lstrDescription = LabelItem.Item("ConvForm")

                                                ' Signed conversion types split ConvForm into
                                                ' Multiplexor and Coeff2 and pass an empty
                                                ' description, as in the ARINC loaders.
                                                If ConvType = CONVERSION_TYPE.CV_TWOSCOMP Or ConvType = CONVERSION_TYPE.CV_SIGNED_BIN Or ConvType = CONVERSION_TYPE.CV_BCD_SSM_SIGN Then
                                                    a = lstrDescription.Split("/")
                                                    If a.Length > 0 Then
                                                        Multiplexor = a(0)
                                                    End If

                                                    If a.Length > 1 Then
                                                        Coeff2 = a(1)
                                                    End If

                                                    ' Clear Coeff 1
                                                    lstrDescription = ""
                                                End If

                                                ' A null DoubleWord column is read as False.
                                                If IsDBNull(Word("DoubleWord")) Then
                                                    DWFlag = False
                                                Else
                                                    DWFlag = Word("DoubleWord")
                                                End If

                                                ' Data items are attached only to mode messages that
                                                ' already carry at least one data word name; items
                                                ' for other mode messages are dropped. The word
                                                ' index passed is always 0.
                                                If RxSA.ModeMessages(CType(Word.Item("Index"), M1553.MODE_CODES)).DataWords.WordNames.Length > 0 Then
                                                    RxSA.ModeMessages(CType(Word.Item("Index"), M1553.MODE_CODES)).DataItems.Add(LabelItem.Item("Name"), LabelItem.Item("ID"), 0, DWFlag, LabelItem.Item("MSBPos"), LabelItem.Item("Sign"), LabelItem.Item("FieldLength"), LabelItem.Item("MSBWeight"), ConvType, LabelItem.Item("Precision"), LabelItem.Item("Units"), lstrDescription, Coeff2, Multiplexor)
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Else

                                'Check if we are dealing with the Rx or Tx set
                                If SA.Item("Flow") = "Rx" Then
                                    ' Flow "Rx" selects the receive message through the RT's
                                    ' default indexer; any other Flow value goes to TxMessages.
                                    RxSA(CInt(SA.Item("SubAddress"))).Name = SA.Item("Name")
                                    RxSA(CInt(SA.Item("SubAddress"))).Logged = WordLogged
                                    RxWordSet = RxSA(CInt(SA.Item("SubAddress"))).DataWords
                                Else
                                    RxSA.TxMessages(CInt(SA.Item("SubAddress"))).Name = SA.Item("Name")
                                    RxSA.TxMessages(CInt(SA.Item("SubAddress"))).Logged = WordLogged
                                    RxWordSet = RxSA.TxMessages(CInt(SA.Item("SubAddress"))).DataWords
                                End If

                                'Word names
                                WordChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, Zeus_Data.Global.TABLENAME.M_1553_WORDITEM, CLng(SA.Item("ID")), "")
                                If Not WordChildren Is Nothing Then
                                    For Each Word In WordChildren
                                        ' Word names are placed by the word row's Index.
                                        RxWordSet.WordName(CInt(Word.Item("Index"))) = Word.Item("Name")

                                        'Data items of the word
                                        LabelChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_1553_WORDITEM, Zeus_Data.Global.TABLENAME.M_1553_DATAITEM, CLng(Word.Item("ID")), "")
                                        If Not LabelChildren Is Nothing Then
                                            For Each LabelItem In LabelChildren

                                                ConvType = Helper.GetConversionType(LabelItem.Item("ConvType"))

                                                ' Only the signed conversion types split ConvForm
                                                ' into Multiplexor and Coeff2 here. ConvForm itself
                                                ' is passed unchanged as the description argument
                                                ' below.
                                                If ConvType = CONVERSION_TYPE.CV_TWOSCOMP Or ConvType = CONVERSION_TYPE.CV_SIGNED_BIN Or ConvType = CONVERSION_TYPE.CV_BCD_SSM_SIGN Then
                                                    lstrDescription = LabelItem.Item("ConvForm")
                                                    a = lstrDescription.Split("/")
                                                    If a.Length > 0 Then
                                                        Multiplexor = a(0)
                                                    End If

                                                    If a.Length > 1 Then
                                                        Coeff2 = a(1)
                                                    End If
                                                End If

                                                If IsDBNull(Word.Item("DoubleWord")) Then
                                                    DWFlag = False
                                                Else
                                                    DWFlag = Word("DoubleWord")
                                                End If

                                                ' Only "Rx" and "Tx" add data items. A row with
                                                ' another Flow gets its names set on TxMessages
                                                ' above but no items.
                                                Select Case SA.Item("Flow")
                                                    Case "Rx"
                                                        RxSA(CInt(SA.Item("SubAddress"))).DataItems.Add(LabelItem.Item("Name"), LabelItem.Item("ID"), CInt(Word.Item("Index")), DWFlag, LabelItem.Item("MSBPos"), LabelItem.Item("Sign"), LabelItem.Item("FieldLength"), LabelItem.Item("MSBWeight"), ConvType, LabelItem.Item("Precision"), LabelItem.Item("Units"), LabelItem.Item("ConvForm"), Coeff2, Multiplexor)

                                                    Case "Tx"
                                                        RxSA.TxMessages(CInt(SA.Item("SubAddress"))).DataItems.Add(LabelItem.Item("Name"), LabelItem.Item("ID"), CInt(Word.Item("Index")), DWFlag, LabelItem.Item("MSBPos"), LabelItem.Item("Sign"), LabelItem.Item("FieldLength"), LabelItem.Item("MSBWeight"), ConvType, LabelItem.Item("Precision"), LabelItem.Item("Units"), LabelItem.Item("ConvForm"), Coeff2, Multiplexor)
                                                End Select
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End With
            Next Direction

            ' The MILSTD1553 row holds the bus control and RT emulation switches and the IDs that
            ' lead to their definitions.
            M1553Definition = _Package.GetMILSTD1553

            'Get the BC communication information (if BC enabled)
            If M1553Definition.Item("BusController") Then
                RxChannel.AllowBusControl = True

                ' BC sets hang off the package table through TransmissionDefID and are added in
                ' Index order.
                SAChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_PACKAGE, Zeus_Data.Global.TABLENAME.M_BC_SET, CLng(M1553Definition.Item("TransmissionDefID")), "Index")
                If Not SAChildren Is Nothing Then
                    For Each BCSet In SAChildren
                        'Add a BC set
                        Set1553 = RxChannel.BusController.Sets.Add(BCSet.Item("Name"), 0)
                        ' Only sets with the Active column true are made active. Period, gap and
                        ' comment are copied straight from the row.
                        If BCSet.Item("Active") Then Set1553.MakeActive()

                        Set1553.MinorCyclePeriod = BCSet.Item("Period")
                        Set1553.IntermessageGap = BCSet.Item("InterwordGap")
                        Set1553.Comment = BCSet.Item("Comment")

                        'Now get the minor cycle information linked to it
                        WordChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_SET, Zeus_Data.Global.TABLENAME.M_BC_MINOR, CLng(BCSet.Item("ID")), "Index")
                        If Not WordChildren Is Nothing Then
                            For Each BCMinor In WordChildren
                                MinorCycle1553 = Set1553.MinorCycles.Add(BCMinor.Item("Name"))

                                'Add a 1553 Tx item for every minor cycle Item
                                LabelChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_MINOR, Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM, CLng(BCMinor.Item("ID")), "Index")
                                If Not LabelChildren Is Nothing Then
                                    For Each BCItem In LabelChildren
                                        ' A null MsgSourceID leaves SourceSA Nothing, and that
                                        ' Nothing is the condition for the preset-value block
                                        ' further down.
                                        If IsDBNull(BCItem.Item("MsgSourceID")) Then
                                            SourceSA = Nothing
                                        Else
                                            ' The subaddress row supplies SubAddress and Flow, and
                                            ' its parent row supplies the RTNumber used to index
                                            ' the channel.
                                            BCSource = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, CLng(BCItem.Item("MsgSourceID")))
                                            BCSource2 = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, CLng(BCItem.Item("MsgSourceID")))

                                            If Not BCSource Is Nothing And Not BCSource2 Is Nothing Then
                                                ' For subaddresses 0 and 31, the item's WordCount
                                                ' column is read as the mode code.
                                                If (BCSource.Item("SubAddress") = 0) Or (BCSource.Item("SubAddress") = 31) Then
                                                    SourceSA = RxChannel(CInt(BCSource2.Item("RTNumber"))).ModeMessages(CType(BCItem.Item("WordCount"), M1553.MODE_CODES))
                                                Else
                                                    If BCSource.Item("Flow") = "Rx" Then
                                                        SourceSA = RxChannel(CInt(BCSource2.Item("RTNumber")))(CInt(BCSource.Item("SubAddress")))
                                                    Else
                                                        SourceSA = RxChannel(CInt(BCSource2.Item("RTNumber"))).TxMessages(CInt(BCSource.Item("SubAddress")))
                                                    End If
                                                End If
                                            End If
                                        End If


                                        ' The destination is resolved the same way as the source.
                                        ' A null MsgDestinationID leaves DestSA Nothing.
                                        If IsDBNull(BCItem.Item("MsgDestinationID")) Then
                                            DestSA = Nothing
                                        Else
                                            BCTarget = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, CLng(BCItem.Item("MsgDestinationID")))
                                            BCTarget2 = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, CLng(BCItem.Item("MsgDestinationID")))

                                            If Not BCTarget Is Nothing And Not BCTarget2 Is Nothing Then
                                                If (BCTarget.Item("SubAddress") = 0) Or (BCTarget.Item("SubAddress") = 31) Then
                                                    DestSA = RxChannel(CInt(BCTarget2.Item("RTNumber"))).ModeMessages(CType(BCItem.Item("WordCount"), M1553.MODE_CODES))
                                                Else
                                                    If BCTarget.Item("Flow") = "Rx" Then
                                                        DestSA = RxChannel(CInt(BCTarget2.Item("RTNumber")))(CInt(BCTarget.Item("SubAddress")))
                                                    Else
                                                        DestSA = RxChannel(CInt(BCTarget2.Item("RTNumber"))).TxMessages(CInt(BCTarget.Item("SubAddress")))
                                                    End If
                                                End If
                                            End If
                                        End If

                                        'Work out the parity of the set
                                        If BCSet.Item("Parity") = "Odd" Then
                                            ' The parity comes from the set row, so every item in
                                            ' a set starts with it.
                                            BCParity = PARITY.GOOD
                                        Else
                                            BCParity = PARITY.BAD
                                        End If

                                        'Get the bus half and add the item
                                        If BCItem.Item("Bus") = "A" Then
                                            ' Bus "A" selects bus half A; any other value selects
                                            ' B.
                                            BusHalf = M1553.BUS_HALF.A
                                        Else
                                            BusHalf = M1553.BUS_HALF.B
                                        End If

                                        ' The item is added to the set first and then placed in
                                        ' the minor cycle on the chosen bus half, so both refer to
                                        ' the same object.
                                        TxSequence = Set1553.TransmitItems.Add(SourceSA, DestSA, BCParity, CInt(BCItem.Item("WordCount")))
                                        MinorCycle1553.SequenceItems.Add(TxSequence, BusHalf)

                                        'Add the values if they exist (values sent by the BC itself)
                                        If SourceSA Is Nothing Then
                                            ' Each value row's WordDIReceiveID leads up to its
                                            ' data item row, and from there to the word row that
                                            ' supplies the word index.
                                            DataChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM, Zeus_Data.Global.TABLENAME.M_BC_MINOR_ITEM_DATA, CLng(BCItem.Item("ID")), "")
                                            If Not DataChildren Is Nothing Then
                                                For Each Label_Data In DataChildren
                                                    DIRow = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_LABEL_RX, CLng(Label_Data.Item("WordDIReceiveID")))
                                                    WordRow = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_DATAITEM, CLng(DIRow.Item("ID")))

                                                    ' A null Parity or "Odd" gives good parity, anything
                                                    ' else bad. This replaces the set's parity for the
                                                    ' values that follow.
                                                    If IsDBNull(Label_Data.Item("Parity")) OrElse Label_Data.Item("Parity") = "Odd" Then
                                                        BCParity = PARITY.GOOD
                                                    Else
                                                        BCParity = PARITY.BAD
                                                    End If

                                                    ' Mode messages use word index 0; other messages use
                                                    ' the word row's Index.
                                                    If TypeOf DestSA Is M1553.ModeMessage Then
                                                        WordIndex = 0
                                                    Else
                                                        WordIndex = CInt(WordRow.Item("Index"))
                                                    End If

                                                    ' A data item ID that the destination message does
                                                    ' not recognise is skipped rather than raising an
                                                    ' error.
                                                    If Not DestSA(CStr(DIRow.Item("ID"))) Is Nothing Then
                                                        TxSequence.SetValue(WordIndex, DestSA(CStr(DIRow.Item("ID"))), Label_Data.Item("Value"), BCParity)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            End If

            'Get the RT emulation information (if RT emulation enabled)
            If M1553Definition.Item("RTEmulator") Then
                ' RT emulation definitions hang off the package table through RTemDefID.
                RxChannel.AllowRTEmulation = True

                SAChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_PACKAGE, Zeus_Data.Global.TABLENAME.M_RTEMDEF, CLng(M1553Definition.Item("RTemDefID")), "")
                If Not SAChildren Is Nothing Then
                    For Each SAAlt In SAChildren
                        'Now set the configuration details in the RT
                        RTRow = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_1553_RT_INDEX, CLng(SAAlt("RTID")))
                        RxSA = RxChannel(CInt(RTRow.Item("RTNumber")))

                        ' Emulation is switched on only when the bus half is not NONE. A NONE row
                        ' still sets the status word and the options below.
                        If SAAlt("BusEmulation") <> M1553.EMULATED_BUS_HALF.NONE Then
                            RxSA.Emulated = True
                            RxSA.EmulatedBusHalf = CType(SAAlt("BusEmulation"), M1553.EMULATED_BUS_HALF)
                        End If

                        RxSA.EmulatedStatusWord.LoadRawStatusWord(CInt(SAAlt("Status")))
                        ' Null optional columns leave the RT's current wrap-around subaddress and
                        ' DBC setting unchanged.
                        If Not IsDBNull(SAAlt("WrapAroundSA")) Then
                            RxSA.EmulatedWrapAroundSA = CInt(SAAlt("WrapAroundSA"))
                        End If
                        If Not IsDBNull(SAAlt("WillAcceptDBC")) Then
                            RxSA.EmulatedWillAcceptDBC = SAAlt("WillAcceptDBC")
                        End If

                        ' Emulation sets are added in Index order with their comment. Only those
                        ' flagged Active are made active.
                        WordChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_RTEMDEF, Zeus_Data.Global.TABLENAME.M_RTEMSET, CLng(SAAlt("ID")), "Index")
                        If Not WordChildren Is Nothing Then
                            For Each FrameSeq1553 In WordChildren
                                RTEMGenericSet = RxSA.EmulationSets.Add(FrameSeq1553.Item("Name"))
                                RTEMGenericSet.Comment = FrameSeq1553.Item("Comment")
                                If FrameSeq1553.Item("Active") Then RTEMGenericSet.MakeActive()

                                'Now for each set get the messages
                                LabelChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_RTEMSET, Zeus_Data.Global.TABLENAME.M_RTEMMESSAGE, CLng(FrameSeq1553.Item("ID")), "")
                                If Not LabelChildren Is Nothing Then
                                    For Each RTEMMsg In LabelChildren
                                        MsgSA = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, CLng(RTEMMsg.Item("MsgID")))

                                        SubAddr = MsgSA.Item("SubAddress")
                                        ' Mod 31 folds both mode-code subaddresses onto message
                                        ' slot 0 and leaves the others unchanged. Examples: 0 and
                                        ' 31 give slot 0, 5 gives 5, 30 gives 30.
                                        RTEMGenericMsg = RTEMGenericSet.Messages(SubAddr Mod 31)
                                        If SubAddr = 0 Or SubAddr = 31 Then
                                            DataChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_RTEMMESSAGE, Zeus_Data.Global.TABLENAME.M_RTEMMESSAGEITEM, CLng(RTEMMsg.Item("ID")), "")
                                            If Not DataChildren Is Nothing Then
                                                For Each Label_Data In DataChildren
                                                    DIRow = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_LABEL_RX, CLng(Label_Data.Item("WordDIReceiveID")))
                                                    WordRow = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_DATAITEM, CLng(DIRow.Item("ID")))

                                                    'Set the parity
                                                    If Label_Data.Item("Parity") = "Odd" Then
                                                        BCParity = PARITY.GOOD
                                                    Else
                                                        BCParity = PARITY.BAD
                                                    End If

                                                    'In mode command messages the data of the transmit BIT word is held at word index 1
                                                    ModeCodeMsg = RxSA.ModeMessages(CType(WordRow.Item("Index"), M1553.MODE_CODES))
                                                    ' Every mode code other than the transmit BIT word
                                                    ' uses word index 0. The value is skipped when the
                                                    ' mode message lacks that data item.
                                                    If WordRow.Item("Index") = M1553.MODE_CODES.TRANSMIT_BIT_WORD Then
                                                        WordIndex = 1
                                                    Else
                                                        WordIndex = 0
                                                    End If

                                                    If Not ModeCodeMsg(CStr(DIRow.Item("ID"))) Is Nothing Then
                                                        RTEMGenericMsg.SetValue(WordIndex, ModeCodeMsg(CStr(DIRow.Item("ID"))), Label_Data.Item("Value"), BCParity)
                                                    End If
                                                Next
                                            End If
                                        Else
                                            'Non-mode code word arrangement allows for any number of words
                                            SAText = RxSA.TxMessages(SubAddr)

                                            ' For ordinary subaddresses, data items are looked up
                                            ' on the RT's transmit message for that subaddress.
                                            ' The word row's Index gives the word position.
                                            DataChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_RTEMMESSAGE, Zeus_Data.Global.TABLENAME.M_RTEMMESSAGEITEM, CLng(RTEMMsg.Item("ID")), "")
                                            If Not DataChildren Is Nothing Then
                                                For Each Label_Data In DataChildren
                                                    DIRow = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_LABEL_RX, CLng(Label_Data.Item("WordDIReceiveID")))
                                                    WordRow = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_DATAITEM, CLng(DIRow.Item("ID")))

                                                    'Set the parity
                                                    If Label_Data.Item("Parity") = "Odd" Then
                                                        BCParity = PARITY.GOOD
                                                    Else
                                                        BCParity = PARITY.BAD
                                                    End If

                                                    RTEMGenericMsg.SetValue(CInt(WordRow.Item("Index")), SAText(CStr(DIRow.Item("ID"))), Label_Data.Item("Value"), BCParity)
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If

        ' Reached only when every row loaded without error.
        Return 0 'All OK

' Any error in the load returns 3.
Err_Handler:
        Return PACKAGE_ERROR.M1553_DEF_LOAD_ERROR
    End Function

    '----- LOADING DISPLAY DEFINITIONS ------------
    Private Function LoadDisplayDefs() As Integer
        ' Rebuilds the page groups from the legacy display tables: groups, pages and page items in
        ' Index order. Colours and fonts are parsed from text by ColorConverter and FontConverter.
        ' Textboxes bind to the live value of an A429, A717 or M1553 data item, so the channel
        ' loaders must already have run; Refresh calls this after them. Buttons get actions parsed
        ' from a ';'-separated list. Any error returns DISPLAY_DEF_LOAD_ERROR (4).
        Dim TxSA As Object
        Dim LineColor As New System.Drawing.ColorConverter
        Dim ActionDefn As String
        Dim Actions() As String
        Dim DI As DorbeRen.Data.BaseDataSource
        Dim FontSelection As New System.Drawing.FontConverter
        Dim Colours() As String
        Dim Position() As String
        Dim ActionParam As String
        Dim DP As DorbeRen.Display.Page
        Dim PC As DorbeRen.Display.PageGroup
        Dim DPI As DorbeRen.Display.PageItem.Base
        Dim DisplayDef As DataRow
        Dim PG As DataRow
        Dim PI As DataRow
        Dim DisplayDefChildren() As DataRow
        Dim PGChildren() As DataRow
        Dim PIChildren() As DataRow
        Dim _SDI As A429.SDI_VALUES
        Dim Channel As DataRow
        Dim Label As DataRow
        Dim Word As DataRow
        Dim SubFrame As DataRow
        Dim A717Word As A717.Word
        Dim A717Item As A717.DataItem
        Dim RxLabelEnable As A429.DataItem
        Dim Label429 As A429.Label
        Dim SubFrame2 As DataRow
        Dim Direction1553 As DataRow
        Dim SA As DataRow
        Dim M1553Msg As M1553.BaseMessage
        Dim M1553Item As M1553.DataItem
        Dim k As Integer
        Dim A As DorbeRen.Display.Action.Base
        Dim RTNo() As DataRow
        Dim SequenceNo As DataRow
        Dim PageGroupRow As DataRow
        Dim PageRow As DataRow

        On Error GoTo Err_Handler

        'Clear the page group collection
        PageGroups.Clear()

        ' Page groups are children of the package's display definition row, read in Index order.
        DisplayDefChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_DISPLAYDEF, Zeus_Data.Global.TABLENAME.M_PAGEGROUP, CLng(_Package.GetDisplayDef.Item("ID")), "Index")
        If Not DisplayDefChildren Is Nothing Then
            For Each DisplayDef In DisplayDefChildren

                'Create the Page Group
                PC = _PageGroups.Add(DisplayDef.Item("Name"))
                PC.Comment = DisplayDef.Item("Comment")

                'Read in the pages of the page group
                PGChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_PAGEGROUP, Zeus_Data.Global.TABLENAME.M_PAGE, CLng(DisplayDef.Item("ID")), "Index")
                If Not PGChildren Is Nothing Then
                    For Each PG In PGChildren
                        ' Each page is added with its database ID as well as its name.
                        DP = PC.Pages.Add(PG.Item("Name"), PG.Item("ID"))
                        With DP
                            ' ColorConverter accepts a colour name such as Red or an R, G, B list.
                            ' Text it cannot parse ends the load.
                            .BackColour = LineColor.ConvertFromString(PG.Item("Colour"))

                            'If the default foreground colours have changed then save them otherwise the default setting will be used for any existing pages
                            If PG.Item("PICaptionColour") <> "" Then .ForeColour = LineColor.ConvertFromString(PG.Item("PICaptionColour"))
                            ' An empty caption colour or font leaves the page's defaults in place.
                            If PG.Item("PICaptionFont") <> "" Then .Font = FontSelection.ConvertFromString(PG.Item("PICaptionFont"))

                            .Comment = PG.Item("Comment")

                            'Add all the Display Items to the Page
                            PIChildren = _Package.GetChildRows(Zeus_Data.Global.TABLENAME.M_PAGE, Zeus_Data.Global.TABLENAME.M_PAGEITEM, CLng(PG.Item("ID")), "Index")
                            If Not PIChildren Is Nothing Then
                                For Each PI In PIChildren

                                    ' Helper.GetControlType turns the stored ControlType text into
                                    ' the control type that selects the branch below.
                                    DPI = .PageItems.Add(Helper.GetControlType(CStr(PI.Item("ControlType"))), CStr(PI.Item("name")))

                                    With DPI
                                        .Text = PI.Item("Label")
                                        .Font = FontSelection.ConvertFromString(PI.Item("Font"))
                                        .Comment = PI.Item("Comment")
                                        .Enabled = PI.Item("Enabled")
                                        .Locked = PI.Item("Locked")
                                        .Visible = PI.Item("Visible")

                                        'Setup the colours of the item
                                        Colours = PI.Item("Colour").Split(";")
                                        ' Colour holds the foreground and background colours
                                        ' separated by ';'. Fewer than two entries raises an error
                                        ' that ends the load.
                                        .ForeColour = LineColor.ConvertFromString(Colours(0))
                                        .BackColour = LineColor.ConvertFromString(Colours(1))

                                        'Setup its position and size
                                        Position = PI.Item("Position").Split(";")
                                        ' Position holds x;y;height;width, so Size takes the
                                        ' fourth value as width and the third as height. Example:
                                        ' "10;20;30;100" places the item at (10, 20) with a size
                                        ' of 100 by 30.
                                        .Size = New System.Drawing.Size(CInt(Position(3)), CInt(Position(2)))
                                        .Location = New Point(CInt(Position(0)), CInt(Position(1)))

                                        Select Case .ControlType
                                            Case Display.CONTROL_TYPE.LABEL
                                                With CType(DPI, Display.PageItem.Label)
                                                    ' A null Border keeps the control's default border;
                                                    ' True gives width 1 and False 0. Labels, panels and
                                                    ' textboxes treat it the same way.
                                                    If Not IsDBNull(PI("Border")) Then
                                                        If PI("Border") Then
                                                            .BorderWidth = 1
                                                        Else
                                                            .BorderWidth = 0
                                                        End If
                                                    End If
                                                End With
                                            Case Display.CONTROL_TYPE.PANEL
                                                With CType(DPI, Display.PageItem.Panel)
                                                    If Not IsDBNull(PI("Border")) Then
                                                        If PI("Border") Then
                                                            .BorderWidth = 1
                                                        Else
                                                            .BorderWidth = 0
                                                        End If
                                                    End If
                                                End With
                                            Case Display.CONTROL_TYPE.TEXTBOX
                                                With CType(DPI, Display.PageItem.Textbox)

                                                    'Only do something if a border is specified
                                                    If Not IsDBNull(PI("Border")) Then
                                                        If PI("Border") Then
                                                            .BorderWidth = 1
                                                        Else
                                                            .BorderWidth = 0
                                                        End If
                                                    End If

                                                    'Set the value source - this will correspond to the current value of the defined signal.
                                                    DI = Nothing 'Reset the databinding object
                                                    ' LabelDIReceiveID leads to an ARINC value and
                                                    ' WordDIReceiveID to a 1553 value. If both are set,
                                                    ' the 1553 source wins because it is assigned later.
                                                    ' If neither is set, a Nothing source is still
                                                    ' added.
                                                    If Not IsDBNull(PI.Item("LabelDIReceiveID")) Then
                                                        ' IsA717 decides for the whole package whether ARINC
                                                        ' IDs refer to A717 or A429 channels.
                                                        If IsA717() Then
                                                            'Find the A717 channel from the master parent going up
                                                            Word = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_A429_DIRECTION_RX, CLng(PI.Item("LabelDIReceiveID")))
                                                            ' The chain climbs from the receive-direction row to
                                                            ' its label item row, then to the label row, then to
                                                            ' the channel row, the same tables LoadA717Defs
                                                            ' filled.
                                                            Label = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_A429_DIRECTION_RX, CLng(PI.Item("LabelDIReceiveID")))
                                                            SubFrame = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_A429_LABELITEM, CLng(Label.Item("ID")))
                                                            Channel = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_A429_LABEL, CLng(SubFrame.Item("ID")))

                                                            ' Binding is skipped, leaving the source Nothing,
                                                            ' when _HW has no channel at the stored ChannelNo
                                                            ' for that direction.
                                                            If (Channel.Item("Flow") = "Tx" And Not _HW.A717_TxChannels(CInt(Channel.Item("ChannelNo"))) Is Nothing) Or (Channel.Item("Flow") = "Rx" And Not _HW.A717_RxChannels(CInt(Channel.Item("ChannelNo"))) Is Nothing) Then
                                                                'Get the appropriate word
                                                                If Channel.Item("Flow") = "Tx" Then
                                                                    ' The label row's Octal value is split into the two
                                                                    ' word indexes as in LoadA717Defs; for example 130
                                                                    ' gives Words(2, 2).
                                                                    A717Word = _HW.A717_TxChannels(CInt(Channel.Item("ChannelNo"))).Words(CByte(CInt(SubFrame.Item("Octal")) \ 64), CInt(SubFrame.Item("Octal")) Mod 64)
                                                                Else
                                                                    A717Word = _HW.A717_RxChannels(CInt(Channel.Item("ChannelNo"))).Words(CByte(CInt(SubFrame.Item("Octal")) \ 64), CInt(SubFrame.Item("Octal")) Mod 64)
                                                                End If

                                                                'Set the data binding
                                                                A717Item = A717Word(CStr(Label.Item("ID")))
                                                                ' The data item is found on the word by the label
                                                                ' item ID as text, and its Value becomes the bound
                                                                ' source.
                                                                DI = A717Item.Value
                                                            End If

                                                        Else
                                                            'Find the A429 channel from the master parent going up
                                                            Word = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_A429_DIRECTION_RX, CLng(PI.Item("LabelDIReceiveID")))
                                                            Label = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_A429_DIRECTION_RX, CLng(PI.Item("LabelDIReceiveID")))
                                                            SubFrame = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_A429_LABELITEM, CLng(Label.Item("ID")))
                                                            Channel = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_A429_LABEL, CLng(SubFrame.Item("ID")))

                                                            If (Channel.Item("Flow") = "Tx" And Not _HW.A429_TxChannels(CInt(Channel.Item("ChannelNo"))) Is Nothing) Or (Channel.Item("Flow") = "Rx" And Not _HW.A429_RxChannels(CInt(Channel.Item("ChannelNo"))) Is Nothing) Then
                                                                'Get the appropriate SDI
                                                                Select Case Word.Item("SDI")
                                                                    ' The direction row's SDI column chooses which
                                                                    ' SDI-specific value of the data item is bound.
                                                                    ' Anything other than "00" to "11" binds SDI_ANY.
                                                                    Case "00" : _SDI = A429.SDI_VALUES.SDI_00
                                                                    Case "01" : _SDI = A429.SDI_VALUES.SDI_01
                                                                    Case "10" : _SDI = A429.SDI_VALUES.SDI_10
                                                                    Case "11" : _SDI = A429.SDI_VALUES.SDI_11
                                                                    Case Else : _SDI = A429.SDI_VALUES.SDI_ANY
                                                                End Select

                                                                'Get the appropriate label
                                                                If Channel.Item("Flow") = "Tx" Then
                                                                    ' The label is fetched by Octal from the channel of
                                                                    ' the stored direction.
                                                                    Label429 = _HW.A429_TxChannels(CInt(Channel.Item("ChannelNo"))).Labels(SubFrame.Item("Octal"))
                                                                Else
                                                                    Label429 = _HW.A429_RxChannels(CInt(Channel.Item("ChannelNo"))).Labels(SubFrame.Item("Octal"))
                                                                End If

                                                                'Set the data binding
                                                                RxLabelEnable = Label429.DataItems(CStr(Label.Item("ID")))
                                                                DI = RxLabelEnable.Value(_SDI)
                                                            End If
                                                        End If
                                                    End If

                                                    If Not IsDBNull(PI.Item("WordDIReceiveID")) Then
                                                        'Get the underlying data item
                                                        SubFrame2 = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_LABEL_RX, CLng(PI.Item("WordDIReceiveID")))
                                                        ' The 1553 chain climbs from the receive row to the
                                                        ' data item row, its word row, the subaddress row
                                                        ' and finally the RT row that holds RTNumber.
                                                        Word = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_DATAITEM, CLng(SubFrame2.Item("ID")))
                                                        Direction1553 = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_WORDITEM, CLng(Word.Item("ID")))
                                                        SA = _Package.GetParentRow(Zeus_Data.Global.TABLENAME.M_1553_SUBADDR, CLng(Direction1553.Item("ID")))

                                                        ' Only channel 0 is consulted, the single channel
                                                        ' that LoadM1553Defs fills.
                                                        If Not _HW.M1553_Channels(0) Is Nothing Then
                                                            ' For subaddresses 0 and 31, the word row's Index
                                                            ' selects a mode message. Otherwise Flow "Tx"
                                                            ' selects a transmit message and anything else the
                                                            ' receive message.
                                                            If Direction1553.Item("SubAddress") = 0 Or Direction1553.Item("SubAddress") = 31 Then
                                                                M1553Msg = _HW.M1553_Channels(0)(CInt(SA.Item("RTNumber"))).ModeMessages(CType(Word.Item("Index"), M1553.MODE_CODES))
                                                            Else
                                                                If Direction1553.Item("Flow") = "Tx" Then
                                                                    M1553Msg = _HW.M1553_Channels(0)(CInt(SA.Item("RTNumber"))).TxMessages(CInt(Direction1553.Item("SubAddress")))
                                                                Else
                                                                    M1553Msg = _HW.M1553_Channels(0)(CInt(SA.Item("RTNumber")))(CInt(Direction1553.Item("SubAddress")))
                                                                End If
                                                            End If

                                                            M1553Item = M1553Msg(CStr(SubFrame2.Item("ID")))
                                                            ' A data item that the message does not recognise
                                                            ' leaves the source Nothing.
                                                            If M1553Item Is Nothing Then
                                                                DI = Nothing
                                                            Else
                                                                DI = M1553Item.Value
                                                            End If
                                                        End If
                                                    End If

                                                    ' Always added, with a Nothing source when nothing
                                                    ' could be resolved.
                                                    .BoundSources.Add(DI, 0)

                                                    'If the Header flag is set then create a Text Header Item
                                                    If PI.Item("HeaderVisible") Then
                                                        ' A visible header moves the textbox down 20 pixels.
                                                        ' A label with the same name and text takes the
                                                        ' original position, width 100 from Position and
                                                        ' height 20, in a 12-point regular font of the
                                                        ' page's family. Example: with Position
                                                        ' "10;20;30;100" the textbox moves to (10, 40) and
                                                        ' the header fills (10, 20) at 100 by 20.
                                                        DPI.Location = New Point(DPI.Location.X, DPI.Location.Y + 20)

                                                        'Add the Text as a simple description to the Page
                                                        DPI = DP.PageItems.Add(Display.CONTROL_TYPE.LABEL, CStr(PI.Item("name")))
                                                        ' DPI now refers to the header label. The enclosing
                                                        ' With still targets the textbox, because With
                                                        ' evaluates its object only once.
                                                        DPI.Text = PI.Item("Label")
                                                        DPI.Size = New System.Drawing.Size(CInt(Position(3)), 20)
                                                        DPI.Location = New Point(CInt(Position(0)), CInt(Position(1)))
                                                        DPI.Font = New System.Drawing.Font(DP.Font.FontFamily, 12, System.Drawing.FontStyle.Regular)

                                                        'Set the foreground colour defaults
                                                        DPI.ForeColour = DP.ForeColour
                                                    End If
                                                End With
                                            Case Display.CONTROL_TYPE.BUTTON
                                                With CType(DPI, Display.PageItem.Button)
                                                    ' Action holds entries of the form Name(param)
                                                    ' separated by ';'. Empty entries, such as the one
                                                    ' after a trailing ';', are skipped.
                                                    If PI.Item("Action") <> "" Then

                                                        'Add all the actions defined
                                                        ActionDefn = PI.Item("Action")
                                                        Actions = ActionDefn.Split(";")
                                                        For k = 0 To Actions.Length - 1
                                                            If Actions(k) <> "" Then
                                                                'Configure the action
                                                                ActionDefn = Mid(Actions(k), 1, InStr(Actions(k), "(") - 1)
                                                                ' The name is the text before the first '(' and the
                                                                ' parameter is everything after it with every ')'
                                                                ' removed. Example: "ChangeSet(12,4)" gives
                                                                ' ChangeSet and "12,4". An entry without '(' makes
                                                                ' Mid fail on a negative length and ends the load
                                                                ' with DISPLAY_DEF_LOAD_ERROR.
                                                                ActionParam = Mid(Actions(k), InStr(Actions(k), "(") + 1).Replace(")", "") 'Param holds the DatabaseID (as at version 3.08)

                                                                Select Case ActionDefn
                                                                    Case "ChangeSet"
                                                                        'Format is: ChangeSet(transmission def id, set id)
                                                                        TxSA = Nothing
                                                                        ' ChangeSet parameters are the transmission
                                                                        ' definition ID, then the set ID. The set row's
                                                                        ' Index then selects the set on the target channel.
                                                                        SequenceNo = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_BC_SET, CLng(Mid(ActionParam, InStr(ActionParam, ",") + 1)))
                                                                        RTNo = _Package.GetRows(Zeus_Data.Global.TABLENAME.M_A429_CHANNEL, "TransmissionDefID = " & CLng(Mid(ActionParam, 1, InStr(ActionParam, ",") - 1)), "")
                                                                        ' A429 channel rows with that TransmissionDefID are
                                                                        ' tried first. When none match, the 1553 transmit RT
                                                                        ' definitions are searched, and a match takes the
                                                                        ' set from channel 0's bus controller.
                                                                        If RTNo.Length = 0 Then
                                                                            'Attempt the Mil Std 1553 sets next
                                                                            RTNo = _Package.GetRows(Zeus_Data.Global.TABLENAME.M_1553_XMIT_RT_DEFINITION, "TransmissionDefID = " & CLng(Mid(ActionParam, 1, InStr(ActionParam, ",") - 1)), "")
                                                                            If RTNo.Length > 0 And _HW.M1553_Channels.Count > 0 Then TxSA = _HW.M1553_Channels(0).BusController(CInt(SequenceNo.Item("Index")))
                                                                        ElseIf _HW.A429_TxChannels.Count > RTNo(0).Item("ChannelNo") Then
                                                                            ' For an A429 match the set comes from the Tx
                                                                            ' channel at the row's ChannelNo, but only if _HW
                                                                            ' holds more Tx channels than that number. In every
                                                                            ' case the action is added below only when a target
                                                                            ' set was found.
                                                                            TxSA = _HW.A429_TxChannels(CInt(RTNo(0).Item("ChannelNo"))).Sets(CInt(SequenceNo.Item("Index")))
                                                                        End If

                                                                        'This command now has a suitable target
                                                                        If Not TxSA Is Nothing Then A = .Actions.Add(Display.ACTION_TYPE.CHANGE_SET)
                                                                    ' GotoPage parameters are the page group ID, then
                                                                    ' the page ID. Both halves go through CLng, so
                                                                    ' non-numeric text ends the load.
                                                                    Case "GotoPage"
                                                                        PageGroupRow = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_PAGEGROUP, CLng(Mid(ActionParam, 1, InStr(ActionParam, ",") - 1)))
                                                                        PageRow = _Package.GetRow(Zeus_Data.Global.TABLENAME.M_PAGE, CLng(Mid(ActionParam, InStr(ActionParam, ",") + 1)))
                                                                        A = .Actions.Add(Display.ACTION_TYPE.GOTO_PAGE)
                                                                    Case "Execute"
                                                                        A = .Actions.Add(Display.ACTION_TYPE.EXECUTE)
                                                                        ' Execute stores the parameter as the command with
                                                                        ' every double quote removed. Example:
                                                                        ' Execute("run.bat") gives the command run.bat.
                                                                        CType(A, Display.Action.Execute).Command = ActionParam.Replace("""", "")
                                                                End Select
                                                            End If
                                                        Next
                                                    End If
                                                End With
                                            Case Else
                                                'Not supported
                                        End Select
                                    End With

                                Next
                            End If
                        End With
                    Next
                End If
            Next
        End If
        ' Reached only when every group, page and item loaded without error.
        Return 0

Err_Handler:
        Return PACKAGE_ERROR.DISPLAY_DEF_LOAD_ERROR
    End Function

    ''' <summary>
    ''' True only when an ARINC429 row exists and its IsA717 column is non-null and true; a missing
    ''' row or a null column reads as A429. Refresh makes the same choice when picking LoadA717Defs,
    ''' so display bindings follow the loader that ran.
    ''' </summary>
    Private Function IsA717() As Boolean
        Dim ARINC429Definition As DataRow
        Dim Legacy As Integer

        'Get the ARINC 429 based definitions and check if this is an ARINC 717 Channel
        ARINC429Definition = _Package.GetARINC429
        If ARINC429Definition Is Nothing OrElse IsDBNull(ARINC429Definition("IsA717")) Then
            Legacy = 0
        Else
            Legacy = 1
        End If

        ' OrElse stops before CBool when Legacy is 0, so a missing row or a DBNull is never
        ' converted.
        If Legacy = 0 OrElse Not CBool(ARINC429Definition("IsA717")) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Written as the version attribute of every XML save. Open and Refresh parse any version other
    ''' than 1 as XML.
    ''' </summary>
    Private Const PACKAGE_FORMAT_VERSION As String = "2.0"    'File structure version

#Region " Member variables "
    ''' <summary>
    ''' Set once by the constructor and shared with the page group and function collections. Close
    ''' and Refresh change its contents in place.
    ''' </summary>
    Private _HW As DorbeRen.HW
    ''' <summary>
    ''' Refresh and SavePackage apply this culture to the thread, so dates are written and parsed as
    ''' day/month/year with the same separators on both sides.
    ''' </summary>
    Private _CultureInfo As New System.Globalization.CultureInfo("en-GB")

    ' Summary Information
    Private _Name As String                 'Package Name - it is essential that this is a unique name for each Test Case (Suite) else nothing works properly
    Private Shadows _Created As Date = Nothing          'When the Package was originally created
    Private Shadows _Modified As Date = Nothing         'When the Package was last modified
    Private _Author As String               'Who has created the Test Case or last modified it
    Private _Company As String              'Company name for Test Case
    Private _Project As String              'Project/Customer name for Test Case
    Private _Description As String          'Short description of test case
    Private _Notes As String                'Detailed Notes on Test Case
    ''' <summary>
    ''' Starts as "" rather than Nothing; Close also sets it back to "".
    ''' </summary>
    Private _DefaultDeviceType As String = ""   'Used to store device type

    ' File Information
    Private _MRUPage As String              'Stores the PageName of the MRU page recorded within the Package overview tab on close
    Private _MRUAddin As String             'Optional. Stores the name of the addin associated with the MRUPage
    Private _FileName As String             'Name of file if the dataset has been read from file
    Private _PageGroups As DorbeRen.Display.PageGroupCollection    'Collection of display definitions

    Private _FunctionCollection As DorbeRen.DEVICE.FunctionCollection

    ''' <summary>
    ''' 0 means nothing has been loaded. Open sets 1 for legacy files and the parsed attribute value
    ''' otherwise.
    ''' </summary>
    Private _XMLVersion As Double = 0
    ''' <summary>
    ''' Both work files sit in the folder of the executing assembly. Every Package in the process,
    ''' and every process started from that folder, shares them, and the folder must be writable for
    ''' Open, Save and HasChanges to work.
    ''' </summary>
    Private _BackupFileName As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "~backup.tmp")    'The name of the backup file that is used to compare open file with the last configuration saved to disk
    ''' <summary>
    ''' Overwritten on every read of HasChanges.
    ''' </summary>
    Private _TempFileName As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "~temp.tmp")
    ''' <summary>
    ''' Created once with the name "Default" and reused across Open calls. Legacy loading, the row
    ''' queries and legacy saving all go through this one object.
    ''' </summary>
    Private _Package As Zeus_Data.Package = New Zeus_Data.Package("Default")
#End Region

End Class
