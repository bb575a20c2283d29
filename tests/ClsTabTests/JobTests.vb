Imports System.IO

''' <summary>The four jobs of the tool, run behind the licence check through the tool's own classes.</summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class JobTests
    Inherits ToolRun

    ''' <summary>
    ''' Checks the tool's identity, its two commands and the environments that offer them.
    ''' </summary>
    <Test> Public Sub InfoInitAndDraftEnvironment()
        Dim Info As New VALRETIAToolInfo
        Info.SetLanguage("en-US")
        Assert.That({Info.GetToolShortName, Info.GetToolName, CStr(Info.GetToolIndex)}, [Is].EqualTo({"ClsTab", "Tolerance table", "4"}))

        Assert.That(InitTool(), [Is].True)
        Assert.That(Tool.GetCommandCount, [Is].EqualTo(2))
        Assert.That({Tool.GetCommandText(0), Tool.GetCommandText(1)}, [Is].EqualTo({"Refresh tolerance table", "Table properties"}))
        ' One environment id lists both command indexes and another gets Nothing, so the commands
        ' are offered only in the first.
        Assert.That(Tool.GetEnvironmentCommands("{08244193-B78D-11D2-9216-00C04F79BE98}"), [Is].EqualTo({0, 1}))
        Assert.That(Tool.GetEnvironmentCommands("{26618396-09D6-11d1-BA07-080036230602}"), [Is].Null)
    End Sub

    <Test> Public Sub RefreshDrawsTableOnLayerAndSavedFileShowsIt()
        ' The command runs on the draft before the cell texts are collected.
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        RunCommand(Doc, 0)

        Dim Cells As List(Of String) = Texts(Sheet(Doc))
        ' A 25 H7 fit shows deviations +0.021 and 0 and limits 25.021 and 25.000. The second
        ' entry's +0.100 and -0.200 on 40 give 40.100 and 39.800, and no cell starts with 60.00.
        Assert.That(Cells, Has.Member("25.00 H7").And.Member("+0.021" & vbLf & "0").And.Member("25.021" & vbLf & "25.000"))
        Assert.That(Cells, Has.Member("+0.100" & vbLf & "-0.200").And.Member("40.100" & vbLf & "39.800"))
        Assert.That(Cells.Exists(Function(t) t.StartsWith("60.00")), [Is].False)
        Assert.That(Sheet(Doc).Layers.List.Exists(Function(l) l.Name = TableLayer))
        ' The copy of the table on sheet A3 is removed once the working sheet has the table.
        Assert.That(Table(Sheet(Doc, "A3")), [Is].Empty, "background copy removed")
        Assert.That(TolTableProperties.HasPasTabAttributes(Sheet(Doc)))

        ' The saved file must carry both the layer and the limit text.
        Doc.Save()
        Dim Saved As String = File.ReadAllText(Doc.FullName)
        Assert.That(Saved, Does.Contain("Layer=""Passmaß""").And.Contain("25.021" & vbLf & "25.000"))
    End Sub

    <Test> Public Sub PropertiesDialogSavesAttributeAndRedraws()
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        RunCommand(Doc, 1)

        ' The command keeps its dialog open. Setting the form to UpperLower and pressing OK ends
        ' the command, saves the attribute and redraws with separate limit texts.
        Dim Dialog As frmMain = CType(LanreBex.VALRETIATool.MyCommands.CurrentCommand.Dialog, frmMain)
        Assert.That(Dialog.Visible)
        CType(Dialog.PropGrid.SelectedObject, TolTableProperties).TabellenForm = TolTableProperties.TableForm.UpperLower
        Dialog.BtnOK.PerformClick()

        Assert.That(LanreBex.VALRETIATool.MyCommands.CurrentCommand, [Is].Null)
        Assert.That(TolTableProperties.ReadPasTabAttributes(Sheet(Doc)).TabellenForm, [Is].EqualTo(TolTableProperties.TableForm.UpperLower))
        Assert.That(Texts(Sheet(Doc)), Has.Member("25.021").And.Member("25.000").And.No.Member("+0.021" & vbLf & "0"))
    End Sub

    <Test> Public Sub ActiveOnlyInDraftWorkingSection()
        Dim Doc As DraftDocument = OpenDraft()
        InitTool()
        ' The first command is enabled (1) on the working sheet and disabled (0) once sheet A3 is
        ' active, and the second command is disabled in a part.
        Assert.That(Tool.GetUpdatedUICommand(0), [Is].EqualTo(1))
        Sheet(Doc, "A3").Activate()
        Assert.That(Tool.GetUpdatedUICommand(0), [Is].EqualTo(0))
        App.Documents.Add("SolidEdge.PartDocument")
        Assert.That(Tool.GetUpdatedUICommand(1), [Is].EqualTo(0))
    End Sub
End Class
