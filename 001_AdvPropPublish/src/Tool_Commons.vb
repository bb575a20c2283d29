' Shared state and the per-document calculation flow for the add-in. GetToolConfiguration reads
' the options once, sets up logging and the global flags, and has each feature module load its own
' settings. SetPropertiesAndVariablesDoc then dispatches on the document type to the physical,
' sheet-metal, assembly or draft calculations, and applies user properties and either the dialog
' or the property mapping. A lock flag, set while the active document is a draft, holds back
' calculations for documents other than the active one. IsDocumentGeoChanged compares the geometry
' version against the custom property "__PAP_Phys_Version", which is written after a successful
' calculation.
Option Strict Off
Option Explicit On
Imports AMS.Profile
Imports System.Reflection
Imports Microsoft.VisualBasic

Module Tool_Commons

    Public Const MASS_VAR_NAME As String = "Mass"
    Public Const VOLUME_VAR_NAME As String = "Volume"
    Public Const SURFACE_VAR_NAME As String = "Surface_Area"


    Public Const CONF_THICKNESS_SYS_NAME As String = "MaterialThickness"         ' Variable Sheetmetal-Thickness
    Public Const CONF_BENDRADIUS_SYS_NAME As String = "BendRadius"               ' Variable Sheetmetal-Bend-Radius
    Public Const CONF_FLAT_X_VAR_SYS_NAME As String = "Flat_Pattern_Model_CutSizeX"
    Public Const CONF_FLAT_Y_VAR_SYS_NAME As String = "Flat_Pattern_Model_CutSizeY"

    Public g_Logging As CLS_Logging
    Public g_Options As ClsOptions

    Public g_NLS As NLS
    Public g_SEApp As SolidEdgeFramework_VALRETIA.Application

    Public g_UseSolidEdgeUnits As Boolean         ' define to change units in SE or original
    Public g_SplitValues As Boolean

    Public DoDialog As Boolean
    Public DoPropMapping As Boolean
    Public ShowDialogAfterDocOpen As Boolean
    Public ShowDialogBeforeDocSave As Boolean
    Public IsFirstSave As Boolean
    Public LastFilename As String
    Dim m_LockSubstructureCalculation As Boolean
    Dim m_LockedFilename As String

    ''' <summary>
    ''' Returns Value unchanged when nDecPlaces is negative. Otherwise Math.Round uses its default
    ''' midpoint-to-even rule, so CalcRound(2.5, 0) gives 2 and CalcRound(3.5, 0) gives 4.
    ''' </summary>
    Public Function CalcRound(ByRef Value As Double, ByRef nDecPlaces As Short) As Double

        If nDecPlaces < 0 Then
            CalcRound = Value
        Else
            'Round(ByVal m As Double, ByVal digits As Integer) Double 
            '   Parameters
            '  m: A double-precision floating - point number to be rounded.
            '  digits: The number of fractional digits in the return 
            '       value. Range 0 to 15.
            CalcRound = System.Math.Round(Value, nDecPlaces)
        End If

    End Function



    ''' <summary>
    ''' Must run before any SetPropertiesAndVariables call, because it fills the globals and the
    ''' per-module settings that the calculation branches read. When LicenseErr is not empty, only
    ''' the error is logged: no module settings are loaded, and the user-option flags keep whatever
    ''' values they had before.
    ''' </summary>
    Public Sub GetToolConfiguration(ByRef MyConfig As ClsOptions, ByVal LicenseErr As String)
        Dim oAsm As System.Reflection.Assembly
        Dim ex As Exception


        ' Setup the customized logging
        g_Logging.LoggingLevelMax = CInt(MyConfig.GetOption("ToolOptions\EnableLogging"))
        ' With no log filename set, the configured level is overridden to 0, so nothing is written
        ' whatever EnableLogging says.
        If g_Logging.LoggingFilename = "" Then g_Logging.LoggingLevelMax = 0

        ' The old log is removed before a new one is started. If starting it throws, the settings
        ' below are still read.
        g_Logging.KillLog()
        Try
            oAsm = System.Reflection.Assembly.GetExecutingAssembly()

            g_Logging.StartLog(oAsm.ToString & vbNewLine & _
                        "Options: " & vbNewLine & _
                        MyConfig.OptionsSource & vbNewLine & _
                        MyConfig.PublicOptionsLocation)
            oAsm = Nothing
        Catch ex
        End Try


        ' set default values of global variables
        IsFirstSave = False
        ShowDialogAfterDocOpen = False
        ShowDialogBeforeDocSave = False

        '/////////////////////////////////////////////
        If LicenseErr = "" Then
            g_Logging.WriteLog("CONF", LogLineType:=0, strClassEL:="Config Storage Paths" & vbNewLine & _
                "Public:  (" & MyConfig.PublicOptionsType & ") " & MyConfig.PublicOptionsLocation & vbNewLine & _
                "Private: (" & MyConfig.PrivateOptionsType & ") " & MyConfig.PrivateOptionsLocation)

            ' Each successful configuration load clears any lock left from an earlier draft
            ' session.
            m_LockSubstructureCalculation = False

            'further options of the Tool here
            ' primary tab User Options

            g_SplitValues = CBool(MyConfig.GetOption("ToolOptions\SplitNumberAndUnit"))
            g_UseSolidEdgeUnits = CBool(MyConfig.GetOption("ToolOptions\UseSolidEdgeUnits"))
            g_Logging.WriteLog("CONF", 0, , "SE units: " & g_UseSolidEdgeUnits & ", Split values: " & g_SplitValues)

            '/////////////////////////////////////////////

            SE_Physikalisch.GetConfiguration(MyConfig)
            SE_SheetMetal.GetConfiguration(MyConfig)
            SE_Asm.GetConfiguration(MyConfig)
            SE_Draft.GetConfiguration(MyConfig)
            SE_Additional_Vars.GetConfiguration(MyConfig)
            SE_AskProperties.GetConfiguration(MyConfig)
            SE_PropMapping.GetConfiguration(MyConfig)
            SplitValueProperties.InitConfiguration(MyConfig)
            SplitValueProperties.GetConfiguration(MyConfig, 3, MyConfig.GetOption("ToolOptions\MassUnit"), 0)
            SplitValueProperties.GetConfiguration(MyConfig, 56, MyConfig.GetOption("ToolOptions\VolumeUnit"), 0)
            SplitValueProperties.GetConfiguration(MyConfig, 13, MyConfig.GetOption("ToolOptions\SurfaceUnit"), 0)
            SplitValueProperties.GetConfiguration(MyConfig, 1, MyConfig.GetOption("ToolOptions\LengthUnit"), 0)

            ' The flag is read after SE_SheetMetal.GetConfiguration has run, so the three extra
            ' unit settings depend on the sheet-metal options just loaded.
            If SE_SheetMetal.gbSheetMetalEnabled = True Then
                SplitValueProperties.GetConfiguration(MyConfig, 1, MyConfig.GetOption("SheetMetalOptions\ThicknessUnit"), 1)
                SplitValueProperties.GetConfiguration(MyConfig, 37, MyConfig.GetOption("ToolOptions\VelocityUnit"), 0)
                SplitValueProperties.GetConfiguration(MyConfig, 4, MyConfig.GetOption("ToolOptions\TimeUnit"), 0)
            End If
        Else    ' No correct Licence
            g_Logging.WriteLog("AdvPropPubl", 0, , "Error: " & LicenseErr)
        End If
    End Sub

    '''' -----------------------------------------------------------------------------------------------
    ''''' <summary>
    ''''' set User - Properties all information in this place
    ''''' </summary>
    ''''' <param name="oApp"></param>
    ''''' <param name="ForceRecalculation"></param>
    ''''' <returns>true is done</returns>
    ''''' <remarks></remarks>
    Public Function SetPropertiesAndVariables(ByRef oApp As Object, ByVal ForceRecalculation As Boolean) As Boolean
        ' Operates on whatever document is active, and releases the COM reference to it through
        ' ToolBase.ReleaseCOM once the per-document routine returns.
        Dim oDoc As Object
        oDoc = oApp.ActiveDocument

        SetPropertiesAndVariables = SetPropertiesAndVariablesDoc(oDoc, ForceRecalculation)
        ToolBase.ReleaseCOM(oDoc)
    End Function


    ''' <summary>
    ''' Records the document's FullName as the lock owner. While the flag is set, part and
    ''' sheet-metal calculations run only for the active document, and assembly calculations are
    ''' skipped entirely.
    ''' </summary>
    Public Sub LockSubstructureCalculation(ByRef oDoc As Object)
        g_Logging.IndentLog()
        m_LockSubstructureCalculation = True
        m_LockedFilename = oDoc.FullName
        g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="Lock calculation of sub parts: " & oDoc.FullName)
        g_Logging.UnindentLog()
    End Sub

    Public Sub UnlockSubstructureCalculation(ByRef oDoc As Object)
        g_Logging.IndentLog()
        ' Only the document that set the lock can clear it. The stored FullName must match
        ' exactly, whereas IsCurrentDocument compares in lower case.
        If m_LockSubstructureCalculation And (m_LockedFilename = oDoc.FullName) Then
            m_LockSubstructureCalculation = False
            m_LockedFilename = ""
            g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="Unlock calculation of sub parts: " & oDoc.FullName)
        End If
        g_Logging.UnindentLog()
    End Sub


    Public Function SetPropertiesAndVariablesDoc(ByRef oDoc As Object, ByVal ForceRecalculation As Boolean) As Boolean
        Dim bPhysicalSet As Boolean
        Dim bSheetMetalSet As Boolean
        Dim oApp As SolidEdgeFramework_VALRETIA.Application
        g_Logging.IndentLog()
        g_Logging.WriteLog(LogModule:="APP ", LogLineType:=1, strClassEL:="Begin Set Properties for " & oDoc.FullName)

        ' The result is assigned only here, so every path that returns normally reports True.
        SetPropertiesAndVariablesDoc = True
        oApp = oDoc.Application


        ' decision which document type
        Select Case oDoc.Type
            Case SolidEdgeConstants_VALRETIA.DocumentTypeConstants.igPartDocument, _
                 SolidEdgeConstants_VALRETIA.DocumentTypeConstants.igSyncPartDocument
                ' Example: with a draft active and the lock set, a part that is not the active
                ' document is skipped and logs "No Calculation in ASM". The same part opened as
                ' the active document is still calculated.
                If IsCurrentDocument(oDoc) Or (Not m_LockSubstructureCalculation) Then
                    If SE_Physikalisch.gbPhysicalEnabled = True Then
                        g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="Calculate Part Physical: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable"))
                        SetStatusBar(oApp, 1, oDoc.Name.ToString)
                        bPhysicalSet = SE_Physikalisch.SetPartPhysicalAttributes(oDoc, ForceRecalculation)
                        If bPhysicalSet = True Then
                            g_Logging.WriteLog(3, "New Geo.Version: " & oDoc.GeometricVersion)
                            ' The stored geometry version is what IsDocumentGeoChanged later
                            ' compares against, which lets an unchanged part be recognised.
                            SEPropertyFunctions.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(oDoc.GeometricVersion))
                        End If
                    End If
                Else
                    g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="No Calculation in ASM: " & oDoc.Name)
                End If
            Case SolidEdgeConstants_VALRETIA.DocumentTypeConstants.igSheetMetalDocument, _
                 SolidEdgeConstants_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument
                If IsCurrentDocument(oDoc) Or (Not m_LockSubstructureCalculation) Then
                    If SE_Physikalisch.gbPhysicalEnabled = True Then
                        g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="Calculate SheetMetal Physical: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable"))
                        SetStatusBar(oApp, 2, oDoc.Name.ToString)

                        bPhysicalSet = SE_Physikalisch.SetPartPhysicalAttributes(oDoc, ForceRecalculation)
                    End If
                    If SE_SheetMetal.gbSheetMetalEnabled = True Then
                        g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="Calculate SheetMetal Properties: " & oDoc.Name)
                        SetStatusBar(oApp, 3, oDoc.Name.ToString)

                        ' bPhysicalSet is False when physical calculation is disabled or did not succeed,
                        ' and it is passed on to the sheet-metal calculation.
                        bSheetMetalSet = SE_SheetMetal.SetSheetMetalAttributes(oDoc, bPhysicalSet)
                    End If
                    ' The version is stored if either calculation reported success, so a
                    ' sheet-metal result alone is enough to mark the geometry as processed.
                    If bPhysicalSet Or bSheetMetalSet Then
                        g_Logging.WriteLog(3, "New Geo.Version: " & oDoc.GeometricVersion)
                        SEPropertyFunctions.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(oDoc.GeometricVersion))
                    End If
                Else
                    g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="No Calculation in ASM: " & oDoc.Name)
                End If
            Case SolidEdgeConstants_VALRETIA.DocumentTypeConstants.igAssemblyDocument, _
                 SolidEdgeConstants_VALRETIA.DocumentTypeConstants.igSyncAssemblyDocument

                ' There is no active-document test here, so while a draft holds the lock,
                ' assemblies are skipped even when active.
                If Not m_LockSubstructureCalculation Then
                    If SE_Asm.gbAsmEnabled = True Then
                        g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="Calculate Asm Properties: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable"))
                        SetStatusBar(oApp, 4, oDoc.Name.ToString)
                        bPhysicalSet = SE_Asm.SetAsmPhysicalAttributes(oDoc, ForceRecalculation)
                        If bPhysicalSet = True Then
                            g_Logging.WriteLog(3, "New Geo.Version: " & oDoc.GeometricVersion)
                            SEPropertyFunctions.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(oDoc.GeometricVersion))
                        End If
                    End If
                Else
                    g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="No Calculation in ASM: " & oDoc.Name)
                End If
            Case SolidEdgeConstants_VALRETIA.DocumentTypeConstants.igDraftDocument
                ' The lock is set only when the draft itself is active. The draft variables are
                ' then computed whether or not a lock is already in place.
                If IsCurrentDocument(oDoc) Then LockSubstructureCalculation(oDoc)
                If SE_Draft.gbDraftEnabled = True Then
                    g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="Calculate Draft Properties: " & oDoc.Name)
                    SE_Draft.SetDraftVariables(oDoc)
                End If
        End Select
        g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="Set User Properties: " & oDoc.Name)
        ' Runs for every document type, including types matched by no Case above.
        SE_Additional_Vars.SetUserProperties(oDoc)

        ' Dialog and mapping are exclusive. Mapping runs only when the dialog feature or DoDialog
        ' is off. If the dialog is enabled but the document is not active and neither show flag is
        ' set, neither one runs.
        If SE_AskProperties.gbDialogEnabled = True And DoDialog Then
            If IsCurrentDocument(oDoc) Or ShowDialogAfterDocOpen Or ShowDialogBeforeDocSave Then
                g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="ShowDialog: " & oDoc.Name)
                ' The before-save request is cleared before the dialog opens, so it triggers at
                ' most one dialog.
                ShowDialogBeforeDocSave = False
                SE_AskProperties.ShowPropertyDialog(oDoc)
            End If
        ElseIf SE_PropMapping.gbMappingEnabled = True And DoPropMapping Then
            g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:="PropertyMapping: " & oDoc.Name)
            SE_PropMapping.SetMappedProperties(oDoc)
        End If

        ' (above) variable is done for all documents
        SetStatusBar(oApp, 0, "")
        g_Logging.WriteLog(LogModule:="APP ", LogLineType:=1, strClassEL:="End Set Properties")

        oApp = Nothing
        g_Logging.UnindentLog()
    End Function

    ' compare the full name of the given document
    ' with the full name of the active document of the application
    Public Function IsCurrentDocument(ByRef thisDocument As Object) As Boolean
        Dim sFullNameCurrentDoc As String
        Dim sFullNameSavedDoc As String

        ' Both names are lower-cased, so paths that differ only in letter case count as the same
        ' document.
        sFullNameCurrentDoc = thisDocument.FullName.ToLower()
        sFullNameSavedDoc = thisDocument.Application.ActiveDocument.FullName.ToLower()

        IsCurrentDocument = (sFullNameCurrentDoc = sFullNameSavedDoc)
    End Function

    Public Function IsDocumentGeoChanged(ByRef thisDocument As Object) As Boolean

        Dim sStoredVersion As String
        Dim ex As Exception
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "APP "

        Try
            ' The property holds the string written in SetPropertiesAndVariablesDoc after the last
            ' successful calculation.
            sStoredVersion = SEPropertyFunctions.GetDocCustomProperty(thisDocument, "__PAP_Phys_Version")

            ' Any exception is swallowed, and the function then returns True, so the values are
            ' recalculated. UnindentLog still runs.
            IsDocumentGeoChanged = Not (sStoredVersion = CStr(thisDocument.GeometricVersion))
            If IsDocumentGeoChanged Then
                g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:=thisDocument.name & " Geometry changed, " & sStoredVersion & "-->" & thisDocument.GeometricVersion.ToString)

            Else
                g_Logging.WriteLog(LogModule:="APP ", LogLineType:=2, strClassEL:=thisDocument.name & " Geometry not changed")
            End If
        Catch ex
            IsDocumentGeoChanged = True
        End Try
        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Writes the text into status-bar part 1 and then switches back to the part that was active
    ''' before. ThisFunction selects the message: 0 clears it, 1 to 4 match the part, sheet-metal
    ''' physical, sheet-metal and assembly calls above, and any other value leaves the text
    ''' unchanged.
    ''' </summary>
    Public Sub SetStatusBar(ByVal oApp As SolidEdgeFramework_VALRETIA.Application, ByVal ThisFunction As Integer, ByVal Filename As String)
        Dim iStatBarOldPart As Integer = 0

        iStatBarOldPart = oApp.ActiveStatusBarPart
        If iStatBarOldPart <> 1 Then oApp.ActiveStatusBarPart = 1

        Select Case ThisFunction
            Case 0
                oApp.StatusBar = ""

            Case 1
                oApp.StatusBar = "Berechne Physikalische Eigenschaften PAR: " & Filename

            Case 2
                oApp.StatusBar = "Berechne Physikalische Eigenschaften PSM: " & Filename

            Case 3
                oApp.StatusBar = "Berechne SheetMetal Eigenschaften: " & Filename

            Case 4
                oApp.StatusBar = "Berechne Physikalische Eigenschaften ASM: " & Filename

        End Select
        ' Example: if part 2 was active, the text goes to part 1 and part 2 is made active again.
        ' If the old value was 0, part 1 stays active.
        If iStatBarOldPart > 0 Then
            oApp.ActiveStatusBarPart = iStatBarOldPart
        End If
    End Sub


End Module
