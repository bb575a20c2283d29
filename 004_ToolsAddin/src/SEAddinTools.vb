' Finds tool assemblies under a tools folder, stores each one in a list keyed by tool index,
' licenses them and initialises them against the host application object. GetPBUSETools runs the
' sequence: it reads licenses and calls ReadTools, which lists DLLs through GetToolFiles, creates
' their info and tool objects in GetToolObject and copies their data through
' GetValuesFromVALRETIATool. GetPBUSETools then checks versions, applies licenses with
' SetToolLicenses and calls the initialise method of each enabled, licensed tool. ToolPath and
' SEVersion must be set first, because the search folder, help-file names, enabled flags and
' license checks all read them. Errors found along the way are collected as text in ToolErrors
' instead of being thrown.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports VALRETIA.Framework.Text
Imports VALRETIATool
Imports log4net

''' <summary>
''' Fields set through ToolPath and SEVersion feed GetPBUSETools, whose results are then read by
''' RefreshEnabled, GetToolsHashCode and the key and position accessors.
''' </summary>
Friend Class SEAddinTools
    ''' <summary>
    ''' Keyed by tool index, so positional access with Values(i) and Keys(i) runs in ascending index
    ''' order. Keys below 100 come from the tools themselves, and keys from 100 up are handed out by
    ''' ReadTools to tools that report index 0.
    ''' </summary>
    Private _SEAddinTools As SortedList(Of Integer, SEAddinToolInfo) = New SortedList(Of Integer, SEAddinToolInfo)
    ''' <summary>
    ''' Collects messages from ReadTools and from the version check in GetPBUSETools; each message
    ''' starts with a line break, so a non-empty value begins with vbCrLf.
    ''' </summary>
    Private _ToolErrors As String = ""
    ''' <summary>
    ''' Empty until GetPBUSETools fills it from NLS or MENU_NAME; it is also the first input to
    ''' GetToolsHashCode.
    ''' </summary>
    Private _RibbonTabName As String = ""
    ''' <summary>
    ''' Created on the first GetLicenses call or supplied through the two-argument SetToolLicenses;
    ''' the one-argument SetToolLicenses does nothing while it is Nothing.
    ''' </summary>
    Private _ToolLicenses As VALRETIATools_Licenses
    Private _ToolPath As String
    ''' <summary>
    ''' Docs folder beside the tools folder, derived in the ToolPath setter; GetHelpFile looks for
    ''' .chm files here.
    ''' </summary>
    Private _HelpPath As String
    ''' <summary>
    ''' Per-class log4net logger; TestMode in GetPBUSETools lowers its level to Debug so that the
    ''' Debug traces of this class are written.
    ''' </summary>
    Private logger As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Ribbon tab name used when no NLS object is supplied.
    ''' </summary>
    Private Const MENU_NAME As String = "VALRETIA Tools"

    Public Sub New()
        ' Stays 0 until SEVersion is set, yet GetLicenses, the version checks, GetEnabled and
        ' help-file names all read it.
        _SEVersion = 0
        _SEAddinTools = New SortedList(Of Integer, SEAddinToolInfo)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _SEAddinTools.Count
        End Get
    End Property
    Public ReadOnly Property RibbonTabName As String
        Get
            Return _RibbonTabName
        End Get
    End Property
    Public Property ToolPath As String
        Get
            Return _ToolPath
        End Get
        Set(value As String)
            ' Accepts either the tools folder itself or its parent. Example: setting Base\Tools
            ' keeps it and puts help in Base\Docs, while setting Base gives Base\Tools and
            ' Base\Docs. A path that does not exist clears ToolPath, which makes ReadTools return
            ' "Directory not set", and leaves HelpPath as it was.
            If My.Computer.FileSystem.DirectoryExists(value) Then
                ' ToLower makes the comparison case-insensitive, so a folder named TOOLS also
                ' counts as the tools folder.
                If My.Computer.FileSystem.GetName(value).ToLower = "tools" Then
                    _ToolPath = value
                    _HelpPath = System.IO.Path.Combine(System.IO.Directory.GetParent(_ToolPath).FullName, "Docs")
                Else
                    _ToolPath = My.Computer.FileSystem.CombinePath(value, "Tools")
                    _HelpPath = System.IO.Path.Combine(value, "Docs")
                End If
            Else
                _ToolPath = ""
            End If
        End Set
    End Property
    Public ReadOnly Property HelpPath As String
        Get
            Return _HelpPath
        End Get
    End Property
    Public Property SEVersion As Integer
        Get
            Return _SEVersion
        End Get
        Set(value As Integer)
            _SEVersion = value
        End Set
    End Property
    Public ReadOnly Property ToolErrors As String
        Get
            Return _ToolErrors
        End Get
    End Property
    ''' <summary>
    ''' get the VALRETIATools and license. This is called once at start
    ''' </summary>
    ''' <param name="SEAppl">SE Application Object</param>
    ''' <param name="MyCulture">fromn VALRETIAToolsAddin object or from SE</param>
    ''' <param name="MyNLS">NLS handling (null at reload)</param>
    ''' <param name="Initialize">True: Init ANd SE Events, False: just make the list and licence them</param>
    ''' <param name="TestMode">if true: set log.level to debug</param>
    ''' <param name="GlobPath">Global Addinof new tools</param>
    ''' <remarks>Use only in the addin (System.EventHandler needed)</remarks>
    Public Sub GetPBUSETools(SEAppl As SolidEdgeFramework_VALRETIA.Application _
        , MyCulture As String _
        , MyNLS As NLS _
        , Initialize As Boolean _
        , TestMode As Boolean _
        , GlobPath As String)
        ' When MyNLS is Nothing the tab name is MENU_NAME; when the lookup reports an error the
        ' key text itself is used (see GetNlsWithDefault).
        _RibbonTabName = GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.RibbonTabName", MENU_NAME, "")
        '---------------------------------------------------------------------------
        '
        ' Add new tools with just Read / InitializeTool
        '---------------------------------------------------------------------------
        Dim Res As Boolean
        ' This only raises the level of this class's logger; nothing here lowers it again when
        ' TestMode is False.
        If TestMode Then
            CType(logger.Logger, log4net.Repository.Hierarchy.Logger).Level = log4net.Core.Level.Debug
        End If
        ' Licenses are read before the tools so that _ToolLicenses exists for SetToolLicenses
        ' below; the read uses the current _SEVersion.
        GetLicenses(_SEVersion)
        logger.Info("Read tools...")
        logger.Debug("Look for Tools in: " & ToolPath)
        ' ReadTools is always called in exact-type mode, and its result replaces any errors left
        ' from a previous call.
        _ToolErrors = ReadTools(MyCulture, True)
        logger.Info(Count.ToString & " Tools found.")
        If _ToolErrors <> "" Then
            logger.Warn("Errors: " & _ToolErrors)
        End If
        ' Only tools keyed below 100 are version-checked. A tool built for another version, e.g.
        ' ToolSEVersion 110 with _SEVersion 111, adds a 'wrong tool version' line but stays in the
        ' list.
        For Each item As KeyValuePair(Of Integer, SEAddinToolInfo) In _SEAddinTools
            If (item.Value.ToolIndex < 100 And item.Value.ToolSEVersion <> _SEVersion) Then
                _ToolErrors &= vbCrLf & """" & item.Value.VersionString & """ wrong tool version: " _
                              & item.Value.AssName & " (" & item.Value.ToolSEVersion & ")"
            End If
        Next
        logger.Info("InitTools...")
        ' With Initialize False the list is built and licenses are read, but licenses are not
        ' applied, no tool is initialised and no Initalised flag is set.
        If Initialize Then
            '---------------------------------------------------------------------------
            '
            ' Set the licenses
            '
            '---------------------------------------------------------------------------
            If _ToolLicenses.LicenseCount > 0 Then
                ' Overwrites the status that ReadTools gave each tool with a matching license
                ' entry. Tools without an entry keep LicenseOK (index-0 tools) or LicenseNotFound.
                SetToolLicenses(_ToolLicenses.LicenseVersion)
            End If
            '---------------------------------------------------------------------------
            '
            ' Look for new Tools, add them (Interface V0 and V1), set the enabled, call Init
            '
            '---------------------------------------------------------------------------
            For i As Integer = 0 To _SEAddinTools.Count - 1
                ' Res stays False for disabled tools, for tools whose license is not found, for
                ' unknown interface versions and for tools whose initialisation throws; it then
                ' becomes the tool's Initalised flag.
                Res = False
                If _SEAddinTools.Values(i).Enabled Then
                    Try
                        If _SEAddinTools.Values(i).Licensed = SEAddinToolInfo.LicenseStatus.LicenseOK Then
                            ' Interface version 0 receives the culture and the application;
                            ' version 1 also receives GlobPath. A cast fails if Tool does not
                            ' implement the matching interface, and the exception is logged in the
                            ' Catch below.
                            If _SEAddinTools.Values(i).ToolInterfaceVersion = 0 Then
                                Dim VALRETIATool0 As VALRETIAToolInterfaces.IPBUTool = _SEAddinTools.Values(i).Tool
                                Res = VALRETIATool0.InitializeTool(MyCulture, SEAppl)
                            ElseIf _SEAddinTools.Values(i).ToolInterfaceVersion = 1 Then
                                Dim VALRETIATool1 As VALRETIAToolInterfaces1.IPBUTool = _SEAddinTools.Values(i).Tool
                                Res = VALRETIATool1.InitializeToolEx(MyCulture, SEAppl, GlobPath)
                            End If
                        ElseIf _SEAddinTools.Values(i).Licensed = SEAddinToolInfo.LicenseStatus.LicenseDateFail Then
                            ' A date failure shows a message, and Exit For stops the loop, so this
                            ' tool and every later one in key order is neither initialised nor
                            ' logged in this pass.
                            logger.Warn(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicensePeriod", ""))
                            MsgBox(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicensePeriod", ""), , My.Application.Info.ProductName)
                            Exit For
                        ElseIf _SEAddinTools.Values(i).Licensed = SEAddinToolInfo.LicenseStatus.LicenseInvalid Then
                            ' Handled like a date failure, except that the tool name is passed
                            ' into the NLS text.
                            logger.Warn(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicenseInvalid", "", _SEAddinTools.Values(i).ToolName))
                            MsgBox(GetNlsWithDefault(MyNLS, "VALRETIAToolsAddin.LicenseInvalid", "", _SEAddinTools.Values(i).ToolName), , My.Application.Info.ProductName)
                            Exit For
                        End If
                    Catch ex As Exception
                        ' An exception from one tool is logged and the loop goes on with the next
                        ' tool.
                        logger.Error("Tool (" & i & ") " & _SEAddinTools.Values(i).ToolName & ": " & ex.Message)
                    End Try
                End If
                _SEAddinTools.Values(i).Initalised = Res
                logger.Info("Tool (" & i & ") " & _SEAddinTools.Values(i).ToolName _
                            & vbTab & "Tool #: " & _SEAddinTools.Keys(i).ToString _
                            & vbTab & "Enabled: " & _SEAddinTools.Values(i).Enabled.ToString _
                            & vbTab & "AssemblyName: " & _SEAddinTools.Values(i).AssName _
                            & vbTab & "Version:" & _SEAddinTools.Values(i).VersionString _
                            & vbTab & "UID:" & _SEAddinTools.Values(i).ToolKey _
                            & vbTab & "License: " & _SEAddinTools.Values(i).Licensed.ToString _
                            & vbTab & "initialized: " & Res.ToString)
            Next
        End If
        '----------------------------------------------------------
        '
        ' Get NLS or Set Default
        '----------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Looks up NlsKey through NlsIn and passes PString on to GetNLString. DefaultText is returned
    ''' only when NlsIn is Nothing. When GetNLString leaves ErrCode above zero the key string itself
    ''' is returned, so a missing text shows its key rather than the default.
    ''' </summary>
    Private Function GetNlsWithDefault(NlsIn As NLS, NlsKey As String, DefaultText As String, PString As String) As String
        Dim ErrCode As Integer
        If NlsIn IsNot Nothing Then
            Dim NlsText As String = NlsIn.GetNLString(NlsKey, ErrCode, PString)
            If ErrCode > 0 Then
                Return NlsKey
            Else
                Return NlsText
            End If
        Else
            Return DefaultText
        End If

    End Function
    ''' <summary>
    ''' Overload for texts without a parameter; passes an empty PString.
    ''' </summary>
    Private Function GetNlsWithDefault(NlsIn As NLS, NlsKey As String, DefaultText As String) As String
        Return GetNlsWithDefault(NlsIn, NlsKey, DefaultText, "")
    End Function
    ''' <summary>
    ''' Shorthand for the full overload with Initialize True, so this call always applies licenses
    ''' and initialises tools.
    ''' </summary>
    Public Sub GetPBUSETools(SEAppl As SolidEdgeFramework_VALRETIA.Application _
                        , MyCulture As String _
                        , MyNLS As NLS _
                        , TestMode As Boolean _
                        , GlobPath As String)
        GetPBUSETools(SEAppl, MyCulture, MyNLS, True, TestMode, GlobPath)
    End Sub
    ''' <summary>
    ''' Recomputes each tool's Enabled flag from its short name and ToolSEVersion against the
    ''' current _SEVersion, the same rule GetValuesFromVALRETIATool applies when a tool is first
    ''' read; needed when SEVersion changes after loading.
    ''' </summary>
    Friend Sub RefreshEnabled()
        '----------------------------------------------------------
        '
        ' Refresh enabled flag
        '----------------------------------------------------------
        For i As Integer = 0 To _SEAddinTools.Count - 1
            _SEAddinTools.Values(i).Enabled = SEAddinToolInfo.GetEnabled( _
                                                _SEAddinTools.Values(i).ToolShortName, _
                                                _SEAddinTools.Values(i).ToolSEVersion, _
                                                _SEVersion)
        Next
    End Sub
    ''' <summary>
    ''' Joins the ribbon tab name, every tool's key and, for enabled tools only, each command with
    ''' its group, icon, style, status-bar text and tooltip into one string and returns that
    ''' string's hash. Groups, Icons and the other lists are indexed by command position, so each
    ''' must hold at least as many entries as Commands, or Item throws.
    ''' </summary>
    Friend Function GetToolsHashCode() As Integer
        Dim HashSource As New System.Text.StringBuilder
        HashSource.Append(_RibbonTabName)
        For i As Integer = 0 To _SEAddinTools.Count - 1
            With _SEAddinTools.Values(i)
                HashSource.Append(.ToolKey)
                If .Enabled Then
                    For Pos As Integer = 0 To .Commands.Count - 1
                        HashSource.Append(.Commands.Item(Pos))
                        HashSource.Append(.Groups.Item(Pos))
                        HashSource.Append(.Icons.Item(Pos))
                        HashSource.Append(.CommandStyles.Item(Pos).ToString)
                        HashSource.Append(.StatusBarTexts.Item(Pos).ToString)
                        HashSource.Append(.ToolTipTexts.Item(Pos).ToString)
                    Next Pos
                End If
            End With
        Next i
        Return HashSource.ToString.GetHashCode
    End Function
    ''' <summary>
    ''' Set all Tool license = Determine the status
    ''' </summary>
    ''' <param name="ThisVersion">SE relevantVersion</param>
    Public Sub SetToolLicenses(ThisVersion As Integer)
        ' Without a license object there is nothing to test.
        If _ToolLicenses Is Nothing Then Exit Sub
        Dim ToolPosInList As Integer
        ' Walks license slots 0 to MaxIndex-1 and skips slots with an empty LicName.
        For iLic As Integer = 0 To _ToolLicenses.MaxIndex - 1
            With _ToolLicenses.Item(iLic)
                If .LicName <> "" Then
                    ' A license's LicIndex is used as the tool key. IndexOfKey returns -1 when no
                    ' tool with that key was read, and such licenses are ignored.
                    Dim ToolKey As Integer = _ToolLicenses.Item(iLic).LicIndex
                    ToolPosInList = _SEAddinTools.IndexOfKey(ToolKey)

                    If ToolPosInList >= 0 Then
                        With _SEAddinTools.Values(ToolPosInList)
                            ' TestLicense1 receives the license key, the host version, the tool's
                            ' ToolKey string and the current time; its result replaces the tool's
                            ' Licensed status.
                            .Licensed = _ToolLicenses.TestLicense1(ToolKey, ThisVersion, .ToolKey, Now)
                        End With
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Stores ThisLicense before applying it, so later one-argument calls also use it.
    ''' </summary>
    Public Sub SetToolLicenses(ThisVersion As Integer, ThisLicense As VALRETIATools_Licenses)
        _ToolLicenses = ThisLicense
        SetToolLicenses(ThisVersion)
    End Sub
    '----------------------------------------------------------
    '
    ' Methods (see also VALRETIATools in SEIAddIn)
    '----------------------------------------------------------
    Public Sub AddNew(Key As Integer)
        ' SortedList.Add throws ArgumentException when Key already exists; ReadTools checks
        ' ContainsKey or picks a free key before calling this.
        _SEAddinTools.Add(Key, New SEAddinToolInfo)
    End Sub
    Public Function ContainsKey(ToolKey As Integer) As Boolean
        Return _SEAddinTools.ContainsKey(ToolKey)
    End Function
    Public Function IndexOfKey(ToolKey As Integer) As Integer
        Return _SEAddinTools.IndexOfKey(ToolKey)
    End Function
    ''' <summary>
    ''' Throws KeyNotFoundException for an unknown key; use ContainsKey, or IndexOfKey, which
    ''' returns -1, to test first.
    ''' </summary>
    Public Function Item(ToolKey As Integer) As SEAddinToolInfo
        Return _SEAddinTools.Item(ToolKey)
    End Function
    ''' <summary>
    ''' Keys and Values take a position from 0 to Count-1, not a tool key, and positions follow
    ''' ascending key order.
    ''' </summary>
    Public Function Keys(index As Integer) As Integer
        Return _SEAddinTools.Keys(index)
    End Function
    Public Function Values(index As Integer) As SEAddinToolInfo
        Return _SEAddinTools.Values(index)
    End Function
    '----------------------------------------------------------
    '
    ' ReadTools
    '----------------------------------------------------------
    Private Function GetHelpFile(HelpPath As String, ShortName As String, SEVersion As Integer) As String
        logger.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)
        Dim HFile As String = ShortName & SEVersion.ToString & ".chm"
        If IO.File.Exists(IO.Path.Combine(HelpPath, HFile)) Then
            Return IO.Path.Combine(HelpPath, HFile)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Creates the license object on first use and rereads all licenses for the given version on
    ''' every call.
    ''' </summary>
    Private Sub GetLicenses(CurrentSeVersion As Integer)
        logger.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)
        If _ToolLicenses Is Nothing Then
            _ToolLicenses = New VALRETIATools_Licenses
        End If
        _ToolLicenses.ReadAllLicenses(CurrentSeVersion)
    End Sub
    ''' <summary>
    ''' Adds to FileList every *.dll below StartDir, searching all subfolders, except paths that
    ''' contain interop in any letter case. The whole path is tested, so a folder named Interop
    ''' excludes everything beneath it. A failing search, such as a missing folder, is logged and
    ''' shown in a message box instead of thrown.
    ''' </summary>
    Private Sub GetToolFiles(StartDir As String _
                            , ByRef FileList As Collections.ObjectModel.Collection(Of String))
        logger.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)
        Try
            For Each foundFile As String In My.Computer.FileSystem.GetFiles( _
                            StartDir, _
                            FileIO.SearchOption.SearchAllSubDirectories, "*.dll")
                If foundFile.ToLower.Contains("interop") Then
                Else
                    FileList.Add(foundFile)
                End If
            Next
        Catch ex As Exception
            logger.Error("Tools directory?")
            MsgBox("Tools directory? " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Backing field for SEVersion; read by licensing, the version checks, help-file lookup and the
    ''' enabled flags.
    ''' </summary>
    Private _SEVersion As Integer
    ''' <summary>
    ''' ReadTools Reads all tools from the tool folder. 
    ''' The UseExact parameter determines if the function uses
    ''' the VALRETIAToolinterface, or a late binding direct reference to
    ''' the IPBUTool object.
    ''' Exact type could cause problems if a tool with a lower version is also available.
    ''' If the Interface is compiled with a lower version, then the references
    ''' are not correct and an invalid cast exception is raised. In the case
    ''' of exact type, then the calling 
    ''' </summary>
    ''' <param name="Culture">String shiowing the current Culture</param>
    ''' <param name="UseExactType">Use exact type (True) or late binding (False)</param>
    Private Function ReadTools(Culture As String _
                           , UseExactType As Boolean) As String


        ' GetToolObject refills these for each file.
        Dim ToolInfoObject As Object = Nothing
        Dim ToolObject As Object = Nothing
        Dim ToolIndex As Integer
        Dim Response As String = ""
        Dim AssemblyName As String = ""
        Dim ExactType As Integer = -1
        Dim ToolShortName As String = ""
        Dim ToolSEVersion As Integer = 0
        Dim ToolKey As String = ""
        Dim ToolVersionString As String = ""

        logger.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

        Dim FileList As New Collections.ObjectModel.Collection(Of String)
        ' An empty path, from an unset or non-existent ToolPath, ends the read with a message and
        ' adds no tools.
        If _ToolPath = "" Then
            ReadTools = "Directory not set"
            Exit Function
        End If
        GetToolFiles(_ToolPath, FileList)
        For Each file In FileList
            ToolObject = Nothing
            ' Loads the file and fills the info object, tool object, module name and full name. A
            ' file without an exported VALRETIAToolInfo type leaves ToolInfoObject Nothing and is
            ' skipped without a message.
            GetToolObject(file, ToolInfoObject, ToolObject, AssemblyName, ToolVersionString)

            '---------------------------------------------------------------------------
            '
            ' Read Tool from the list of assemblies
            '   Set toolinfos which have an IPBUToolinfo object. 
            '   Identify with the VALRETIAToolinterfaces, and handle the various versions
            '   of IPBUTool differently
            '---------------------------------------------------------------------------

            If Not ToolInfoObject Is Nothing Then
                Dim IPBUToolInfoCast As Object = Nothing
                ' Cleared for each file, so a failed cast below leaves an empty short name and the
                ' file is reported as having no tool name.
                ToolShortName = ""
                ToolKey = ""
                ToolSEVersion = 0
                Dim TypedTool As Object = Nothing
                '---------------------------------------------------------------------------
                '
                ' Identify the correct interfaces based on the exacttype (else we do not know
                ' the Tool object interface either...) 
                ' Therefore, always start with ToolInfo, which is later used to read the standard
                ' properties and methods (GetToolIndex, ToolKey etc), then cast the Tool object to
                ' the same interface version as TypedTool.
                '---------------------------------------------------------------------------
                If UseExactType Then

                    ' Interface version 0 is tried first, and version 1 only if the info object
                    ' does not implement version 0. ExactType records which one matched and later
                    ' becomes ToolInterfaceVersion.
                    IPBUToolInfoCast = TryCast(ToolInfoObject, VALRETIAToolInterfaces.IPBUToolInfo)
                    If Not IPBUToolInfoCast Is Nothing Then
                        ExactType = 0
                        Try
                            ' CType runs first, so a tool object of another interface throws
                            ' before any value is read; the empty Catch then leaves ToolShortName
                            ' empty.
                            TypedTool = CType(ToolObject, VALRETIAToolInterfaces.IPBUTool)
                            With CType(IPBUToolInfoCast, VALRETIAToolInterfaces.IPBUToolInfo)
                                .SetLanguage(Culture)
                                ToolShortName = .GetToolShortName
                                ToolSEVersion = .GetToolSEVersion
                                ToolKey = .GetToolKey
                                ToolInfoObject = Nothing
                            End With
                        Catch ex As Exception

                        End Try
                    Else
                        IPBUToolInfoCast = TryCast(ToolInfoObject, VALRETIAToolInterfaces1.IPBUToolInfo)
                        If Not IPBUToolInfoCast Is Nothing Then
                            ExactType = 1

                            Try
                                TypedTool = CType(ToolObject, VALRETIAToolInterfaces1.IPBUTool)
                                With CType(IPBUToolInfoCast, VALRETIAToolInterfaces1.IPBUToolInfo)
                                    .SetLanguage(Culture)
                                    ToolShortName = .GetToolShortName
                                    ToolSEVersion = .GetToolSEVersion
                                    ToolKey = .GetToolKey
                                    ToolInfoObject = Nothing
                                End With
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                Else

                    '---------------------------------------------------------------------------
                    '
                    ' Use late binding, but in a try catch
                    ' This means that the correct methods will exist here. 
                    ' The ToolInfoObject is read itself; TypedTool (which will become the Tool later) stays Nothing;
                    ' the Idea is to dimension as object and late bind to those functions of 
                    ' the various versions functions
                    '---------------------------------------------------------------------------
                    Try

                        ' Late-bound calls; a missing member throws, and the Catch leaves the
                        ' cleared defaults in place.
                        ToolShortName = ToolInfoObject.GetToolShortName
                        ToolSEVersion = ToolInfoObject.GetToolSEVersion
                        ToolKey = ToolInfoObject.GetToolKey
                    Catch ex As Exception
                    End Try
                End If
                ' Only files whose info object returned a short name go on to be placed in the
                ' list; the others add a 'no tool name' line.
                If ToolShortName <> "" Then
                    '---------------------------------------------------------------------------
                    '
                    ' Get the ToolIndex
                    '---------------------------------------------------------------------------
                    If UseExactType Then
                        If ExactType = 0 Then
                            ToolIndex = CType(IPBUToolInfoCast,
                                               VALRETIAToolInterfaces.IPBUToolInfo).GetToolIndex
                        ElseIf ExactType = 1 Then
                            ToolIndex = CType(IPBUToolInfoCast,
                                               VALRETIAToolInterfaces1.IPBUToolInfo).GetToolIndex
                        End If
                    Else
                        ToolIndex = ToolInfoObject.GetToolIndex
                    End If
                    ' Index 0 marks a new tool, which gets the first free key from 100 upward;
                    ' e.g. with 100 and 101 taken it gets 102.
                    If ToolIndex = 0 Then
                        '------------------------------------------------------
                        '
                        ' Tool with index zero are *always* new tools
                        '
                        '------------------------------------------------------
                        ToolIndex = 100
                        ' The search stops once the key passes 200, and the later ToolIndex < 200
                        ' check keeps keys of 200 and above out of the list.
                        While _SEAddinTools.ContainsKey(ToolIndex)
                            ToolIndex = ToolIndex + 1
                            If ToolIndex > 200 Then Exit While
                        End While
                        Dim Found As Boolean = False
                        ' The tool is rejected if any listed tool already has the same module name
                        ' or the same short name; the first match adds one message.
                        For i = 0 To _SEAddinTools.Count - 1
                            If _SEAddinTools.Values(i).AssName = AssemblyName Then
                                Response &= vbCrLf & """" & AssemblyName _
                                                   & """ already loaded, file: " & file _
                                                   & "(" & _SEAddinTools.Values(i).AssName & ")"
                                Found = True
                                Exit For
                            ElseIf _SEAddinTools.Values(i).ToolShortName = ToolShortName Then
                                Response &= vbCrLf & """" & ToolShortName _
                                                   & """ double tool name, file: " & file _
                                                   & "(" & _SEAddinTools.Values(i).AssName & ")"
                                Found = True
                                Exit For
                            End If
                        Next
                        If ToolIndex < 200 And Not Found Then
                            AddNew(ToolIndex)
                            GetValuesFromVALRETIATool(_SEAddinTools(ToolIndex),
                                                 ToolIndex,
                                                 ExactType,
                                                 IPBUToolInfoCast,
                                                 TypedTool,
                                                 AssemblyName,
                                                 ToolVersionString,
                                                 ToolKey,
                                                 ToolShortName,
                                                 ToolSEVersion)
                            ' Index-0 tools need no license and start as LicenseOK, so they pass
                            ' the license test in GetPBUSETools unless SetToolLicenses finds a
                            ' license with their key.
                            With _SEAddinTools(ToolIndex)
                                ' A simple version tool (i.e. PDFExport) does not have licfiles, so no test if it is licenced
                                .NeedsLicense = False
                                .Licensed = SEAddinToolInfo.LicenseStatus.LicenseOK
                            End With
                        End If
                    ElseIf ToolIndex < 100 Then
                        '------------------------------------------------------
                        '
                        ' Tool with index < 100 are tools which have (had) newer versions. 
                        ' It is possible to have an old version of a dll
                        ' so verify that multiple, different versions of the dll
                        ' in different paths, do not cause problems.
                        '------------------------------------------------------
                        If Not _SEAddinTools.ContainsKey(ToolIndex) Then

                            ' For a free key below 100, the same duplicate checks as for index-0
                            ' tools run before the tool is added.
                            Dim Found As Boolean = False
                            For i = 0 To _SEAddinTools.Count - 1
                                If _SEAddinTools.Values(i).AssName = AssemblyName Then
                                    Response &= vbCrLf & """" & AssemblyName _
                                                   & """ already loaded, file: " & file _
                                                   & "(" & _SEAddinTools.Values(i).AssName & ")"
                                    Found = True
                                    Exit For
                                ElseIf _SEAddinTools.Values(i).ToolShortName = ToolShortName Then
                                    Response &= vbCrLf & """" & ToolShortName _
                                                       & """ double tool name, file: " & file _
                                                       & "(" & _SEAddinTools.Values(i).AssName & ")"
                                    Found = True
                                    Exit For
                                End If
                            Next
                            If Not Found Then

                                AddNew(ToolIndex)
                                GetValuesFromVALRETIATool(_SEAddinTools(ToolIndex),
                                                     ToolIndex,
                                                     ExactType,
                                                     IPBUToolInfoCast,
                                                     TypedTool,
                                                     AssemblyName,
                                                     ToolVersionString,
                                                     ToolKey,
                                                     ToolShortName,
                                                     ToolSEVersion)
                                ' Indexed tools start as LicenseNotFound and need a license. Only
                                ' SetToolLicenses can make them LicenseOK; otherwise GetPBUSETools
                                ' never initialises them.
                                With _SEAddinTools(ToolIndex)
                                    .ToolInterfaceVersion = ExactType
                                    .NeedsLicense = True
                                    .Licensed = SEAddinToolInfo.LicenseStatus.LicenseNotFound
                                End With
                            End If
                        Else
                            ' The key is already taken. With the same short name, a higher
                            ' ToolSEVersion replaces the entry in place, an equal one is reported,
                            ' and a lower one is dropped without a message; e.g. stored 110, file
                            ' 111 replaces it, file 109 is ignored. A different short name on the
                            ' same key is reported.
                            With _SEAddinTools(ToolIndex)
                                If (ToolShortName = .ToolShortName) Then
                                    If ToolSEVersion > .ToolSEVersion Then
                                        ' The older tool object is removed from the entry before
                                        ' its data is overwritten.
                                        .Tool = Nothing
                                        GetValuesFromVALRETIATool(_SEAddinTools(ToolIndex),
                                                             ToolIndex,
                                                             ExactType,
                                                             IPBUToolInfoCast,
                                                             TypedTool,
                                                             AssemblyName,
                                                             ToolVersionString,
                                                             ToolKey,
                                                             ToolShortName,
                                                             ToolSEVersion)
                                        ' Make sure that licensing is done for the new version
                                        .NeedsLicense = True
                                        .Licensed = SEAddinToolInfo.LicenseStatus.LicenseNotFound
                                        ' Older version automatically not in use
                                    ElseIf ToolSEVersion = .ToolSEVersion Then
                                        Response &= vbCrLf & """" & AssemblyName _
                                                     & """ already loaded (same name and version), " _
                                                     & file & " (" & ToolVersionString & ")"
                                    End If
                                Else
                                    Response &= vbCrLf & """" & AssemblyName _
                                                         & """ already loaded (same index), " _
                                                         & file & " (" & ToolVersionString & ")"
                                End If
                            End With
                        End If
                    Else
                        ' A tool that reports an index of 100 or above is not added and only
                        ' produces a 'wrong tool index' line.
                        Response &= vbCrLf & """" & AssemblyName _
                                         & """ wrong tool index, " _
                                         & file & " (" & ToolIndex & ")"
                    End If
                Else
                    Response &= vbCrLf & """" & AssemblyName _
                                     & """ no tool name fount, " _
                                     & file & " (" & ToolIndex & ")"
                End If
            End If
        Next
        ' Returns all collected messages, each starting with a line break, or an empty string when
        ' no file produced a complaint.
        ReadTools = Response
    End Function
    ''' <summary>
    ''' Copies the read values into ThisInfo and asks the typed info object for name, description
    ''' and default language. ToolInfo must implement the IPBUToolInfo of interface IToolVersion, or
    ''' CType throws to the caller. Any other IToolVersion sets no name, description or help file.
    ''' </summary>
    Private Sub GetValuesFromVALRETIATool(ThisInfo As SEAddinToolInfo _
         , Index As Integer _
         , IToolVersion As Integer _
         , ToolInfo As Object _
         , Tool As Object _
         , ToolAsmName As String _
         , ToolVersionString As String _
         , ToolKey As String _
         , ToolShortName As String _
         , ToolSEVersion As Integer)
        logger.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)

        With ThisInfo
            .ToolInterfaceVersion = IToolVersion
            .AssName = ToolAsmName
            .VersionString = ToolVersionString
            .ToolKey = ToolKey
            .ToolShortName = ToolShortName
            If IToolVersion = 0 Then
                Dim TypedInfo As VALRETIAToolInterfaces.IPBUToolInfo = _
                        CType(ToolInfo, VALRETIAToolInterfaces.IPBUToolInfo)
                .ToolName = TypedInfo.GetToolName
                .ToolDescription = TypedInfo.GetToolDescription
                .DefaultLanguage = TypedInfo.GetLanguage

                TypedInfo = Nothing
                ' Version-0 tools get their help file only from the Docs folder, named after the
                ' host _SEVersion, not after the tool's own version.
                .ToolHelpFile = GetHelpFile(_HelpPath, ToolShortName, _SEVersion)
            ElseIf IToolVersion = 1 Then
                Dim TypedInfo As VALRETIAToolInterfaces1.IPBUToolInfo = _
                        CType(ToolInfo, VALRETIAToolInterfaces1.IPBUToolInfo)
                .ToolName = TypedInfo.GetToolName
                .ToolDescription = TypedInfo.GetToolDescription
                .DefaultLanguage = TypedInfo.GetLanguage

                TypedInfo = Nothing
                Dim Tool1 As VALRETIAToolInterfaces1.IPBUTool = CType(Tool, VALRETIAToolInterfaces1.IPBUTool)
                ' Version-1 tools are asked first. If they return an empty path, the Docs-folder
                ' file is looked up and handed back to the tool through SetHelpFile, possibly as
                ' an empty string when no such file exists.
                .ToolHelpFile = Tool1.GetHelpFile(0)
                If .ToolHelpFile = "" Then
                    .ToolHelpFile = GetHelpFile(_HelpPath, ToolShortName, _SEVersion)
                    Tool1.SetHelpFile(.ToolHelpFile)
                End If
                Tool1 = Nothing
            End If
            .ToolSEVersion = ToolSEVersion
            .ToolIndex = Index
            ' Enabled depends on the short name and on both versions through
            ' SEAddinToolInfo.GetEnabled; RefreshEnabled applies the same rule later.
            .Enabled = SEAddinToolInfo.GetEnabled( _
                                           .ToolShortName, _
                                           .ToolSEVersion, _
                                           _SEVersion)
            ' It is a new version
            .Tool = Tool
        End With
    End Sub
    ''' <summary>
    ''' Loads the assembly at thisFile and creates instances of its exported types named exactly
    ''' VALRETIAToolInfo and VALRETIATool, in any namespace, through their parameterless
    ''' constructors; results come back through the ByRef arguments. AssName and AssVersion are set
    ''' only when the info object is created, so otherwise they keep the caller's earlier values,
    ''' which ReadTools reads only when ToolInfoObject is set.
    ''' </summary>
    Private Sub GetToolObject(thisFile As String _
                                   , ByRef ToolInfoObject As Object _
                                   , ByRef ToolObject As Object _
                                   , ByRef AssName As String _
                                   , ByRef AssVersion As String)
        logger.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name)
        Dim ToolAssembly As System.Reflection.Assembly
        Dim Types() As System.Type
        Dim ToolAssemblyName As AssemblyName
        ' Both outputs are cleared first, so a file that fails to load or has no info type leaves
        ' nothing over from the previous file.
        ToolInfoObject = Nothing
        ToolObject = Nothing

        Try
            ' LoadFrom fails on native DLLs and other files that are not assemblies; such files
            ' are logged, shown in a message box and skipped.
            ToolAssembly = System.Reflection.Assembly.LoadFrom(thisFile)
        Catch ex As Exception
            logger.Fatal("not a managed assembly: " & ex.Message)
            MsgBox(ex.Message)
            Exit Sub
        End Try

        ToolAssemblyName = ToolAssembly.GetName
        Try
            ' GetExportedTypes can throw when the assembly's dependencies cannot be resolved; the
            ' file is then skipped with both outputs Nothing.
            Types = ToolAssembly.GetExportedTypes
        Catch ex As Exception
            logger.Fatal(ex.Message)
            Exit Sub
        End Try

        For i As Integer = 0 To Types.Length - 1
            Dim ExportedType As Type = ToolAssembly.GetType(Types(i).FullName)
            ' Matching uses the simple type name, so if several exported types share it, the last
            ' one in the array wins.
            If Types(i).Name = "VALRETIAToolInfo" Then
                Try

                    ToolInfoObject = Activator.CreateInstance(ExportedType)
                    ' ManifestModule.Name is the module file name, which ReadTools compares to
                    ' detect the same assembly loaded twice. FullName is the display name,
                    ' including version, culture and public key token.
                    AssName = ToolAssembly.ManifestModule.Name
                    AssVersion = ToolAssembly.FullName

                Catch ex As Exception
                    logger.Error("Error loading ToolInfo:" & vbCrLf & thisFile _
                                         & vbCrLf & ex.Message)
                    MsgBox("Error loading ToolInfo:" & vbCrLf & thisFile _
                                         & vbCrLf & ex.Message)
                End Try
            ElseIf Types(i).Name = "VALRETIATool" Then
                Try
                    ToolObject = Activator.CreateInstance(ExportedType)

                Catch ex As Exception
                    logger.Error("Error loading Tool:" & vbCrLf & thisFile _
                                         & vbCrLf & ex.Message)
                    MsgBox("Error loading Tool:" & vbCrLf & thisFile _
                                         & vbCrLf & ex.Message)
                End Try
            End If
        Next i
        If ToolInfoObject Is Nothing Then
            logger.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name _
                         & " (No VALRETIATool): " & Types.Length.ToString _
                         & " types in " & ToolAssembly.FullName)

            ' Without an info object the tool object is dropped too, so ReadTools never receives a
            ' tool without its info.
            ToolObject = Nothing
            Types = Nothing
            ToolAssemblyName = Nothing
            ToolAssembly = Nothing
        Else
            logger.Debug(System.Reflection.MethodBase.GetCurrentMethod().Name _
                         & " (VALRETIATool): " & Types.Length.ToString _
                         & " types in " & ToolAssembly.FullName)
        End If
    End Sub

End Class
