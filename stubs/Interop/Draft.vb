' Stand-in for the CAD host's draft API (no code of the host): a draft's sheets with their section
' (working or background), background sheet, sheet setup (size in metres, paper size) and the active
' sheet. Further draft members are added beside it as partial classes in their own files.
Imports System.Xml.Serialization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeDraft_VALRETIA

    Public Enum SheetSectionTypeConstants
        igWorkingSection = 0
        igBackgroundSection = 1
        igDrawingViewSection = 2
    End Enum

    Public Enum PaperSizeConstants
        igIsoA4Tall = 28
        igIsoA4Wide = 29
        igIsoA3Wide = 31
        igIsoA2Wide = 33
        igIsoA1Wide = 35
        igIsoA0Wide = 37
        igIsoA3Tall = 30
        igIsoA2Tall = 32
        igIsoA1Tall = 34
        igIsoA0Tall = 36
        igSheetSizeCustom = -2
    End Enum

    ''' <summary>
    ''' A draft holds all its sheets; the file names the active sheet in the ActiveSheet attribute
    ''' (default: the first working sheet).
    ''' </summary>
    Partial Public Class DraftDocument
        Public Sheets As New Sheets
        <XmlAttribute("ActiveSheet")> Public ActiveSheetName As String = ""

        <XmlIgnore> Public Property ActiveSheet As Sheet
            Get
                For Each s As Sheet In Sheets
                    If s.Name = ActiveSheetName Then Return s
                Next
                For Each s As Sheet In Sheets
                    If s.SectionType = SheetSectionTypeConstants.igWorkingSection Then Return s
                Next
                Return If(Sheets.Count > 0, Sheets.Item(1), Nothing)
            End Get
            Set(value As Sheet)
                ActiveSheetName = value.Name
            End Set
        End Property

        Public ReadOnly Property ActiveSectionType As SheetSectionTypeConstants
            Get
                Return If(ActiveSheet Is Nothing, SheetSectionTypeConstants.igWorkingSection, ActiveSheet.SectionType)
            End Get
        End Property
    End Class

    Public Class Sheets
        Inherits HostCollection(Of Sheet)

        ''' <summary>Adds a sheet of the given section.</summary>
        Public Function AddSheet(ByVal Name As String, Optional ByVal SheetSectionType As SheetSectionTypeConstants = SheetSectionTypeConstants.igWorkingSection) As Sheet
            Return AddItem(New Sheet With {.Name = Name, .SectionType = SheetSectionType})
        End Function
    End Class

    ''' <summary>A sheet; its background is the background-section sheet named in its Background attribute.</summary>
    Partial Public Class Sheet
        Inherits HostObject

        <XmlAttribute> Public Name As String = ""
        <XmlAttribute("Section")> Public SectionType As SheetSectionTypeConstants = SheetSectionTypeConstants.igWorkingSection
        <XmlAttribute("Background")> Public BackgroundName As String = ""
        <XmlAttribute> Public BackgroundVisible As Boolean
        Public SheetSetup As New SheetSetup

        Public ReadOnly Property Section As Section
            Get
                Return New Section With {.Type = SectionType, .Draft = TryCast(Document, DraftDocument)}
            End Get
        End Property

        ''' <summary>The background sheet, or Nothing when none is named or found.</summary>
        Public ReadOnly Property Background As Sheet
            Get
                Dim draft As DraftDocument = TryCast(Document, DraftDocument)
                If draft Is Nothing OrElse BackgroundName = "" Then Return Nothing
                For Each s As Sheet In draft.Sheets
                    If s.Name = BackgroundName Then Return s
                Next
                Return Nothing
            End Get
        End Property

        Public Sub Activate()
            Dim draft As DraftDocument = TryCast(Document, DraftDocument)
            If draft IsNot Nothing Then draft.ActiveSheet = Me
        End Sub
    End Class

    ''' <summary>Size of a sheet in metres and its paper size.</summary>
    Public Class SheetSetup
        Inherits HostObject

        <XmlAttribute> Public SheetWidth As Double = 0.42
        <XmlAttribute> Public SheetHeight As Double = 0.297
        <XmlAttribute> Public SheetSizeOption As PaperSizeConstants = PaperSizeConstants.igIsoA3Wide
    End Class

    ''' <summary>A section of a draft: its type and the sheets in it (not stored; made from the sheets).</summary>
    Public Class Section
        Public Property Type As SheetSectionTypeConstants
        Friend Property Draft As DraftDocument

        Public ReadOnly Property Sheets As List(Of Sheet)
            Get
                Dim list As New List(Of Sheet)
                If Draft IsNot Nothing Then
                    For Each s As Sheet In Draft.Sheets
                        If s.SectionType = Type Then list.Add(s)
                    Next
                End If
                Return list
            End Get
        End Property
    End Class

End Namespace

Namespace SolidEdgeConstants_VALRETIA
    Public Enum SheetSectionTypeConstants
        igWorkingSection = 0
        igBackgroundSection = 1
        igDrawingViewSection = 2
    End Enum
End Namespace
