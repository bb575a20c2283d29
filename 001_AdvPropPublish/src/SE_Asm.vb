' Reads the assembly options into module fields, then computes and publishes an assembly's mass,
' volume and surface totals as document variables and, optionally, as split number and unit custom
' properties. GetConfiguration must run first, because every other routine reads the fields it
' sets. SetAsmPhysicalAttributes is the entry point. It may ask the user to recalculate, and then
' UpdateSubParts walks the occurrence tree: StartProcessOccurrences calls the recursive
' ProcessAsmOccurrences, which calls ProcessAsmOccurrence and ProcessParOccurrence. GetSums then
' builds the totals, reading each sub-assembly's published surface through getVariableValue. The
' scan shares mnProcessFunction, ColProcessedFiles and ColErrorFiles, and getVariableValue also
' adds its errors to ColErrorFiles.
Option Explicit On
Friend Module SE_Asm
   ''' <summary>
   ''' Set from the tool options; within this module it only chooses which configuration lines are
   ''' logged.
   ''' </summary>
   Public gbAsmEnabled As Boolean
   Public gbShowRecalcDialog As Boolean
   ''' <summary>
   ''' Clamped to -1, 0 or 1. With -1 no error dialog appears and the local error flag is set
   ''' straight away, with 0 only the first error dialog of a call is shown, and with 1 every error
   ''' shows a dialog.
   ''' </summary>
   Public gnDisplayErrors As Short
   ''' <summary>
   ''' Caption used for every message box shown by this module.
   ''' </summary>
   Private mLocalToolName As String
   'Assembly Einstellungen
   'Variablen
   Private msSurfaceVarName As String
   ''' <summary>
   ''' Fallback variable read when the published surface variable is missing; a leading "!" is
   ''' stripped, and after publishing, its comment is rewritten to mark it as old.
   ''' </summary>
   Private msToolSurfaceVarName As String
   Private msSurfacePropertyName As String
   ''' <summary>
   ''' When the number name is empty, the unit name is cleared as well and splitting is off for that
   ''' value.
   ''' </summary>
   Private msSurfacePropertyNumName As String
   Private msSurfacePropertyUOMName As String
   Private msMassVarName As String
   Private msMassPropertyName As String
   Private msMassPropertyNumName As String
   Private msMassPropertyUOMName As String
   Private msVolumeVarName As String
   Private msVolumePropertyName As String
   Private msVolumePropertyNumName As String
   Private msVolumePropertyUOMName As String
   ''' <summary>
   ''' The three sum switches; each also needs a variable or number-property name to stay enabled.
   ''' </summary>
   Private mbSurfaceEnabled As Boolean
   Private mbMassEnabled As Boolean
   Private mbVolumeEnabled As Boolean
   ''' <summary>
   ''' Choose whether sheet-metal (psm) and part (par) files add their body surface in the fallback
   ''' surface sum of GetSums.
   ''' </summary>
   Private mbPsmSurfaceEnabled As Boolean
   Private mbParSurfaceEnabled As Boolean
   Private mbSplitMassEnabled As Boolean
   Private mbSplitVolumeEnabled As Boolean
   Private mbSplitSurfaceEnabled As Boolean

   ''' <summary>
   ''' ProcessParOccurrence and ProcessAsmOccurrence only act when this equals PROC_OCC_UPDATE_PHYS,
   ''' which UpdateSubParts sets before each scan; for any other value both return True and do
   ''' nothing.
   ''' </summary>
   Private mnProcessFunction As Short 'enthaelt übergreifenden Wert für Rekursiven Ablauf von AsmScan und Begin/EndUpdate
   Private Const PROC_OCC_UPDATE_PHYS As Short = 1

   ''' <summary>
   ''' Name of a part custom property; a part whose value for it equals SkipParPropValue exactly is
   ''' not made writable during a scan, and an empty name turns the check off.
   ''' </summary>
   Private SkipParProp As String
   Private SkipParPropValue As String

   ''' <summary>
   ''' Keyed by OccurrenceFileName with the placeholder value "Y"; only Contains is used, so each
   ''' file is handled once per scan unless every node is visited.
   ''' </summary>
   Private ColProcessedFiles As Microsoft.VisualBasic.Collection 'enthält Liste aller bereits bearbeiteter ASMs/Parts
   ''' <summary>
   ''' Keyed by document name; its entries are joined into one summary dialog at the end of a scan.
   ''' </summary>
   Private ColErrorFiles As Microsoft.VisualBasic.Collection 'Collection der nicht änderbaren Dateien
   ''' <summary>
   '''   interpret all ASM setting into global variables
   ''' </summary>
   ''' <param name="MyConfig">XML Configuration file</param>
   ''' <remarks></remarks>
   Public Sub GetConfiguration(ByRef MyConfig As ClsOptions)
      Dim nNLSError As Integer

      ' The NLS error code is received but not checked.
      mLocalToolName = g_NLS.GetNLString("VALRETIATool.ToolName", nNLSError)

      gbAsmEnabled = MyConfig.GetOption("ToolOptions\EnableAssemblyCalculation")
      gbShowRecalcDialog = MyConfig.GetOption("AssemblyOptions\RecalculationDialog")
      gnDisplayErrors = MyConfig.GetOption("AssemblyOptions\SumErrorMode")
      ' Any value outside -1..1 falls back to 0; for example, 5 becomes 0.
      If gnDisplayErrors > 1 Or gnDisplayErrors < -1 Then gnDisplayErrors = 0

      '-Variablen------------------------
      msMassVarName = "Mass"
      msMassPropertyName = Trim(MyConfig.GetOption("PhysicalOptions\MassPropertyName"))

      msVolumeVarName = "Volume"
      msVolumePropertyName = Trim(MyConfig.GetOption("PhysicalOptions\VolumePropertyName"))

      msSurfaceVarName = "Surface_Area"
      msToolSurfaceVarName = Trim(MyConfig.GetOption("PhysicalOptions\SurfaceVariableName"))
      msSurfacePropertyName = Trim(MyConfig.GetOption("PhysicalOptions\SurfacePropertyName"))

      ' 0 turns surface sums off, 1 counts sheet metal only, 2 counts parts only and 3 counts
      ' both. Any other value leaves both sub-flags False and mbSurfaceEnabled as it was, so no
      ' surface variable is published.
      Dim nCalcSurfaceMode As Short = MyConfig.GetOption("AssemblyOptions\SumSurfaceMode")
      mbParSurfaceEnabled = False
      mbPsmSurfaceEnabled = False
      Select Case nCalcSurfaceMode
         Case 0 : mbSurfaceEnabled = False
         Case 1 : mbParSurfaceEnabled = False : mbPsmSurfaceEnabled = True : mbSurfaceEnabled = True
         Case 2 : mbParSurfaceEnabled = True : mbPsmSurfaceEnabled = False : mbSurfaceEnabled = True
         Case 3 : mbParSurfaceEnabled = True : mbPsmSurfaceEnabled = True : mbSurfaceEnabled = True
      End Select

      ' For example, "!SurfVar" becomes "SurfVar".
      If msToolSurfaceVarName.StartsWith("!") Then msToolSurfaceVarName = msToolSurfaceVarName.Substring(1)

      mbMassEnabled = CBool(MyConfig.GetOption("AssemblyOptions\SumMassMode"))
      mbVolumeEnabled = CBool(MyConfig.GetOption("AssemblyOptions\SumVolumeMode"))

      SkipParProp = Trim(MyConfig.GetOption("AssemblyOptions\SkipRecalculateParProp"))
      SkipParPropValue = Trim(MyConfig.GetOption("AssemblyOptions\SkipRecalculateParPropValue"))

      'Eigenschaften---------------------
      msMassPropertyNumName = Trim(MyConfig.GetOption("PhysicalOptions\MassPropertyNumberName"))
      msMassPropertyUOMName = Trim(MyConfig.GetOption("PhysicalOptions\MassPropertyUnitName"))
      If msMassPropertyNumName = "" Then msMassPropertyUOMName = ""
      mbSplitMassEnabled = (msMassPropertyNumName <> "")

      msVolumePropertyNumName = Trim(MyConfig.GetOption("PhysicalOptions\VolumePropertyNumberName"))
      msVolumePropertyUOMName = Trim(MyConfig.GetOption("PhysicalOptions\VolumePropertyUnitName"))
      If msVolumePropertyNumName = "" Then msVolumePropertyUOMName = ""
      mbSplitVolumeEnabled = (msVolumePropertyNumName <> "")

      msSurfacePropertyNumName = Trim(MyConfig.GetOption("PhysicalOptions\SurfacePropertyNumberName"))
      msSurfacePropertyUOMName = Trim(MyConfig.GetOption("PhysicalOptions\SurfacePropertyUnitName"))
      If msSurfacePropertyNumName = "" Then msSurfacePropertyUOMName = ""
      mbSplitSurfaceEnabled = (msSurfacePropertyNumName <> "")

      ' The variable names were set to fixed non-empty text above, so the Or is true and these
      ' lines keep the mode flags as read.
      mbMassEnabled = mbMassEnabled And ((msMassVarName <> "") Or (msMassPropertyNumName <> ""))
      mbVolumeEnabled = mbVolumeEnabled And ((msVolumeVarName <> "") Or (msVolumePropertyNumName <> ""))
      mbSurfaceEnabled = mbSurfaceEnabled And ((msSurfaceVarName <> "") Or (msSurfacePropertyNumName <> ""))

      ' Logs the effective settings once, so a log shows which names and modes a run used.
      If gbAsmEnabled Then
         g_Logging.WriteLog("CONF", 0, 0, "::Assembly:: ON")
         g_Logging.WriteLog("CONF", 0, 0, "Error mode: " & CStr(gnDisplayErrors) & ", ShowPropDialog: " & CStr(gbShowRecalcDialog))
         If mbMassEnabled Then
            g_Logging.WriteLog("CONF", 0, 0, "Mass   : V:<" & msMassVarName & "> VP:<" & msMassPropertyName & "> PN:<" & msMassPropertyNumName & "> PU:<" & msMassPropertyUOMName & ">")
         End If
         If mbVolumeEnabled Then
            g_Logging.WriteLog("CONF", 0, 0, "Volume : V:<" & msVolumeVarName & "> VP:<" & msVolumePropertyName & "> PN:<" & msVolumePropertyNumName & "> PU:<" & msVolumePropertyUOMName & ">")
         End If
         If mbSurfaceEnabled Then
            g_Logging.WriteLog("CONF", 0, 0, "Surface: V:<" & msSurfaceVarName & "> VP:<" & msSurfacePropertyName & "> PN:<" & msSurfacePropertyNumName & "> PU:<" & msSurfacePropertyUOMName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Surface Parts    = " & CStr(mbParSurfaceEnabled))
            g_Logging.WriteLog("CONF", 0, 0, "Surface SheetMet = " & CStr(mbPsmSurfaceEnabled))
         End If
         g_Logging.WriteLog("CONF", 0, 0, "Skip Parts with <" & SkipParProp & "> = <" & SkipParPropValue & ">")
      Else
         g_Logging.WriteLog("CONF", 0, 0, "::Assembly:: OFF")
      End If
   End Sub
   ''' <summary>
   ''' Returns True only when variables were written and the sum was valid. If the sums are already
   ''' up to date and the stored surface is valid, nothing is rewritten and it returns False.
   ''' </summary>
   Public Function SetAsmPhysicalAttributes(ByRef oDoc As Object, ByRef ForceRecalculation As Boolean) As Boolean
      Dim bStructureUpToDate As Boolean
      Dim bStructureRecalculated As Boolean
      Dim bStructureVisited As Boolean
      Dim bStructureGeoChanged As Boolean
      Dim bDisplayError As Boolean
      Dim bVariablesSet As Boolean
      Dim bSerializeFlag As Boolean
      Dim bDoSurfaceRecalc As Boolean

      Dim dMass As Double
      Dim dSurface As Double
      Dim dVolume As Double
      Dim nButton As Short
      Dim nNLSError As Integer

      Dim sToolMessageMass As String = ""
      Dim sToolMessageVolume As String = ""
      Dim sToolMessageSurface As String = ""

      g_Logging.IndentLog()
      g_Logging.WriteLog(2, "Begin Assembly Physical Props: " & oDoc.FullName)
      bVariablesSet = False

      'Maßeinheiten default
      Dim oActiveUoM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure
      ' Captured before any update so the split-unit properties can convert values; released at
      ' the end.
      oActiveUoM = oDoc.UnitsOfMeasure

      ' The recalculation dialogs only appear when this is the document IsCurrentDocument reports,
      ' not while nested assemblies are processed.
      bStructureVisited = IsCurrentDocument(oDoc)
      bStructureRecalculated = False
      ' A geometry change forces the totals to be rebuilt, even when the physical properties
      ' report that they are up to date.
      bStructureGeoChanged = IsDocumentGeoChanged(oDoc)
      Dim bOverrideSumSurfaceOK As Boolean = False

      Dim oOccs As SolidEdgeAssembly_VALRETIA.Occurrences = oDoc.Occurrences
      Dim oPP As SolidEdgeAssembly_VALRETIA.PhysicalProperties
      ' An assembly with occurrences follows the full path; an empty one publishes zeros below.
      If oOccs.Count > 0 Then
         oPP = oDoc.PhysicalProperties
         bStructureUpToDate = oPP.IsUpToDate

         ' No dialog or update unless the properties are stale and either the dialog option or a
         ' forced recalculation asks for one.
         If (gbShowRecalcDialog Or ForceRecalculation) AndAlso Not bStructureUpToDate Then 'display dialog only if not uptodate or recalculation forced
            ' Three cases. Forced on the current document asks the "recalculate all" question, the
            ' current document alone asks the plain question, and forced on a nested document
            ' updates silently without scanning sub-parts.
            If ForceRecalculation And bStructureVisited Then
               g_Logging.WriteLog(1, "Force ASM recalculation)")
               nButton = MsgBox(g_NLS.GetNLString("Messages.MsgRecalcAsmAll", nNLSError, oDoc.Name), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, mLocalToolName)
               If nButton = vbYes Then
                  ' Sub-parts are updated before oPP.Update so the assembly totals use refreshed
                  ' children; if the scan fails, the assembly is not updated and stays not up to
                  ' date.
                  If UpdateSubParts(oDoc, ForceRecalculation, False, False) Then
                     oPP.Update()
                     bStructureUpToDate = True
                     bStructureGeoChanged = True
                  End If
               End If
            ElseIf bStructureVisited Then
               g_Logging.WriteLog(1, "This is current Doc, show dialog (SetAsmVariables, recalculate?)")
               nButton = MsgBox(g_NLS.GetNLString("Messages.MsgRecalcAsm", nNLSError, oDoc.Name), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, mLocalToolName)
               If nButton = vbYes Then
                  If UpdateSubParts(oDoc, ForceRecalculation, False, False) Then
                     oPP = oDoc.PhysicalProperties
                     oPP.Update()
                     bStructureUpToDate = True
                     bStructureGeoChanged = True
                  End If
               End If
            ElseIf ForceRecalculation Then  'on Schleife Force berechnung OK
               ' A silent update trusts IsUpToDate afterwards rather than assuming success.
               oPP.Update()
               bStructureUpToDate = oPP.IsUpToDate
               bStructureGeoChanged = True
            End If
         End If
         ' Released here because the branches below fetch PhysicalProperties again when they need
         ' it.
         ReleaseCOM(oPP)
         oPP = Nothing

         If bStructureUpToDate Then
            g_Logging.WriteLog(1, "Physical Properties are up to date")
            ' Only an unchanged, unforced, up-to-date assembly may skip rebuilding;
            ' IsSumSurfaceSumValid then decides whether its stored surface can be kept.
            If bStructureGeoChanged Or ForceRecalculation Then 'always update the strucure if files updated or forced
               bOverrideSumSurfaceOK = False
            Else
               bOverrideSumSurfaceOK = IsSumSurfaceSumValid(oDoc, mbSurfaceEnabled)
            End If
         End If

         'show in status bar
         Dim oApp As SolidEdgeFramework_VALRETIA.Application = oDoc.Application
         ' Reports progress in the status bar with mode 4 and the document name.
         SetStatusBar(oApp, 4, CStr(oDoc.Name))
         oApp = Nothing
         'end status bar
         If Not bOverrideSumSurfaceOK Then

            ' Stale totals publish nothing: the values are zeroed, marked invalid, and
            ' bVariablesSet stays False.
            If Not bStructureUpToDate Then
               g_Logging.WriteLog(1, "Physical Properties not up to date")
               dMass = 0.0# : dVolume = 0.0# : dSurface = 0.0#
               sToolMessageMass = "VALRETIA AdvPropPublisher, value not valid"
               sToolMessageVolume = "VALRETIA AdvPropPublisher, value not valid"
               sToolMessageSurface = "VALRETIA AdvPropPublisher, value not valid"

               If IsCurrentDocument(oDoc) Then
                  If gnDisplayErrors >= 0 Then
                     ' bDisplayError is local and starts False, so with error mode 0 this dialog
                     ' appears at most once per call.
                     If (gnDisplayErrors = 0 And Not bDisplayError) Or gnDisplayErrors >= 1 Then
                        g_Logging.WriteLog(1, "Show User Dialog (SetAsmVariables, Sum not OK)")
                        MsgBox(g_NLS.GetNLString("Messages.MsgManualRecalc", nNLSError, oDoc.Name), MsgBoxStyle.OkOnly, mLocalToolName)
                        If gnDisplayErrors = 0 Then bDisplayError = True
                     End If
                  Else
                     bDisplayError = True
                  End If
               End If

               bVariablesSet = False
            Else
               bVariablesSet = True
               g_Logging.WriteLog(1, "Calculate ASM Sum")
               ' GetSums returns True only when all three totals are valid.
               bOverrideSumSurfaceOK = GetSums(oDoc, mbParSurfaceEnabled, mbPsmSurfaceEnabled, mbMassEnabled, mbVolumeEnabled, dMass, dVolume, dSurface, sToolMessageMass, sToolMessageVolume, sToolMessageSurface)
               ' A failed surface sum on the current document offers a second pass. UpdateSubParts
               ' with VisitOnlyAsm True processes sub-assemblies only, then the sums are read
               ' again.
               If Not bOverrideSumSurfaceOK And mbSurfaceEnabled And bStructureVisited Then
                  g_Logging.WriteLog(1, "Wait User Dialog (Recalculate Surface Sums?)")
                  nButton = MsgBox(g_NLS.GetNLString("Messages.MsgRecalcSurfaceSum", nNLSError, oDoc.Name), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, mLocalToolName)
                  If nButton = vbYes Then
                     g_Logging.WriteLog(1, "Yes, recalculate sum.")
                     If UpdateSubParts(oDoc, ForceRecalculation, True, False) Then
                        oPP = oDoc.PhysicalProperties
                        oPP.Update()
                        bStructureUpToDate = True
                        bStructureGeoChanged = True
                        ReleaseCOM(oPP)
                        oPP = Nothing
                        bOverrideSumSurfaceOK = GetSums(oDoc, mbParSurfaceEnabled, mbPsmSurfaceEnabled, mbMassEnabled, mbVolumeEnabled, dMass, dVolume, dSurface, sToolMessageMass, sToolMessageVolume, sToolMessageSurface)
                     End If
                  Else
                     g_Logging.WriteLog(1, "No recalculation.")
                  End If
               End If

            End If
         End If
      Else
         g_Logging.WriteLog(1, "Empty Asm")
         oPP = oDoc.PhysicalProperties
         If bStructureGeoChanged Then oPP.Update()
         ReleaseCOM(oPP)
         oPP = Nothing
         ' An empty assembly has zero totals marked as published, but it writes them only when its
         ' geometry changed.
         dMass = 0.0# : dVolume = 0.0# : dSurface = 0.0#
         sToolMessageMass = "VALRETIA AdvPropPublisher, published this variable"
         sToolMessageVolume = "VALRETIA AdvPropPublisher, published this variable"
         sToolMessageSurface = "VALRETIA AdvPropPublisher, published this variable"
         bOverrideSumSurfaceOK = True
         bVariablesSet = bStructureGeoChanged
      End If
      ReleaseCOM(oOccs) : oOccs = Nothing

      ' The variables are written even when the sum was not OK, with zeros and an invalid-value
      ' comment; the check at the end then clears the version property.
      If bVariablesSet Then
         g_Logging.WriteLog(1, "Set ASM Sum Variables, Sum OK?= " & CStr(bOverrideSumSurfaceOK))
         g_Logging.WriteLog(2, "phys.props. Mass: " & dMass.ToString)
         g_Logging.WriteLog(2, "phys.props. Volume: " & dVolume.ToString)
         g_Logging.WriteLog(2, "phys.props. Surface: " & dSurface.ToString)
         Dim oVar As SolidEdgeFramework_VALRETIA.variable

         ' Unit codes 3, 56 and 13 are passed to CreateVariable and SetSplitUnitProperties for
         ' mass, volume and surface.
         If mbMassEnabled Then
            ' The comment text is a validity marker. getVariableValue compares the published
            ' surface variable's comment to "VALRETIA AdvPropPublisher, published this variable"
            ' exactly, so a sub-assembly counts as summed only if it carries this text. An empty
            ' message falls back to it, and any other text makes a parent treat the value as
            ' invalid.
            oVar = CreateVariable(oDoc, msMassVarName, 3, msMassPropertyName, CStr(IIf(sToolMessageMass = "", "VALRETIA AdvPropPublisher, published this variable", sToolMessageMass)), False)
            ReleaseCOM(oVar)
         End If

         If mbVolumeEnabled Then
            oVar = CreateVariable(oDoc, msVolumeVarName, 56, msVolumePropertyName, CStr(IIf(sToolMessageVolume = "", "VALRETIA AdvPropPublisher, published this variable", sToolMessageVolume)), False)
            ReleaseCOM(oVar)
         End If

         ' The surface variable is published only when a surface mode selects part or sheet-metal
         ' files.
         If mbSurfaceEnabled And (mbPsmSurfaceEnabled Or mbParSurfaceEnabled) Then
            oVar = CreateVariable(oDoc, msSurfaceVarName, 13, msSurfacePropertyName, CStr(IIf(sToolMessageSurface = "", "VALRETIA AdvPropPublisher, published this variable", sToolMessageSurface)), True)
            If oVar IsNot Nothing Then
               ' The value is assigned only when it differs, so an equal total leaves the variable
               ' untouched.
               If oVar.Value <> dSurface Then
                  oVar.Value = dSurface
               End If
               g_Logging.WriteLog(4, "Variable " & msSurfaceVarName & ": " & dSurface.ToString)
            End If
            ReleaseCOM(oVar)

            ' Marks the old tool variable. getVariableValue reads that variable with an empty
            ' valid comment, so this marker does not stop it being used as a fallback.
            SetVariableComment(oDoc, msToolSurfaceVarName, "VALRETIA AdvPropPublisher, old variable, do not use")
         End If

         ' When a split is disabled, the number and unit properties under the configured names are
         ' deleted instead of written.
         If g_SplitValues Then
            g_Logging.WriteLog(1, "Set ASM Sum Properties, Sum OK?= " & CStr(bOverrideSumSurfaceOK))
            If mbSplitMassEnabled And mbMassEnabled Then
               SplitValueProperties.SetSplitUnitProperties(3, dMass, oDoc, oActiveUoM, msMassPropertyNumName, msMassPropertyUOMName, g_UseSolidEdgeUnits, 0)
            Else
               DeleteDocCustomProperty(oDoc, msMassPropertyNumName)
               DeleteDocCustomProperty(oDoc, msMassPropertyUOMName)
            End If

            If mbSplitVolumeEnabled And mbVolumeEnabled Then
               SplitValueProperties.SetSplitUnitProperties(56, dVolume, oDoc, oActiveUoM, msVolumePropertyNumName, msVolumePropertyUOMName, g_UseSolidEdgeUnits, 0)
            Else
               DeleteDocCustomProperty(oDoc, msVolumePropertyNumName)
               DeleteDocCustomProperty(oDoc, msVolumePropertyUOMName)
            End If

            If mbSplitSurfaceEnabled And (mbPsmSurfaceEnabled Or mbParSurfaceEnabled) Then
               SplitValueProperties.SetSplitUnitProperties(13, dSurface, oDoc, oActiveUoM, msSurfacePropertyNumName, msSurfacePropertyUOMName, g_UseSolidEdgeUnits, 0)
            Else
               DeleteDocCustomProperty(oDoc, msSurfacePropertyNumName)
               DeleteDocCustomProperty(oDoc, msSurfacePropertyUOMName)
            End If

         End If
      End If

      ' A failed sum clears "__PAP_Phys_Version" and makes the function return False, even when
      ' the variables were written above.
      If bOverrideSumSurfaceOK Then
      Else
         g_Logging.WriteLog(3, "Geo.Version clear")
         SetDocCustomProperty(oDoc, "__PAP_Phys_Version", "")
         bVariablesSet = False
      End If

      ReleaseCOM(oActiveUoM) : oActiveUoM = Nothing
      g_Logging.WriteLog(2, "End Assembly Physical Props: " & oDoc.Name)
      g_Logging.UnindentLog()
      Return bVariablesSet

   End Function
   ''' <summary>
   ''' Sums in two stages: first the assembly-level physical properties, then, if that fails and a
   ''' surface mode is on, a per-occurrence surface sum. Each total with a non-empty comment is
   ''' returned as 0.
   ''' </summary>
   Private Function GetSums(ByRef oDocument As Object, ByRef bDoPARSurf As Boolean, ByRef bDoPSMSurf As Boolean, ByRef bDoMass As Object, ByRef bDoVolume As Object, ByRef dMass As Double, ByRef dVolume As Double, ByRef dSurface As Double, ByRef sMassComment As String, ByRef sVolumeComment As String, ByRef sSurfaceComment As String) As Boolean
      Dim bOccUpToDate As Boolean
      Dim bOccGeoChanged As Boolean
      Dim bDoOverrideCalc As Boolean
      Dim bDoPartCalc As Boolean
      Dim bDoSheetMetalCalc As Boolean
      Dim dPartMass As Double
      Dim dPartVolume As Double
      Dim dPartSurface As Double
      Dim dBodySurface As Double

      Dim bSumOK As Boolean
      Dim bDisplayError As Boolean
      Dim ofoundVariableError As VariableReturnStatus
      Dim oOcc As SolidEdgeAssembly_VALRETIA.Occurrence = Nothing
      Dim oPP As SolidEdgeAssembly_VALRETIA.PhysicalProperties = Nothing 'physical property
      Dim oBody As SolidEdgeGeometry_VALRETIA.Body
      Dim oModel As SolidEdgePart_VALRETIA.Model
      Dim oOccDoc As Object = Nothing

      Dim nNLSError As Integer
      Dim sSource As String = ""

      g_Logging.IndentLog()
      g_Logging.LoggingModule = "ASM "
      g_Logging.WriteLog(1, "Get Asm Sums" & oDocument.Name)

      'initialisieren mit Default-Werten
      bSumOK = False
      bDisplayError = False
      dSurface = 0.0#  '0 = keine Flächensumme / -1 = falscher Wert
      dVolume = 0.0#
      dMass = 0.0#
      sSurfaceComment = ""
      sVolumeComment = ""
      sMassComment = ""

      '1.) scan Structure of all childs for Status, Surface, Volume and Mass
      bSumOK = GetAssemblyPhysicalProps(oDocument, dMass, dVolume, dSurface)

      '2.) wenn oben nicht Ok, dann versuche Flächen-Summe aller Teile und Flechen-Summe aller Sheetmetal
      Try
         If Not bSumOK And (bDoPARSurf Or bDoPSMSurf) Then

            Dim bValueMissing As Boolean
            Dim sPropertyValue As String
            Dim sVariableValue As String

            g_Logging.WriteLog(2, "add surfaces=all parts separately")

            ' Only the surface total is reset here; mass and volume keep the values from the first
            ' stage.
            dSurface = 0.0#

            For Each oOcc In oDocument.Occurrences
               With oOcc
                  ' Occurrences excluded from physical properties add nothing.
                  If .IncludeInPhysicalProperties Then 'das immer auswerten
                     ' An override body adds its surface whatever the file type or surface mode
                     ' is, and even after a sub-assembly has failed.
                     If .HasBodyOverride Then
                        oOccDoc = .OccurrenceDocument
                        If .Body.IsSolid Then
                           dBodySurface = GetBodySurface(.Body, .OccurrenceDocument)
                           g_Logging.WriteLog(4, "add Override: " & dBodySurface)
                           dSurface += dBodySurface
                        End If
                        ReleaseCOM(oOccDoc) : oOccDoc = Nothing
                     Else
                        bDoPartCalc = False
                        If .Type = SolidEdgeFramework_VALRETIA.SeDocumentObjectType.igPartDocument Then
                           ' The file extension decides the type; for example, "Bracket.PSM" gives
                           ' "psm" and counts only when sheet-metal surfaces are on.
                           bDoPartCalc = (Microsoft.VisualBasic.Right(.OccurrenceFileName, 3).ToLower = "par")
                           bDoSheetMetalCalc = (Microsoft.VisualBasic.Right(.OccurrenceFileName, 3).ToLower = "psm")

                           If (bDoSheetMetalCalc And bDoPSMSurf) Or (bDoPartCalc And bDoPARSurf) Then
                              oOccDoc = .OccurrenceDocument
                              sSource = oOccDoc.Name

                              oModel = oOccDoc.Models(1)
                              oBody = oModel.Body
                              dBodySurface = GetBodySurface(oBody, oOccDoc)

                              ' Once a sub-assembly has set a failure comment, further part bodies
                              ' are no longer added, because the total will be discarded anyway.
                              If sSurfaceComment = "" Then
                                 g_Logging.WriteLog(4, "add Body: " & dBodySurface)
                                 dSurface += dBodySurface
                              End If

                              ReleaseCOM(oBody) : oBody = Nothing
                              ReleaseCOM(oModel) : oModel = Nothing
                           End If
                           ReleaseCOM(oOccDoc) : oOccDoc = Nothing

                           bSumOK = bSumOK Or bDoPartCalc
                        ElseIf .Type = SolidEdgeFramework_VALRETIA.SeDocumentObjectType.igAssemblyDocument Then
                           bDoPartCalc = False
                           If (bDoPSMSurf Or bDoPARSurf) Then

                              oOccDoc = .OccurrenceDocument
                              sSource = oOccDoc.Name

                              bOccGeoChanged = IsDocumentGeoChanged(oOccDoc)
                              oPP = oOccDoc.PhysicalProperties
                              ' A sub-assembly's published surface is trusted only when its
                              ' physical properties are current and its geometry is unchanged;
                              ' otherwise the whole sum fails.
                              If oPP.IsUpToDate And (Not bOccGeoChanged) Then

                                 If sSurfaceComment = "" Then

                                    bValueMissing = False
                                    ' Reads the published surface variable and accepts it only
                                    ' when its comment equals the publish marker.
                                    dPartSurface = 0.0# : dPartSurface = getVariableValue(oOccDoc, msSurfaceVarName, "VALRETIA AdvPropPublisher, published this variable", ofoundVariableError, sSurfaceComment)
                                    If ofoundVariableError = VariableReturnStatus.NotFound Then 'variable not exists -> try toolvar
                                       If msToolSurfaceVarName = "" Then
                                          dPartSurface = 0.0#
                                          bValueMissing = True
                                       Else
                                          ' The tool variable is read without a comment check.
                                          dPartSurface = getVariableValue(oOccDoc, msToolSurfaceVarName, "", ofoundVariableError, sSurfaceComment)
                                       End If
                                    End If

                                    ' This recomputes the flag from the final status, so a valid
                                    ' tool variable clears the missing flag set above.
                                    bValueMissing = Not (ofoundVariableError = VariableReturnStatus.ValidValue)

                                    If bValueMissing Then
                                       bValueMissing = True
                                       ' Error mode 1 always shows a dialog; mode 0 shows only the
                                       ' first one and adds the "no more errors" note.
                                       If gnDisplayErrors > 0 Or (gnDisplayErrors = 0 And Not bDisplayError) Then
                                          If ofoundVariableError = VariableReturnStatus.NotFound Then
                                             g_Logging.WriteLog(1, "Show User Dialog: no Variable (GetVariableValue)")
                                             MsgBox(g_NLS.GetNLString("Messages.ErrVariable", nNLSError, msSurfaceVarName, oDocument.Name) & IIf(gnDisplayErrors > 0, "", vbCrLf & g_NLS.GetNLString("Messages.MsgNoMoreErrors", nNLSError)), MsgBoxStyle.OkOnly, mLocalToolName)
                                          ElseIf ofoundVariableError = VariableReturnStatus.InvalidValue Then
                                             g_Logging.WriteLog(1, "Show User Dialog: wrong Value (GetVariableValue)")
                                             MsgBox(sSurfaceComment & g_NLS.GetNLString("Messages.ErrVariableValue", nNLSError, msSurfaceVarName, dPartSurface, oDocument.Name) & IIf(gnDisplayErrors > 0, "", vbCrLf & g_NLS.GetNLString("Messages.MsgNoMoreErrors", nNLSError)), MsgBoxStyle.OkOnly, mLocalToolName)
                                          End If
                                       End If
                                    Else
                                       g_Logging.WriteLog(4, "add ASM Surface + " & dPartSurface)
                                       dSurface += dPartSurface
                                    End If

                                    bDisplayError = (bDisplayError Or bValueMissing)
                                 End If
                              Else
                                 ' A stale sub-assembly invalidates all three totals and names the
                                 ' source document in each comment.
                                 dSurface = 0.0# : dVolume = 0.0# : dMass = 0.0#
                                 sMassComment = "VALRETIA AdvPropPublisher, value not valid: " & sSource
                                 sVolumeComment = "VALRETIA AdvPropPublisher, value not valid: " & sSource
                                 sSurfaceComment = "VALRETIA AdvPropPublisher, value not valid: " & sSource
                                 If gnDisplayErrors >= 0 Then
                                    If (gnDisplayErrors = 0 And Not bDisplayError) Or gnDisplayErrors >= 1 Then
                                       g_Logging.WriteLog(1, "Show User Dialog (GetSums, not up to date)")
                                       MsgBox(g_NLS.GetNLString("Messages.MsgErrSurfaceSum", nNLSError, oOcc.Name, oDocument.Name) & IIf(gnDisplayErrors <> 0, "", vbCrLf & vbCrLf & g_NLS.GetNLString("Messages.MsgNoMoreErrorsAsm", nNLSError)), MsgBoxStyle.OkOnly, mLocalToolName)
                                       If gnDisplayErrors = 0 Then bDisplayError = True
                                    End If
                                 Else
                                    bDisplayError = True
                                 End If

                              End If
                              ReleaseCOM(oPP) : oPP = Nothing
                              ReleaseCOM(oOccDoc) : oOccDoc = Nothing
                           End If
                        End If

                     End If
                  End If
               End With
               ReleaseCOM(oOcc)
               ' The loop stops at the first reported or suppressed error, so later occurrences
               ' are not read.
               If bDisplayError Then Exit For
            Next oOcc
         End If


         'bsumok wird auch true wenn oben schon false liegt -> kein berechnung, uebernahem von al falls angegeben
         bSumOK = Not bDisplayError And sMassComment = "" And sSurfaceComment = "" And sVolumeComment = ""

      Catch ex As Exception
         g_Logging.WriteLog(1, "Error: " & ex.Message)
         dSurface = 0.0# : dVolume = 0.0# : dMass = 0.0#
         sMassComment = "VALRETIA AdvPropPublisher, value not valid: " & sSource
         sVolumeComment = "VALRETIA AdvPropPublisher, value not valid: " & sSource
         sSurfaceComment = "VALRETIA AdvPropPublisher, value not valid: " & sSource
      End Try


      ' A surface of -1 is turned into a "no surface sums" comment, which then forces the value to
      ' 0 below.
      If dSurface = -1 Then
         sSurfaceComment = "keine Berechnung der Flächensummen" : dSurface = 0
      End If

      ' A value is kept only when its comment is empty; for example, a volume comment of "value
      ' not valid: Sub.asm" returns dVolume = 0.
      If sSurfaceComment = "" Then
         dSurface = dSurface
      Else
         dSurface = 0.0# 'Unsinnsvariable
      End If
      If sVolumeComment = "" Then
         dVolume = dVolume
      Else
         dVolume = 0.0# 'Unsinnsvariable
      End If
      If sMassComment = "" Then
         dMass = dMass
      Else
         dMass = 0.0# 'Unsinnsvariable
      End If

      g_Logging.WriteLog(1, "ASM Sum: M: " & dMass & " V: " & dVolume & " S: " & dSurface)

      ' Releases the loop objects again in case the loop ended early or threw.
      ReleaseCOM(oPP) : oPP = Nothing 'physical property
      ReleaseCOM(oOccDoc) : oOccDoc = Nothing
      ReleaseCOM(oOcc)
      g_Logging.UnindentLog()
      Return bSumOK

   End Function
   ''' <summary>
   ''' Returns True when surface sums are off. Otherwise the stored surface is valid only if the
   ''' published variable carries the marker comment, or, when it is missing, the tool variable
   ''' exists with a non-negative value.
   ''' </summary>
   Private Function IsSumSurfaceSumValid(ByVal oDocument As Object, ByVal DoSurface As Boolean) As Boolean
      Dim dSurface As Double
      Dim oError As VariableReturnStatus
      If DoSurface Then 'Startpropertie samt Dialoge
         dSurface = 0.0# : dSurface = getVariableValue(oDocument, msSurfaceVarName, "VALRETIA AdvPropPublisher, published this variable", oError, "")
         If oError = VariableReturnStatus.NotFound Then 'variable not exists -> try toolvar
            If msToolSurfaceVarName = "" Then
               Return False 'variable does not exist
            End If
            dSurface = getVariableValue(oDocument, msToolSurfaceVarName, "", oError, "")
            Return oError = VariableReturnStatus.ValidValue 'toolvariable exists
         End If
         Return oError = VariableReturnStatus.ValidValue 'publishvariable exists
      Else
         Return True
      End If
   End Function

   ''' <summary>
   ''' Returns the scan result. On failure, "__PAP_Phys_Version" is cleared on the top assembly, so
   ''' a later call treats its totals as needing a rebuild.
   ''' </summary>
   Public Function UpdateSubParts(ByVal oASMDocument As Object, ByVal ForceRecalculation As Boolean, ByVal VisitOnlyAsm As Boolean, ByVal VisitAllNodes As Boolean) As Boolean
      g_Logging.IndentLog()
      g_Logging.LoggingModule = "ASM "

      g_Logging.WriteLog(1, "Begin Update Sub Parts")

      ' Must be set before the scan, because the per-occurrence handlers switch on it.
      mnProcessFunction = PROC_OCC_UPDATE_PHYS
      If StartProcessOccurrences(oASMDocument, ForceRecalculation, VisitOnlyAsm, VisitAllNodes) Then 'Update the parts first and then set occurances to make them writeable
         UpdateSubParts = True
         g_Logging.WriteLog(3, "Update OK")
      Else
         UpdateSubParts = False
         g_Logging.WriteLog(3, "Update fail, clear Geom.Version")
         SetDocCustomProperty(oASMDocument, "__PAP_Phys_Version", "")
      End If

      g_Logging.WriteLog(1, "End Update Sub Parts")

      g_Logging.UnindentLog()
   End Function

   Private Function StartProcessOccurrences(ByVal oASMDocument As Object, ByVal ForceRecalculation As Boolean, ByVal OnlyAsmNodes As Boolean, ByVal bVisitEachNode As Boolean) As Boolean
      Dim oOccs As SolidEdgeAssembly_VALRETIA.Occurrences
      Dim bSuccessful As Boolean
      Dim nNLSError As Integer
      Dim sErrorList As String
      Dim sErrorEntry As Object

      g_Logging.IndentLog()
      g_Logging.LoggingModule = "ASM "

      bSuccessful = True
      ' New collections per scan, so duplicate detection and error reporting start empty each
      ' time.
      ColProcessedFiles = New Microsoft.VisualBasic.Collection 'neue CollectionListe reinigen
      ColErrorFiles = New Microsoft.VisualBasic.Collection 'neue CollectionListe reinigen

      g_Logging.WriteLog(2, "scan START " & oASMDocument.Name)
      g_Logging.WriteLog(3, "scan: " & oASMDocument.FullName)
      g_Logging.WriteLog(3, "Force Calc: " & CStr(ForceRecalculation) & ", only ASMs: " & CStr(OnlyAsmNodes) & ", Visit all nodes: " & CStr(bVisitEachNode))
      oOccs = oASMDocument.Occurrences
      ' Level 1 is the top assembly; each nested assembly raises it by one, for logging only.
      bSuccessful = ProcessAsmOccurrences(oOccs, 1, ForceRecalculation, OnlyAsmNodes, bVisitEachNode) 'von unten hinaufzählender Level für Info
      ReleaseCOM(oOccs) : oOccs = Nothing

      ' Errors collected anywhere in the scan, including by getVariableValue, are shown together
      ' in one dialog.
      If ColErrorFiles.Count > 0 Then
         sErrorList = ""
         For Each sErrorEntry In ColErrorFiles
            sErrorList &= vbCrLf & sErrorEntry
         Next
         g_Logging.WriteLog(1, "Errors: " & sErrorList)
         MsgBox(g_NLS.GetNLString("Messages.ErrorSummary", nNLSError) & sErrorList)
      End If
      ColProcessedFiles.Clear()
      ColErrorFiles.Clear()

      g_Logging.WriteLog(2, "scan END: " & oASMDocument.FullName)
      g_Logging.UnindentLog()
      StartProcessOccurrences = bSuccessful
   End Function
   ''' <summary>
   ''' Two passes over the same occurrences. Sub-assemblies are first recursed into and then
   ''' processed themselves, so children are updated before their parent. Parts follow unless
   ''' AsmNodesOnly is set. The result is False if any handler at any depth returned False.
   ''' </summary>
   Private Function ProcessAsmOccurrences(ByVal oOccs As SolidEdgeAssembly_VALRETIA.Occurrences, ByVal Level As Integer, ByVal ForceRecalculation As Boolean, ByVal AsmNodesOnly As Boolean, ByVal VisitEachNode As Boolean) As Boolean
      Dim bCheckParts As Boolean
      Dim oOcc As SolidEdgeAssembly_VALRETIA.Occurrence
      Dim nAsms As Integer = 0
      Dim bSuccessful As Boolean
      Dim nParts As Integer = 0
      Dim oAsmDoc As SolidEdgeAssembly_VALRETIA.AssemblyDocument
      Dim oAsmOccs As SolidEdgeAssembly_VALRETIA.Occurrences

      g_Logging.IndentLog()
      g_Logging.LoggingModule = "ASM "

      bSuccessful = True

      ' On Error Resume Next skips any failing statement and continues with the next one, so one
      ' bad occurrence does not end the scan.
      On Error Resume Next 'Speerrt Absturz bei Compositeständen

      g_Logging.WriteLog(2, "Process level " & Level.ToString & ", " & oOccs.Count & " occurrences (total)")

      For Each oOcc In oOccs
         With oOcc       'jeden Structure eintrag scannen
            If .Type = SolidEdgeFramework_VALRETIA.SeDocumentObjectType.igAssemblyDocument Then
               bCheckParts = True
               If Not VisitEachNode Then
                  ' Unless every node is visited, a file already seen anywhere in this scan is
                  ' skipped.
                  If ColProcessedFiles.Contains(.OccurrenceFileName) Then
                     g_Logging.WriteLog(5, "(skip): " & .Name & " (" & .Index & ")")
                     bCheckParts = False
                  End If

                  If bCheckParts Then
                     ' The file is recorded before the include check, so a later occurrence of an
                     ' excluded assembly is skipped too.
                     ColProcessedFiles.Add("Y", .OccurrenceFileName)
                     If Not .IncludeInPhysicalProperties Then
                        g_Logging.WriteLog(3, "Not include in Phys.Prop.: " & .Name & " (" & .Index & ")")
                        bCheckParts = False
                     End If
                  End If
               End If
               If bCheckParts Then
                  g_Logging.WriteLog(2, "scan: " & .Name & " (" & .Index & ")")

                  nAsms += 1
                  oAsmDoc = .OccurrenceDocument
                  oAsmOccs = oAsmDoc.Occurrences
                  ' Recursion comes before ProcessAsmOccurrence, which makes the traversal
                  ' post-order.
                  bSuccessful = ProcessAsmOccurrences(oAsmOccs, Level + 1, ForceRecalculation, AsmNodesOnly, VisitEachNode) And bSuccessful
                  g_Logging.WriteLog(3, "back from: " & .Name & " (" & .Index & ") level " & Level.ToString)
                  bSuccessful = ProcessAsmOccurrence(oOcc, ForceRecalculation) And bSuccessful
                  ReleaseCOM(oAsmOccs) : oAsmOccs = Nothing
                  ReleaseCOM(oAsmDoc) : oAsmDoc = Nothing
               End If
            End If
         End With
         ReleaseCOM(oOcc)
         oOcc = Nothing
      Next
      g_Logging.WriteLog(2, "Processed " & nAsms & " ASMs")

      ' The part pass runs after all sub-assemblies at this level have been handled.
      If Not AsmNodesOnly Then
         g_Logging.WriteLog(2, "Process part occurrences")
         For Each oOcc In oOccs 'jedes Child bearbeiten
            bCheckParts = True
            With oOcc
               If .Type = SolidEdgeFramework_VALRETIA.SeDocumentObjectType.igPartDocument Then
                  If Not VisitEachNode Then
                     If ColProcessedFiles.Contains(.OccurrenceFileName) Then
                        g_Logging.WriteLog(4, "(skip): " & .Name & " (" & .Index & ")")
                        bCheckParts = False
                     End If

                     If bCheckParts Then
                        ' Part files share ColProcessedFiles with assemblies; the include check is
                        ' left to ProcessParOccurrence.
                        ColProcessedFiles.Add("Y", .OccurrenceFileName)
                     End If
                  End If
                  If bCheckParts Then
                     nParts += 1
                     g_Logging.WriteLog(2, "Process " & .Name)
                     bSuccessful = ProcessParOccurrence(oOcc, ForceRecalculation) And bSuccessful
                  End If
               End If
            End With
            ReleaseCOM(oOcc)
            oOcc = Nothing
         Next
         g_Logging.WriteLog(2, "Processed " & nParts & " PARs and PSMs")
      End If

      g_Logging.UnindentLog()
      ProcessAsmOccurrences = bSuccessful
   End Function
   ''' <summary>
   ''' For an included part that is not skipped, it makes the occurrence writable when a
   ''' recalculation is forced or the geometry changed. The Finally block always calls
   ''' SetPropertiesAndVariablesDoc, even for skipped, up-to-date or failed parts, and returns its
   ''' result.
   ''' </summary>
   Private Function ProcessParOccurrence(ByRef oOcc As SolidEdgeAssembly_VALRETIA.Occurrence, ByVal ForceRecalculation As Boolean) As Boolean
      Dim oOccDoc As Object = Nothing
      Dim nNLSError As Integer

      g_Logging.IndentLog()
      g_Logging.LoggingModule = "ASM "

      ProcessParOccurrence = True
      Select Case mnProcessFunction
         Case PROC_OCC_UPDATE_PHYS
            With oOcc
               If .IncludeInPhysicalProperties Then
                  g_Logging.WriteLog(2, "Update Part Phys. : " & .Name)
                  If .HasBodyOverride Then g_Logging.WriteLog(3, "!Has Body override!")
                  Try
                     oOccDoc = .OccurrenceDocument
                     If Not SkipThisPart(oOccDoc) Then
                        If ForceRecalculation Or IsDocumentGeoChanged(oOccDoc) Then
                           .MakeWritable() 'will make files writeable when unlocked/locked
                        Else
                           g_Logging.WriteLog(3, "Part is up to date!")
                        End If
                     End If
                  Catch ex As Exception
                     g_Logging.WriteLog(2, oOccDoc.Name & " kein Schreibzugriff" & "(ERR: " & Err.Number & ")")
                     ' The error entry is keyed by document name, so it appears once in the scan
                     ' summary.
                     ColErrorFiles.Add(oOccDoc.Name & " " & g_NLS.GetNLString("Messages.ErrNoWriteAccess", nNLSError), oOccDoc.Name)
                  Finally
                     ProcessParOccurrence = SetPropertiesAndVariablesDoc(oOccDoc, True)
                  End Try
                  ReleaseCOM(oOccDoc) : oOccDoc = Nothing
               End If
            End With
      End Select

      g_Logging.UnindentLog()
   End Function
   ''' <summary>
   ''' Acts only when a recalculation is forced or the geometry changed. bGeoChanged is set before
   ''' MakeWritable, so SetPropertiesAndVariablesDoc still runs in Finally if making the file
   ''' writable fails. Unchanged assemblies return True.
   ''' </summary>
   Private Function ProcessAsmOccurrence(ByRef oOcc As SolidEdgeAssembly_VALRETIA.Occurrence, ByVal ForceRecalculation As Boolean) As Boolean
      Dim oOccDoc As Object = Nothing
      Dim bGeoChanged As Boolean
      Dim nNLSError As Integer

      g_Logging.IndentLog()
      g_Logging.LoggingModule = "ASM "

      ProcessAsmOccurrence = True
      Select Case mnProcessFunction
         Case PROC_OCC_UPDATE_PHYS
            With oOcc
               If .IncludeInPhysicalProperties Then
                  bGeoChanged = False
                  g_Logging.WriteLog(2, "Update Assembly Phys.: " & .Name)
                  Try
                     oOccDoc = .OccurrenceDocument
                     If ForceRecalculation Or IsDocumentGeoChanged(oOccDoc) Then
                        bGeoChanged = True
                        oOcc.MakeWritable() 'will make files writeable when unlocked/locked
                     End If
                  Catch ex As Exception
                     g_Logging.WriteLog(1, oOccDoc.Name & " kein Schreibzugriff" & "(ERR: " & Err.Number & ")")
                     ColErrorFiles.Add(oOccDoc.Name & " " & g_NLS.GetNLString("Messages.ErrNoWriteAccess", nNLSError), oOccDoc.Name)
                  Finally
                     If bGeoChanged Then
                        ProcessAsmOccurrence = SetPropertiesAndVariablesDoc(oOccDoc, True)
                     End If
                  End Try
                  ReleaseCOM(oOccDoc) : oOccDoc = Nothing
               End If
            End With
      End Select

      g_Logging.UnindentLog()
   End Function
   ''' <summary>
   ''' Returns the variable's value, with the status in VarError and any explanation in
   ''' sSourceComment. If anything in the Try block throws, the status stays NotFound and the result
   ''' is 0.
   ''' </summary>
   Private Function getVariableValue(ByVal oDocument As Object, ByVal sVarName As String, ByVal sValidComment As String, ByRef VarError As VariableReturnStatus, ByRef sSourceComment As String) As Double
      Dim sActVarComment As String
      Dim oVars As SolidEdgeFramework_VALRETIA.Variables = Nothing
      Dim oVar As SolidEdgeFramework_VALRETIA.variable = Nothing
      Dim nNLSError As Integer

      g_Logging.IndentLog()
      g_Logging.LoggingModule = "ASM "

      VarError = VariableReturnStatus.NotFound

      Try
         oVars = oDocument.Variables
         oVar = oVars.Translate(sVarName)

         ' Cleared for each successful lookup, so the caller's previous comment is dropped unless
         ' an error sets a new one.
         sSourceComment = ""
         If oVar Is Nothing Then
            sSourceComment = "VALRETIA AdvPropPublisher, variable not defined: " & oDocument.Name
            getVariableValue = 0.0#
            ColErrorFiles.Add(g_NLS.GetNLString("Messages.ErrVariable", nNLSError, sVarName, oDocument.Name), oDocument.Name)
         Else
            getVariableValue = oVar.Value
            ' A negative value, such as -1, counts as invalid whatever the comment is; that value
            ' is returned and is not added by GetSums.
            If getVariableValue < 0 Then
               sSourceComment = oVar.GetComment
               VarError = VariableReturnStatus.InvalidValue
               ColErrorFiles.Add(sSourceComment & g_NLS.GetNLString("Messages.ErrVariableValue", nNLSError, sVarName, getVariableValue, oDocument.Name), oDocument.Name)
            Else
               ' An empty valid comment accepts any non-negative value; otherwise the comment must
               ' match exactly.
               If sValidComment = "" Then
                  VarError = VariableReturnStatus.ValidValue
               Else
                  sActVarComment = oVar.GetComment()
                  If sActVarComment <> sValidComment Then
                     VarError = VariableReturnStatus.InvalidValue
                  Else
                     VarError = VariableReturnStatus.ValidValue
                  End If
               End If
               g_Logging.WriteLog(2, "Get Assembly Variable (" & oDocument.Name & "), " & sVarName & ": " & CStr(getVariableValue) & " / " & VarError.ToString)
            End If
         End If

      Catch ex As Exception
      End Try

      ReleaseCOM(oVar) : oVar = Nothing
      ReleaseCOM(oVars) : oVars = Nothing

      g_Logging.UnindentLog()
   End Function
   ''' <summary>
   ''' Sets the comment only if the variable exists; errors are swallowed.
   ''' </summary>
   Private Sub SetVariableComment(ByVal oDocument As Object, ByVal sVarName As String, ByVal sComment As String)
      Dim oVars As SolidEdgeFramework_VALRETIA.Variables = Nothing
      Dim oVar As SolidEdgeFramework_VALRETIA.variable = Nothing

      g_Logging.IndentLog()
      g_Logging.LoggingModule = "ASM "

      Try
         oVars = oDocument.Variables
         oVar = oVars.Translate(sVarName)
         If Not oVar Is Nothing Then
            oVar.SetComment(sComment)
            g_Logging.WriteLog(2, "Change Variable Comment (" & oDocument.Name & "), " & sVarName & ": " & sComment)
         End If

      Catch ex As Exception
      End Try

      ReleaseCOM(oVar) : oVar = Nothing
      ReleaseCOM(oVars) : oVars = Nothing

      g_Logging.UnindentLog()
   End Sub
   ''' <summary>
   ''' Exact string comparison; for example, with SkipParProp "Status" and SkipParPropValue
   ''' "Released", only parts whose Status is exactly "Released" are skipped.
   ''' </summary>
   Private Function SkipThisPart(ByVal oDocument As Object) As Boolean
      Dim sPropertyValue As String

      If SkipParProp = "" Then
         Return False
      Else
         sPropertyValue = GetDocCustomProperty(oDocument, SkipParProp)
         If sPropertyValue = SkipParPropValue Then
            g_Logging.WriteLog(4, "skip: " & sPropertyValue)
            Return True
         Else
            Return False
         End If
      End If

   End Function

   ''' <summary>
   ''' The statuses are only compared for equality, never by their numeric order.
   ''' </summary>
   Private Enum VariableReturnStatus
      NotFound = 0
      InvalidValue = 1
      ValidValue = 2
   End Enum
End Module
