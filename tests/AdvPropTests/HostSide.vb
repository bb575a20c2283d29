Imports System.Xml.Linq
Imports Microsoft.Win32
Imports SE = SolidEdgeFramework_VALRETIA
Imports AdvPropPublish

''' <summary>
''' The host's side of the AdvProp tests: an option file, document files in a temporary folder,
''' the tool initialised behind the licence check, and the answers to its message boxes and
''' dialog (a timer that finds the open window).
''' </summary>
Public MustInherit Class HostSide
    Protected Const REG_PATH As String = "Software\VALRETIA\SE Tools\Version 107\Tools\AdvProp"
    Protected Dir As String
    Protected App As SE.Application
    Protected Tool As AdvPropPublish.VALRETIATool
    ''' <summary>Texts of the message boxes answered, in order.</summary>
    Protected Messages As New List(Of String)
    ''' <summary>Answer to the next message boxes.</summary>
    Protected Answer As DialogResult = DialogResult.No
    ''' <summary>What to do with the property dialog when it is open (Nothing: cancel it).</summary>
    Protected OnDialog As Action(Of PropDialog)
    ''' <summary>How often the property dialog was shown.</summary>
    Protected Dialogs As Integer
    Private InDialog As Boolean
    Private WithEvents Watch As New Timer With {.Interval = 150}

    <SetUp> Public Sub OpenHost()
        Dir = Path.Combine(Path.GetTempPath(), "advprop_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Registry.CurrentUser.DeleteSubKeyTree(REG_PATH, False)
        ' The tool keeps its dialog for the session; each test starts with a new one.
        GetType(PropDialog).Assembly.GetType("AdvPropPublish.SE_AskProperties").GetField("UserDialog", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        App = New SE.Application
        Messages.Clear()
        Dialogs = 0
        Answer = DialogResult.No
        OnDialog = Nothing
        Tool = Nothing
        Watch.Start()
    End Sub

    <TearDown> Public Sub CloseHost()
        Watch.Stop()
        If Tool IsNot Nothing Then Tool.TerminateTool()
        Registry.CurrentUser.DeleteSubKeyTree(REG_PATH, False)
        For Each f As String In Directory.GetFiles(Dir, "*", SearchOption.AllDirectories)
            File.SetAttributes(f, FileAttributes.Normal)
        Next
        Directory.Delete(Dir, True)
        Environment.SetEnvironmentVariable("CADHOST_MATERIALS", Nothing)
        Environment.SetEnvironmentVariable("CADHOST_VERSION", Nothing)
    End Sub

    Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
        For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
            If TypeOf f Is PropDialog Then
                If InDialog Then Continue For
                InDialog = True
                Dialogs += 1
                ' Handled outside the tick, so that the timer can answer message boxes the dialog shows.
                Dim d As PropDialog = CType(f, PropDialog)
                d.BeginInvoke(Sub()
                                  If OnDialog Is Nothing Then d.BtnCancel.PerformClick() Else OnDialog(d)
                                  InDialog = False
                              End Sub)
            ElseIf f.GetType.Name = "MessageBoxForm" Then
                Messages.Add(CStr(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                f.DialogResult = Answer
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the option file (version V102 plus "Section\Entry=Value" lines), points the user
    ''' registry at it and initialises the tool with the stand-in application.
    ''' </summary>
    Protected Function Init(ByVal ParamArray Options() As String) As Boolean
        Dim IniFile As String = Path.Combine(Dir, "AdvPropPublish.ini")
        WriteIni(IniFile, If(Options.Any(Function(o) o.StartsWith("ToolOptions\Version=")), Options, {"ToolOptions\Version=V102"}.Concat(Options).ToArray))
        Registry.CurrentUser.CreateSubKey(REG_PATH).SetValue("OptionsFile", IniFile)
        Tool = New AdvPropPublish.VALRETIATool
        Return Tool.InitializeTool("en-US", App)
    End Function

    Protected Shared Sub WriteIni(ByVal FileName As String, ByVal Options() As String)
        Dim Lines As New List(Of String)
        For Each Section In Options.GroupBy(Function(o) o.Substring(0, o.IndexOf("\"c)))
            Lines.Add("[" & Section.Key & "]")
            Lines.AddRange(Section.Select(Function(o) o.Substring(o.IndexOf("\"c) + 1)))
        Next
        File.WriteAllLines(FileName, Lines)
    End Sub

    ''' <summary>A material table "Metals" (Steel, Aluminium) where the host stand-in reads material tables.</summary>
    Protected Sub WriteMaterialTable()
        Dim MatDir As String = Path.Combine(Dir, "mat")
        Directory.CreateDirectory(MatDir)
        File.WriteAllLines(Path.Combine(MatDir, "Metals.mtl"), {"Steel=7850", "Aluminium=2700"})
        Environment.SetEnvironmentVariable("CADHOST_MATERIALS", MatDir)
    End Sub

    ''' <summary>Writes a document file of the host stand-in and returns its path.</summary>
    Protected Function WriteDoc(ByVal Name As String, ByVal Xml As String) As String
        Dim FileName As String = Path.Combine(Dir, Name)
        File.WriteAllText(FileName, Xml)
        Return FileName
    End Function

    Protected Function Open(ByVal Name As String, ByVal Xml As String) As SE.SolidEdgeDocument
        Return CType(App.Documents.Open(WriteDoc(Name, Xml)), SE.SolidEdgeDocument)
    End Function

    ''' <summary>A part document: one model of that volume (m^3) and area (m^2).</summary>
    Protected Shared Function PartXml(ByVal Volume As String, Optional ByVal Density As String = "7850", Optional ByVal Inner As String = "", Optional ByVal GeoVersion As Integer = 3) As String
        Return "<PartDocument Density=""" & Density & """ GeometricVersion=""" & GeoVersion & """><Models><Model Volume=""" & Volume &
               """ Area=""0.06"" /></Models>" & Inner & "</PartDocument>"
    End Function

    Private Const ASM As String = "<AssemblyDocument><Occurrences><Occurrence Name=""p1.par:1"" OccurrenceFileName=""p1.par"" />" &
                                  "<Occurrence Name=""p2.par:1"" OccurrenceFileName=""p2.par"" /></Occurrences>" &
                                  "<PhysicalProperties IsUpToDate=""false"" /></AssemblyDocument>"

    ''' <summary>Two assembly parts of 7.85 kg and 5.4 kg; Inner2 goes into the second.</summary>
    Protected Function OpenAssembly(Optional ByVal Inner2 As String = "") As SE.SolidEdgeDocument
        WriteDoc("p1.par", PartXml("0.001"))
        WriteDoc("p2.par", PartXml("0.002", "2700", Inner2))
        Return Open("asm.asm", ASM)
    End Function

    ''' <summary>A custom property of the saved file, or Nothing.</summary>
    Protected Function FileProp(ByVal FileName As String, ByVal Name As String, Optional ByVal SetName As String = "Custom") As String
        Dim p = XDocument.Load(Path.Combine(Dir, FileName)).Descendants("Properties").Where(Function(s) CStr(s.@Name) = SetName) _
                .Elements("Property").FirstOrDefault(Function(x) x.@Name = Name)
        Return If(p Is Nothing, Nothing, p.Value)
    End Function

    ''' <summary>The value of a variable of the saved file, or Nothing.</summary>
    Protected Function FileVar(ByVal FileName As String, ByVal Name As String) As String
        Dim v = XDocument.Load(Path.Combine(Dir, FileName)).Descendants("variable").FirstOrDefault(Function(x) x.@Name = Name)
        Return If(v Is Nothing, Nothing, v.@Value)
    End Function

    Protected Shared Function Num(ByVal Text As String) As Double
        Return Double.Parse(Text, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Fills the dialog's text box of a row.</summary>
    Protected Shared Sub SetField(ByVal d As PropDialog, ByVal Row As Integer, ByVal Text As String)
        d.InnerTableLayout.GetControlFromPosition(1, Row).Text = Text
    End Sub
End Class
