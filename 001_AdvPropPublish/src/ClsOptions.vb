' Loads the add-in's settings from two AMS.Profile stores into one in-memory table keyed by
' "Section\Entry" names: an INI file holds the shared options and a per-user registry key holds
' the private ones. The constructor finds the INI file in this order: a path set under
' HKEY_LOCAL_MACHINE, then one remembered under HKEY_CURRENT_USER, then a default under the
' application-data folder. It then upgrades an unversioned file and fills the table through
' AddAllOptions. Each value is read with the type of its coded default. SetOption changes only
' memory, and SaveUserChanges writes changed private entries back to the registry.
Option Explicit On

Imports System.Globalization
Imports AMS.Profile

''' <summary>
''' The key constants are public so that callers pass the same "Section\Entry" strings to GetOption,
''' SetOption and GetLastOptionIndex that were used to register each option.
''' </summary>
Public Class ClsOptions

    ' Config-file Constants
    '
    Public Const CONF_SECT_GLOBAL As String = "ToolOptions"
    ''' <summary>
    ''' The Version entry lives in ToolOptions. The constructor accepts only an empty version, which
    ''' it upgrades, or CONF_THIS_VERSION; any other value stops loading.
    ''' </summary>
    Public Const CONF_VERSION As String = "Version"
    Public Const CONF_THIS_VERSION As String = "V102"

    Public Const CONF_ENABLE_LOG As String = CONF_SECT_GLOBAL & "\EnableLogging"
    Public Const CONF_ENABLE_PHYSICAL As String = CONF_SECT_GLOBAL & "\EnablePhysicalCalculation"
    Public Const CONF_ENABLE_SHEETMETAL As String = CONF_SECT_GLOBAL & "\EnableSheetMetalCalculation"
    Public Const CONF_ENABLE_ASSEMBLY As String = CONF_SECT_GLOBAL & "\EnableAssemblyCalculation"
    Public Const CONF_ENABLE_DRAFT As String = CONF_SECT_GLOBAL & "\EnableDraftCalculation"
    Public Const CONF_ENABLE_VARIABLES As String = CONF_SECT_GLOBAL & "\EnableVariablePublish"
    Public Const CONF_ENABLE_MAPPING As String = CONF_SECT_GLOBAL & "\EnablePropertyMapping"
    Public Const CONF_ENABLE_DIALOG As String = CONF_SECT_GLOBAL & "\EnablePropertyDialog"

    Public Const CONF_SE_UNITS As String = CONF_SECT_GLOBAL & "\UseSolidEdgeUnits"
    Public Const CONF_DO_SPLIT As String = CONF_SECT_GLOBAL & "\SplitNumberAndUnit"
    Public Const CONF_ROUND_VALUES As String = CONF_SECT_GLOBAL & "\RoundNumbers"
    Public Const CONF_LENGTH_UNIT As String = CONF_SECT_GLOBAL & "\LengthUnit"
    Public Const CONF_MASS_UNIT As String = CONF_SECT_GLOBAL & "\MassUnit"
    Public Const CONF_VOLUME_UNIT As String = CONF_SECT_GLOBAL & "\VolumeUnit"
    Public Const CONF_SURFACE_UNIT As String = CONF_SECT_GLOBAL & "\SurfaceUnit"
    Public Const CONF_VELOCITY_UNIT As String = CONF_SECT_GLOBAL & "\VelocityUnit"
    Public Const CONF_TIME_UNIT As String = CONF_SECT_GLOBAL & "\TimeUnit"

    ''' <summary>
    ''' Keys in the PhysicalOptions section. UpdateConfig0to102 moves most of them here from
    ''' ToolOptions when it upgrades an old file, keeping the same entry names.
    ''' </summary>
    Public Const CONF_SECT_PHYS As String = "PhysicalOptions"
    Public Const CONF_MASS_PROP_NAME As String = CONF_SECT_PHYS & "\MassPropertyName"
    Public Const CONF_MASS_PROP_NUM_NAME As String = CONF_SECT_PHYS & "\MassPropertyNumberName"
    Public Const CONF_MASS_PROP_UOM_NAME As String = CONF_SECT_PHYS & "\MassPropertyUnitName"
    Public Const CONF_VOLUME_PROP_NAME As String = CONF_SECT_PHYS & "\VolumePropertyName"
    Public Const CONF_VOLUME_PROP_NUM_NAME As String = CONF_SECT_PHYS & "\VolumePropertyNumberName"
    Public Const CONF_VOLUME_PROP_UOM_NAME As String = CONF_SECT_PHYS & "\VolumePropertyUnitName"
    Public Const CONF_SURFACE_VAR_NAME As String = CONF_SECT_PHYS & "\SurfaceVariableName"
    Public Const CONF_SURFACE_PROP_NAME As String = CONF_SECT_PHYS & "\SurfacePropertyName"
    Public Const CONF_SURFACE_PROP_NUM_NAME As String = CONF_SECT_PHYS & "\SurfacePropertyNumberName"
    Public Const CONF_SURFACE_PROP_UOM_NAME As String = CONF_SECT_PHYS & "\SurfacePropertyUnitName"

    ''' <summary>
    ''' Keys in the SheetMetalOptions section. The two formula entries get quoted text defaults in
    ''' AddGlobalOptions and are moved as plain strings during the upgrade.
    ''' </summary>
    Public Const CONF_SECT_SHEET_METL As String = "SheetMetalOptions"
    Public Const CONF_BENDS_VAR_NAME As String = CONF_SECT_SHEET_METL & "\BendsVariableName"
    Public Const CONF_BENDS_PROP_NAME As String = CONF_SECT_SHEET_METL & "\BendsPropertyName"
    Public Const CONF_BENDS_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\BendsPropertyNumberName"
    Public Const CONF_MAX_BEND_VAR_NAME As String = CONF_SECT_SHEET_METL & "\MaxBendLengthVariableName"
    Public Const CONF_MAX_BEND_PROP_NAME As String = CONF_SECT_SHEET_METL & "\MaxBendLengthPropertyName"
    Public Const CONF_MAX_BEND_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\MaxBendLengthPropertyNumberName"
    Public Const CONF_MAX_BEND_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\MaxBendLengthPropertyUnitName"
    Public Const CONF_CUT_LENGTH_VAR_NAME As String = CONF_SECT_SHEET_METL & "\CutLengthVariableName"
    Public Const CONF_CUT_LENGTH_PROP_NAME As String = CONF_SECT_SHEET_METL & "\CutLengthPropertyName"
    Public Const CONF_CUT_LENGTH_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\CutLengthPropertyNumberName"
    Public Const CONF_CUT_LENGTH_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\CutLengthPropertyUnitName"
    Public Const CONF_CUT_VELOCITY_VAR_NAME As String = CONF_SECT_SHEET_METL & "\CutVelocityVariableName"
    Public Const CONF_CUT_VELOCITY_PROP_NAME As String = CONF_SECT_SHEET_METL & "\CutVelocityPropertyName"
    Public Const CONF_CUT_VELOCITY_FORMULA As String = CONF_SECT_SHEET_METL & "\CutVelocityFormula"
    Public Const CONF_CUT_VELOCITY_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\CutVelocityPropertyNumberName"
    Public Const CONF_CUT_VELOCITY_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\CutVelocityPropertyUnitName"
    Public Const CONF_CUT_TIME_VAR_NAME As String = CONF_SECT_SHEET_METL & "\CutTimeVariableName"
    Public Const CONF_CUT_TIME_PROP_NAME As String = CONF_SECT_SHEET_METL & "\CutTimePropertyName"
    Public Const CONF_CUT_TIME_FORMULA As String = CONF_SECT_SHEET_METL & "\CutTimeFormula"
    Public Const CONF_CUT_TIME_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\CutTimePropertyNumberName"
    Public Const CONF_CUT_TIME_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\CutTimePropertyUnitName"
    Public Const CONF_THICKNESS_UNIT As String = CONF_SECT_SHEET_METL & "\ThicknessUnit"
    Public Const CONF_FLAT_PROP_ENABLE As String = CONF_SECT_SHEET_METL & "\EnableSheetMetalPublishFlatDimension"
    Public Const CONF_THICKNESS_PROP_NAME As String = CONF_SECT_SHEET_METL & "\ThicknessPropertyName"
    Public Const CONF_BENDRADIUS_PROP_NAME As String = CONF_SECT_SHEET_METL & "\BendRadiusPropertyName"
    Public Const CONF_THICKNESS_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\ThicknessPropertyNumberName"
    Public Const CONF_THICKNESS_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\ThicknessPropertyUnitName"
    Public Const CONF_BENDRADIUS_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\BendRadiusPropertyNumberName"
    Public Const CONF_BENDRADIUS_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\BendRadiusPropertyUnitName"
    Public Const CONF_FLAT_X_PROP_NAME As String = CONF_SECT_SHEET_METL & "\FlatXPropertyName"
    Public Const CONF_FLAT_Y_PROP_NAME As String = CONF_SECT_SHEET_METL & "\FlatYPropertyName"
    Public Const CONF_FLAT_X_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\FlatXPropertyNumberName"
    Public Const CONF_FLAT_Y_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\FlatYPropertyNumberName"

    ''' <summary>
    ''' Keys in the AssemblyOptions section. The defaults are a mix of Integer (SumSurfaceMode,
    ''' SumErrorMode), Boolean (SumMassMode, SumVolumeMode) and String values, and each is read back
    ''' with that same type.
    ''' </summary>
    Public Const CONF_SECT_ASM As String = "AssemblyOptions"
    Public Const CONF_ASM_RECAL_DIALOG As String = CONF_SECT_ASM & "\RecalculationDialog"
    Public Const CONF_SUM_SURFACE_MODE As String = CONF_SECT_ASM & "\SumSurfaceMode"
    Public Const CONF_SUM_VOLUME_MODE As String = CONF_SECT_ASM & "\SumVolumeMode"
    Public Const CONF_SUM_MASS_MODE As String = CONF_SECT_ASM & "\SumMassMode"
    Public Const CONF_SUM_ERROR_MODE As String = CONF_SECT_ASM & "\SumErrorMode"
    Public Const CONF_SUM_SKIP_PARTS_PROP As String = CONF_SECT_ASM & "\SkipRecalculateParProp"
    Public Const CONF_SUM_SKIP_PARTS_PROP_VAL As String = CONF_SECT_ASM & "\SkipRecalculateParPropValue"

    Public Const CONF_SECT_DRAFT As String = "DraftOptions"
    Public Const CONF_DRAFT_MAIN_SCALE_VARIABLE_NAME As String = CONF_SECT_DRAFT & "\DraftMainScale"
    Public Const CONF_DRAFT_MAIN_SCALE_PROP_NAME As String = CONF_SECT_DRAFT & "\DraftMainScaleFactor"
    Public Const CONF_DRAFT_MAIN_SCALE_LONG_PROP_NAME As String = CONF_SECT_DRAFT & "\DraftMainScaleText"
    Public Const CONF_DRAFT_SHEET_SCALE_UPDATE As String = CONF_SECT_DRAFT & "\DraftSheetScaleUpdate"
    Public Const CONF_DRAFT_SHEET_SIZE As String = CONF_SECT_DRAFT & "\DraftSheetSize"

    ''' <summary>
    ''' CONF_USER_VARNAME is a prefix, and a digit is appended to it. AddGlobalOptions and
    ''' UpdateConfig0to102 both use indices 0 to 9, giving UserVariable0 through UserVariable9.
    ''' </summary>
    Public Const CONF_SECT_VARS As String = "UserVarOptions"
    Public Const CONF_USER_VARNAME As String = CONF_SECT_VARS & "\UserVariable"

    ''' <summary>
    ''' The PropertyName, PropertyAlias, PropertyMadatory, PropertyDefault, PropertyFilenameConnect
    ''' and PropertyOption keys are prefixes completed with a 1-based index. Entries that share an
    ''' index form one group, registered together in AddGlobalOptions.
    ''' </summary>
    Public Const CONF_SECT_DIALOG As String = "PropDialog"
    Public Const CONF_PROPS_SPECIAL_CUSTOMER As String = CONF_SECT_DIALOG & "\Firma"
    Public Const CONF_PROPS_SHOW_FAVORITE_MATERIALS As String = CONF_SECT_DIALOG & "\ShowFavoriteMaterials"
    Public Const CONF_PROPS_LABEL_WIDTH As String = CONF_SECT_DIALOG & "\TitleWidth"
    Public Const CONF_PROPS_VALUE_WIDTH As String = CONF_SECT_DIALOG & "\FieldWidth"
    Public Const CONF_PROPS_VALUE_COLOR_STD As String = CONF_SECT_DIALOG & "\FieldColorStd"
    Public Const CONF_PROPS_VALUE_COLOR_MAND As String = CONF_SECT_DIALOG & "\FieldColorMandatory"
    Public Const CONF_PROPS_NAME As String = CONF_SECT_DIALOG & "\PropertyName"
    Public Const CONF_PROPS_ALIAS As String = CONF_SECT_DIALOG & "\PropertyAlias"
    Public Const CONF_PROPS_MAND As String = CONF_SECT_DIALOG & "\PropertyMadatory"
    Public Const CONF_PROPS_DEFAULT As String = CONF_SECT_DIALOG & "\PropertyDefault"
    Public Const CONF_PROPS_FILENAME As String = CONF_SECT_DIALOG & "\PropertyFilenameConnect"
    Public Const CONF_PROPS_OPTION As String = CONF_SECT_DIALOG & "\PropertyOption"
    ''' <summary>
    ''' These are the values of the PropertyOption entries. The single space is the default written
    ''' for a newly created group.
    ''' </summary>
    Public Const CONF_PROPS_OPTION_STD = " "
    Public Const CONF_PROPS_OPTION_NO_ASM = "NOASM"
    Public Const CONF_PROPS_OPTION_NO_DFT = "NODFT"
    Public Const CONF_PROPS_OPTION_MAT = "MATERIAL"

    ''' <summary>
    ''' The Mappings keys are indexed prefixes, like the PropDialog group keys. The loop that
    ''' registers them tests only KeyProperty&lt;i&gt; to decide whether a group exists.
    ''' </summary>
    Public Const CONF_SECT_MAPPINGS As String = "Mappings"
    Public Const CONF_MAPPINGS_KEY_PROP As String = CONF_SECT_MAPPINGS & "\KeyProperty"
    Public Const CONF_MAPPINGS_MAPPING As String = CONF_SECT_MAPPINGS & "\Mapping"
    Public Const CONF_MAPPINGS_MATCH_NO_DIALOG As String = CONF_SECT_MAPPINGS & "\NoDialogWhenKeyMatch"

    ''' <summary>
    ''' SeparatorCharacter and StandardUsername are single entries, while User is an indexed prefix
    ''' registered from 1 upward.
    ''' </summary>
    Public Const CONF_SECT_USERS As String = "UserTable"
    Public Const CONF_USER_SEPERATOR As String = CONF_SECT_USERS & "\SeparatorCharacter"
    Public Const CONF_USER_STD_USER As String = CONF_SECT_USERS & "\StandardUsername"
    Public Const CONF_USER_Field As String = CONF_SECT_USERS & "\User"

    ''' <summary>
    ''' These are the allowed unit strings. The constant ending in 0 in each list serves as the
    ''' default in AddGlobalOptions; the time default is written as the literal "s".
    ''' </summary>
    Public Const CONF_LENGTH_UNIT0 As String = "mm"
    Public Const CONF_LENGTH_UNIT1 As String = "cm"
    Public Const CONF_LENGTH_UNIT2 As String = "m"
    Public Const CONF_MASS_UNIT0 As String = "kg"
    Public Const CONF_MASS_UNIT1 As String = "g"
    Public Const CONF_VOLUME_UNIT0 As String = "mm^3"
    Public Const CONF_VOLUME_UNIT1 As String = "cm^3"
    Public Const CONF_VOLUME_UNIT2 As String = "dm^3"
    Public Const CONF_VOLUME_UNIT3 As String = "m^3"
    Public Const CONF_SURFACE_UNIT0 As String = "mm^2"
    Public Const CONF_SURFACE_UNIT1 As String = "cm^2"
    Public Const CONF_SURFACE_UNIT2 As String = "m^2"
    Public Const CONF_VELOCIY_UNIT0 As String = "mm/s"
    Public Const CONF_VELOCIY_UNIT1 As String = "mm/min"
    Public Const CONF_VELOCIY_UNIT2 As String = "m/s"
    Public Const CONF_VELOCIY_UNIT3 As String = "m/min"
    Public Const CONF_TIME_UNIT0 As String = "s"
    Public Const CONF_TIME_UNIT1 As String = "min"

    ''' <summary>
    ''' These keys use the section "Dialog" and are registered as private options, so they are read
    ''' from and saved to the registry, never the INI file.
    ''' </summary>
    Public Const CONF_DIALOG_TOP As String = "Dialog\FormTop"
    Public Const CONF_DIALOG_LEFT As String = "Dialog\FormLeft"

    Private Const MY_FILE_NAME As String = "AdvPropPublish"

    ''' <summary>
    ''' This section name and entry name are used in both the machine and user registry keys to hold
    ''' the full path of the INI file.
    ''' </summary>
    Private Const CONFSEC_GLOBAL As String = ""
    Private Const CONFVAL_GLOBAL_CONFIG_FILE As String = "OptionsFile"

    ' path-locations for config files
    Private Const PRIVATE_REG_SUB_PATH As String = "Software\VALRETIA\SE Tools\Version 107\Tools\AdvProp"
    ''' <summary>
    ''' This is appended to the application-data folder to form the default directory.
    ''' GLOBAL_CONFIG_FILE_NAME is the file created there when no registry path points to an
    ''' existing file.
    ''' </summary>
    Private Const FILES_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"
    Private Const GLOBAL_CONFIG_FILE_NAME As String = MY_FILE_NAME & ".ini"

#Region "Klassen-Variablen"

    ' configuration-profile for global and user-individual options
    '
    Private _UserProfile As AMS.Profile.Registry
    ''' <summary>
    ''' _UserProfile is the HKEY_CURRENT_USER key holding the private options and the remembered INI
    ''' path. _GlobalProfile is the INI file, which is set read-only once AddGlobalOptions has
    ''' written its defaults.
    ''' </summary>
    Private _GlobalProfile As AMS.Profile.Ini

    '
    Private _UsedOptionSource As String = ""
    ''' <summary>
    ''' The table is keyed by the full "Section\Entry" name. SortedList.Add rejects duplicates, so
    ''' each name can be registered only once per load.
    ''' </summary>
    Private _OptionsList As New SortedList(Of String, OptionEntry) ' a List of Name/Value pairs

    ''' <summary>
    ''' The order matters. The path lookup must settle the file before the Ini object is created,
    ''' and the version check or upgrade must run before AddAllOptions reads entries from their new
    ''' sections.
    ''' </summary>
    Public Sub New()

        Dim UserConfigPath As String
        Dim GlobalConfigPath As String
        Dim GlobalConfigFileName As String
        Dim UseGlobalConfig As Boolean

        ' set local path
        GlobalConfigPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & FILES_SUB_PATH
        UserConfigPath = GlobalConfigPath
        ' This is the default INI file name. It is kept unless a registry value points to an
        ' existing file.
        GlobalConfigFileName = GlobalConfigPath & "\" & GLOBAL_CONFIG_FILE_NAME

        ' create private profile
        Dim MachineProfile As New Registry(Microsoft.Win32.Registry.LocalMachine, PRIVATE_REG_SUB_PATH)
        ' The machine-wide key is only read here, never written.
        MachineProfile.ReadOnly = True
        ' A missing machine value comes back as Nothing, which VB string comparison treats as
        ' equal to "". It therefore falls through to the per-user lookup below.
        UserConfigPath = CStr(MachineProfile.GetValue(CONFSEC_GLOBAL, CONFVAL_GLOBAL_CONFIG_FILE))
        MachineProfile = Nothing

        _UserProfile = New Registry(Microsoft.Win32.Registry.CurrentUser, PRIVATE_REG_SUB_PATH)

        Dim UserConfigFileInfo As System.IO.FileInfo
        Dim UserConfigFileName As String

        If UserConfigPath <> "" Then
            UserConfigFileInfo = New System.IO.FileInfo(UserConfigPath)
            If UserConfigFileInfo.Exists Then
                UserConfigFileName = UserConfigPath
                _UsedOptionSource = "use " & "HKEY_LOCAL_MACHINE\" & PRIVATE_REG_SUB_PATH & "\" & CONFVAL_GLOBAL_CONFIG_FILE
                ' When the machine path names an existing file, the per-user path entry is
                ' deleted. After this run, only the machine value names the file.
                _UserProfile.RemoveEntry(CONFSEC_GLOBAL, CONFVAL_GLOBAL_CONFIG_FILE)
            Else
                ' The machine path is set but the file is absent, so the path remembered for this
                ' user is tried instead.
                _UsedOptionSource = "use " & "HKEY_CURRENT_USER\" & PRIVATE_REG_SUB_PATH & "\" & CONFVAL_GLOBAL_CONFIG_FILE
                UserConfigFileName = CStr(_UserProfile.GetValue(CONFSEC_GLOBAL, CONFVAL_GLOBAL_CONFIG_FILE, ""))
            End If
        Else
            _UsedOptionSource = "use " & "HKEY_CURRENT_USER\" & PRIVATE_REG_SUB_PATH & "\" & CONFVAL_GLOBAL_CONFIG_FILE
            ' No machine value is set, so the user's remembered path is the only candidate. It is
            ' empty when nothing was ever stored.
            UserConfigFileName = CStr(_UserProfile.GetValue(CONFSEC_GLOBAL, CONFVAL_GLOBAL_CONFIG_FILE, ""))
        End If


        UseGlobalConfig = False

        ' Whichever path was chosen is checked again. An existing file becomes the INI file and
        ' its folder becomes the config path; a missing one is blanked so the fallback below runs.
        If UserConfigFileName <> "" Then
            UserConfigFileInfo = New System.IO.FileInfo(UserConfigFileName)
            If Not UserConfigFileInfo.Exists Then
                UserConfigFileName = ""
            Else
                GlobalConfigFileName = UserConfigFileName
                GlobalConfigPath = UserConfigFileInfo.DirectoryName
            End If
        End If

        ' With no usable file, UseGlobalConfig makes AddGlobalOptions write every missing default
        ' into the default INI. The default path is also stored in the user key, so the next start
        ' finds it there.
        If UserConfigFileName = "" Then
            _UsedOptionSource = _UsedOptionSource & ", Path not found!"
            UseGlobalConfig = True
            ' Exceptions from creating the folder or writing the registry are swallowed. In that
            ' case, GlobalConfigFileName still holds the default name computed at the start.
            Try
                Dim DirInfo As New System.IO.DirectoryInfo(GlobalConfigPath)
                If Not DirInfo.Exists Then
                    DirInfo.Create()
                End If

                GlobalConfigFileName = GlobalConfigPath & "\" & GLOBAL_CONFIG_FILE_NAME
                _UserProfile.SetValue(CONFSEC_GLOBAL, CONFVAL_GLOBAL_CONFIG_FILE, GlobalConfigFileName)
                _UsedOptionSource = _UsedOptionSource & " Using: " & GlobalConfigFileName
            Catch ex As Exception
            End Try
        End If

        ' if we found a path for configuration files
        If GlobalConfigPath <> "" Then
            ' The Ini profile is opened on the chosen file; every global read and default write
            ' below goes through it.
            _GlobalProfile = New Ini(GlobalConfigFileName)

            Dim ConfigVersion As String
            ' An empty string is the default when the Version entry is missing, which selects the
            ' upgrade branch below.
            ConfigVersion = _GlobalProfile.GetValue(CONF_SECT_GLOBAL, CONF_VERSION, "")

            Select Case ConfigVersion
                ' A file without a Version entry uses the older layout, with everything in
                ' ToolOptions, and is converted before any option is read.
                Case ""
                    ' alte Version
                    UpdateConfig0to102(_GlobalProfile)

                Case CONF_THIS_VERSION
                    ' ok
                Case Else
                    ' error, wrong version
                    MsgBox("Wrong Option File: " & _GlobalProfile.Name, MsgBoxStyle.Critical)
                    ' For an unknown version, the constructor returns before AddAllOptions. The
                    ' option table stays empty, so GetOption returns Nothing for every name.
                    Exit Sub
            End Select

            ' SaveDefaults is True only when the default INI location was used. Only in that case
            ' are missing defaults written into the file.
            AddAllOptions(_GlobalProfile, _UserProfile, UseGlobalConfig)
        End If

    End Sub

    ''' <summary>
    ''' Upgrades a file whose options all sit in ToolOptions: each listed entry is moved to the
    ''' section named in its key, and the version is stamped last. If ToolOptions has no entries,
    ''' GetEntryNames gives Nothing and the method returns without writing a version, so the next
    ''' start runs the upgrade again.
    ''' </summary>
    Private Sub UpdateConfig0to102(ByVal Prof As Profile)

        Dim GlobalSectKeyNames() As String

        ' The old entry names are captured once. The move helpers check against this list, so
        ' entries missing from the old file are left for AddGlobalOptions to fill with defaults.
        GlobalSectKeyNames = Prof.GetEntryNames(CONF_SECT_GLOBAL)
        If GlobalSectKeyNames Is Nothing Then
            Exit Sub
        End If

        ' These four flags keep their section, ToolOptions, so MoveOptionBool rewrites them in
        ' place as Booleans without removing anything.
        MoveOptionBool(CONF_ENABLE_PHYSICAL, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionBool(CONF_ENABLE_SHEETMETAL, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionBool(CONF_ENABLE_ASSEMBLY, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionBool(CONF_ENABLE_DRAFT, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        ' These two flags are converted to Booleans in place, in the same way as the enable flags
        ' above.
        MoveOptionBool(CONF_SE_UNITS, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionBool(CONF_DO_SPLIT, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        ' String moves copy the text unchanged into the new section. For example,
        ' "SurfaceVariableName" goes from ToolOptions to PhysicalOptions and is then removed from
        ' ToolOptions.
        MoveOptionString(CONF_SURFACE_VAR_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        MoveOptionString(CONF_MASS_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_VOLUME_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_SURFACE_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_MASS_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_MASS_PROP_UOM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_VOLUME_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_VOLUME_PROP_UOM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_SURFACE_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_SURFACE_PROP_UOM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        MoveOptionString(CONF_THICKNESS_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        MoveOptionString(CONF_THICKNESS_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_THICKNESS_PROP_UOM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_THICKNESS_UNIT, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        ' EnableSheetMetalPublishFlatDimension changes section and type together: it becomes a
        ' Boolean in SheetMetalOptions, and the ToolOptions entry is removed.
        MoveOptionBool(CONF_FLAT_PROP_ENABLE, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_FLAT_X_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_FLAT_Y_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        MoveOptionString(CONF_FLAT_X_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_FLAT_Y_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_BENDS_VAR_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_MAX_BEND_VAR_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_LENGTH_VAR_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_VELOCITY_VAR_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_TIME_VAR_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        MoveOptionString(CONF_BENDS_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_MAX_BEND_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_LENGTH_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_VELOCITY_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_VELOCITY_FORMULA, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_TIME_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_TIME_FORMULA, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        MoveOptionString(CONF_BENDS_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_MAX_BEND_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_MAX_BEND_PROP_UOM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_LENGTH_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_LENGTH_PROP_UOM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_VELOCITY_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_VELOCITY_PROP_UOM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_TIME_PROP_NUM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_CUT_TIME_PROP_UOM_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        ' SumSurfaceMode and SumErrorMode are moved as text. SumVolumeMode and SumMassMode are
        ' converted to Boolean, matching the Boolean defaults AddGlobalOptions gives those two.
        MoveOptionString(CONF_SUM_SURFACE_MODE, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionBool(CONF_SUM_VOLUME_MODE, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionBool(CONF_SUM_MASS_MODE, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_SUM_ERROR_MODE, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        MoveOptionString(CONF_DRAFT_MAIN_SCALE_VARIABLE_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_DRAFT_MAIN_SCALE_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_DRAFT_MAIN_SCALE_LONG_PROP_NAME, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        MoveOptionString(CONF_DRAFT_SHEET_SIZE, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)

        Dim i As Integer
        ' This moves the same ten user-variable slots, 0 to 9, that AddGlobalOptions registers.
        For i = 0 To 9
            MoveOptionString(CONF_USER_VARNAME & i.ToString, CONF_SECT_GLOBAL, GlobalSectKeyNames, Prof)
        Next

        ' The version is written only after all moves, so a file carrying CONF_THIS_VERSION has
        ' its entries in the new sections.
        Prof.SetValue(CONF_SECT_GLOBAL, CONF_VERSION, CONF_THIS_VERSION)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole table, with global options from the INI file first and private options
    ''' from the registry second.
    ''' </summary>
    Private Sub AddAllOptions(ByVal GlobalProf As Profile, ByVal PrivateProf As Profile, ByVal SaveGlobalDefaults As Boolean)

        ' container for possible List-Class-procedures
        If _OptionsList.Count > 0 Then
            ' Clearing is required because AddOptionEntryX uses SortedList.Add, which throws when
            ' a key is already present.
            _OptionsList.Clear()
        End If

        ' Init global options
        ' set global defaults to INI file, if not set before
        '
        AddGlobalOptions(GlobalProf, SaveGlobalDefaults)

        ' The private keys use the section "Dialog", which no global key uses, so adding them
        ' after the global ones cannot collide.
        AddPrivateOptions(PrivateProf)

    End Sub

    ''' <summary>
    ''' Registers each shared option with its coded default. The runtime type of the default
    ''' (Integer, Boolean or String) fixes how the value is read and later stored. With SaveDefaults
    ''' set, every entry missing from the INI is written first.
    ''' </summary>
    Private Sub AddGlobalOptions(ByVal GlobalProf As Profile, ByVal SaveDefaults As Boolean)

        ' generic options

        AddOptionEntryX(OptionScope.GlobalOption, CONF_ENABLE_LOG, 0, SaveDefaults)

        ' The version is written only when a new default file is being filled. An existing file
        ' has already passed the version check or been upgraded in the constructor.
        If SaveDefaults Then _GlobalProfile.SetValue(CONF_SECT_GLOBAL, CONF_VERSION, CONF_THIS_VERSION)

        AddOptionEntryX(OptionScope.GlobalOption, CONF_ENABLE_PHYSICAL, True, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_ENABLE_SHEETMETAL, False, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_ENABLE_ASSEMBLY, False, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_ENABLE_DRAFT, False, SaveDefaults)

        AddOptionEntryX(OptionScope.GlobalOption, CONF_ENABLE_VARIABLES, False, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_ENABLE_MAPPING, False, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_ENABLE_DIALOG, False, SaveDefaults)

        ' unit options
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SE_UNITS, False, SaveDefaults)
        ' RoundNumbers defaults to the Integer 6, so a stored value is read back as an Integer.
        AddOptionEntryX(OptionScope.GlobalOption, CONF_DO_SPLIT, False, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_ROUND_VALUES, 6, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_LENGTH_UNIT, CONF_LENGTH_UNIT0, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_MASS_UNIT, CONF_MASS_UNIT0, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_VOLUME_UNIT, CONF_VOLUME_UNIT0, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SURFACE_UNIT, CONF_SURFACE_UNIT0, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_VELOCITY_UNIT, CONF_VELOCIY_UNIT0, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_TIME_UNIT, "s", SaveDefaults)

        ' if no entries exist for all kinds of objects, add them
        ' Global options
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SURFACE_VAR_NAME, "Surface", SaveDefaults)

        AddOptionEntryX(OptionScope.GlobalOption, CONF_MASS_PROP_NAME, "Mass", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_VOLUME_PROP_NAME, "Volume", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SURFACE_PROP_NAME, "Surface", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_MASS_PROP_NUM_NAME, "MassNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_MASS_PROP_UOM_NAME, "MassUnit", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_VOLUME_PROP_NUM_NAME, "VolumeNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_VOLUME_PROP_UOM_NAME, "VolumeUnit", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SURFACE_PROP_NUM_NAME, "SurfaceNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SURFACE_PROP_UOM_NAME, "SurfaceUnit", SaveDefaults)

        ' Part specific options (SheetMetal)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_THICKNESS_UNIT, CONF_LENGTH_UNIT0, SaveDefaults)
        ' This Boolean flag pairs with the FlatX and FlatY property-name entries that follow.
        AddOptionEntryX(OptionScope.GlobalOption, CONF_FLAT_PROP_ENABLE, False, SaveDefaults)

        AddOptionEntryX(OptionScope.GlobalOption, CONF_THICKNESS_PROP_NAME, "Materialstärke", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_BENDRADIUS_PROP_NAME, "Biegeradius", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_FLAT_X_PROP_NAME, "Abwicklung_x_Schnittgröße", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_FLAT_Y_PROP_NAME, "Abwicklung_y_Schnittgröße", SaveDefaults)

        AddOptionEntryX(OptionScope.GlobalOption, CONF_THICKNESS_PROP_NUM_NAME, "MaterialstärkeNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_THICKNESS_PROP_UOM_NAME, "MaterialstärkeUnit", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_BENDRADIUS_PROP_NUM_NAME, "BiegeradiusNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_BENDRADIUS_PROP_UOM_NAME, "BiegeradiusUnit", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_FLAT_X_PROP_NUM_NAME, "Abwicklung_x_SchnittgrößeNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_FLAT_Y_PROP_NUM_NAME, "Abwicklung_y_SchnittgrößeNumber", SaveDefaults)

        AddOptionEntryX(OptionScope.GlobalOption, CONF_BENDS_VAR_NAME, "Bends", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_MAX_BEND_VAR_NAME, "MaxBendLength", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_LENGTH_VAR_NAME, "CutLength", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_VELOCITY_VAR_NAME, "CutVelocity", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_TIME_VAR_NAME, "CutTime", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_VELOCITY_FORMULA, """Materialstärke * 5.8""", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_TIME_FORMULA, """CutLength / CutVelocity""", SaveDefaults)

        AddOptionEntryX(OptionScope.GlobalOption, CONF_BENDS_PROP_NAME, "Bends", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_MAX_BEND_PROP_NAME, "MaxBendLength", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_LENGTH_PROP_NAME, "CutLength", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_VELOCITY_PROP_NAME, "CutVelocity", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_TIME_PROP_NAME, "CutTime", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_BENDS_PROP_NUM_NAME, "BendsNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_MAX_BEND_PROP_NUM_NAME, "MaxBendLengthNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_MAX_BEND_PROP_UOM_NAME, "MaxBendLengthUnit", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_LENGTH_PROP_NUM_NAME, "CutLengthNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_LENGTH_PROP_UOM_NAME, "CutLengthUnit", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_VELOCITY_PROP_NUM_NAME, "CutVelocityNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_VELOCITY_PROP_UOM_NAME, "CutVelocityUnit", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_TIME_PROP_NUM_NAME, "CutTimeNumber", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_CUT_TIME_PROP_UOM_NAME, "CutTimeUnit", SaveDefaults)

        ' Part specific options (Assembly)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_ASM_RECAL_DIALOG, False, SaveDefaults)

        ' The Integer 0 defaults here mean SumErrorMode and SumSurfaceMode are read as Integers,
        ' while SumMassMode and SumVolumeMode are Booleans.
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SUM_ERROR_MODE, 0, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SUM_MASS_MODE, True, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SUM_VOLUME_MODE, False, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SUM_SURFACE_MODE, 0, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SUM_SKIP_PARTS_PROP, "Teamcenter-Elementtyp", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_SUM_SKIP_PARTS_PROP_VAL, "Standard", SaveDefaults)

        ' Part specific options (Draft)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_DRAFT_MAIN_SCALE_VARIABLE_NAME, "MainScale", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_DRAFT_MAIN_SCALE_PROP_NAME, "MainScaleFactor", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_DRAFT_MAIN_SCALE_LONG_PROP_NAME, "MainScale", SaveDefaults)
        ' DraftSheetScaleUpdate uses an Integer default of 1 rather than a Boolean.
        AddOptionEntryX(OptionScope.GlobalOption, CONF_DRAFT_SHEET_SCALE_UPDATE, 1, SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_DRAFT_SHEET_SIZE, "SheetSize", SaveDefaults)

        ' User Variable
        Dim OptExists As Boolean
        Dim i As Integer
        ' The ten user-variable slots always exist in the table. An unset slot defaults to a
        ' single space.
        For i = 0 To 9
            AddOptionEntryX(OptionScope.GlobalOption, CONF_USER_VARNAME & i.ToString, " ", SaveDefaults)
        Next

        ' custom settings for generic property-change routines
        '
        AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_SPECIAL_CUSTOMER, "", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_SHOW_FAVORITE_MATERIALS, False, SaveDefaults)

        ' Layout settings
        '
        ' Label width in twips
        AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_LABEL_WIDTH, 1400, SaveDefaults)
        ' Value width in twips
        AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_VALUE_WIDTH, 3600, SaveDefaults)
        ' controle background colors
        AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_VALUE_COLOR_STD, "&H00FFFF80", SaveDefaults)
        ' Both colour defaults are kept as strings, exactly as written, and no conversion happens
        ' in this class.
        AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_VALUE_COLOR_MAND, "&H00FFFFFF", SaveDefaults)

        ' property properties for Solid Edge standard-properties
        ' ATTENTION: to save a subsection in Ini Files, all entry names MUST be identical. Otherwise losts of problems occurs
        i = 0
        ' Indexed groups are registered from 1 upward while PropertyName<i> exists in the INI, and
        ' index 1 is always registered so a placeholder group is present. For example, if
        ' PropertyName1 and PropertyName2 exist, groups 1 and 2 are added and the missing
        ' PropertyName3 ends the loop. A gap stops the scan, so later indices are not loaded.
        Do
            i = i + 1
            OptExists = OptionExists(OptionScope.GlobalOption, CONF_PROPS_NAME & i.ToString)
            ' The condition reduces to "the entry exists, or this is index 1". Only the name entry
            ' is tested, and the other five entries of a group fall back to their defaults when
            ' absent.
            If OptExists Or (Not OptExists And i = 1) Then
                AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_NAME & i.ToString, "Custom|<Name>", SaveDefaults)
                AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_ALIAS & i.ToString, "<DisplayName>", SaveDefaults)
                AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_MAND & i.ToString, 0, SaveDefaults)
                AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_DEFAULT & i.ToString, "", SaveDefaults)
                AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_FILENAME & i.ToString, False, SaveDefaults)
                AddOptionEntryX(OptionScope.GlobalOption, CONF_PROPS_OPTION & i.ToString, CONF_PROPS_OPTION_STD, SaveDefaults)
            End If
        Loop While OptExists

        ' User Part
        AddOptionEntryX(OptionScope.GlobalOption, CONF_USER_SEPERATOR, ";", SaveDefaults)
        AddOptionEntryX(OptionScope.GlobalOption, CONF_USER_STD_USER, "N.N", SaveDefaults) ' Standard, if no user is found
        i = 0
        ' User<i> entries are scanned in the same way: index 1 is always registered, and later
        ' indices while they exist in the INI.
        Do
            i = i + 1
            OptExists = OptionExists(OptionScope.GlobalOption, CONF_USER_Field & i.ToString)
            If OptExists Or (Not OptExists And i = 1) Then
                AddOptionEntryX(OptionScope.GlobalOption, CONF_USER_Field & i.ToString, "WindowsUser;Username", SaveDefaults)
            End If
        Loop While OptExists

        ' property mapping configuration
        i = 0
        ' Mapping groups are scanned by their KeyProperty<i> entry. Each found index also
        ' registers its NoDialogWhenKeyMatch and Mapping entries.
        Do
            i = i + 1
            OptExists = OptionExists(OptionScope.GlobalOption, CONF_MAPPINGS_KEY_PROP & i.ToString)
            If OptExists Or (Not OptExists And i = 1) Then
                AddOptionEntryX(OptionScope.GlobalOption, CONF_MAPPINGS_KEY_PROP & i.ToString, "Custom|CADENASNORM", SaveDefaults)
                AddOptionEntryX(OptionScope.GlobalOption, CONF_MAPPINGS_MATCH_NO_DIALOG & i.ToString, False, SaveDefaults)
                AddOptionEntryX(OptionScope.GlobalOption, CONF_MAPPINGS_MAPPING & i.ToString, """Zieleigenschaft:<Eigenschaft>texttext<Eigenschaft>...""", SaveDefaults)
            End If
        Loop While OptExists

        ' The INI is made read-only only after every default has been written. All writes to the
        ' global profile in this class happen before this point.
        _GlobalProfile.ReadOnly = True

    End Sub

    ''' <summary>
    ''' These are registered with CreateValue False, so nothing is written at load. The registry is
    ''' read with defaults 10 and 120, and a value reaches it only through SaveUserChanges after
    ''' SetOption.
    ''' </summary>
    Private Sub AddPrivateOptions(ByVal PrivateProf As Profile)

        ' private user settings, not set in config file
        ' ever saved into the registry

        ' Dialog default placement
        AddOptionEntryX(OptionScope.PrivateOption, CONF_DIALOG_TOP, 10, False)
        AddOptionEntryX(OptionScope.PrivateOption, CONF_DIALOG_LEFT, 120, False)

    End Sub


#End Region

#Region "Properties and Methods"

    ''' <summary>
    ''' Returns a description of which registry value selected the INI file. When the fallback ran,
    ''' ", Path not found!" and the default file name are appended.
    ''' </summary>
    Public ReadOnly Property OptionsSource() As String
        Get
            Return _UsedOptionSource
        End Get
    End Property

    ''' <summary>
    ''' Returns the Name reported by the registry profile object.
    ''' </summary>
    Public ReadOnly Property PrivateOptionsLocation() As String
        Get
            Return _UserProfile.Name
        End Get
    End Property

    ''' <summary>
    ''' Strips the namespace from the profile's type name, so "AMS.Profile.Registry" becomes
    ''' "Registry". With no dot present, LastIndexOf gives -1, so the whole name is returned.
    ''' </summary>
    Public ReadOnly Property PrivateOptionsType() As String
        Get
            Dim TypeStr As String = _UserProfile.GetType.ToString
            Return TypeStr.Substring(TypeStr.LastIndexOf("."c) + 1)
        End Get
    End Property

    Public ReadOnly Property PublicOptionsLocation() As String
        Get
            Return _GlobalProfile.Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the INI profile's type name, trimmed in the same way as PrivateOptionsType.
    ''' </summary>
    Public ReadOnly Property PublicOptionsType() As String
        Get
            Dim TypeStr As String = _GlobalProfile.GetType.ToString
            Return TypeStr.Substring(TypeStr.LastIndexOf("."c) + 1)
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored value boxed in the type its default had, or Nothing for a name that was
    ''' never registered. Callers must pass the full key, such as CONF_ENABLE_PHYSICAL, not just the
    ''' entry name.
    ''' </summary>
    Public Function GetOption(ByVal Name As String) As Object

        ' if the Option entry exist
        '
        If _OptionsList.ContainsKey(Name) Then
            ' give back the value
            Return _OptionsList(Name).Value
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Replaces a value only when the new value's runtime type name matches the stored one. For
    ''' example, passing a Long for an Integer option raises error 5, while unregistered names are
    ''' ignored. IsDefault is cleared even when the new value equals the default, so SaveUserChanges
    ''' will write a private option that SetOption touched.
    ''' </summary>
    Public Sub SetOption(ByVal Name As String, ByVal Value As Object)

        ' if the Option entry exist
        '
        If _OptionsList.ContainsKey(Name) Then

            ' check if type has changed
            '
            If _OptionsList(Name).Value.GetType.ToString = Value.GetType.ToString() Then
                _OptionsList(Name).Value = Value

                ' entry is a new value
                _OptionsList(Name).IsDefault = False
            Else
                ' error invalid type (for now)
                Err.Raise(5)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Name must be a full indexed prefix such as CONF_PROPS_NAME. The method counts up from
    ''' StartIndex while the key exists and returns the last index present, or StartIndex - 1 when
    ''' the first is absent. For example, with PropertyName1 to PropertyName3 registered and
    ''' StartIndex 1, it fails at 4 and returns 3.
    ''' </summary>
    Public Function GetLastOptionIndex(ByVal Name As String, ByVal StartIndex As Integer) As Integer
        Dim i As Integer = StartIndex
        Dim LastIndex As Integer = -1

        While LastIndex < 0
            ' This checks only the in-memory table, so the result reflects what AddGlobalOptions
            ' registered, including the always-present index 1.
            If _OptionsList.ContainsKey(Name & i.ToString) Then
                i = i + 1
            Else
                LastIndex = i - 1
            End If
        End While

        Return LastIndex
    End Function

    ''' <summary>
    ''' Writes back only private options changed through SetOption. Global options are never saved
    ''' here, which matches the INI being set read-only after loading.
    ''' </summary>
    Public Sub SaveUserChanges()
        Dim Opt As OptionEntry

        For Each Opt In _OptionsList.Values
            If Opt.Scope = OptionScope.PrivateOption Then
                If Not Opt.IsDefault Then
                    ' save changes by users
                    SetProfileValueByType(_UserProfile, Opt.SectionName, Opt.EntryName, Opt.Value)
                End If
            End If
        Next

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The target section and entry name come from NewConf, and the same entry name is looked up in
    ''' OldSection. Nothing happens unless that name is in the old entry list. The value is written
    ''' to its new place before the old entry is removed.
    ''' </summary>
    Private Sub MoveOptionString(ByVal NewConf As String, ByVal OldSection As String, ByVal OldKeyNames() As String, ByVal Prof As Profile)
        Dim ConfParts() As String
        Dim OldValue As String

        ConfParts = NewConf.Split("\"c)
        If ConfParts.Length >= 2 AndAlso OldKeyNames.Contains(ConfParts(1)) Then
            OldValue = CStr(Prof.GetValue(OldSection, ConfParts(1)))
            Prof.SetValue(ConfParts(0), ConfParts(1), OldValue)
            Prof.RemoveEntry(OldSection, ConfParts(1))
        End If
    End Sub

    ''' <summary>
    ''' Old files store flags as text, and only an exact "1" becomes True; "0", "true" and an empty
    ''' value all become False. The old entry is removed only when the section changes, because for
    ''' ToolOptions keys the write replaced the value in place.
    ''' </summary>
    Private Sub MoveOptionBool(ByVal NewConf As String, ByVal OldSection As String, ByVal OldKeyNames() As String, ByVal Prof As Profile)
        Dim BoolValue As Boolean
        Dim ConfParts() As String
        Dim OldValue As String

        ConfParts = NewConf.Split("\"c)
        If ConfParts.Length >= 2 AndAlso OldKeyNames.Contains(ConfParts(1)) Then
            OldValue = CStr(Prof.GetValue(OldSection, ConfParts(1)))
            BoolValue = (OldValue = "1")
            Prof.SetValue(ConfParts(0), ConfParts(1), BoolValue)
            If OldSection <> ConfParts(0) Then
                Prof.RemoveEntry(OldSection, ConfParts(1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' This convenience form registers an option without writing its default into the profile.
    ''' </summary>
    Private Sub AddOptionEntry(ByVal Scope As OptionScope, ByVal OptionName As String, ByVal DefaultVal As Object)
        AddOptionEntryX(Scope, OptionName, DefaultVal, False)
    End Sub

    ''' <summary>
    ''' OptionName must contain a backslash, because index 1 of the split is used. A default is
    ''' written only when the entry is missing, so values already in the profile are never
    ''' overwritten. The value is then read back in the default's type, and the finished entry is
    ''' added to the table.
    ''' </summary>
    Private Sub AddOptionEntryX(ByVal Scope As OptionScope, ByVal OptionName As String, ByVal DefaultVal As Object, ByVal CreateValue As Boolean)
        Dim NameParts() As String
        Dim Entry As OptionEntry

        NameParts = OptionName.Split("\"c)

        ' write the default into the profile, if not set before
        If CreateValue Then
            Select Case Scope
                Case OptionScope.GlobalOption
                    ' HasEntry guards the write, so with SaveDefaults a user-edited INI keeps its
                    ' own values and only gaps are filled.
                    If Not _GlobalProfile.HasEntry(NameParts(0), NameParts(1)) Then
                        SetProfileValueByType(_GlobalProfile, NameParts(0), NameParts(1), DefaultVal)
                    End If
                Case OptionScope.PrivateOption
                    If Not _UserProfile.HasEntry(NameParts(0), NameParts(1)) Then
                        SetProfileValueByType(_UserProfile, NameParts(0), NameParts(1), DefaultVal)
                    End If
            End Select
        End If

        Entry = New OptionEntry(OptionName)
        Select Case Scope
            Case OptionScope.GlobalOption
                ' The value is read after the optional write, so a freshly written default comes
                ' back through the same conversion as any stored value.
                Entry.Value = GetProfileValueByType(_GlobalProfile, NameParts(0), NameParts(1), DefaultVal)
            Case OptionScope.PrivateOption
                Entry.Value = GetProfileValueByType(_UserProfile, NameParts(0), NameParts(1), DefaultVal)
        End Select
        Entry.Scope = Scope
        Entry.SectionName = NameParts(0)
        Entry.EntryName = NameParts(1)
        Try
            ' IsDefault uses late-bound Object equality between the loaded value and the default.
            ' For example, a stored False against a default of False gives True. If the comparison
            ' throws, IsDefault keeps its initial False.
            Entry.IsDefault = (Entry.Value = DefaultVal)
        Catch ex As Exception
        End Try

        ' Add throws on a duplicate key, which is why AddAllOptions clears the table before
        ' reloading.
        _OptionsList.Add(OptionName, Entry)
    End Sub

    ''' <summary>
    ''' Queries the backing profile rather than the in-memory table, which lets AddGlobalOptions
    ''' discover indexed groups before registering them. Names without a backslash report False.
    ''' </summary>
    Private Function OptionExists(ByVal Scope As OptionScope, ByVal OptionName As String) As Boolean
        Dim NameParts() As String

        NameParts = OptionName.Split("\"c)
        If NameParts.Length >= 2 Then
            Select Case Scope
                Case OptionScope.GlobalOption
                    Return _GlobalProfile.HasEntry(NameParts(0), NameParts(1))
                Case OptionScope.PrivateOption
                    Return _UserProfile.HasEntry(NameParts(0), NameParts(1))
            End Select
        End If

        Return False
    End Function

    ''' <summary>
    ''' Dispatches on the default's runtime type name. String, Int32 and Boolean are passed with the
    ''' default to the profile's own GetValue. Double and DateTime are read raw and parsed with the
    ''' en-US culture, so a stored "2.5" becomes 2.5 whatever the machine locale. A missing value
    ''' gives the default; a present but unparsable one leaves Result as Nothing.
    ''' </summary>
    Private Function GetProfileValueByType(ByVal TheProfile As Profile, ByVal ProfileSect As String, ByVal ProfileEntry As String, ByVal DefaultValue As Object) As Object
        Dim Culture As CultureInfo
        Dim Result As Object = Nothing
        Dim StoredValue, ParsedValue As Object

        Select Case DefaultValue.GetType.ToString
            Case "System.String", "System.Int32", "System.Boolean"
                Result = TheProfile.GetValue(ProfileSect, ProfileEntry, DefaultValue)

            Case "System.Double"
                Culture = New CultureInfo("en-US")
                StoredValue = TheProfile.GetValue(ProfileSect, ProfileEntry)
                If StoredValue Is Nothing Then
                    Result = DefaultValue
                Else
                    ParsedValue = 0.0
                    ' NumberStyles.Number accepts a sign, thousands separators and a decimal
                    ' point, as written by SetProfileValueByType's en-US formatting.
                    If Double.TryParse(StoredValue.ToString, NumberStyles.Number, Culture, ParsedValue) Then
                        Result = ParsedValue
                    End If
                End If

            Case "System.DateTime"
                Culture = New CultureInfo("en-US")
                StoredValue = TheProfile.GetValue(ProfileSect, ProfileEntry)
                If StoredValue Is Nothing Then
                    Result = DefaultValue
                Else
                    ParsedValue = #1/1/1900#
                    If DateTime.TryParse(StoredValue.ToString, Culture, DateTimeStyles.None, ParsedValue) Then
                        Result = ParsedValue
                    End If
                End If

            ' Any other default type, such as Long or Single, raises error 5. Every default
            ' registered above must therefore be a String, Integer, Boolean, Double or DateTime.
            Case Else
                Err.Raise(5, , "Value Type not supported: " & DefaultValue.GetType.ToString)
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Mirrors GetProfileValueByType. Double and DateTime values are formatted with en-US "G" so
    ''' they parse back with the same culture; for example, 2.5 is stored as "2.5", not a locale's
    ''' "2,5". Unsupported types raise error 5.
    ''' </summary>
    Private Sub SetProfileValueByType(ByVal TheProfile As Profile, ByVal ProfileSect As String, ByVal ProfileEntry As String, ByVal Value As Object)
        Dim Culture As New CultureInfo("en-US")
        Dim StrValue As Object

        Select Case Value.GetType.ToString
            Case "System.String", "System.Int32", "System.Boolean"
                TheProfile.SetValue(ProfileSect, ProfileEntry, Value)

            Case "System.Double"
                StrValue = String.Format(Culture, "{0:G}", Value)
                TheProfile.SetValue(ProfileSect, ProfileEntry, StrValue)

            Case "System.DateTime"
                StrValue = String.Format(Culture, "{0:G}", Value)
                TheProfile.SetValue(ProfileSect, ProfileEntry, StrValue)

            Case Else
                Err.Raise(5, , "Value Type not supported: " & Value.GetType.ToString)
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Holds one table row: where the value lives (section and entry), its current value, whether
    ''' it still counts as the loaded default, and its scope. The scope decides which profile it is
    ''' read from and whether SaveUserChanges writes it.
    ''' </summary>
    Private Class OptionEntry
        Public SectionName As String
        Public EntryName As String
        Public Value As Object
        Public IsDefault As Boolean = False
        Public Scope As OptionScope = OptionScope.PrivateOption

        Public Sub New(ByVal Name As String)
        End Sub
    End Class

    ''' <summary>
    ''' PrivateOption entries belong to the HKEY_CURRENT_USER registry profile, and GlobalOption
    ''' entries to the INI profile.
    ''' </summary>
    Private Enum OptionScope As Integer
        PrivateOption = 0
        GlobalOption = 1
    End Enum

End Class
