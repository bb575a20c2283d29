' Highlights up to two selected objects in the active Solid Edge document and classifies graphic
' objects picked by the user. The highlight state lives in module fields: two highlight sets and
' two element fields filled by callers. InitSEEnvironment reads the colours and InitHighlight
' obtains the sets. AddHighlight, the UpdateHighlight routines and HideHighlight change what the
' sets show, and DeleteHighlight removes the sets and resets the fields. The selection helpers
' test an object's COM type with GetSEObjectCOMType and return True only on a match, releasing
' temporary COM objects through ReleaseCOM.
Option Strict Off
Option Explicit On

Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeGeometry_VALRETIA

Module SE_Tool_Functions
    ''' <summary>
    ''' Filled by callers; UpdateHighlight1 shows each of these elements in its own highlight set.
    ''' </summary>
    Friend oFirstElement As Object
    Friend oSecondElement As Object
        ''' <summary>
        ''' Applied only when InitHighlight sets up the highlight sets, so InitSEEnvironment must
        ''' run before InitHighlight for the colours to take effect.
        ''' </summary>
        Friend HighlightColor1 As Integer
    Friend HighlightColor2 As Integer

    Dim oHighlight1 As SolidEdgeFramework_VALRETIA.HighlightSet
    Dim oHighlight2 As SolidEdgeFramework_VALRETIA.HighlightSet

    Friend Sub InitSEEnvironment(ByRef oAppl As SolidEdgeFramework_VALRETIA.Application)
        ReleaseObjects(False)

        ' GetGlobalParameter writes the application's highlight colour into HighlightColor1
        ' through its output argument.
        oAppl.GetGlobalParameter(SolidEdgeFramework_VALRETIA.ApplicationGlobalConstants.seApplicationGlobalHighlightColor, HighlightColor1)

        HighlightColor2 = 255
    End Sub

    Friend Sub RestoreSEEnvironment(ByRef oAppl As SolidEdgeFramework_VALRETIA.Application)
    End Sub

    Friend Sub ReleaseObjects(ByVal KeepFirst As Boolean)
    End Sub

    Public Sub InitHighlight(ByRef oAppl As SolidEdgeFramework_VALRETIA.Application)
        Dim oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = Nothing
        Dim oHighlights As SolidEdgeFramework_VALRETIA.HighlightSets = Nothing

        ' On first use, the first two sets of the active document are reused and emptied, and
        ' those missing are created. A call while the sets are held deletes them in the
        ' document. The fields keep their values; only DeleteHighlight resets them.
        If oHighlight1 Is Nothing Then
            Try
                oDoc = oAppl.ActiveDocument
                oHighlights = oDoc.HighlightSets

                If oHighlights.Count = 0 Then
                    oHighlight1 = oHighlights.Add
                    oHighlight2 = oHighlights.Add
                Else
                    oHighlight1 = oHighlights.Item(1)
                    ' When the document has only one set, that set is reused and a second one is
                    ' added, so both fields refer to a set after this branch.
                    oHighlight2 = If(oHighlights.Count > 1, oHighlights.Item(2), oHighlights.Add)
                    oHighlight1.RemoveAll()
                    oHighlight2.RemoveAll()
                End If

                oHighlight1.Color = HighlightColor1
                oHighlight2.Color = HighlightColor2
            Catch ex As Exception
            Finally
                ' The document and collection references are released whether or not the block
                ' succeeds; the set fields themselves are kept.
                ReleaseCOM(oHighlights)
                ReleaseCOM(oDoc)
            End Try
        Else
            Try
                oHighlight1.Delete()
                oHighlight2.Delete()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A non-Nothing object is added to the first set and redrawn, while Nothing clears that set;
    ''' errors, such as sets not yet obtained, are swallowed.
    ''' </summary>
    Public Sub AddHighlight(ByRef oAppl As SolidEdgeFramework_VALRETIA.Application, ByRef oObject As Object)
        If Not oObject Is Nothing Then
            Try
                oHighlight1.AddItem(oObject)
                oHighlight1.Draw()
            Catch ex As Exception
            End Try
        Else
            Try
                If oHighlight1.Count > 0 Then
                    oHighlight1.RemoveAll()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds both sets from the element fields, so an element that has been set to Nothing
    ''' disappears on the next call.
    ''' </summary>
    Public Sub UpdateHighlight1()
        Try
            oHighlight1.RemoveAll()
            oHighlight2.RemoveAll()
            If Not oFirstElement Is Nothing Then
                oHighlight1.AddItem(oFirstElement)
            End If
            If Not oSecondElement Is Nothing Then
                oHighlight2.AddItem(oSecondElement)
            End If

            oHighlight1.Draw()
            oHighlight2.Draw()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows only the first element; the second set is still emptied and redrawn so that any
    ''' earlier second highlight vanishes.
    ''' </summary>
    Public Sub UpdateHighlight2()
        Try
            oHighlight1.RemoveAll()
            oHighlight2.RemoveAll()

            If Not oFirstElement Is Nothing Then
                oHighlight1.AddItem(oFirstElement)
            End If

            oHighlight1.Draw()

            oHighlight2.Draw()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub UpdateHighlight3()
        UpdateHighlight1()
    End Sub

    ''' <summary>
    ''' Empties the sets but keeps them, so AddHighlight and the update routines still work
    ''' afterwards, unlike after DeleteHighlight.
    ''' </summary>
    Public Sub HideHighlight()
        If Not oHighlight1 Is Nothing Then
            Try
                oHighlight1.RemoveAll()
                oHighlight1.Draw()
            Catch ex As Exception
            End Try
        End If
        If Not oHighlight2 Is Nothing Then
            Try
                oHighlight2.RemoveAll()
                oHighlight2.Draw()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' After this the fields are Nothing, so the next InitHighlight takes its first-use path and
    ''' acquires sets again.
    ''' </summary>
    Public Sub DeleteHighlight()
        If Not oHighlight1 Is Nothing Then
            Try
                oHighlight1.Delete()
            Catch ex As Exception
            End Try

        End If

        ReleaseCOM(oHighlight1)
        oHighlight1 = Nothing

        If Not oHighlight2 Is Nothing Then
            Try
                oHighlight2.Delete()
            Catch ex As Exception
            End Try
        End If

        ReleaseCOM(oHighlight2)
        oHighlight2 = Nothing
    End Sub

    ''' <summary>
    ''' Only a 2D occurrence gives True and is returned unchanged; a reference sets SelectedPart to
    ''' Nothing, and any other type leaves SelectedPart as it was.
    ''' </summary>
    Public Function GetSelectedPartOcc(ByRef GraphicDispatch As Object, ByRef SelectedPart As Object) As Boolean
        Dim SelCOMObjType As SolidEdgeConstants_VALRETIA.ObjectType
        SelCOMObjType = GetSEObjectCOMType(GraphicDispatch)
        GetSelectedPartOcc = False

        If SelCOMObjType = SolidEdgeConstants_VALRETIA.ObjectType.igOcc2dObject Then
            SelectedPart = GraphicDispatch
            GetSelectedPartOcc = True
        ElseIf SelCOMObjType = SolidEdgeConstants_VALRETIA.ObjectType.igReference2dObject Then
            SelectedPart = Nothing
        End If
    End Function

    ''' <summary>
    ''' For a reference, GetOccurrencesInPath supplies the occurrence that is handed to the caller
    ''' unreleased, while the path entries are released in Finally.
    ''' </summary>
    Public Function GetSelectedTopOcc(ByRef GraphicDispatch As Object, ByRef SelectedOcc As Object) As Boolean
        Dim oRef As SolidEdgeFramework_VALRETIA.Reference = Nothing
        Dim oTmp As Object = Nothing
        Dim oSel As Object = Nothing
        Dim ObjType As SolidEdgeConstants_VALRETIA.ObjectType

        GetSelectedTopOcc = False
        ObjType = GetSEObjectCOMType(GraphicDispatch)

        Dim Path As Array
        Dim Level As Integer
        Dim Num As Integer

        ' Starts empty so that the Finally loop runs zero times if the call throws before Path is
        ' filled.
        Path = Array.CreateInstance(GetType(Object), 0)

        If ObjType = SolidEdgeConstants_VALRETIA.ObjectType.igOcc2dObject Then
            SelectedOcc = GraphicDispatch
            GetSelectedTopOcc = True
        ElseIf ObjType = SolidEdgeConstants_VALRETIA.ObjectType.igReference2dObject Then
            Try
                oRef = GraphicDispatch
                oTmp = oRef.object

                oRef.GetOccurrencesInPath(oSel, Level, Num, Path)
                SelectedOcc = oSel
                GetSelectedTopOcc = True
            Catch ex As Exception
            Finally
                ReleaseCOM(oRef)
                ReleaseCOM(oTmp)
                Dim i As Integer
                For i = 0 To Path.Length - 1
                    ReleaseCOM(Path(i))
                Next
            End Try
        End If
    End Function


    ''' <summary>
    ''' Releases and clears whatever SelectedCS held before checking anything; only references are
    ''' inspected, comparing the parent's name with ParentName.
    ''' </summary>
    Public Function GetCoodSysSelected(ByRef GraphicDispatch As Object, ByRef SelectedCS As SolidEdgePart_VALRETIA.CoordinateSystem, ByVal ParentName As String) As Boolean
        Dim SelObject As Object = Nothing
        Dim ParentObj As Object = Nothing

        ReleaseCOM(SelectedCS)
        SelectedCS = Nothing

        GetCoodSysSelected = False

        If GetSEObjectCOMType(GraphicDispatch) = SolidEdgeConstants_VALRETIA.ObjectType.igReference2dObject Then
            Try
                ParentObj = GraphicDispatch.Parent
                SelObject = GraphicDispatch.object

                If GetSEObjectCOMType(SelObject) = SolidEdgeConstants_VALRETIA.ObjectType.igCoordinateSystem And _
                ParentName = ParentObj.name Then
                End If
            Catch ex As Exception
            End Try
        End If

        ReleaseCOM(SelObject)
        ReleaseCOM(ParentObj)
      
    End Function


    ''' <summary>
    ''' Assigning a non-edge to SelEdge throws and is caught, which leaves the result False; only
    ''' ellipse-type geometry is accepted, and only EdgeGeometry is released because the edge may be
    ''' returned.
    ''' </summary>
    Public Function GetSelectedCircleEdge(ByRef GraphicDispatch As Object, ByRef SelectedEdge As SolidEdgeGeometry_VALRETIA.Edge, ByRef EdgeType As SolidEdgeGeometry_VALRETIA.GNTTypePropertyConstants) As Boolean
        Dim SelEdge As SolidEdgeGeometry_VALRETIA.Edge = Nothing
        Dim GeoType As SolidEdgeGeometry_VALRETIA.GNTTypePropertyConstants
        Dim EdgeGeometry As Object = Nothing

        GetSelectedCircleEdge = False
        SelectedEdge = Nothing
        EdgeType = 0

        Try
            SelEdge = GraphicDispatch
            EdgeGeometry = SelEdge.Geometry

            GeoType = GetSEObjectCOMType(EdgeGeometry)

            Select Case GeoType
                Case SolidEdgeConstants_VALRETIA.GNTTypePropertyConstants.seGNTEllipseTypeProperty
                    EdgeType = GeoType
                    SelectedEdge = SelEdge
                    GetSelectedCircleEdge = True
            End Select

        Catch ex As Exception
        Finally
            ReleaseCOM(EdgeGeometry)
        End Try
    End Function

End Module
