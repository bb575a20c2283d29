' Computes sheet-metal values for a part document and publishes them as document variables and as
' split number and unit custom properties. GetConfiguration must run first: it loads the option
' strings into module fields and derives the enable flags, and SetSheetMetalAttributes reads only
' those fields. SetSheetMetalAttributes reads thickness and bend radius, then calls
' GetSheetMetalProps. GetSheetMetalProps walks the upward-facing faces of the first flat pattern
' to get the bend count, the longest bend edge and the outline edges. GetTotalLength measures
' those outline edges, using GetArcData and GetParallelFaceNormal for arcs and the vector helpers
' at the end for the arc math. All lengths are taken in the x-y plane.
Option Strict Off
Option Explicit On

Imports SolidEdgeGeometry_VALRETIA

Module SE_SheetMetal


    ''' <summary>
    ''' Set by GetConfiguration from ToolOptions\EnableSheetMetalCalculation; within this module it
    ''' is read only to choose the ON or OFF configuration log branch.
    ''' </summary>
    Public gbSheetMetalEnabled As Boolean

    'package local variables:
    'Option variables:
    Dim mLocalToolName As String

    ''' <summary>
    ''' Option strings filled by GetConfiguration and all trimmed except the two formulas. The
    ''' *PropertyName values are passed to CreateVariable along with a variable name. The *NumName
    ''' and *UOMName values name the split number and unit properties. The *VarName values name the
    ''' variables to create. An empty NumName always clears its matching UOMName.
    ''' </summary>
    Dim msThicknessPropertyName As String
    Dim msThicknessPropertyNumName As String
    Dim msThicknessPropertyUOMName As String
    Dim msBendRadiusPropertyName As String
    Dim msBendRadiusPropertyNumName As String
    Dim msBendRadiusPropertyUOMName As String
    Dim msFlatXPropertyName As String
    Dim msFlatYPropertyName As String
    Dim msFlatXPropertyNumName As String
    Dim msFlatYPropertyNumName As String
    Dim msBendsVarName As String
    Dim msBendsPropertyName As String
    Dim msBendsPropertyNumName As String
    Dim msMaxBendLengthVarName As String
    Dim msMaxBendLengthPropertyName As String
    Dim msMaxBendLengthPropertyNumName As String
    Dim msMaxBendLengthPropertyUOMName As String
    Dim msCutLengthVarName As String
    Dim msCutLengthPropertyName As String
    Dim msCutLengthPropertyNumName As String
    Dim msCutLengthPropertyUOMName As String
    Dim msCutVelocityVarName As String
    ''' <summary>
    ''' The formula text is kept exactly as configured, untrimmed, and is applied only to a variable
    ''' whose formula is still empty.
    ''' </summary>
    Dim msCutVelocityFormula As String
    Dim msCutVelocityPropertyName As String
    Dim msCutVelocityPropertyNumName As String
    Dim msCutVelocityPropertyUOMName As String
    Dim msCutTimeVarName As String
    Dim msCutTimeFormula As String
    Dim msCutTimePropertyName As String
    Dim msCutTimePropertyNumName As String
    Dim msCutTimePropertyUOMName As String

    'internal calculated variables for access control
    Dim mbThicknessEnabled As Boolean
    ''' <summary>
    ''' Enable flags derived in GetConfiguration, most of them True only when their option name is
    ''' non-empty. The Split flags control the number and unit properties, and in
    ''' SetSheetMetalAttributes they also depend on the global g_SplitValues.
    ''' </summary>
    Dim mbBendRadiusEnabled As Boolean
    Dim mbFlatPropEnabled As Boolean
    Dim mbBendsEnabled As Boolean
    Dim mbMaxBendLengthEnabled As Boolean
    Dim mbCutLengthEnabled As Boolean
    Dim mbCutVelocityEnabled As Boolean
    Dim mbCutTimeEnabled As Boolean
    Dim mbSplitThicknessEnabled As Boolean
    Dim mbSplitBendRadiusEnabled As Boolean
    Dim mbSplitFlatPropEnabled As Boolean
    Dim mbSplitBendsEnabled As Boolean
    Dim mbSplitMaxBendLengthEnabled As Boolean
    Dim mbSplitCutLengthEnabled As Boolean
    Dim mbSplitCutVelocityEnabled As Boolean
    Dim mbSplitCutTimeEnabled As Boolean

    ''' <summary>
    ''' Pi to 15 digits, used for the full-circle circumference and the sweep-angle math; the arc
    ''' log line uses Math.PI instead.
    ''' </summary>
    Private Const Pi As Double = 3.14159265358979
    ''' <summary>
    ''' Result codes of GetArcData. GetTotalLength calls it as a statement and reads only Radius and
    ''' SweepAngle, so the code itself is not checked.
    ''' </summary>
    Private Enum ArcReturnConstants
        ArcSuccess = 1
        ArcInputIsCircle = 2
        ArcInputIsNotCircular = 3
        ArcUnkownFailure = 4
    End Enum

    ''' <summary>
    ''' Loads every sheet-metal option from MyConfig into the module fields and derives the enable
    ''' flags, which must happen before SetSheetMetalAttributes runs. Because names are trimmed, an
    ''' option holding only spaces counts as disabled. The sub ends by writing one CONF log line per
    ''' output while sheet metal is on.
    ''' </summary>
    Public Sub GetConfiguration(ByRef MyConfig As ClsOptions)
        Dim nNLSError As Integer


        ' The tool name becomes the title of the message boxes that GetSheetMetalProps shows.
        mLocalToolName = g_NLS.GetNLString("VALRETIATool.ToolName", nNLSError)

        gbSheetMetalEnabled = MyConfig.GetOption("ToolOptions\EnableSheetMetalCalculation")

        msThicknessPropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\ThicknessPropertyName"))
        ' Thickness output is enabled by a non-empty property name. Bends, max bend length, cut
        ' length, velocity and time are enabled by a non-empty variable name instead.
        mbThicknessEnabled = msThicknessPropertyName <> ""

        msBendRadiusPropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\BendRadiusPropertyName"))
        mbBendRadiusEnabled = msBendRadiusPropertyName <> ""

        ' Flat dimension publishing comes straight from a boolean option; the X and Y property
        ' names play no part in this flag.
        mbFlatPropEnabled = MyConfig.GetOption("SheetMetalOptions\EnableSheetMetalPublishFlatDimension")

        msFlatXPropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\FlatXPropertyName"))
        msFlatYPropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\FlatYPropertyName"))

        ' This variable name is also the name the bend count is written to in
        ' SetSheetMetalAttributes, so an empty name both disables the output and leaves nothing to
        ' write.
        msBendsVarName = Trim(MyConfig.GetOption("SheetMetalOptions\BendsVariableName"))
        mbBendsEnabled = msBendsVarName <> ""

        msBendsPropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\BendsPropertyName"))

        msMaxBendLengthVarName = Trim(MyConfig.GetOption("SheetMetalOptions\MaxBendLengthVariableName"))
        mbMaxBendLengthEnabled = msMaxBendLengthVarName <> ""

        msMaxBendLengthPropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\MaxBendLengthPropertyName"))

        msCutLengthVarName = Trim(MyConfig.GetOption("SheetMetalOptions\CutLengthVariableName"))
        mbCutLengthEnabled = msCutLengthVarName <> ""

        msCutLengthPropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\CutLengthPropertyName"))

        msCutVelocityVarName = Trim(MyConfig.GetOption("SheetMetalOptions\CutVelocityVariableName"))
        mbCutVelocityEnabled = msCutVelocityVarName <> ""

        msCutVelocityPropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\CutVelocityPropertyName"))
        ' Only the velocity and time formulas skip Trim, so any leading or trailing spaces reach
        ' the variable's Formula as they are.
        msCutVelocityFormula = MyConfig.GetOption("SheetMetalOptions\CutVelocityFormula")

        msCutTimeVarName = Trim(MyConfig.GetOption("SheetMetalOptions\CutTimeVariableName"))
        mbCutTimeEnabled = msCutTimeVarName <> ""

        msCutTimePropertyName = Trim(MyConfig.GetOption("SheetMetalOptions\CutTimePropertyName"))
        msCutTimeFormula = MyConfig.GetOption("SheetMetalOptions\CutTimeFormula")

        ' Cut time is calculated from cut length, so disabling cut length turns cut time off
        ' whatever its name holds. The line sits before the split flags, so mbSplitCutTimeEnabled
        ' below is then False as well.
        If mbCutLengthEnabled = False Then mbCutTimeEnabled = False

        msThicknessPropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\ThicknessPropertyNumberName"))
        msThicknessPropertyUOMName = Trim(MyConfig.GetOption("SheetMetalOptions\ThicknessPropertyUnitName"))
        ' A unit property without a number property is dropped. For example, an empty number name
        ' with a filled unit name leaves both empty and mbSplitThicknessEnabled False.
        If msThicknessPropertyNumName = "" Then msThicknessPropertyUOMName = ""
        mbSplitThicknessEnabled = msThicknessPropertyNumName <> ""

        msBendRadiusPropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\BendRadiusPropertyNumberName"))
        msBendRadiusPropertyUOMName = Trim(MyConfig.GetOption("SheetMetalOptions\BendRadiusPropertyUnitName"))
        If msBendRadiusPropertyNumName = "" Then msBendRadiusPropertyUOMName = ""
        mbSplitBendRadiusEnabled = Not msBendRadiusPropertyNumName = ""

        msFlatXPropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\FlatXPropertyNumberName"))
        msFlatYPropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\FlatYPropertyNumberName"))
        ' Split flat output needs both the X and the Y number names; if either is empty, both are
        ' disabled.
        mbSplitFlatPropEnabled = Not (msFlatXPropertyNumName = "") And Not (msFlatYPropertyNumName = "")

        'short property
        msBendsPropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\BendsPropertyNumberName"))
        mbSplitBendsEnabled = Not msBendsPropertyNumName = ""

        msMaxBendLengthPropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\MaxBendLengthPropertyNumberName"))
        msMaxBendLengthPropertyUOMName = Trim(MyConfig.GetOption("SheetMetalOptions\MaxBendLengthPropertyUnitName"))
        If msMaxBendLengthPropertyNumName = "" Then msMaxBendLengthPropertyUOMName = ""
        mbSplitMaxBendLengthEnabled = Not msMaxBendLengthPropertyNumName = ""

        msCutLengthPropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\CutLengthPropertyNumberName"))
        msCutLengthPropertyUOMName = Trim(MyConfig.GetOption("SheetMetalOptions\CutLengthPropertyUnitName"))
        If msCutLengthPropertyNumName = "" Then msCutLengthPropertyUOMName = ""
        mbSplitCutLengthEnabled = Not msCutLengthPropertyNumName = ""

        msCutVelocityPropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\CutVelocityPropertyNumberName"))
        msCutVelocityPropertyUOMName = Trim(MyConfig.GetOption("SheetMetalOptions\CutVelocityPropertyUnitName"))
        If msCutVelocityPropertyNumName = "" Then msCutVelocityPropertyUOMName = ""
        ' Split velocity and split time also require their variable to be enabled, because
        ' SetSheetMetalAttributes reads their values back from that variable. Thickness, radius
        ' and the other split flags have no such condition.
        mbSplitCutVelocityEnabled = mbCutVelocityEnabled And Not msCutVelocityPropertyNumName = ""

        msCutTimePropertyNumName = Trim(MyConfig.GetOption("SheetMetalOptions\CutTimePropertyNumberName"))
        msCutTimePropertyUOMName = Trim(MyConfig.GetOption("SheetMetalOptions\CutTimePropertyUnitName"))
        If msCutTimePropertyNumName = "" Then msCutTimePropertyUOMName = ""
        mbSplitCutTimeEnabled = mbCutTimeEnabled And Not msCutTimePropertyNumName = ""

        ' Every configured name is logged, including empty ones whose outputs are therefore
        ' disabled.
        If gbSheetMetalEnabled = True Then
            g_Logging.WriteLog("CONF", 0, 0, "::Sheet Metal:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "Thickness      : V:<MaterialThickness> VP:<" & msThicknessPropertyName & "> PN:<" & msThicknessPropertyNumName & "> PU:<" & msThicknessPropertyUOMName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Bend Radius    : V:<BendRadius> VP:<" & msBendRadiusPropertyName & "> PN:<" & msBendRadiusPropertyNumName & "> PU:<" & msBendRadiusPropertyUOMName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Flat max x dim : V:<Flat_Pattern_Model_CutSizeX> VP:<" & msFlatXPropertyName & "> PN:<" & msFlatXPropertyNumName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Flat max y dim : V:<Flat_Pattern_Model_CutSizeY> VP:<" & msFlatYPropertyName & "> PN:<" & msFlatYPropertyNumName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "# of bends     : V:<" & msBendsVarName & "> VP:<" & msBendsPropertyName & "> PN:<" & msBendsPropertyNumName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Max bend length: V:<" & msMaxBendLengthVarName & "> VP:<" & msMaxBendLengthPropertyName & "> PN:<" & msMaxBendLengthPropertyNumName & "> PU:<" & msMaxBendLengthPropertyUOMName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Cut length     : V:<" & msCutLengthVarName & "> VP:<" & msCutLengthPropertyName & "> PN:<" & msCutLengthPropertyNumName & "> PU:<" & msCutLengthPropertyUOMName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Cut velocity   : V:<" & msCutVelocityVarName & "> VP:<" & msCutVelocityPropertyName & "> VF:<" & msCutVelocityFormula & "> PN:<" & msCutVelocityPropertyNumName & "> PU:<" & msCutVelocityPropertyUOMName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Cut time       : V:<" & msCutTimeVarName & "> VP:<" & msCutTimePropertyName & "> VF:<" & msCutTimeFormula & "> PN:<" & msCutTimePropertyNumName & "> PU:<" & msCutTimePropertyUOMName & ">")

        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Sheet Metal:: OFF")

        End If


    End Sub

    ''' <summary>
    ''' Computes and writes the sheet-metal variables and split properties for one part document,
    ''' and returns bSaveToFile, which is True when any enabled output block ran. If
    ''' ForceRecalculation is False and IsDocumentGeoChanged reports no change, nothing is written
    ''' and the function returns False. Steps run in a fixed order: flat-pattern values, then
    ''' existing thickness, radius and flat size, then calculated variables, then formula variables,
    ''' then split properties. The split step reads back the values of the formula variables, so it
    ''' must come last.
    ''' </summary>
    Public Function SetSheetMetalAttributes(ByRef oDoc As Object, _
                                            ByVal ForceRecalculation As Boolean) As Boolean

        Dim bFlatExists As Boolean
        Dim bGeometryChanged As Boolean
        Dim bSaveToFile As Boolean
        Dim dBendRadius As Double
        Dim dFlatx As Double
        Dim dFlaty As Double
        Dim dThickness As Double
        Dim dTotalCutLength As Double
        Dim dTotalMaxBendLength As Double
        Dim iBendCount As Integer

        Dim vLength As String
        Dim vLocal As Object

        Dim oDim As SolidEdgeFrameworkSupport_VALRETIA.Dimension

        Dim oUOM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure = Nothing
        Dim oVar As SolidEdgeFramework_VALRETIA.variable = Nothing

        oDim = Nothing 'not used



        ' Every exit must balance IndentLog with UnindentLog; the early exit below does this
        ' itself.
        g_Logging.IndentLog()

        g_Logging.LoggingModule = "PSM "

        bSaveToFile = False

        'Check if geometry has changed since last run
        bGeometryChanged = IsDocumentGeoChanged(oDoc)
        ' A forced call recalculates even an unchanged document; otherwise unchanged geometry ends
        ' the call with the default result False.
        If ForceRecalculation = False And bGeometryChanged = False Then
            g_Logging.WriteLog("PSM ", 3, "SheetMetal no changes: " & oDoc.Name)
            g_Logging.UnindentLog()
            Exit Function
        End If


        g_Logging.WriteLog("PSM ", 2, "Begin SheetMetal properties: " & oDoc.Name)
        ' The flat pattern walk only feeds bends, max bend length and cut length, so it runs only
        ' if one of those is enabled. Otherwise bFlatExists stays False and all counts stay 0,
        ' which also blocks flat X/Y publishing further down.
        If mbBendsEnabled Or mbSplitBendsEnabled Or mbCutLengthEnabled Or mbSplitCutLengthEnabled _
        Or mbMaxBendLengthEnabled Or mbSplitMaxBendLengthEnabled Then
            bFlatExists = GetSheetMetalProps(oDoc, iBendCount, dTotalCutLength, dTotalMaxBendLength)
        End If

        g_Logging.WriteLog(3, "FlatExists:      " & bFlatExists.ToString)
        If bFlatExists = True Then
            g_Logging.WriteLog(2, "Bend Count:      " & iBendCount.ToString)
            g_Logging.WriteLog(2, "Cut Length:      " & dTotalCutLength.ToString)
            g_Logging.WriteLog(2, "Max Bend Length: " & dTotalMaxBendLength.ToString)
        Else
            g_Logging.WriteLog(0, "No Values for Bend Count, Cut Length, Max Bend Length")
        End If

        'Get old data:

        g_Logging.IndentLog()
        g_Logging.WriteLog(4, "Use existing variables ")

        ' An exception anywhere in this block skips all reads after it. Values not yet read stay 0
        ' for logging and for the split output.
        Try

            ' CreateVariable may return Nothing. In that case dThickness stays 0 unless the global
            ' parameter below supplies a value.
            oVar = CreateVariable(oDoc, "MaterialThickness", 1, msThicknessPropertyName, "", False)
            If Not (oVar Is Nothing) Then dThickness = oVar.Value

            ' A save is requested only when thickness output is enabled and the MaterialThickness
            ' variable really exists in the document.
            If mbThicknessEnabled And bTestVariableExists(oDoc, "MaterialThickness") Then
                bSaveToFile = True
                g_Logging.WriteLog(4, "Variable: " & oDoc.Name & " Thickness: " & dThickness.ToString)
            End If

            'Get Sheet Metal Global Parameter
            If mbSplitThicknessEnabled Then
                Try
                    vLocal = Nothing
                    ' For split output, the material thickness global parameter replaces the
                    ' variable value. If reading it fails, the variable value stays.
                    oDoc.GetGlobalParameter(SolidEdgeConstants_VALRETIA.SheetMetalGlobalConstants.seSheetMetalGlobalMaterialThickness, vLocal)
                    dThickness = CDbl(vLocal)
                Catch ex As Exception

                End Try
            End If

            ' The reference is released before oVar is reused for the next variable.
            ReleaseCOM(oVar)


            ' Same pattern as thickness: the value is read from the variable first, and the bend
            ' radius global parameter overrides it only for split output.
            oVar = CreateVariable(oDoc, "BendRadius", 1, msBendRadiusPropertyName, "", False)
            If Not (oVar Is Nothing) Then dBendRadius = oVar.Value

            If mbBendRadiusEnabled And bTestVariableExists(oDoc, "BendRadius") Then
                bSaveToFile = True
                g_Logging.WriteLog(4, "Variable: " & oDoc.Name & " Biegeradius: " & dBendRadius.ToString)
            End If

            'Get  Sheet Metal Global Parameter
            If mbSplitBendRadiusEnabled Then
                Try
                    vLocal = Nothing
                    oDoc.GetGlobalParameter(SolidEdgeConstants_VALRETIA.SheetMetalGlobalConstants.seSheetMetalGlobalBendRadius, vLocal)
                    dBendRadius = CDbl(vLocal)
                Catch ex As Exception

                End Try
            End If

            ReleaseCOM(oVar)


            ' Flat X and Y are read only when flat publishing is on and GetSheetMetalProps found a
            ' flat pattern; a variable that is not found yields 0.
            If mbFlatPropEnabled = True And bFlatExists = True Then

                bSaveToFile = True
                ' A result greater than 0 counts as found, and the value is then already in
                ' dFlatx.
                If TestVariableTypeAndReturnValue(oDoc, "Flat_Pattern_Model_CutSizeX", dFlatx) > 0 Then
                    g_Logging.WriteLog(4, "DIM found: " & oDoc.Name & " Flat Dim X: " & dFlatx.ToString)
                Else
                    dFlatx = 0
                End If

                If TestVariableTypeAndReturnValue(oDoc, "Flat_Pattern_Model_CutSizeY", dFlaty) > 0 Then
                    g_Logging.WriteLog(4, "DIM found: " & oDoc.Name & " Flat Dim Y: " & dFlaty.ToString)
                Else
                    dFlaty = 0
                End If

                'Get cut size from the flat pattern model
                If mbSplitFlatPropEnabled Then
                    ' For split flat output, the cut size of the first flat pattern model replaces
                    ' both values read from the variables.
                    oDoc.FlatPatternModels.Item(1).GetCutSize(dFlatx, dFlaty)
                End If
            End If

        Catch ex As Exception

        End Try

        g_Logging.UnindentLog()


        g_Logging.WriteLog(3, "existing Variables ")
        g_Logging.WriteLog(2, "Thickness:     " & dThickness.ToString)
        g_Logging.WriteLog(2, "Biegeradius:   " & dBendRadius.ToString)
        g_Logging.WriteLog(2, "Flat Dim X/Y:    " & dFlatx.ToString & "/" & dFlaty.ToString)


        g_Logging.IndentLog()
        g_Logging.WriteLog(3, "Save calculated variables ")

        ' The calculated variables are created with True as the last argument. Each one is
        ' assigned only when its stored value differs, so a result that has not changed is not
        ' written again.
        If mbBendsEnabled Then
            g_Logging.WriteLog("PSM ", 4, "Variable: " & oDoc.Name & " Bends: " & iBendCount.ToString)
            bSaveToFile = True
            oVar = CreateVariable(oDoc, msBendsVarName, 58, msBendsPropertyName, "VALRETIA AdvPropPublisher, published this variable", True)
            If Not (oVar Is Nothing) Then
                ' For example, a stored 3 and an iBendCount of 3 leave the variable untouched.
                If oVar.Value <> iBendCount Then oVar.Value = iBendCount
            End If
            ReleaseCOM(oVar)
        End If

        If mbMaxBendLengthEnabled Then
            g_Logging.WriteLog("PSM ", 4, "Variable: " & oDoc.Name & " Max bend length: " & dTotalMaxBendLength.ToString)
            bSaveToFile = True
            oVar = CreateVariable(oDoc, msMaxBendLengthVarName, 1, msMaxBendLengthPropertyName, "VALRETIA AdvPropPublisher, published this variable", True)
            If Not (oVar Is Nothing) Then
                If oVar.Value <> dTotalMaxBendLength Then oVar.Value = dTotalMaxBendLength
            End If
            ReleaseCOM(oVar)
        End If

        If mbCutLengthEnabled Then
            g_Logging.WriteLog("PSM ", 4, "Variable: " & oDoc.Name & " Cut length: " & dTotalCutLength.ToString)
            bSaveToFile = True
            oVar = CreateVariable(oDoc, msCutLengthVarName, 1, msCutLengthPropertyName, "VALRETIA AdvPropPublisher, published this variable", True)
            If Not (oVar Is Nothing) Then
                If oVar.Value <> dTotalCutLength Then oVar.Value = dTotalCutLength
            End If
            ReleaseCOM(oVar)
        End If

        g_Logging.WriteLog(3, "Get variables with formula ")

        ' A formula variable gets the configured formula only while its own formula is empty. A
        ' formula already in the document, including a hand-edited one, is kept.
        If mbCutVelocityEnabled Then
            g_Logging.WriteLog(4, "Variable: " & oDoc.Name & " Cut Velocity Formula: " & msCutVelocityFormula)
            bSaveToFile = True
            oVar = CreateVariable(oDoc, msCutVelocityVarName, 37, msCutVelocityPropertyName, "VALRETIA AdvPropPublisher, published this variable", True)
            If Not (oVar Is Nothing) Then
                Try
                    vLength = ""
                    If oVar.Formula = "" Then
                        oVar.Formula = msCutVelocityFormula
                        ' GetValue reads the value back inside the same Try, so an error raised
                        ' there is handled like a formula error.
                        oVar.GetValue(vLength)
                    End If
                Catch ex As Exception
                    MsgBox("Fehler in der Formel für " & oVar.Name & " : " & msCutVelocityFormula)
                    ' After a formula error, the velocity formula is set to "1.0" so the variable
                    ' still evaluates. Cut time below has no such fallback.
                    oVar.Formula = "1.0"
                End Try
            End If
            ReleaseCOM(oVar)
            oVar = Nothing
        End If

        ' Cut time can only be on here when cut length is also on, because GetConfiguration
        ' cleared this flag otherwise.
        If mbCutTimeEnabled Then
            bSaveToFile = True
            g_Logging.WriteLog(4, "Variable: " & oDoc.Name & " Cut Time Formula: " & msCutTimeFormula)
            oVar = CreateVariable(oDoc, msCutTimeVarName, 4, msCutTimePropertyName, "VALRETIA AdvPropPublisher, published this variable", True)
            If Not (oVar Is Nothing) Then
                Try
                    If oVar.Formula = "" Then
                        oVar.Formula = msCutTimeFormula
                    End If
                Catch ex As Exception
                    MsgBox("Fehler in der Formel für " & oVar.Name & " : " & msCutTimeFormula)
                End Try
            End If
            ReleaseCOM(oVar)
        End If

        g_Logging.UnindentLog()


        ' Split properties are written only when the global g_SplitValues is on, whatever the
        ' individual split flags say.
        If g_SplitValues = True Then 'global setting
            g_Logging.IndentLog()
            g_Logging.WriteLog("PSM ", 3, "Save Splits to properties")

            ' The same oUOM object is passed to every SetSplitUnitProperties call and released at
            ' the end of this block.
            oUOM = oDoc.UnitsOfMeasure

            If mbSplitThicknessEnabled = True Then
                bSaveToFile = True
                SplitValueProperties.SetSplitUnitProperties(1, dThickness, oDoc, oUOM, _
                msThicknessPropertyNumName, msThicknessPropertyUOMName, g_UseSolidEdgeUnits, 1)
            End If

            If mbSplitBendRadiusEnabled = True Then
                bSaveToFile = True
                SplitValueProperties.SetSplitUnitProperties(1, dBendRadius, oDoc, oUOM, _
                                            msBendRadiusPropertyNumName, msBendRadiusPropertyUOMName, g_UseSolidEdgeUnits, 1)
            End If

            ' A save is requested even when the flat values are unavailable, because the
            ' properties are then reset instead of written.
            If mbSplitFlatPropEnabled = True Then
                bSaveToFile = True

                ' Without flat values, for example when there is no flat pattern or flat
                ' publishing is off, both number properties are set through "!"-prefixed names
                ' with an empty value instead of being written as 0.
                If mbFlatPropEnabled = True And bFlatExists = True Then
                    SplitValueProperties.SetSplitUnitProperties(1, dFlatx, oDoc, oUOM, _
                    msFlatXPropertyNumName, "", g_UseSolidEdgeUnits, 0)
                    SplitValueProperties.SetSplitUnitProperties(1, dFlaty, oDoc, oUOM, _
                    msFlatYPropertyNumName, "", g_UseSolidEdgeUnits, 0)
                Else
                    'Delete
                    SetDocCustomProperty(oDoc, "!" & msFlatXPropertyNumName, "")
                    SetDocCustomProperty(oDoc, "!" & msFlatYPropertyNumName, "")
                End If
            End If

            If mbSplitBendsEnabled = True Then
                bSaveToFile = True
                ' The Integer bend count is passed through the Object variable vLocal.
                vLocal = iBendCount 'set the short property
                SplitValueProperties.SetSplitUnitProperties(58, vLocal, oDoc, oUOM, _
                                        msBendsPropertyNumName, "", g_UseSolidEdgeUnits, 0)
            End If

            If mbSplitMaxBendLengthEnabled = True Then
                bSaveToFile = True
                SplitValueProperties.SetSplitUnitProperties(1, dTotalMaxBendLength, oDoc, oUOM, _
                                            msMaxBendLengthPropertyNumName, msMaxBendLengthPropertyUOMName, g_UseSolidEdgeUnits, 0)
            End If

            If mbSplitCutLengthEnabled = True Then
                bSaveToFile = True
                SplitValueProperties.SetSplitUnitProperties(1, dTotalCutLength, oDoc, oUOM, _
                                            msCutLengthPropertyNumName, msCutLengthPropertyUOMName, g_UseSolidEdgeUnits, 0)
            End If

            ' Velocity and time are not calculated here. The variable is looked up by name with
            ' Variables.Translate and its current evaluated value is split.
            If mbSplitCutVelocityEnabled = True Then
                bSaveToFile = True
                Try
                    oVar = oDoc.Variables.Translate(msCutVelocityVarName)
                    g_Logging.WriteLog(2, "Cut Velocity: " & oVar.Value.ToString)
                    SplitValueProperties.SetSplitUnitProperties(37, oVar.Value, oDoc, oUOM, _
                                            msCutVelocityPropertyNumName, msCutVelocityPropertyUOMName, g_UseSolidEdgeUnits, 0)
                Catch ex As Exception
                    ' If lookup or writing fails, both the number and the unit property are set
                    ' through "!"-prefixed names with an empty value.
                    SetDocCustomProperty(oDoc, "!" & msCutVelocityPropertyNumName, "")
                    SetDocCustomProperty(oDoc, "!" & msCutVelocityPropertyUOMName, "")
                End Try
            End If

            If mbSplitCutTimeEnabled = True Then
                bSaveToFile = True
                Try
                    oVar = oDoc.Variables.Translate(msCutTimeVarName)
                    g_Logging.WriteLog(2, "Cut Time: " & oVar.Value.ToString)
                    SplitValueProperties.SetSplitUnitProperties(4, oVar.Value, oDoc, oUOM, _
                                            msCutTimePropertyNumName, msCutTimePropertyUOMName, g_UseSolidEdgeUnits, 0)
                Catch ex As Exception
                    SetDocCustomProperty(oDoc, "!" & msCutTimePropertyNumName, "")
                    SetDocCustomProperty(oDoc, "!" & msCutTimePropertyUOMName, "")
                End Try
            End If

            g_Logging.WriteLog("PSM ", 3, "End Save Splits to properties")
            g_Logging.UnindentLog()
            ReleaseCOM(oUOM)
        End If

        ' oVar may still hold the last variable found by the split section, so it is released
        ' here.
        ReleaseCOM(oVar)
        ReleaseCOM(oDim)

        g_Logging.WriteLog("PSM ", 2, "End SheetMetal properties")
        g_Logging.UnindentLog()

        ' True when any enabled output block ran, even if no stored value actually changed.
        SetSheetMetalAttributes = bSaveToFile
    End Function

    ''' <summary>
    ''' Fills nBendCount, dCutLength and dMaxBendLength from the first flat pattern model. It
    ''' returns True once the part has models, a single design body and a flat pattern, and the
    ''' outputs are reset to 0 first. The flat must lie in the x-y plane. Faces whose normal points
    ''' to +z count as the top surface. An edge between two top faces counts as a bend edge. An edge
    ''' between a top face and any other face counts as an outline edge, and the outline edges make
    ''' up the cut length.
    ''' </summary>
    Private Function GetSheetMetalProps(ByRef oDoc As Object, _
                                         ByRef nBendCount As Integer, _
                                         ByRef dCutLength As Double, _
                                         ByRef dMaxBendLength As Double) As Boolean


        'local vars
        Dim iEdgeCount As Short
        Dim iFaceCount As Short
        Dim iCount As Short
        Dim iStep As Short
        Dim iDup As Short
        Dim iTotal As Short
        Dim iFace1st As Short
        Dim iFaceRetCount As Integer
        Dim nNLSError As Integer

        Dim oBendTable As SolidEdgePart_VALRETIA.BendTable = Nothing
        Dim oBody As Body = Nothing
        Dim oEdge As Edge = Nothing
        Dim oEdges As Edges = Nothing
        Dim oFace As Face = Nothing
        Dim oFaces As Faces = Nothing
        Dim oFlatPatternModelOccurence As Object = Nothing
        Dim oFaceRet(1) As Object
        Dim oFaceList() As Face = Nothing
        Dim oOutlineEdges() As Edge = Nothing
        Dim oDupEdge() As Edge = Nothing

        Dim dCountNewEdge As Double
        Dim dMaxLength As Double
        Dim dEndPointB(2) As Double
        Dim dEndPointA(2) As Double
        Dim dNormal(2) As Double
        Dim dMinParam(1) As Double
        Dim dMaxParam(1) As Double
        Dim bResult As Boolean
        Dim bNoBendTable As Boolean
        Dim DupFaceEdges As Boolean


        dMaxBendLength = 0.0#
        dCutLength = 0.0#
        nBendCount = 0
        bResult = False

        'Access the flat pattern model
        If oDoc.Models.Count = 0 Then
            g_Logging.WriteLog("PSM ", 2, "No Model found")
            Exit Function
        End If


        'get bend count from bendtable
        Try
            ' The bend table count is the main bend count. If reading the bend table throws,
            ' bNoBendTable is set and the count is later taken from the flat pattern edges.
            oBendTable = oDoc.BendTable
            nBendCount = oBendTable.BendCount
            bNoBendTable = False
        Catch
            bNoBendTable = True
        End Try

        ' Without a flat pattern the function returns False, but nBendCount may already hold the
        ' bend table count from above.
        If oDoc.FlatPatternModels.Count = 0 Then
            g_Logging.WriteLog("PSM ", 2, "No Flat Pattern Model found")
            Exit Function
        End If


        ''can not handle more than 1 body
        If DesignModelCount(oDoc.Models) > 1 Then
            ' More than one design body: the user is warned, the count is zeroed and the function
            ' returns False.
            MsgBox(g_NLS.GetNLString("Messages.MsgPSMMultiBody", nNLSError), MsgBoxStyle.Exclamation, mLocalToolName)
            g_Logging.WriteLog("PSM ", 0, "Multi Body Parts not supported for SheetMetal properties")
            nBendCount = 0
            Exit Function
        End If


        'we have a part an a flat pattern model
        bResult = True

        'get the flat pattern model faces and edges, cut length,radius, bend length, # bends
        'assume the part is constructed with the requirement that parts are in the x-y plane
        'i.e. it gets drawn such that it lies on the x-y plane 
        'otherwise this code will break

        oFlatPatternModelOccurence = oDoc.FlatPatternModels.Item(1)
        ' An exception anywhere in the walk is swallowed. bResult stays True and the outputs keep
        ' whatever values were reached.
        Try
            With oFlatPatternModelOccurence
                'update the model
                .Update()

                'get the body
                oBody = .Body

                'find all faces which are coplanar to x-y
                oFaces = oBody.Faces(SolidEdgeGeometry_VALRETIA.FeatureTopologyQueryTypeConstants.igQueryPlane)
                ' ReDim takes an upper bound, and Count/2 is rounded to an Integer. For example, 7
                ' planar faces give 3.5, rounded to 4, so 5 slots for top faces.
                ReDim oFaceList(oFaces.Count / 2)
                iFaceCount = 0

                For Each oFace In oFaces
                    oFace.GetParamRange(dMinParam, dMaxParam)
                    oFace.GetNormal(1, dMinParam, dNormal)
                    ' A face is a top face when its normal z component is above 0.9. For example,
                    ' (0,0,1) passes, while (0,0,-1) and a side face with normal (1,0,0) do not. A
                    ' planar face has a single normal, so the sample point does not matter.
                    If dNormal(2) > 0.9 Then
                        oFaceList(iFaceCount) = oFace
                        iFaceCount = iFaceCount + 1
                    Else
                        ReleaseCOM(oFace)
                    End If
                Next

                'collect all edges 
                oEdges = oBody.Edges(SolidEdgeGeometry_VALRETIA.FeatureTopologyQueryTypeConstants.igQueryAll)

                ' The outline array gets half the body's edge count plus one slot, and its
                ' reference to the edge collection is released right after sizing.
                ReDim oOutlineEdges(oEdges.Count / 2)
                ' The bend-edge array gets three slots per top face plus one; for example, 2 top
                ' faces give 7 slots.
                ReDim oDupEdge(iFaceCount * 3)
                ReleaseCOM(oEdges)

                iTotal = 0
                iEdgeCount = 0
                dMaxLength = 0.0#

                For iCount = 0 To iFaceCount - 1
                    oEdges = oFaceList(iCount).Edges

                    ' Each edge of each top face is classified by the other face that shares it.
                    For iStep = 1 To oEdges.Count
                        oEdge = oEdges.Item(iStep)
                        iFaceRetCount = 0
                        ' GetFaces returns the faces that share the edge, and iFace1st picks the
                        ' one that is not the current top face, compared by COM object identity.
                        oEdge.GetFaces(iFaceRetCount, oFaceRet)

                        If oFaceRet(0) Is oFaceList(iCount) Then
                            iFace1st = 1
                        Else
                            iFace1st = 0
                        End If

                        oFaceRet(iFace1st).GetParamRange(MinParam:=dMinParam, MaxParam:=dMaxParam)
                        oFaceRet(iFace1st).GetNormal(NumParams:=1, Params:=dMinParam, Normals:=dNormal)

                        ' If the neighbouring face also points to +z, the edge is a bend edge;
                        ' otherwise it is an outline edge.
                        If dNormal(2) > 0.9 Then

                            DupFaceEdges = False
                            ' A bend edge lies between two top faces and is reached once from
                            ' each. The linear scan over the stored bend edges drops the second
                            ' visit, so iEdgeCount counts each such edge once.
                            For iDup = 0 To iEdgeCount - 1
                                If oEdges.Item(iStep) Is oDupEdge(iDup) Then
                                    DupFaceEdges = True
                                    Exit For
                                End If
                            Next

                            'check here if the edge has already been seen
                            If DupFaceEdges = True Then
                                ReleaseCOM(oEdge)
                            Else

                                oEdge.GetEndPoints(dEndPointB, dEndPointA)
                                ' Length is measured in x-y only; for example, end points (0,0)
                                ' and (0.3,0.4) give 0.5.
                                dCountNewEdge = (dEndPointA(0) - dEndPointB(0)) ^ 2 + (dEndPointA(1) - dEndPointB(1)) ^ 2
                                dCountNewEdge = dCountNewEdge ^ 0.5

                                ' Edges of length 0.0001 or less are neither stored nor counted,
                                ' so they add nothing to the bend count or the maximum.
                                If dCountNewEdge > 0.0001 Then
                                    If dCountNewEdge > dMaxLength Then dMaxLength = dCountNewEdge
                                    oDupEdge(iEdgeCount) = oEdge
                                    iEdgeCount = iEdgeCount + 1
                                End If
                            End If

                        Else
                            ' Outline edges are stored without a duplicate check, and each is
                            ' released in the cleanup loops.
                            oOutlineEdges(iTotal) = oEdge
                            iTotal = iTotal + 1
                        End If

                        ' Both neighbour faces are released on every pass, so the next GetFaces
                        ' call starts with empty slots.
                        ReleaseCOM(oFaceRet(0))
                        ReleaseCOM(oFaceRet(1))
                        oFaceRet(0) = Nothing
                        oFaceRet(1) = Nothing

                    Next

                    ReleaseCOM(oEdges)
                Next


                ' Each bend is bounded by two bend edges on the flat, so the edge count is halved;
                ' for example, 6 edges give 3 bends. An odd count such as 5 gives 2.5, which VB
                ' rounds to even, giving 2, when it is stored in the Integer.
                If bNoBendTable = True Then
                    g_Logging.WriteLog("PSM ", 0, "No Bend Table found, bend count from flat pattern might be to high")
                    nBendCount = iEdgeCount / 2
                Else
                    ' With a bend table, the flat pattern count replaces the table count only when
                    ' it is smaller, and the user is warned. A larger flat pattern count is
                    ' ignored.
                    If (iEdgeCount / 2 < nBendCount) Then
                        g_Logging.WriteLog("PSM ", 0, String.Format("Bend count from flat pattern {0} is less than from bend table {1}", iEdgeCount / 2, nBendCount))
                        MsgBox(g_NLS.GetNLString("Messages.MsgPSMWrongBendCount", nNLSError, CStr(iEdgeCount / 2), CStr(nBendCount)), MsgBoxStyle.Exclamation, mLocalToolName)
                        nBendCount = iEdgeCount / 2
                    End If
                End If

                ' The longest single bend edge becomes the max bend length, not the sum of all of
                ' them. GetTotalLength then sums the outline edges into the cut length.
                dMaxBendLength = dMaxLength

                'collect all outline edges and calculate the total cut length
                dCutLength = GetTotalLength(oOutlineEdges, iTotal)

            End With
        Catch ex As Exception

        End Try

        'clean up
        ReleaseCOM(oBendTable)
        ' Cleanup releases every COM reference still held, including the ones stored in the face
        ' and edge arrays.
        ReleaseCOM(oBody)
        ReleaseCOM(oFlatPatternModelOccurence)
        ReleaseCOM(oFace)
        ReleaseCOM(oFaces)
        ReleaseCOM(oEdges)
        ReleaseCOM(oEdge)

        ' Only the filled slots, up to iFaceCount, iTotal and iEdgeCount, are released in these
        ' loops.
        For iCount = 0 To iFaceCount - 1
            ReleaseCOM(oFaceList(iCount))
            oFaceList(iCount) = Nothing
        Next

        For iCount = 0 To 1
            ReleaseCOM(oFaceRet(iCount))
            oFaceRet(iCount) = Nothing
        Next

        For iStep = 0 To iTotal - 1
            ReleaseCOM(oOutlineEdges(iStep))
            oOutlineEdges(iStep) = Nothing
        Next
        For iStep = 0 To iEdgeCount - 1
            ReleaseCOM(oDupEdge(iStep))
            oDupEdge(iStep) = Nothing
        Next

        GetSheetMetalProps = bResult

    End Function

    ''' <summary>
    ''' Counts the models whose BodyType is a design body; GetSheetMetalProps refuses documents
    ''' where this count is more than 1.
    ''' </summary>
    Private Function DesignModelCount(ByVal DocModels As SolidEdgePart_VALRETIA.Models) As Integer
        Dim lModCount As Integer
        Dim iCount As Integer

        lModCount = 0

        For iCount = 1 To DocModels.Count
            If DocModels.Item(iCount).BodyType = SolidEdgePart_VALRETIA.AddBodyTypeConstants.igDesignBody Then
                Try
                    lModCount = lModCount + 1
                Catch ex As Exception
                    lModCount = 0
                    Exit For
                End Try
            End If
        Next

        DesignModelCount = lModCount
    End Function

    ''' <summary>
    ''' Returns the BodyName of the first design-body model whose name can be read, or an empty
    ''' string if there is none.
    ''' </summary>
    Private Function DesignModelName(ByVal DocModels As SolidEdgePart_VALRETIA.Models) As String
        Dim iCount As Integer

        For iCount = 1 To DocModels.Count
            If DocModels.Item(iCount).BodyType = SolidEdgePart_VALRETIA.AddBodyTypeConstants.igDesignBody Then
                Try
                    DesignModelName = DocModels.Item(iCount).BodyName
                    GoTo ExitProc
                Catch ex As Exception

                End Try
            End If
        Next
        DesignModelName = ""

