Imports System.IO

''' <summary>
''' What the tests share: a host application, the tool initialised behind the licence check with a
''' preferences folder, drafts and models written as stand-in document files, and message boxes
''' answered while an action runs.
''' </summary>
Friend Module Kit

    Friend Const DRAFT_ENV As String = "{08244193-B78D-11D2-9216-00C04F79BE98}"

    ''' <summary>A fresh empty folder under the system's temporary folder.</summary>
    Friend Function NewDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "SymColTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' A preferences folder holding the part's SymCol.xml with the given elements changed
    ''' ("Name=Value"; a list value is given as its items split by "|").
    ''' </summary>
    Friend Function Prefs(ParamArray Changes() As String) As String
        Dim d As String = NewDir()
        Dim xml As String = File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "Preferences", "SymCol.xml"))
        For Each c As String In Changes
            Dim name As String = c.Substring(0, c.IndexOf("="c))
            Dim value As String = c.Substring(c.IndexOf("="c) + 1)
            If name.StartsWith("List") Then value = String.Join("", value.Split("|"c).Select(Function(v) "<string>" & v & "</string>"))
            xml = System.Text.RegularExpressions.Regex.Replace(xml, "<" & name & ">[\s\S]*?</" & name & ">", "<" & name & ">" & value & "</" & name & ">")
        Next
        File.WriteAllText(Path.Combine(d, "SymCol.xml"), xml)
        Return d
    End Function

    ''' <summary>Initialises the tool as the add-in would with a licence; its options become SymColTool.ToolOptions.</summary>
    Friend Function InitTool(ByVal App As Application, ParamArray Changes() As String) As SymColTool
        Dim tool As New SymColTool
        Assert.IsTrue(tool.InitializeToolEx("en-US", App, Prefs(Changes)))
        Return tool
    End Function

    ''' <summary>A surface finish symbol element of a draft file: type name without its prefix, then attributes.</summary>
    Friend Function Sym(ByVal SymType As String, Optional ByVal Attributes As String = "") As String
        Dim prefix As String = If(SymType.StartsWith("ig"), "", "DimSurfTextureSymType")
        Return "<SurfaceFinishSymbol x=""0.05"" y=""0.05"" SurfaceFinishSymbol=""" & prefix & SymType & """ " & Attributes & " />"
    End Function

    ''' <summary>Writes a draft file with one working sheet holding the symbols (and links) and opens it.</summary>
    Friend Function OpenDraft(ByVal App As Application, ByVal Symbols As String, Optional ByVal Links As String = "",
                              Optional ByVal Paper As String = "igIsoA3Wide", Optional ByVal Folder As String = Nothing) As DraftDocument
        Dim fileName As String = Path.Combine(If(Folder, NewDir()), "drawing.dft.xml")
        File.WriteAllText(fileName, "<DraftDocument Type=""igDraftDocument""><Sheets><Sheet Name=""Sheet1"">" &
                          "<SheetSetup SheetSizeOption=""" & Paper & """ /><SurfaceFinishSymbols>" & Symbols & "</SurfaceFinishSymbols>" &
                          "</Sheet></Sheets><ModelLinks>" & Links & "</ModelLinks></DraftDocument>")
        Return CType(App.Documents.Open(fileName), DraftDocument)
    End Function

    ''' <summary>Writes a 3D document file of the given type with custom properties ("Name=Value").</summary>
    Friend Sub WriteModel(ByVal FileName As String, ByVal DocType As String, ParamArray Custom() As String)
        File.WriteAllText(FileName, "<" & DocType & "><Properties><Properties Name=""Custom"">" &
                          String.Join("", Custom.Select(Function(c) "<Property Name=""" & c.Split("="c)(0) & """>" & c.Substring(c.IndexOf("="c) + 1) & "</Property>")) &
                          "</Properties></Properties></" & DocType & ">")
    End Sub

    ''' <summary>
    ''' A command list made without its constructor (which builds the WPF dialog), holding the host,
    ''' texts and options as SymColTool.StartCommand hands them over.
    ''' </summary>
    Friend Function NewCommands(ByVal App As Application) As ClsToolCommands
        Dim cmds As ClsToolCommands = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ClsToolCommands)), ClsToolCommands)
        cmds.SEApplication = App
        cmds.NLS = SymColTool.ToolNls
        cmds.Options = SymColTool.ToolOptions
        Return cmds
    End Function

    ''' <summary>The summary note's group on the active sheet (Nothing when none).</summary>
    Friend Function Note(ByVal Draft As DraftDocument) As Group
        Return Draft.ActiveSheet.Groups.List.Find(Function(g) g.UserDefinedName = SymColTool.ToolOptions.GlobalConfig.GroupName)
    End Function

    Friend Function Texts(ByVal G As Group) As String
        Return String.Join(" ", G.TextBoxes.List.Select(Function(t) t.Text))
    End Function

    ''' <summary>Runs Action and closes every modal window it opens; returns their captions.</summary>
    Friend Function AnswerBoxes(ByVal Action As Action) As List(Of String)
        Dim captions As New List(Of String)
        Using t As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
                                       If f.Modal Then
                                           captions.Add(f.Text)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
            t.Start()
            Action()
        End Using
        Return captions
    End Function

End Module

''' <summary>Removes what the tests leave behind: their temporary folders and a user options file they made.</summary>
<SetUpFixture>
Public Class Cleanup
    Private _UserFile As String
    Private _UserFileExisted As Boolean

    <OneTimeSetUp>
    Public Sub Before()
        _UserFile = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "VALRETIA", "VALRETIA_Tools", "SymCol.xml")
        _UserFileExisted = File.Exists(_UserFile)
    End Sub

    <OneTimeTearDown>
    Public Sub After()
        If Not _UserFileExisted AndAlso File.Exists(_UserFile) Then File.Delete(_UserFile)
        If Directory.Exists(Path.Combine(Path.GetTempPath(), "SymColTests")) Then Directory.Delete(Path.Combine(Path.GetTempPath(), "SymColTests"), True)
    End Sub
End Class
