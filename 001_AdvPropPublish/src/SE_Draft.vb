' Reads the draft settings into module fields in GetConfiguration, then SetDraftVariables uses
' them to publish scale and sheet size data from the active sheet of a Solid Edge draft document.
' The scale goes into a document variable and custom properties, and the sheet size goes into a
' custom property. When enabled, SetDraftVariables also writes each working sheet's main-view
' scale back as that sheet's default drawing view scale. GetMainViewScale finds the scale,
' FormatScale turns it into ratio text, and GetPapersizeName names the sheet size.
' GetConfiguration must run first, because until then gbDraftEnabled is False and
' SetDraftVariables exits at once.
Option Strict Off
Option Explicit On

Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA

Module SE_Draft

    Public gbDraftEnabled As Boolean
    Dim msMainViewVarName As String
    Dim msMainViewPropertyName As String
    Dim msMainViewPropertyLongName As String
    Dim msFirstSheetSizePropertyName As String
    Dim mnUpdateSheetScales As Integer
    Dim mbMainViewEnabled As Boolean
    Dim mbSheetSizeEnabled As Boolean

    Public Sub GetConfiguration(ByRef MyConfig As ClsOptions)

        gbDraftEnabled = MyConfig.GetOption("ToolOptions\EnableDraftCalculation")

        msMainViewVarName = Trim(MyConfig.GetOption("DraftOptions\DraftMainScale"))
        msMainViewPropertyName = Trim(MyConfig.GetOption("DraftOptions\DraftMainScaleFactor"))
        msMainViewPropertyLongName = Trim(MyConfig.GetOption("DraftOptions\DraftMainScaleText"))
        ' Only the variable name decides this flag; the long property name is checked separately
        ' before it is written, and the factor property name goes to SetSplitUnitProperties
        ' whatever its value.
        mbMainViewEnabled = IIf(msMainViewVarName = "", False, True)

        ' Any value above zero turns on the per-sheet loop in SetDraftVariables; zero or a
        ' negative value leaves sheet scales untouched.
        mnUpdateSheetScales = MyConfig.GetOption("DraftOptions\DraftSheetScaleUpdate")

        msFirstSheetSizePropertyName = Trim(MyConfig.GetOption("DraftOptions\DraftSheetSize"))
        mbSheetSizeEnabled = IIf(msFirstSheetSizePropertyName = "", False, True)

        If gbDraftEnabled Then
            g_Logging.WriteLog("CONF", 0, 0, "::Draft:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "ViewScale : V:<" & msMainViewVarName & "> VP:<" & msMainViewPropertyName & "> PN:<" & msMainViewPropertyLongName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "SheetSize : P:<" & msFirstSheetSizePropertyName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Update Sheet Scale : " & mnUpdateSheetScales.ToString)
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Draft:: OFF")
        End If

    End Sub

    Public Sub SetDraftVariables(ByRef oDoc As Object)
        Dim oVar As variable
        Dim oSheet As Sheet
        Dim oSheetSection As SolidEdgeDraft_VALRETIA.Section
        Dim oSheetSetup As SheetSetup
        Dim nScale As Double
        Dim sViewScale As String

        oSheet = Nothing
        oSheetSetup = Nothing
        oVar = Nothing
        oSheetSection = Nothing

        ' The exit comes before IndentLog, so the log indent and unindent at the end stay paired.
        If Not gbDraftEnabled Then Exit Sub

        g_Logging.IndentLog()
        g_Logging.WriteLog("DFT ", 2, "Berechne Draft: " & oDoc.Name)

        ' Everything below runs only when the active section is the working section; the sheet
        ' size and the published scale both come from the active sheet.
        If oDoc.ActiveSectionType = SolidEdgeConstants_VALRETIA.SheetSectionTypeConstants.igWorkingSection Then

            oSheet = oDoc.ActiveSheet
            oSheetSetup = oSheet.SheetSetup

            If mbSheetSizeEnabled Then
                SetDocCustomProperty(oDoc, msFirstSheetSizePropertyName, GetPapersizeName(oSheetSetup.SheetSizeOption))
            End If

            ReleaseCOM(oSheetSetup)

            ' Returns 0 when no view qualifies, which gives the text "n.a" and a variable value of
            ' 0.
            nScale = GetMainViewScale(oSheet)

            If nScale > 0 Then
                sViewScale = FormatScale(nScale)
            Else
                sViewScale = "n.a"
            End If

            ' Erzeuge Variablen in SE
            If (mbMainViewEnabled) Then

                ' The same type code 58 is passed to SetSplitUnitProperties below, so the variable
                ' and the split property are created with the same unit type.
                oVar = CreateVariable(oDoc, msMainViewVarName, 58, "", "Contoso AdvPropPublisher, published this variable", True)

                ' The value is written only when it differs, so an unchanged scale does not touch
                ' the document.
                If oVar.Value <> nScale Then
                    oVar.Value = nScale
                End If

                ReleaseCOM(oVar)

            End If

            ' Erzeuge Properties in SE
            SetSplitUnitProperties(58, nScale, oDoc, Nothing, msMainViewPropertyName, "", True, 0)

            If msMainViewPropertyLongName <> "" Then
                SetDocCustomProperty(oDoc, msMainViewPropertyLongName, sViewScale)
            End If

            g_Logging.WriteLog("DFT ", 4, "Act. sheet: " & oSheet.Name & "-> Scale: " & sViewScale)

            ' The active sheet is released here because the loop below reuses oSheet as its
            ' iteration variable.
            ReleaseCOM(oSheet)

            If mnUpdateSheetScales > 0 Then

                ' Setze Blattmaßstab der zuvor berechneten Blattansichten
                For Each oSheet In oDoc.Sheets

                    oSheetSection = oSheet.Section

                    ' Only working-section sheets are updated; background sheets are skipped.
                    If oSheetSection.Type = SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection Then

                        nScale = GetMainViewScale(oSheet)

                        If nScale > 0 Then
                            oSheetSetup = oSheet.SheetSetup
                            ' For example, a main view at 0.5 gives
                            ' SetDefaultDrawingViewScale(0.5, 1); a sheet with no qualifying view
                            ' is reset to 1, 1.
                            oSheetSetup.SetDefaultDrawingViewScale(nScale, 1)
                        Else
                            oSheetSetup = oSheet.SheetSetup
                            oSheetSetup.SetDefaultDrawingViewScale(1, 1)
                        End If

                        g_Logging.WriteLog("DFT ", 4, "Set Sheet: " & oSheet.Name & "-> Scale: " & nScale)

                    End If

                    ReleaseCOM(oSheetSetup)
                    ReleaseCOM(oSheetSection)
                    ReleaseCOM(oSheet)

                    ' Clearing the references after each release leaves nothing for the cleanup
                    ' after the loop to release a second time.
                    oSheetSection = Nothing
                    oSheetSetup = Nothing
                    oSheet = Nothing

                Next oSheet

            End If

        End If