ExitProc:

    End Function

    ''' <summary>
    ''' Sums the x-y lengths of the first nEdgeCount outline edges, choosing the method by geometry
    ''' type. Lines use their end points, full circles use 2πr, arcs use radius times sweep, and
    ''' B-splines and ellipses use a stroked polyline. Any other type makes the whole result 0,
    ''' discarding lengths already summed. A failed arc or stroke read adds 0 for that edge only.
    ''' </summary>
    Private Function GetTotalLength(ByRef oOutlineEdges() As Edge, _
                                    ByRef nEdgeCount As Short) As Double
        'local vars
        Dim dRadius As Double
        Dim iStep As Short
        Dim iCount As Short
        Dim dVector2(2) As Double
        Dim dVector1(2) As Double
        Dim dCircCenter(2) As Double
        Dim dMajorAxis(2) As Double
        Dim dVectOut(2) As Double
        Dim dStartAngle As Double
        Dim dSweepAngle As Double

        'strokes
        Dim iStrokeCount As Long

        Dim vPoints As Object
        Dim vLength As Object
        Dim dSubLength As Double
        Dim oGeometry As Object
        Dim dLocal1 As Double
        Dim dLocal2 As Double


        ' vPoints and vLength start as empty Double arrays before GetStrokeData fills them.
        vPoints = System.Array.CreateInstance(GetType(Double), 0)
        vLength = System.Array.CreateInstance(GetType(Double), 0)
        g_Logging.IndentLog()

        g_Logging.WriteLog(4, "get total cut length ")

        GetTotalLength = 0.0#

        For iStep = 0 To nEdgeCount - 1
            oGeometry = oOutlineEdges(iStep).Geometry
            dSubLength = 0.0#

            Select Case oGeometry.Type
                Case SolidEdgeConstants_VALRETIA.GNTTypePropertyConstants.igLine
                    ' try get the start and end vertex of the edge 
                    'Then pull out the corresponding cordinates

                    oOutlineEdges(iStep).GetEndPoints(dVector2, dVector1)
                    ' Line length from the end points with z ignored; for example, (0,0) to
                    ' (0.03,0.04) adds 0.05.
                    dSubLength = (dVector1(0) - dVector2(0)) ^ 2 + (dVector1(1) - dVector2(1)) ^ 2
                    dSubLength = dSubLength ^ 0.5

                Case SolidEdgeConstants_VALRETIA.GNTTypePropertyConstants.igCircle
                    ' A closed circular edge is a whole circle; for example, radius 0.005 adds
                    ' 2π·0.005 ≈ 0.0314.
                    If oOutlineEdges(iStep).IsClosed Then
                        oGeometry.GetCircleData(CenterPoint:=dCircCenter, AxisVector:=dVectOut, Radius:=dRadius)
                        dSubLength = dRadius * 2 * Pi
                    Else
                        Try
                            ' UseFaceNormal is True, so the sweep direction follows the adjacent
                            ' flat face and not the curve's axis sign.
                            GetArcData(oOutlineEdges(iStep), True, dCircCenter, dVectOut, dVector2, dVector1, dStartAngle, dSweepAngle, dMajorAxis, dRadius)
                            ' Arc length is radius times the sweep in radians; for example, radius
                            ' 0.01 with a sweep of π/2 adds about 0.0157.
                            dSubLength = dRadius * dSweepAngle
                            ' The log shows radius and length multiplied by 1000 and the sweep
                            ' converted to degrees.
                            g_Logging.WriteLog(5, String.Format("get arc length:  radius: {0:#.000}, angle: {1:###.0} = {2:#.000}", dRadius * 1000.0#, (dSweepAngle / Math.PI * 180.0#), dSubLength * 1000.0#))
                        Catch

                        End Try
                    End If

                Case SolidEdgeConstants_VALRETIA.GNTTypePropertyConstants.igBSplineCurve, _
                     SolidEdgeConstants_VALRETIA.GNTTypePropertyConstants.igEllipse
                    Try
                        ' Stroke tolerance is 0.001. vPoints holds x,y,z triples, so point k
                        ' starts at index (k-1)*3.
                        oOutlineEdges(iStep).GetStrokeData(0.001, iStrokeCount, vPoints, vLength)

                        g_Logging.WriteLog(5, "get length of " & oGeometry.Type.ToString & ", calculate " & iStrokeCount & " stroke points.")
                        ' Adds the x-y distance of each pair of neighbouring points. For example,
                        ' strokes (0,0,0), (0.3,0.4,0) and (0.3,1.4,0) give 0.5 + 1.0 = 1.5.
                        For iCount = 2 To iStrokeCount
                            dLocal1 = vPoints(((iCount - 1) * 3)) - vPoints(((iCount - 2) * 3))
                            dLocal2 = vPoints(((iCount - 1) * 3) + 1) - vPoints(((iCount - 2) * 3) + 1)
                            dSubLength = dSubLength + System.Math.Sqrt(dLocal1 * dLocal1 + dLocal2 * dLocal2)
                        Next iCount
                    Catch

                    End Try

                Case Else
                    'unable to perform the lengt calc'
                    g_Logging.WriteLog(2, "unsupported element " & oGeometry.Type.ToString & ", return 0")
                    ' The whole outline returns 0, not just this edge, so the published cut length
                    ' reads 0.
                    GetTotalLength = 0.0#
                    GoTo ExitProc
            End Select

            ReleaseCOM(oGeometry)
            oGeometry = Nothing
            ' dSubLength is reset for each edge, so an edge whose Try failed adds 0.
            GetTotalLength = GetTotalLength + dSubLength
        Next

ExitProc:
        g_Logging.UnindentLog()

    End Function

    ''' <summary>
    ''' Computes center, normal, oriented start and end points, sweep and major axis for a circular
    ''' edge; StartAngle is always 0 and MajorAxis points from the center to the start point.
    ''' Non-circle geometry returns ArcInputIsNotCircular with the outputs untouched. A closed edge
    ''' returns ArcInputIsCircle with only center, normal and radius filled. With UseFaceNormal, the
    ''' normal comes from the adjacent planar face, which fixes the direction the sweep is measured
    ''' in.
    ''' </summary>
    Private Function GetArcData(ByRef ArcEdge As Object, _
                                ByRef UseFaceNormal As Boolean, _
                                ByRef CenterPoint() As Double, _
                                ByRef NormalVector() As Double, _
                                ByRef StartPoint() As Double, _
                                ByRef EndPoint() As Double, _
                                ByRef StartAngle As Double, _
                                ByRef SweepAngle As Double, _
                                ByRef MajorAxis() As Double, _
                                ByRef Radius As Double) As ArcReturnConstants

        'This generalized Procedure generates the following circle data from a regular(sheet metal not included) arc edge
        '   CenterPoint(3) - Array which contains X, Y, and Z coordinates of center of circle
        '   NormalVector(3) - Array which contians X, Y and Z values of vector which is normal (perpendicular) to plane of circle
        '   StartPoint(3) - Array which contains X, Y, and Z coordinates of start point of arc
        '   EndPoint(3) - Array which contains X, Y and Z coordinates of end point of arc
        '   StartAngle - Radian angle (angle bewteen MajorAxis reference line and StartPoint ) of arc start,
        '   SweepAngle - Angle of arc in Radians
        '   MajorAxis(3) - Array of values which contains X, Y and Z coordinates of vector which points from
        '           center of circle to StartPoint of arc.  The MajorAxis var therefore is a vector in the
        '           direction of the start angle and it is the zero angle line for the ellipse which contains
        '           the arc.
        '   Radius - Radius of circle

        Dim dStartPt(2) As Double
        Dim dEndPt(2) As Double
        Dim dHoldPt(2) As Double
        Dim dRange(1) As Double
        Dim dParam(0) As Double
        Dim dMidPoint(2) As Double
        Dim dVec1(2) As Double
        Dim dVec2(2) As Double
        Dim dNormVector(2) As Double
        Dim dTriple As Double
        Dim oGeometry As Object = ArcEdge.Geometry


        'Verify that this is an arc (circle). If not, there is a major problem.
        If oGeometry.Type <> SolidEdgeConstants_VALRETIA.GNTTypePropertyConstants.igCircle Then
            GetArcData = ArcReturnConstants.ArcInputIsNotCircular
            ReleaseCOM(oGeometry)
            oGeometry = Nothing
            Exit Function
        End If

        ' The same start and end vertex means a full circle, so start point, end point and sweep
        ' are left unset.
        If ArcEdge.StartVertex Is ArcEdge.EndVertex Then
            oGeometry.GetCircleData(CenterPoint, NormalVector, Radius)
            If UseFaceNormal Then GetParallelFaceNormal(ArcEdge, NormalVector)
            GetArcData = ArcReturnConstants.ArcInputIsCircle
            Exit Function
        End If

        ' The face normal must be in place before the orientation test below, because that test
        ' depends on the normal's sign.
        oGeometry.GetCircleData(CenterPoint, NormalVector, Radius)
        If UseFaceNormal Then GetParallelFaceNormal(ArcEdge, NormalVector)
        ArcEdge.GetEndPoints(dStartPt, dEndPt)
        ArcEdge.GetParamExtents(dRange(0), dRange(1))
        ' The parameter midpoint is a point inside the arc, needed to tell which way the arc runs
        ' between its end points.
        dParam(0) = (dRange(0) + dRange(1)) / 2
        ArcEdge.GetPointAtParam(1, dParam, dMidPoint)


        ReleaseCOM(oGeometry)
        oGeometry = Nothing

        'Orient End Points so that the arc runs in positive direction
        dVec1(0) = dEndPt(0) - CenterPoint(0)
        dVec1(1) = dEndPt(1) - CenterPoint(1)
        dVec1(2) = dEndPt(2) - CenterPoint(2)
        dVec2(0) = dMidPoint(0) - CenterPoint(0)
        dVec2(1) = dMidPoint(1) - CenterPoint(1)
        dVec2(2) = dMidPoint(2) - CenterPoint(2)
        ' Going from start counterclockwise about the normal, the arc reaches the midpoint before
        ' the end. So if (end−center)×(mid−center) points along the normal, rotating end to mid is
        ' counterclockwise, and the two end points are swapped. For example, a quarter arc from
        ' (r,0) to (0,r) with normal (0,0,1) gives a negative z and keeps its order.
        VectorCrossProduct(dVec1, dVec2, dNormVector)
        Normalize(dNormVector)
        If VectorDotProduct(NormalVector, dNormVector) > 0.0# Then
            dHoldPt(0) = dStartPt(0)
            dHoldPt(1) = dStartPt(1)
            dHoldPt(2) = dStartPt(2)
            dStartPt(0) = dEndPt(0)
            dStartPt(1) = dEndPt(1)
            dStartPt(2) = dEndPt(2)
            dEndPt(0) = dHoldPt(0)
            dEndPt(1) = dHoldPt(1)
            dEndPt(2) = dHoldPt(2)
        End If

        'Do finally calculations to determine SweepAngle, etc.
        dVec1(0) = dStartPt(0) - CenterPoint(0)
        ' After normalizing, |start×end| is the sine of the sweep, and the dot product with the
        ' normal gives it its sign. For example, (1,0,0) to (0,1,0) with normal (0,0,1) gives +1.
        dVec1(1) = dStartPt(1) - CenterPoint(1)
        dVec1(2) = dStartPt(2) - CenterPoint(2)
        Normalize(dVec1)
        dVec2(0) = dEndPt(0) - CenterPoint(0)
        dVec2(1) = dEndPt(1) - CenterPoint(1)
        dVec2(2) = dEndPt(2) - CenterPoint(2)
        Normalize(dVec2)
        VectorCrossProduct(dVec1, dVec2, dNormVector)
        dTriple = VectorLength(dNormVector)

        'If CrossVector is in opposite direction then set SineSweepAngle to negative.
        If VectorDotProduct(NormalVector, dNormVector) < 0.0# Then
            dTriple = -dTriple 'Triple product must be signed!
        End If

        'If VectorDotProduct(dVec1, dVec2) is < 0, the sweep is larger than a right angle:
        'set SweepAngle = pi - Asin(SineSweepAngle)
        If VectorDotProduct(dVec1, dVec2) < 0.0# Then
            ' A negative cosine means the sweep lies between 90° and 270°, and π − asin gives it.
            ' For example, start (1,0,0) and end (−1,0,0) give sine 0, so the sweep is π.
            SweepAngle = Pi - System.Math.Asin(dTriple)
        Else
            ' A non-negative cosine covers sweeps near 0 or 360°. For example, sine 1 gives 2.5π,
            ' which is reduced below to π/2, while sine −1 gives 1.5π, that is 270°.
            SweepAngle = Pi * 2 + System.Math.Asin(dTriple)   'Otherwise set it to 2*Pi + Asin(SineSweepAngle)
        End If

        'If sweep angle is now larger than a full circle (360 deg), set it = SweepAngle-2*pi
        If SweepAngle > 2 * Pi Then
            ' Results above 2π come only from the branch above with a positive sine, and one
            ' subtraction brings them into range.
            SweepAngle = SweepAngle - 2 * Pi
        End If


        'Set StartAngle = 0 since arc start angle is same as ellipse zero angle direction
        StartAngle = 0.0#


        'Set major axis point to start point of arc
        MajorAxis(0) = dStartPt(0) - CenterPoint(0)
        ' MajorAxis is the unnormalized vector from the center to the oriented start point, so its
        ' length equals the radius.
        MajorAxis(1) = dStartPt(1) - CenterPoint(1)
        MajorAxis(2) = dStartPt(2) - CenterPoint(2)


        'oriented start and end points
        StartPoint(0) = dStartPt(0)
        StartPoint(1) = dStartPt(1)
        StartPoint(2) = dStartPt(2)
        EndPoint(0) = dEndPt(0)
        EndPoint(1) = dEndPt(1)
        EndPoint(2) = dEndPt(2)


        ' Success is reported only on this path, after every output has been filled.
        GetArcData = ArcReturnConstants.ArcSuccess

    End Function

    ''' <summary>
    ''' Replaces NormalVector with the normal of whichever of the edge's two faces is more nearly
    ''' parallel to the circle's axis, judged by the larger absolute dot product. That way
    ''' GetArcData orients arcs by that face's normal rather than by the curve's axis sign. Each
    ''' face normal is sampled at the middle of its parameter range, and any exception leaves
    ''' NormalVector as it was passed in.
    ''' </summary>
    Private Sub GetParallelFaceNormal(ByRef ArcEdge As Object, ByRef NormalVector() As Double)
        Dim oFaces(2) As Object
        Dim dFace1NormVector(2) As Double
        Dim dFace2NormVector(2) As Double
        Dim dParam(1) As Double
        Dim dMinRange(2) As Double
        Dim dMaxRange(2) As Double
        Dim dAxis(2) As Double
        Dim iFaceCount As Integer
        Dim iCount As Integer
        Dim oEdge1 As SolidEdgeGeometry_VALRETIA.Edge

        Try
            oEdge1 = ArcEdge
            ' The circle's axis serves only as the reference for choosing a face; its own sign is
            ' not copied to NormalVector.
            oEdge1.Geometry.GetAxisVector(dAxis)
            oEdge1.GetFaces(iFaceCount, oFaces)
            oFaces(0).GetParamRange(MinParam:=dMinRange, MaxParam:=dMaxRange)
            dParam(0) = (dMinRange(0) + dMaxRange(0)) / 2
            dParam(1) = (dMinRange(1) + dMaxRange(1)) / 2
            oFaces(0).GetNormal(NumParams:=1, Params:=dParam, Normals:=dFace1NormVector)
            oFaces(1).GetParamRange(MinParam:=dMinRange, MaxParam:=dMaxRange)
            dParam(0) = (dMinRange(0) + dMaxRange(0)) / 2
            dParam(1) = (dMinRange(1) + dMaxRange(1)) / 2
            oFaces(1).GetNormal(NumParams:=1, Params:=dParam, Normals:=dFace2NormVector)
            ' For an arc on a flat face, that face's normal is parallel to the axis, while a side
            ' face's normal is perpendicular to it. So the larger absolute dot product picks the
            ' flat face.
            If System.Math.Abs(VectorDotProduct(dAxis, dFace1NormVector)) > System.Math.Abs(VectorDotProduct(dAxis, dFace2NormVector)) Then
                NormalVector(0) = dFace1NormVector(0)
                NormalVector(1) = dFace1NormVector(1)
                NormalVector(2) = dFace1NormVector(2)
            Else
                NormalVector(0) = dFace2NormVector(0)
                NormalVector(1) = dFace2NormVector(1)
                NormalVector(2) = dFace2NormVector(2)
            End If

            For iCount = 0 To iFaceCount
                ReleaseCOM(oFaces(iCount))
                oFaces(iCount) = Nothing
            Next iCount
            oEdge1 = Nothing

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Euclidean length of a 3-vector; for example, (3,4,0) gives 5.
    ''' </summary>
    Public Function VectorLength(ByRef InVector() As Double) As Double
        Dim dX As Double
        Dim dY As Double
        Dim dZ As Double

        dX = InVector(0)
        dY = InVector(1)
        dZ = InVector(2)
        VectorLength = System.Math.Sqrt(dX * dX + dY * dY + dZ * dZ)
    End Function
    ''' <summary>
    ''' Dot product of the first three components; GetArcData uses its sign to compare directions
    ''' and the cosine of the sweep.
    ''' </summary>
    Public Function VectorDotProduct(ByRef Vector1() As Double, ByRef Vector2() As Double) As Double
        VectorDotProduct = Vector1(0) * Vector2(0) + Vector1(1) * Vector2(1) + Vector1(2) * Vector2(2)
    End Function
    ''' <summary>
    ''' Right-handed cross product; for example, (1,0,0) and (0,1,0) give (0,0,1).
    ''' </summary>
    Public Sub VectorCrossProduct(ByRef Vector1() As Double, ByRef Vector2() As Double, ByRef OutVector() As Double)
        'OutVector() = Vector1() Cross Product Vector2()
        OutVector(0) = Vector1(1) * Vector2(2) - Vector1(2) * Vector2(1)
        OutVector(1) = Vector1(2) * Vector2(0) - Vector1(0) * Vector2(2)
        OutVector(2) = Vector1(0) * Vector2(1) - Vector1(1) * Vector2(0)
    End Sub
    ''' <summary>
    ''' Scales Vector in place to unit length and returns True; for example, (0,3,4) becomes
    ''' (0,0.6,0.8). A zero vector is left unchanged and returns False.
    ''' </summary>
    Public Function Normalize(ByRef Vector() As Double) As Boolean
        Dim dX As Double
        Dim dY As Double
        Dim dZ As Double
        Dim dLength As Double


        dX = Vector(0)
        dY = Vector(1)
        dZ = Vector(2)
        dLength = dX * dX + dY * dY + dZ * dZ
        If dLength > 0.0# Then
            dLength = System.Math.Sqrt(dLength)
            dX = dX / dLength
            dY = dY / dLength
            dZ = dZ / dLength
            Vector(0) = dX
            Vector(1) = dY
            Vector(2) = dZ
            Normalize = True
        Else
            Normalize = False
        End If
    End Function

    ''' <summary>
    ''' Acos of |dx| divided by the distance gives the angle to the x axis, between 0 and π/2, and
    ''' the quadrant tests map it onto 0 to 2π. For example, origin (0,0) and point (−1,1) give π/4,
    ''' which quadrant 2 turns into 3π/4.
    ''' </summary>
    Public Function Bearing(ByRef OriginPoint() As Double, ByRef DirPoint() As Double) As Double
        Dim dDist As Double
        Dim dRet As Double


        'this function returns the bearing from OriginPoint() to DirPoint()
        'the function returns the radian bearing starting with 0 = 'WestToEast'
        'and increasing counterclockwise

        dDist = CDbl(DistPointPoint2D(OriginPoint, DirPoint))

        dRet = System.Math.Acos(System.Math.Abs(DirPoint(0) - OriginPoint(0)) / dDist)

        If (DirPoint(0) > OriginPoint(0)) And (DirPoint(1) >= OriginPoint(1)) Then
            'DirPoint() is in quadrant 1 or on positive x axis
            dRet = dRet

        ElseIf (DirPoint(0) <= OriginPoint(0)) And (DirPoint(1) >= OriginPoint(1)) Then
            'DirPoint() is in quadrant 2 or on positive y axis
            dRet = Pi - dRet

        ElseIf (DirPoint(0) <= OriginPoint(0)) And (DirPoint(1) < OriginPoint(1)) Then
            'DirPoint() is in quadrant 3 or on negative x axis
            dRet = Pi + dRet

        ElseIf (DirPoint(0) > OriginPoint(0)) And (DirPoint(1) < OriginPoint(1)) Then
            'DirPoint() is in quadrant 4 or on the negative y axis
            If Math.Abs(dRet) < 0.0000001 Then
                'DirPoint() is on the negative y axis
                dRet = 0.0#
            Else
                'DirPoint() is in quadrant four
                dRet = Pi * 2 - dRet
            End If
        End If

        Bearing = dRet

    End Function
    ''' <summary>
    ''' Planar distance with z ignored, returned as Object; Bearing converts it with CDbl.
    ''' </summary>
    Private Function DistPointPoint2D(ByRef Point1() As Double, ByRef Point2() As Double) As Object
        Dim dX As Double
        Dim dY As Double

        dX = Point1(0) - Point2(0)
        dY = Point1(1) - Point2(1)
        DistPointPoint2D = System.Math.Sqrt(dX * dX + dY * dY)
    End Function

End Module
