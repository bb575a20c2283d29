' Stand-in for the CAD host's document kinds (no code of the host): a draft, a part, a sheet-metal
' part and an assembly, each only a typed SolidEdgeDocument here; what a tool reads from a kind is
' added beside it as a partial class.
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeDraft_VALRETIA
    Partial Public Class DraftDocument
        Inherits SolidEdgeDocument
        Public Sub New()
            Type = DocumentTypeConstants.igDraftDocument
        End Sub
    End Class
End Namespace

Namespace SolidEdgePart_VALRETIA
    Partial Public Class PartDocument
        Inherits SolidEdgeDocument
        Public Sub New()
            Type = DocumentTypeConstants.igPartDocument
        End Sub
    End Class

    Partial Public Class SheetMetalDocument
        Inherits SolidEdgeDocument
        Public Sub New()
            Type = DocumentTypeConstants.igSheetMetalDocument
        End Sub
    End Class
End Namespace

Namespace SolidEdgeAssembly_VALRETIA
    Partial Public Class AssemblyDocument
        Inherits SolidEdgeDocument
        Public Sub New()
            Type = DocumentTypeConstants.igAssemblyDocument
        End Sub
    End Class
End Namespace
