' Checks that a draft is linked to exactly one model and reads two custom properties from that
' model. getPartInfos validates the link silently through IsModelLinkOK, then passes the linked
' model document to getUngekennzeichneteOberflaechen. Link failures return False with a localized
' text in ErrorMessage. The missing-values case instead shows its own message box and leaves
' ErrorMessage untouched.
Imports VALRETIA.Framework.Geometry
Imports VALRETIA.Framework.Text
Imports VALRETIA.SolidEdge.Basic

Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgeGeometry_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports VALRETIATool.ToolOptions

Imports SolidEdgeConstants_VALRETIA

Module ModulePart


    ''' <summary>
    ''' Zero links or more than one fail. A single link passes unless it is an assembly and
    ''' AllowAssemblies is False. ShowMessages only decides whether the message box appears, since
    ''' ErrorMessage is set on every failure.
    ''' </summary>
    Friend Function IsModelLinkOK(ByVal objDraft As SolidEdgeDraft_VALRETIA.DraftDocument, ByVal ToolNLS As NLS, ByVal ShowMessages As Boolean, ByVal AllowAssemblies As Boolean, ByRef ErrorMessage As String) As Boolean

        Dim ModelLinks As SolidEdgeDraft_VALRETIA.ModelLinks = Nothing
        Dim ModelLink As SolidEdgeDraft_VALRETIA.ModelLink = Nothing 'Interface of a ModelLink

        ModelLinks = objDraft.ModelLinks
        Select Case ModelLinks.Count
            Case 0
                ErrorMessage = ToolNLS.GetNLString("MessageText.No3DLink")
                If ShowMessages Then MsgBox(ErrorMessage)
                Return False
            Case Is > 1
                'Warum? --> Man soll auf die Seite klicken, wo ein 3D-Bezug hergestellt werden soll
                ErrorMessage = ToolNLS.GetNLString("MessageText.TooManyLinks")
                If ShowMessages Then MsgBox(ErrorMessage)
                Return False
        End Select


        ' The Select above has ruled out every count but one, so Item(1) is the only link.
        ModelLink = ModelLinks.Item(1)
        If (ModelLink.ModelType = SolidEdgeDraft_VALRETIA.ModelLinkTypeConstants.igAssemblyModel) Then
            If AllowAssemblies = False Then
                ErrorMessage = ToolNLS.GetNLString("MessageText.NoAsmLink")
                If ShowMessages Then MsgBox(ErrorMessage)
                Return False
            Else
                Return True
            End If
        End If
        Return True

    End Function

    Friend Function getPartInfos(ByVal objDraft As SolidEdgeDraft_VALRETIA.DraftDocument, ByVal ToolNLS As NLS, ByVal AllowAssemblies As Boolean, ByVal NameUngekennzOberflaechen As String, ByVal NamePlaceholderSymbol As String, ByRef UngekennzOberflaechen As String, ByRef PlaceholderSymbols As List(Of String), ByRef ErrorMessage As String) As Boolean

        Dim ModelLink As SolidEdgeDraft_VALRETIA.ModelLink = Nothing
        Dim ModelLinks As SolidEdgeDraft_VALRETIA.ModelLinks = Nothing

        ' Messages are suppressed here, and the caller gets the reason in ErrorMessage.
        If IsModelLinkOK(objDraft, ToolNLS, False, AllowAssemblies, ErrorMessage) Then

            ModelLinks = objDraft.ModelLinks
            ModelLink = ModelLinks.Item(1)

            Return getUngekennzeichneteOberflaechen(ModelLink.ModelDocument, ToolNLS, NameUngekennzOberflaechen, NamePlaceholderSymbol, UngekennzOberflaechen, PlaceholderSymbols, ErrorMessage)

        Else
            Return False
        End If

    End Function


    Private Function getUngekennzeichneteOberflaechen(ByVal objPart As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal MyLang As NLS, ByVal NameUngekennzOberflaechen As String, ByVal NamePlaceholderSymbol As String, ByRef UngekennzOberflaechen As String, ByRef PlaceholderSymbols As List(Of String), ByRef ErrorMessage As String) As Boolean


        ' Both property values are trimmed, so a value of only spaces counts as empty.
        UngekennzOberflaechen = GetDocCustomProperty(objPart, NameUngekennzOberflaechen).Trim()

        ' The list holds exactly one entry, the placeholder property, even when that entry is
        ' empty.
        PlaceholderSymbols = New List(Of String)
        PlaceholderSymbols.Add(GetDocCustomProperty(objPart, NamePlaceholderSymbol).Trim)

        ' One non-empty value is enough. The message box is shown here unconditionally, because
        ' this path has no ShowMessages switch.
        If UngekennzOberflaechen <> "" Or PlaceholderSymbols(0) <> "" Then
            Return True
        Else
            MsgBox(MyLang.GetNLString("MessageText.NoValuesInModel", NameUngekennzOberflaechen, NamePlaceholderSymbol))
            Return False
        End If

    End Function

End Module
