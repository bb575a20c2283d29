''' <summary>
''' Switches a drafting sheet's active layer to a named layer and later switches it back.
''' SwitchToLayer records the active layer's name, then finds the target through the
''' case-insensitive GetLayerByName or adds it, activates it and sets whether it can be located.
''' RestoreOldLayer relies on the two names that call recorded, so it must run on the same instance
''' after SwitchToLayer. COM references fetched for local use are passed to ToolBase.ReleaseCOM once
''' they are done with.
''' </summary>
Public Class SELayer
    Private _OriginalLayerName As String
    Private _TargetLayerName As String

    Public Sub New()

    End Sub
    Public ReadOnly Property LayerName() As String
        Get
            Return _TargetLayerName
        End Get
    End Property
    Public ReadOnly Property OriginalLayerName() As String
        Get
            Return _OriginalLayerName
        End Get
    End Property

    Public Sub SwitchToLayer(ByRef CurrentSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal Name As String, ByVal MakeLocateble As Boolean)

        Dim LayersCollection As SolidEdgeFramework_VALRETIA.Layers = Nothing
        Dim OldLayerObj As SolidEdgeFramework_VALRETIA.Layer
        Dim NewLayerObj As SolidEdgeFramework_VALRETIA.Layer = Nothing
        OldLayerObj = Nothing
        ' Cleared first so that a failed activation or add leaves LayerName empty, which later
        ' makes RestoreOldLayer do nothing at all.
        _TargetLayerName = ""

        Try
            LayersCollection = CurrentSheet.Layers
            OldLayerObj = LayersCollection.ActiveLayer
            _OriginalLayerName = OldLayerObj.Name
        Catch ex As Exception
            ' An unreadable active layer leaves the original name empty, so the restore step has
            ' no real name to look up.
            _OriginalLayerName = ""
        Finally
            ToolBase.ReleaseCOM(OldLayerObj)
        End Try

        ' Matching ignores case, so a request for "dims" reuses an existing "DIMS" layer; a new
        ' layer is added only when no name matches.
        NewLayerObj = GetLayerByName(CurrentSheet, Name)
        If Not NewLayerObj Is Nothing Then
            Try
                NewLayerObj.Activate()
                _TargetLayerName = Name
            Catch ex As Exception
                _TargetLayerName = ""
            End Try

        Else
            Try

                NewLayerObj = LayersCollection.Add(Name)
                NewLayerObj.Activate()
                _TargetLayerName = Name
            Catch ex As Exception
                _TargetLayerName = ""
            End Try

        End If
        ' A layer that could not be added is Nothing and is left alone.
        If Not NewLayerObj Is Nothing Then NewLayerObj.Locatable = MakeLocateble
        LayersCollection.Application.DoIdle()

        ToolBase.ReleaseCOM(NewLayerObj)
        ToolBase.ReleaseCOM(LayersCollection)

    End Sub

    Public Sub RestoreOldLayer(ByRef CurrentSheet As SolidEdgeDraft_VALRETIA.Sheet)
        Dim CurrentActiveLayer As String
        Dim LayerObj As SolidEdgeFramework_VALRETIA.Layer
        Dim LayersCollection As SolidEdgeFramework_VALRETIA.Layers = Nothing
        LayerObj = Nothing
        CurrentActiveLayer = ""
        ' The empty string here means SwitchToLayer never got a target layer active, and nothing
        ' is touched.
        If _TargetLayerName <> "" Then

            Try
                LayersCollection = CurrentSheet.Layers
                LayerObj = LayersCollection.ActiveLayer

                ' If this read fails, CurrentActiveLayer stays empty, so the target check below
                ' fails and the original layer is looked up.
                CurrentActiveLayer = LayerObj.Name
            Catch ex As Exception
            End Try


            ' The target layer is hidden, re-shown and made non-locatable only while it is still
            ' the active layer; otherwise its reference is just released.
            If _TargetLayerName = CurrentActiveLayer Then
                Try
                    LayerObj.Show = False
                    LayerObj.Show = True
                    LayerObj.Locatable = False
                Catch ex As Exception
                Finally
                    ToolBase.ReleaseCOM(LayerObj)
                End Try
            Else
                ToolBase.ReleaseCOM(LayerObj)
            End If

            ' The original layer is reactivated and shown only when it is not already active.
            ' Errors are swallowed, including the case where no layer of that name is found.
            If _OriginalLayerName <> CurrentActiveLayer Then
                LayerObj = GetLayerByName(CurrentSheet, _OriginalLayerName)
                Try

                    LayerObj.Activate()
                    LayerObj.Show = True
                Catch ex As Exception
                Finally
                    ToolBase.ReleaseCOM(LayerObj)
                End Try
            End If

            LayersCollection.Application.DoIdle()
            ToolBase.ReleaseCOM(LayersCollection)

        End If
    End Sub


    Public Function GetActiveLayer(ByRef CurrentSheet As SolidEdgeDraft_VALRETIA.Sheet) As SolidEdgeFramework_VALRETIA.Layer

        Dim LayersCollection As SolidEdgeFramework_VALRETIA.Layers = Nothing

        Try
            LayersCollection = CurrentSheet.Layers
            ' The returned layer is not released here, so the caller owns it and must release it.
            GetActiveLayer = LayersCollection.ActiveLayer
        Catch ex As Exception
            GetActiveLayer = Nothing
        Finally
            ToolBase.ReleaseCOM(LayersCollection)
        End Try

    End Function

    Public Function GetLayerByName(ByRef CurrentSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal Name As String) As SolidEdgeFramework_VALRETIA.Layer

        Dim LayersCollection As SolidEdgeFramework_VALRETIA.Layers = Nothing
        Dim LayerObj As SolidEdgeFramework_VALRETIA.Layer
        LayerObj = Nothing
        ' Stays Nothing when no name matches or when reading the collection fails.
        GetLayerByName = Nothing
        Dim lName As String 'Name in Lower case 
        Dim LayCount As Integer
        Try
            LayersCollection = CurrentSheet.Layers
            If LayersCollection.Count > 0 Then
                lName = LCase(Name)
                ' Items are indexed from 1. The first case-insensitive match wins. The matching
                ' item is fetched a second time as the return value, so the loop's own reference
                ' can still be released.
                For LayCount = 1 To LayersCollection.Count
                    LayerObj = LayersCollection.Item(LayCount)
                    If LCase(LayerObj.Name) = lName Then
                        GetLayerByName = LayersCollection.Item(LayCount)
                        ToolBase.ReleaseCOM(LayerObj)
                        Exit For
                    End If
                    ToolBase.ReleaseCOM(LayerObj)
                Next LayCount
            End If
        Catch ex As Exception

        End Try
        ToolBase.ReleaseCOM(LayersCollection)
    End Function

End Class
