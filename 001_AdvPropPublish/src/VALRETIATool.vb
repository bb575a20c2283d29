' Connects a property-publishing add-in to a running Solid Edge session and reacts to its
' application events. InitializeTool runs first: it sets up file logging and stores the
' application in both a field and the shared g_SEApp. It also checks the major version, subscribes
' to application events and loads language texts and options into shared globals; TerminateTool
' saves options and unhooks everything. The event handlers run the shared routines that fill in
' properties and variables. They do this around saves, prints, document opens and selected
' commands. Shared flags (DoDialog, DoPropMapping, IsFirstSave, LastFilename,
' ShowDialogAfterDocOpen, ShowDialogBeforeDocSave) carry state between these events, so the order
' in which the application raises them matters.
Option Explicit On


Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeConstants_VALRETIA
Imports System.Runtime.InteropServices
Imports VALRETIATool
Imports System.Collections.ObjectModel

''' <summary>
''' The command-related interface members expose no working commands, so the class acts through its
''' event handlers rather than through toolbar buttons.
''' </summary>
Public Class VALRETIATool
    Implements VALRETIAToolInterfaces.IPBUTool

    Private Const MY_TOOL_COMMAND_COUNT As Integer = 0 ' Anzahl Commandos

    ''' <summary>
    ''' Gates StartCommand; it becomes True only when there is no application object or the version
    ''' check passes.
    ''' </summary>
    Private m_CommandsUnlocked As Boolean = False
    Private m_CommandTexts As String = Nothing
    ''' <summary>
    ''' Declared WithEvents, so assigning it in InitializeTool attaches every Handles method below,
    ''' and setting it to Nothing in TerminateTool detaches them.
    ''' </summary>
    Private WithEvents m_EdgeAppEvents As ISEApplicationEvents_Event
    Private m_Nls As NLS
    Private m_culture As String
    Friend LanguagesPath As String
    Private m_SEApplication As SolidEdgeFramework_VALRETIA.Application


    Public Function InitializeTool(Language As String, ByRef SEAppl As Object) As Boolean Implements VALRETIAToolInterfaces.IPBUTool.InitializeTool
        Dim SEVersion As String = ""
        Dim langErr As Boolean = False

        ' Logging is created before anything else because every event handler writes to g_Logging
        ' as soon as the events are wired.
        g_Logging = New CLS_Logging()
        g_Logging.LoggingMethod = CLS_Logging.LogMethod.LogToTextfile
        g_Logging.LoggingFilename = My.Computer.FileSystem.SpecialDirectories.Temp & "\AdvPropPublish.log"
        g_Logging.LoggingLevel = 0


        Me.m_SEApplication = CType(SEAppl, SolidEdgeFramework_VALRETIA.Application)
        g_SEApp = CType(SEAppl, SolidEdgeFramework_VALRETIA.Application)


        ' With no application object the commands are unlocked without a version check, and no
        ' events are subscribed.
        If m_SEApplication Is Nothing Then
            Me.m_CommandsUnlocked = True
        Else
            Me.m_CommandsUnlocked = Me.CheckSEVersion(m_SEApplication, ToolBase.MY_SE_VERSION, SEVersion)
            If Me.m_CommandsUnlocked Then
                ' Events are only wired when the major version matches, so a version mismatch
                ' leaves the tool loaded but passive.
                Me.m_EdgeAppEvents = CType(Me.m_SEApplication.ApplicationEvents, ISEApplicationEvents_Event)
            End If
        End If

        If Me.m_Nls Is Nothing Then Me.m_Nls = New NLS()
        ' An empty language falls back to German, which is also SetMyLanguage's fallback.
        If Language = "" Then
            m_culture = "de-DE"
        Else
            m_culture = Language
        End If

        If SetMyLanguage(m_culture) = "" Then langErr = True

        g_Options = New ClsOptions()
        g_NLS = m_Nls
        ' SEVersion holds CheckSEVersion's error text here: empty when the version matched or
        ' there was no application, otherwise the mismatch message.
        GetToolConfiguration(g_Options, SEVersion)

        ' Succeeds only if a language was set and the commands are unlocked; the non-short-circuit
        ' And evaluates both sides.
        Return (Not langErr) And m_CommandsUnlocked

    End Function

    ''' <summary>
    ''' Must follow InitializeTool, because g_Options is used without a null check; user changes are
    ''' saved before the options object is dropped.
    ''' </summary>
    Public Function TerminateTool() As Boolean Implements VALRETIAToolInterfaces.IPBUTool.TerminateTool
        g_Options.SaveUserChanges()
        g_Options = Nothing

        g_NLS = Nothing
        g_SEApp = Nothing
        ' The event COM object is released before the WithEvents field is cleared, which also
        ' detaches the handlers.
        ToolBase.ReleaseCOM(Me.m_EdgeAppEvents)
        Me.m_EdgeAppEvents = Nothing
        m_SEApplication = Nothing
        Return True
    End Function

    Public Function GetCommandCount() As Integer Implements VALRETIAToolInterfaces.IPBUTool.GetCommandCount
        ' m_CommandTexts is a String, so Length counts characters; with Nothing the count is 0.
        If (m_CommandTexts Is Nothing) Then
            Return 0
        Else
            Return m_CommandTexts.Length()
        End If
    End Function

    ''' <summary>
    ''' This and the following command accessors return the same empty value for every index.
    ''' </summary>
    Public Function GetCommandText(ByVal i As Short) As String Implements VALRETIAToolInterfaces.IPBUTool.GetCommandText
        Return ""

    End Function

    Public Function GetCommandDescription(ByVal i As Short) As String Implements VALRETIAToolInterfaces.IPBUTool.GetCommandDescription
        Return ""

    End Function

    Public Function GetCommandGroup(ByVal i As Short) As String Implements VALRETIAToolInterfaces.IPBUTool.GetCommandGroup
        Return ""
    End Function

    Public Function GetCommandIconFile(ByVal i As Short) As String Implements VALRETIAToolInterfaces.IPBUTool.GetCommandIconFile
        Return ""

    End Function

    Public Function GetCommandStyle(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces.IPBUTool.GetCommandStyle
        Return 0
    End Function

    Public Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object) Implements VALRETIAToolInterfaces.IPBUTool.StartCommand
        ' Ausführung eines Tool-Commandos nachdem im UI der Button geklickt wurde. Das Document, das bei Aktivierung aktive war, wird als Parameter übergeben.

        If Not m_CommandsUnlocked Then Exit Sub

        ' Only a negative index with no document gets a message; non-negative indexes do nothing.
        If CmdIndex >= 0 Then
        Else
            If SEDocument Is Nothing Then
                MsgBox("Keine Referenz auf SE Document")
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns 1 for every index.
    ''' </summary>
    Public Function GetUpdatedUICommand(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces.IPBUTool.GetUpdatedUICommand
        Return 1
    End Function

    Public Function GetEnvironmentCommands(ByVal EnvCatid As String) As Collection(Of Integer) Implements VALRETIAToolInterfaces.IPBUTool.GetEnvironmentCommands
        Return Nothing

    End Function

    Private Function CheckSEVersion(ByVal Application As SolidEdgeFramework_VALRETIA.Application, ByVal TestVersion As Integer, ByRef ErrString As String) As Boolean
        Dim itemList As String()
        Dim ret As Boolean = False

        If TestVersion <> 0 Then
            If Application Is Nothing Then
                ret = False
                ErrString = "No running Solid Edge Application"
            Else
                itemList = Application.Version.Split(New Char() {"."c})
                ' CInt throws if the first segment is not numeric.
                ret = (CInt(itemList(0)) = TestVersion)
                If ret = False Then
                    ErrString = "This tool can only be run with Solid Edge V" & TestVersion.ToString
                End If
            End If
        End If

        Return ret
    End Function

    Private Function SetMyLanguage(Culture As String) As String
        ' The path is cleared before being reassigned from ToolBase.GetLanguageSource based on the
        ' application's install folder.
        m_Nls.LangFilePath = ""
        m_Nls.AppName = "AdvProp"
        m_Nls.LangFilePath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)

        m_Nls.Language = Culture
        ' If setting the requested culture produced an error, German is used instead; the returned
        ' Language is what InitializeTool tests for an empty string.
        If m_Nls.LastError <> "" Then
            m_Nls.Language = "de-DE"
        End If
        Return m_Nls.Language
    End Function

    ''' <summary>
    ''' Maps return codes 1, 2 and 3 to messages; for example RC 1 with Tip "X" shows "Key: X not
    ''' found". Any other nonzero code shows an empty message. FoundError is only ever set to True,
    ''' never reset, so a caller can collect errors over several calls.
    ''' </summary>
    Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Tip As String, ByRef FoundError As Boolean)
        Dim ErrorText As String = ""

        If RC <> 0 Then
            If RC = 1 Then
                ErrorText = "Key: " & Tip & " not found"
            ElseIf RC = 2 Then
                ErrorText = "Substitute error: " & Tip
            ElseIf RC = 3 Then
                ErrorText = "Value error: " & Tip
            End If
            MsgBox(ErrorText, MsgBoxStyle.Exclamation, "AdvProp")
            FoundError = True
        End If
    End Sub

    ''' <summary>
    ''' A save of a document whose name differs from the last one seen counts as a first save.
    ''' DoDialog and DoPropMapping are True only while SetPropertiesAndVariablesDoc runs, and they
    ''' are reset even when no document was passed.
    ''' </summary>
    Private Sub AppEvents_BeforeDocumentSave(ByVal theDocument As Object) Handles m_EdgeAppEvents.BeforeDocumentSave

        If theDocument IsNot Nothing Then
            g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeDocumentSave  " & theDocument.Name)
            If theDocument.Name <> LastFilename Then
                IsFirstSave = True
                LastFilename = theDocument.Name
            End If
            DoDialog = True
            DoPropMapping = True
            SetPropertiesAndVariablesDoc(theDocument, False)
            g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "Finished BeforeDocumentSave " & theDocument.Name)
        End If
        DoDialog = False
        DoPropMapping = False

    End Sub


    ''' <summary>
    ''' Clearing IsFirstSave here means a later save of the same document, with an unchanged name,
    ''' is no longer treated as a first save.
    ''' </summary>
    Private Sub AppEvents_AfterDocumentSave(ByVal theDocument As Object) Handles m_EdgeAppEvents.AfterDocumentSave
        If theDocument IsNot Nothing Then
            g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterDocumentSave " & theDocument.Name)
            'Substructure berechnung wieder Aktivieren
            UnlockSubstructureCalculation(theDocument)
            IsFirstSave = False
            g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "Finished AfterDocumentSave " & theDocument.Name)
        End If

    End Sub

    Private Sub AppEvents_AfterNewDocumentOpen(ByVal theDocument As Object) Handles m_EdgeAppEvents.AfterNewDocumentOpen
        If theDocument IsNot Nothing Then
            g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterNewDocumentOpen" & theDocument.Name)
            ' Passes True, unlike the save and print handlers, and does not set DoDialog or
            ' DoPropMapping itself.
            SetPropertiesAndVariablesDoc(theDocument, True)
            g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "Finished AfterNewDocumentOpen " & theDocument.Name)
        End If

    End Sub

    Private Sub AppEvents_BeforeDocumentPrint(ByVal theDocument As Object, ByVal DC As Integer, ByRef MtoDC As Double, ByRef Rect As Integer) Handles m_EdgeAppEvents.BeforeDocumentPrint
        If theDocument IsNot Nothing Then
            g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeDocumentPrint " & theDocument.Name)
            SetPropertiesAndVariablesDoc(theDocument, False)
            g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "Finished BeforeDocumentPrint " & theDocument.Name)
        End If

    End Sub

    ''' <summary>
    ''' Resets the flags that BeforeCommandRun raised for the same command IDs. As a result,
    ''' ShowDialogAfterDocOpen and ShowDialogBeforeDocSave are True only while one of those commands
    ''' is running.
    ''' </summary>
    Private Sub AppEvents_AfterCommandRun(ByVal theCommandID As Long) Handles m_EdgeAppEvents.AfterCommandRun
        Dim activeDoc As Object
        Select Case theCommandID
            Case 25038 'Show Physical Properties in Edge Bar
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterCommandRun: PartToolsPhysicalProperties")
                ' The update runs after the physical-properties command, so it sees the values the
                ' command produced.
                SetPropertiesAndVariables(m_SEApplication, True)
                ' Each document fetched this way is released with ToolBase.ReleaseCOM right after
                ' use, so no COM reference stays held.
                activeDoc = m_SEApplication.ActiveDocument
                UnlockSubstructureCalculation(activeDoc)
                ToolBase.ReleaseCOM(activeDoc)
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "Finished AfterCommandRun: PartToolsPhysicalProperties")
                Return
            Case 10350 'Create New Part In Place
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterCommandRun: Create In Place: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogAfterDocOpen = False
                Return
            Case 40256 'Move Parts 
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterCommandRun: Move Parts: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogAfterDocOpen = False
                Return
            Case 65080 'SavePartAs Tube
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterCommandRun: Save Tube: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogAfterDocOpen = False
                Return
            Case 40122 ' Publich Frame
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterCommandRun: Publish Frame: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogBeforeDocSave = False
                Return
            Case 40292 'Publish Virtual Parts
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterCommandRun: Publish Virtual Parts: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogBeforeDocSave = False
                Return
            Case 40140 '"File Save Simplification in Assembly
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "AfterCommandRun: Save Simplification: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogBeforeDocSave = False
                Return
        End Select

    End Sub

    ''' <summary>
    ''' Every command ID, matched or not, ends with DoDialog and DoPropMapping reset to False.
    ''' </summary>
    Private Sub AppEvents_BeforeCommandRun(ByVal theCommandID As Long) Handles m_EdgeAppEvents.BeforeCommandRun
        Dim activeDoc As Object

        Select Case theCommandID
            Case 40001, 10146 'Show Summary File Propreties (InPart, InDraft,InAssembly)
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: FileProperties - " & theCommandID.ToString)
                ' Only the file-properties commands turn on property mapping before the update;
                ' the variable-table commands below run the update without it.
                DoPropMapping = True
                SetPropertiesAndVariables(m_SEApplication, False)
                activeDoc = m_SEApplication.ActiveDocument
                UnlockSubstructureCalculation(activeDoc)
                ToolBase.ReleaseCOM(activeDoc)
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "Finished BeforeCommandRun: " & theCommandID.ToString)
            Case 25036, 10504 'Assembly Variable Table
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: Variables - " & theCommandID.ToString)
                SetPropertiesAndVariables(m_SEApplication, False)
                activeDoc = m_SEApplication.ActiveDocument
                UnlockSubstructureCalculation(activeDoc)
                ToolBase.ReleaseCOM(activeDoc)
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "Finished BeforeCommandRun: " & theCommandID.ToString)
            Case 57602
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: File Close: " & m_SEApplication.ActiveDocument.Name & " - " & m_SEApplication.ActiveDocument.Path)
                ' An empty Path means the document was never saved, so properties are written with
                ' True only for such documents before they close.
                If m_SEApplication.ActiveDocument.Path = "" Then
                    SetPropertiesAndVariables(m_SEApplication, True)
                    activeDoc = m_SEApplication.ActiveDocument
                    UnlockSubstructureCalculation(activeDoc)
                    ToolBase.ReleaseCOM(activeDoc)
                End If
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "Finished BeforeCommandRun: " & theCommandID.ToString)
            Case 10350 'Create New Part In Place
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: Create In Place: " & m_SEApplication.ActiveDocument.Name)
                ' Lets AppEvents_AfterDocOpen run the dialog for a document opened while this
                ' command runs; AfterCommandRun clears the flag again.
                ShowDialogAfterDocOpen = True
            Case 40256 'Move Parts 
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: Move Parts: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogAfterDocOpen = True
            Case 65080 'SavePartAs Tube
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: Save Tube: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogAfterDocOpen = True
            Case 40122 ' Publich Frame
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: Publish Frame: " & m_SEApplication.ActiveDocument.Name)
                ' Set for these publish and save commands and cleared in AfterCommandRun once the
                ' command finishes.
                ShowDialogBeforeDocSave = True
            Case 40292 'Publish Virtual Parts
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: Publish Virtual Parts: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogBeforeDocSave = True
            Case 40140 '"File Save Simplification in Assembly
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "BeforeCommandRun: Save Simplification: " & m_SEApplication.ActiveDocument.Name)
                ShowDialogBeforeDocSave = True

        End Select
        DoDialog = False
        DoPropMapping = False

    End Sub

    Private Sub AppEvents_AfterDocChange(ByVal theDocument As Object) Handles m_EdgeAppEvents.AfterDocumentChange
        If theDocument IsNot Nothing Then
            ' Switching to a never-saved document, one with an empty path, marks its next save as
            ' the first. LastFilename is synced so that BeforeDocumentSave does not treat the
            ' switch as a new name.
            IsFirstSave = (theDocument.path = "")
            LastFilename = theDocument.Name
        End If
    End Sub

    Private Sub AppEvents_AfterDocOpen(ByVal theDocument As Object) Handles m_EdgeAppEvents.AfterDocumentOpen
        If theDocument IsNot Nothing Then
            ' Acts only while a command from BeforeCommandRun set the flag. The flag is cleared
            ' after one document, so further opens during the same command do not repeat the
            ' dialog.
            If ShowDialogAfterDocOpen = True Then
                g_Logging.WriteLog("EVNT", E_LogLevel.Info, 0, "After Document Open In Place Created " & theDocument.Name)
                DoDialog = True
                DoPropMapping = True
                SetPropertiesAndVariablesDoc(theDocument, False)
                ShowDialogAfterDocOpen = False
                DoDialog = False
                DoPropMapping = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pairs an environment category id with the command indexes offered in that environment.
    ''' </summary>
    Private Structure strucEnvCommands
        Friend EnvCatid As String
        Friend CommandIdxs As Collection(Of Integer)
    End Structure

End Class
