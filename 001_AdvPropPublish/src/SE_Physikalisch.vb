''' <summary>
''' Reads the physical-property options, then measures a part document and writes mass, volume and
''' surface area into document variables and, optionally, into separate number/unit properties.
''' GetConfiguration must run before SetPartPhysicalAttributes, because the module fields it fills
''' decide which variables and split properties are written and under which names.
''' SetPartPhysicalAttributes gets its values from GetModelPhysicalProps1, which reads the first
''' model's physical properties and recomputes them when allowed. TestModelPhysicalOK checks status
''' without recomputing. GetBodySurface sums face areas of closed shells, and
''' GetAssemblyPhysicalProps reads the assembly totals. Every routine that indents the log unindents
''' it again before leaving.
''' </summary>
Module SE_Physikalisch
    ''' <summary>
    ''' Set from the configuration here; in this module it only decides whether the physical
    ''' settings are logged.
    ''' </summary>
    Public gbPhysicalEnabled As Boolean
    Private msMassVarName As String
    Private msMassPropertyName As String
    Private msMassPropertyNumName As String
    Private msMassPropertyUOMName As String
    Private msVolumeVarName As String
    Private msVolumePropertyName As String
    Private msVolumePropertyNumName As String
    Private msVolumePropertyUOMName As String
    Private msSurfaceVarName As String
    ''' <summary>
    ''' Name of the separate surface variable, used instead of "Surface_Area" when assembly surface
    ''' summing is on; it is forced to "ERROR" if it collides with that name.
    ''' </summary>
    Private msToolSurfaceVarName As String
    Private msSurfacePropertyName As String
    Private msSurfacePropertyNumName As String
    Private msSurfacePropertyUOMName As String
    ''' <summary>
    ''' True only when assembly calculation is enabled and SumSurfaceMode is greater than zero; it
    ''' switches surface output to the tool variable.
    ''' </summary>
    Private mbAsmSurfaceSumEnabled As Boolean
    Private mbMassEnabled As Boolean
    Private mbVolumeEnabled As Boolean
    Private mbSurfaceEnabled As Boolean
    Private mbSurfaceVarEnabled As Boolean
    ''' <summary>
    ''' The three split flags follow their number-property names: an empty number name disables that
    ''' split.
    ''' </summary>
    Private mbSplitMassEnabled As Boolean
    Private mbSplitVolumeEnabled As Boolean
    Private mbSplitSurfaceEnabled As Boolean


    Public Sub GetConfiguration(ByRef MyConfig As ClsOptions)
        gbPhysicalEnabled = CBool(MyConfig.GetOption("ToolOptions\EnablePhysicalCalculation"))
        ' The SumSurfaceMode option is converted to Short and compared with 0S, so a mode of 0 or
        ' a negative mode turns assembly surface summing off.
        mbAsmSurfaceSumEnabled = CBool(MyConfig.GetOption("ToolOptions\EnableAssemblyCalculation") And (CShort(MyConfig.GetOption("AssemblyOptions\SumSurfaceMode")) > 0S))

        msMassVarName = "Mass"
        msMassPropertyName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\MassPropertyName")))
        ' An empty or blank property name disables writing that variable; Trim makes a name of
        ' only spaces count as empty.
        mbMassEnabled = Not (msMassPropertyName = "")

        msVolumeVarName = "Volume"
        msVolumePropertyName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\VolumePropertyName")))
        mbVolumeEnabled = Not (msVolumePropertyName = "")

        msSurfaceVarName = "Surface_Area"
        msToolSurfaceVarName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\SurfaceVariableName")))
        msSurfacePropertyName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\SurfacePropertyName")))
        mbSurfaceVarEnabled = False
        ' When summing is off, mbSurfaceVarEnabled stays False and SetPartPhysicalAttributes
        ' writes the standard "Surface_Area" variable instead.
        If mbAsmSurfaceSumEnabled Then
            If msToolSurfaceVarName = msSurfaceVarName Then
                MsgBox("Error in config file: Value of PhysicalOptions\SurfaceVariableName can NOT be """ & msToolSurfaceVarName & """")
                ' The Else branch is skipped here, so mbSurfaceVarEnabled stays False and the tool
                ' variable is not written for this configuration.
                msToolSurfaceVarName = "ERROR"
            Else
                mbSurfaceVarEnabled = Not (msToolSurfaceVarName = "")
            End If
        End If
        mbSurfaceEnabled = Not (msSurfacePropertyName = "")

        msMassPropertyNumName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\MassPropertyNumberName")))
        msMassPropertyUOMName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\MassPropertyUnitName")))
        ' The unit name is cleared when there is no number name, so the logged settings show no
        ' orphan unit for a disabled split.
        If msMassPropertyNumName = "" Then msMassPropertyUOMName = ""
        mbSplitMassEnabled = Not (msMassPropertyNumName = "")

        msVolumePropertyNumName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\VolumePropertyNumberName")))
        msVolumePropertyUOMName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\VolumePropertyUnitName")))
        If msVolumePropertyNumName = "" Then msVolumePropertyUOMName = ""
        mbSplitVolumeEnabled = Not (msVolumePropertyNumName = "")

        msSurfacePropertyNumName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\SurfacePropertyNumberName")))
        msSurfacePropertyUOMName = Trim(CStr(MyConfig.GetOption("PhysicalOptions\SurfacePropertyUnitName")))
        If msSurfacePropertyNumName = "" Then msSurfacePropertyUOMName = ""
        mbSplitSurfaceEnabled = Not (msSurfacePropertyNumName = "")

        ' The following lines only log the settings that were read; they do not change any flag.
        If gbPhysicalEnabled Then
            g_Logging.WriteLog("CONF", 0, 0, "::PhysicalProps:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "Mass   : V:<" & msMassVarName & "> VP:<" & msMassPropertyName & "> PN:<" & msMassPropertyNumName & "> PU:<" & msMassPropertyUOMName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Volume : V:<" & msVolumeVarName & "> VP:<" & msVolumePropertyName & "> PN:<" & msVolumePropertyNumName & "> PU:<" & msVolumePropertyUOMName & ">")
            If mbAsmSurfaceSumEnabled Then
                ' In summing mode the log shows the configured tool variable name instead of the
                ' fixed "Surface_Area".
                g_Logging.WriteLog("CONF", 0, 0, "Surface: V(tool):<" & msToolSurfaceVarName & "> VP:<" & msSurfacePropertyName & "> PN:<" & msSurfacePropertyNumName & "> PU:<" & msSurfacePropertyUOMName & ">")
            Else
                g_Logging.WriteLog("CONF", 0, 0, "Surface: V:<" & msSurfaceVarName & "> VP:<" & msSurfacePropertyName & "> PN:<" & msSurfacePropertyNumName & "> PU:<" & msSurfacePropertyUOMName & ">")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Functions to set variable-values and properties of a part-document
    ''' </summary>
    ''' <param name="oDoc">Document (from Active-Document)</param>
    ''' <returns>True if OK, False if fail</returns>
    ''' <remarks>Do NOT call with models from the structure</remarks>
    Public Function SetPartPhysicalAttributes(ByRef oDoc As Object, ByVal ForceRecalculation As Boolean) As Boolean
        Dim bDoCalculate As Boolean
        Dim dSurface As Double
        Dim dVolume As Double
        Dim dMass As Double
        Dim dAccuracy As Double
        Dim oVar As SolidEdgeFramework_VALRETIA.variable
        Dim oUOM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure

        Dim bDocChanged As Boolean
        Dim bPhysPropResult As Boolean = False

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        g_Logging.WriteLog(2, "Begin set physical properties")

        bDoCalculate = True
        ' Geometry change is checked even when recalculation is forced, but it is only used in the
        ' unforced branch.
        bDocChanged = IsDocumentGeoChanged(oDoc)

        ' Without forcing, the values are recomputed for the active document or a changed
        ' document. Any other document jumps straight to the result and returns False, because
        ' bPhysPropResult is still False.
        If Not ForceRecalculation Then
            If IsCurrentDocument(oDoc) Then
                g_Logging.WriteLog("PHYS", 2, " Update phys.props. (active Doc)")
            ElseIf bDocChanged Then
                g_Logging.WriteLog("PHYS", 2, "Update phys.props. ")
            Else
                g_Logging.WriteLog("PHYS", 2, "Phys.props. not changed")
                ' The jump to PPSet_OK bypasses the UnindentLog at the end, so the indent from the
                ' start is undone here.
                g_Logging.UnindentLog()
                GoTo PPSet_OK
            End If
        Else
            bDoCalculate = True
        End If

        ' Units of measure are taken before measuring; they are used only by the split properties
        ' and are released at the end.
        oUOM = oDoc.UnitsOfMeasure
        dSurface = 0
        dMass = 0
        dVolume = 0
        ' bDoCalculate is True on every path that reaches here, so a recompute is allowed.
        ' dAccuracy starts at 0, which makes GetModelPhysicalProps1 read the document's global
        ' accuracy.
        If GetModelPhysicalProps1(oDoc, dMass, dVolume, dSurface, dAccuracy, 0, bDoCalculate) Then
            bPhysPropResult = True
        Else
            g_Logging.WriteLog("PHYS", 1, "phys.props. calculation fail in " & oDoc.FullName.ToString)
        End If
        ' On failure the logged values are 0, because GetModelPhysicalProps1 zeroes its outputs
        ' before doing any work.
        g_Logging.WriteLog(2, "phys.props. Mass: " & dMass.ToString)
        g_Logging.WriteLog(2, "phys.props. Volume: " & dVolume.ToString)
        g_Logging.WriteLog(2, "phys.props. Surface: " & dSurface.ToString)

        g_Logging.IndentLog()
        g_Logging.WriteLog("PHYS", 3, "Save phys. to Variables")
        ' Variables are written even after a failed calculation. Only the description text
        ' changes: for example, dMass = 0 gets the "value not valid" text.
        If mbMassEnabled Then
            g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Mass: " & dMass.ToString)
            ' Each quantity passes its own numeric code (3, 56, 13). The same code is reused for
            ' its split property further down.
            oVar = CreateVariable(oDoc, msMassVarName, 3, msMassPropertyName, IIf(dMass > 0, "Contoso AdvPropPublisher, published this variable", "Contoso AdvPropPublisher, value not valid"), False)
            ToolBase.ReleaseCOM(oVar)
        End If
        If mbVolumeEnabled Then
            g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Volume: " & dVolume.ToString)
            oVar = CreateVariable(oDoc, msVolumeVarName, 56, msVolumePropertyName, IIf(dVolume > 0, "Contoso AdvPropPublisher, published this variable", "Contoso AdvPropPublisher, value not valid"), False)
            ToolBase.ReleaseCOM(oVar)
        End If
        ' The tool surface variable takes precedence, so at most one of the two surface variables
        ' is written per call.
        If mbSurfaceVarEnabled Then
            g_Logging.WriteLog("PHYS", 4, "phys.props. to Tool Variable: " & oDoc.Name & " Surface: " & dSurface.ToString)
            oVar = CreateVariable(oDoc, msToolSurfaceVarName, 13, msSurfacePropertyName, IIf(dSurface > 0, "Contoso AdvPropPublisher, published this variable", "Contoso AdvPropPublisher, value not valid"), True)
            ' Only the tool variable gets its value set explicitly. The comparison avoids a write
            ' when it already holds dSurface; for example, a stored 0.012 against a measured
            ' 0.0123 is overwritten.
            If oVar IsNot Nothing Then
                If oVar.Value <> dSurface Then
                    oVar.Value = dSurface
                End If
            End If
            ToolBase.ReleaseCOM(oVar)
        ElseIf mbSurfaceEnabled Then
            g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Surface: " & dSurface.ToString)
            oVar = CreateVariable(oDoc, msSurfaceVarName, 13, msSurfacePropertyName, IIf(dSurface > 0, "Contoso AdvPropPublisher, published this variable", "Contoso AdvPropPublisher, value not valid"), False)
            ToolBase.ReleaseCOM(oVar)
        End If
        g_Logging.UnindentLog()

        ' Splits are written only when the global g_SplitValues switch is set, and then only for
        ' quantities whose number-property name is configured.
        If g_SplitValues Then
            g_Logging.IndentLog()
            g_Logging.WriteLog("PHYS", 3, "Save splits to properties")
            If mbSplitMassEnabled Then SplitValueProperties.SetSplitUnitProperties(3, dMass, oDoc, oUOM, msMassPropertyNumName, msMassPropertyUOMName, g_UseSolidEdgeUnits, 0)
            If mbSplitVolumeEnabled Then SplitValueProperties.SetSplitUnitProperties(56, dVolume, oDoc, oUOM, msVolumePropertyNumName, msVolumePropertyUOMName, g_UseSolidEdgeUnits, 0)
            If mbSplitSurfaceEnabled Then SplitValueProperties.SetSplitUnitProperties(13, dSurface, oDoc, oUOM, msSurfacePropertyNumName, msSurfacePropertyUOMName, g_UseSolidEdgeUnits, 0)
            g_Logging.WriteLog("PHYS", 3, "End Save splits to properties")
            g_Logging.UnindentLog()
        End If

        g_Logging.WriteLog(2, "End set physical properties")
        ToolBase.ReleaseCOM(oUOM)
        g_Logging.UnindentLog()
' Both the skip path and the normal path end here, so the function returns the measurement result
' or False.
PPSet_OK:
        SetPartPhysicalAttributes = bPhysPropResult
    End Function

    ''' <summary>
    ''' All outputs are reset first, so a failure or exception leaves zeros and False. dAccuracy is
    ''' both input and output: values outside (0, 1] are replaced. dDensity is returned in the
    ''' scaled form.
    ''' </summary>
    Public Function GetModelPhysicalProps1(ByRef oDocument As Object, ByRef dMass As Double, ByRef dVolume As Double, ByRef dSurface As Double, ByRef dAccuracy As Double, ByRef dDensity As Double, ByRef bDoUpdate As Boolean) As Boolean
        Dim oModel As Object = Nothing

        Dim dPartCon(2) As Double
        Dim dPartCog(2) As Double
        Dim dStatMoment(5) As Double
        Dim dMomInertiaPrincipal(2) As Double
        Dim dPrincipalAxes(8) As Double
        Dim dRadiiOfGyration(2) As Double
        Dim dRelAcc As Double
        Dim dModelDensity As Double
        Dim dAccAchieved As Double
        Dim iStatus As Integer

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        dDensity = 0
        dMass = 0
        dVolume = 0
        dSurface = 0
        GetModelPhysicalProps1 = False

        Try
            ' The PhysicalPropertiesStatus property may be seGood (0), seNeedsRebuild, or seMultipleBodiesSelected (2).
            If oDocument.PhysicalPropertiesStatus = 0 Then  ' no update needed
            ElseIf oDocument.PhysicalPropertiesStatus = 2 Then
                oDocument.GetUserPhysicalProperties(dVolume, dSurface, dMass, dPartCog, dPartCon, dStatMoment, _
                                                    dMomInertiaPrincipal, dPrincipalAxes, dRadiiOfGyration)
                dDensity = dMass / dVolume / 1000.0
                GetModelPhysicalProps1 = True
                g_Logging.UnindentLog()
                Exit Function
            End If

            ' try to get default global accuracy: shortcut
            If dAccuracy <= 0 Or dAccuracy > 1 Then
                oDocument.GetGlobalParameter(SolidEdgeConstants_VALRETIA.PartGlobalConstants.igPartAccuracy, dRelAcc)
                If Err.Number = 0 Then dAccuracy = dRelAcc
            End If

            ' The relative accuracy falls back to 0.99 when the value is still out of range: an
            ' input of 0 with no usable global value gives 0.99, while 0.5 is kept.
            If dAccuracy <= 0 Or dAccuracy > 1 Then
                dRelAcc = 0.99
            Else
                dRelAcc = dAccuracy
            End If
            ' A document without models yields only the global density. Mass, volume and surface
            ' stay 0, and the result stays False.
            If oDocument.Models.Count < 1 Then
                oDocument.GetGlobalParameter(SolidEdgeConstants_VALRETIA.PartGlobalConstants.igDensity, dDensity)

            Else
                ' Only the first model is measured, so mass, volume and area cover that model
                ' alone.
                oModel = oDocument.Models(1)  'Assumption: density the same for all models
                oModel.GetPhysicalProperties(Density:=dModelDensity, Accuracy:=dRelAcc, Volume:=dVolume, Area:=dSurface, Mass:=dMass, _
                                             CenterOfGravity:=dPartCog, CenterOfVolume:=dPartCon, _
                                             GlobalMomentsOfInteria:=dStatMoment, PrincipalMomentsOfInteria:=dMomInertiaPrincipal, _
                                             PrincipalAxes:=dPrincipalAxes, RadiiOfGyration:=dRadiiOfGyration, _
                                             RelativeAccuracyAchieved:=dAccAchieved, Status:=iStatus)
                g_Logging.WriteLog("PHYS", 3, "Get Physical Props, Model physic.: " & IIf(iStatus = 1, "OK", "nicht aktuell"))
                ' Status 1 means the stored values are current and no recompute is needed. The
                ' density is divided by 1000: for example, 7850 becomes 7.85, matching the kg/dm3
                ' in the log below.
                If iStatus = 1 Then
                    dDensity = dModelDensity / 1000.0
                    GetModelPhysicalProps1 = True
                Else
                    ' For stale values, the density is taken unscaled from the document's global
                    ' parameter; if that read throws, the density becomes 0.
                    Try
                        oDocument.GetGlobalParameter(SolidEdgeConstants_VALRETIA.PartGlobalConstants.igDensity, dModelDensity)
                        dDensity = dModelDensity
                    Catch ex As Exception
                        dDensity = 0
                    End Try
                    ' A recompute needs either bDoUpdate or status 2, and a density above 1. A
                    ' failed read (0) or any density of at most 1 takes the Else branch with zeros
                    ' and False.
                    If (bDoUpdate Or (iStatus = 2)) And (dDensity > 1) Then
                        dModelDensity = dDensity
                        oModel.ComputePhysicalProperties(Density:=dModelDensity, Accuracy:=dRelAcc, Volume:=dVolume, Area:=dSurface, Mass:=dMass, _
                                                         CenterOfGravity:=dPartCog, CenterOfVolume:=dPartCon, _
                                                         GlobalMomentsOfInteria:=dStatMoment, PrincipalMomentsOfInteria:=dMomInertiaPrincipal, _
                                                         PrincipalAxes:=dPrincipalAxes, RadiiOfGyration:=dRadiiOfGyration, _
                                                         RelativeAccuracyAchieved:=dAccAchieved, Status:=iStatus)
                        ' A failed recompute also clears the density, so no partial values leak to
                        ' the caller.
                        If iStatus <> 1 Then
                            dMass = 0
                            dVolume = 0
                            dSurface = 0
                            dDensity = 0
                            GetModelPhysicalProps1 = False
                        Else
                            ' The caller's dAccuracy is overwritten with the accuracy actually
                            ' achieved, and the density is scaled like the status-1 path: global
                            ' 7850 gives 7.85.
                            dAccuracy = dAccAchieved
                            dDensity = dModelDensity / 1000.0
                            GetModelPhysicalProps1 = True
                            g_Logging.WriteLog("PHYS", 3, "Get Physical Props, aktualisiert mit : " & dDensity.ToString & " kg/dm3")
                        End If
                    Else
                        dMass = 0
                        dVolume = 0
                        dSurface = 0
                        GetModelPhysicalProps1 = False
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' Release runs on every path that reaches it. The early exit for status 2 never assigns
        ' oModel.
        ToolBase.ReleaseCOM(oModel)
        g_Logging.UnindentLog()
    End Function


    ''' <summary>
    ''' Reports whether the first model's stored physical properties are current, without
    ''' recomputing. It is True for document status 2 or model status 1, and False when there are no
    ''' models. On Error Resume Next keeps COM errors from propagating to the caller.
    ''' </summary>
    Public Function TestModelPhysicalOK(ByVal oDocument As Object) As Boolean
        ' As long as I have to iterate on all parts, it is better to call this explicitely
        ' For tools set "auto" true
        ' The PhysicalPropertiesStatus property may be seGood (0), seNeedsRebuild, or seMultipleBodiesSelected (2).
        Dim oModel As Object
        Dim dDensity As Double
        Dim dRelAcc As Double
        Dim dPartCon(2) As Double
        Dim dPartCog(2) As Double
        Dim dAccuracy As Double
        Dim dStatMoment(5) As Double
        Dim dMomInertiaPrincipal(2) As Double
        Dim dPrincipalAxes(8) As Double
        Dim dVolume As Double
        Dim dRadiiOfGyration(2) As Double
        Dim dSurface As Double
        Dim dMass As Double
        Dim iStatus As Long
        On Error Resume Next
        TestModelPhysicalOK = False
        ' Relative accuracy 1.0 is passed to the query; the achieved accuracy it returns is not
        ' used further.
        dRelAcc = 1.0
        If oDocument.PhysicalPropertiesStatus = 0 Then  ' no update needed
        ElseIf oDocument.PhysicalPropertiesStatus = 2 Then
            TestModelPhysicalOK = True
            Exit Function
        End If
        If oDocument.Models.Count < 1 Then
        Else
            oModel = oDocument.Models(1)  'Assumption: density the same for all models
            oModel.GetPhysicalProperties(Density:=dDensity, Accuracy:=dRelAcc, Volume:=dVolume, Area:=dSurface, Mass:=dMass, _
                                         CenterOfGravity:=dPartCog, CenterOfVolume:=dPartCon, _
                                         GlobalMomentsOfInteria:=dStatMoment, PrincipalMomentsOfInteria:=dMomInertiaPrincipal, _
                                         PrincipalAxes:=dPrincipalAxes, RadiiOfGyration:=dRadiiOfGyration, _
                                         RelativeAccuracyAchieved:=dAccuracy, Status:=iStatus)
            TestModelPhysicalOK = (iStatus = 1)
        End If
        ' Only the local reference is cleared here; ToolBase.ReleaseCOM is not called.
        oModel = Nothing
    End Function

    ''' <summary>
    ''' Surface
    ''' </summary>
    Public Function GetBodySurface(ByRef oBody As Object, ByRef oSourceDocument As Object) As Double
        Dim dSurface As Double
        Dim oFace As Object = Nothing
        Dim oShell As Object = Nothing
        GetBodySurface = 0
        ' With On Error Resume Next, a failing statement in the loops is skipped instead of
        ' aborting, so a face whose Area cannot be read adds nothing.
        On Error Resume Next
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        ' A missing body returns 0. The log line below still runs and reports 0 as well.
        If oBody Is Nothing Then
            GetBodySurface = 0
        Else
            dSurface = 0
            For Each oShell In oBody.Shells
                ' Only closed shells are counted. For example, a closed shell with faces of 2.0
                ' and 3.5 plus an open shell gives 5.5.
                If oShell.IsClosed Then
                    For Each oFace In oShell.Faces
                        dSurface += oFace.Area
                    Next
                End If
            Next

            ToolBase.ReleaseCOM(oFace)
            ToolBase.ReleaseCOM(oShell)
            GetBodySurface = dSurface
        End If
        ' oSourceDocument is used only for its name in this log entry.
        g_Logging.WriteLog("PHYS", 2, "Get Body Physical Props(" & oSourceDocument.Name & "), Body Surface: " & dSurface)

        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Assemblies ## gives totals of physical properties of current assembly
    ''' </summary>
    Public Function GetAssemblyPhysicalProps(ByRef oAsm As Object, ByRef dMass As Double, ByRef dVolume As Double, ByRef dSurface As Double) As Boolean
        Dim bPropExists As Boolean
        Dim bIsUptoDate As Boolean

        Dim dPartCon(2) As Double
        Dim dPartCog(2) As Double
        Dim dStatMoment(5) As Double
        Dim dCenCol(2) As Double
        Dim dCenSur(2) As Double
        Dim dEqDensity(2) As Double
        Dim dCenBody(2) As Double
        Dim dCenSys(2) As Double

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"

        ' Outputs are zeroed before the call. Afterwards they hold whatever the assembly reports,
        ' even when the values are stale.
        dMass = 0
        dVolume = 0
        dSurface = 0
        GetAssemblyPhysicalProps = False

        ' Most of the arrays are required by the call but discarded. Only mass, volume, surface
        ' and the two flags are used.
        oAsm.PhysicalProperties.GetAssemblyPhysicalProperties(dMass, dVolume, dSurface, dPartCog, dPartCon, dStatMoment, _
                                                                   dCenCol, dCenSur, dEqDensity, dCenBody, dCenSys, bPropExists, bIsUptoDate)

        ' The PhysicalPropertiesStatus property may be UpToDate or OutOfDate
        ' If even one part is OutOfDate, the property PhysicalPropertiesStatus is OutOfDate.
        If bPropExists And bIsUptoDate Then
            GetAssemblyPhysicalProps = True
        End If
        g_Logging.WriteLog(2, "Get Physical Props, Asm physical: " & IIf(bIsUptoDate, "OK", "nicht aktuell"))

        g_Logging.UnindentLog()
    End Function

End Module