ExitSub:
        ReleaseCOM(oSheet)
        ReleaseCOM(oSheetSetup)

        g_Logging.UnindentLog()

    End Sub

    ''' <summary>
    ''' The first drawing view whose DisplayScale is False supplies the scale. The result is 0 when
    ''' the sheet has no views, none of them qualify, or enumeration throws, because the exception
    ''' is swallowed.
    ''' </summary>
    Private Function GetMainViewScale(ByRef oSheet As Sheet) As Double
        Dim nScale As Double
        Dim oDSecView As DrawingView
        Dim oDSecViews As DrawingViews
        Dim oException As Exception

        nScale = 0

        oDSecView = Nothing
        oDSecViews = Nothing

        oDSecViews = oSheet.DrawingViews

        If oDSecViews.Count > 0 Then
            Try
                For Each oDSecView In oDSecViews
                    If oDSecView.DisplayScale = False Then
                        nScale = oDSecView.ScaleFactor
                        Exit For
                    End If
                Next oDSecView
            Catch oException
            End Try
        End If

ExitSub:
        ReleaseCOM(oDSecView)
        ReleaseCOM(oDSecViews)

        GetMainViewScale = nScale
    End Function

    Private Function FormatScale(ByRef ScaleFactor As Double) As String
        Dim sScale As String
        Dim sFactor As String

        ' Scales above 1 become "factor:1" and the rest become "1:inverse", each rounded to two
        ' decimals. For example, 2 gives "2:1", 0.5 gives 1/0.5 = 2 and so "1:2", 0.3 gives 3.33
        ' and so "1:3.33", and 1 gives "1:1". Callers pass only positive values.
        If ScaleFactor > 1 Then
            sFactor = Math.Round(ScaleFactor, 2)
            sScale = sFactor & ":" & "1"
        Else
            sFactor = Math.Round(1 / ScaleFactor, 2)
            sScale = "1" & ":" & sFactor
        End If

        FormatScale = sScale
    End Function

    ''' <summary>
    ''' Each name covers two neighbouring option numbers, for example 28 and 29 both give "A4"; -2
    ''' gives "Custom" and any number not listed gives "?".
    ''' </summary>
    Private Function GetPapersizeName(ByVal SizeNumber As Integer) As String
        Dim sSizeName As String

        ' This should be in the same unit as in the sheet card
        Select Case SizeNumber
            Case -2
                sSizeName = "Custom"
            Case 22, 23
                sSizeName = "Arch. D"
            Case 24, 25
                sSizeName = "Arch. E"
            Case 12, 13
                sSizeName = "A"
            Case 14, 15
                sSizeName = "B"
            Case 16, 17
                sSizeName = "C"
            Case 18, 19
                sSizeName = "D"
            Case 20, 21
                sSizeName = "E"
            Case 8, 9
                sSizeName = "Com-10"
            Case 4, 5
                sSizeName = "Executive"
            Case 0, 1
                sSizeName = "Folio"
            Case 2, 3
                sSizeName = "Legal"
            Case 10, 11
                sSizeName = "Monarch"
            Case 6, 7
                sSizeName = "Statement"
            Case 36, 37
                sSizeName = "A0"
            Case 34, 35
                sSizeName = "A1"
            Case 32, 33
                sSizeName = "A2"
            Case 30, 31
                sSizeName = "A3"
            Case 28, 29
                sSizeName = "A4"
            Case 26, 27
                sSizeName = "A5"
            Case 40, 41
                sSizeName = "B4"
            Case 38, 39
                sSizeName = "B5"
            Case 42, 43
                sSizeName = "C5"
            Case 44, 45
                sSizeName = "DL"
            Case 46, 47
                sSizeName = "Quatro"
            Case Else
                sSizeName = "?"
        End Select

        GetPapersizeName = sSizeName

    End Function
End Module
