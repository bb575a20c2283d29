' Collects a sheet's surface finish symbols into a dictionary keyed by each symbol's Key.
' Non-placeholder symbols are dropped when their sampling length or production method matches any
' exclusion pattern from the global options. The first symbol read for a key is kept, and symbols
' with an empty key are skipped. Read and iteration errors are swallowed, so the result holds
' whatever was collected before them.
Imports System.Text.RegularExpressions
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

Module ModuleSurfSymbols

    Friend Function getSymbols(ByVal oSheet As Sheet, ByVal GOptions As ToolGlobalProperties) As Dictionary(Of String, SurfFinishSymb)

        Dim ThisSymbol As SurfFinishSymb = Nothing
        Dim SurfaceSymbols As SurfaceFinishSymbols
        Dim SurfaceSymbol As SurfaceFinishSymbol
        Dim colSymbols As Dictionary(Of String, SurfFinishSymb)

        colSymbols = New Dictionary(Of String, SurfFinishSymb)

        SurfaceSymbols = oSheet.SurfaceFinishSymbols

        Try
            With SurfaceSymbols
                ' The sheet collection is walked from 1 to Count, and each COM item is released
                ' once its values are copied.
                For Index As Integer = 1 To .Count
                    SurfaceSymbol = .Item(Index)
                    If SurfaceSymbol IsNot Nothing Then
                        Try
                            ThisSymbol = New SurfFinishSymb
                            ThisSymbol.ReadValues(SurfaceSymbol)
                        Catch ex As Exception
                        Finally
                            ReleaseCOM(SurfaceSymbol)
                        End Try

                        ' Symbole mit Platzhaltern müssen immer mit ausgelesen werden
                        If ThisSymbol.IsPlaceholder OrElse (Not ExcludeSymbolByRoughness(ThisSymbol, GOptions.ListSurfaceRoughnessExcludes) And Not ExcludeSymbolByProductionMethod(ThisSymbol, GOptions.ListProductionMethodExcludes)) Then

                            Dim SurfKey As String = ThisSymbol.Key

                            If SurfKey <> "" And Not colSymbols.ContainsKey(SurfKey) Then

                                ' Symbol mit diesem Key ist noch nicht drin
                                ' Symbol hinzufügen
                                colSymbols.Add(SurfKey, ThisSymbol)

                            End If

                        End If
                    End If

                Next
            End With
        Catch ex As Exception
        Finally
            ReleaseCOM(SurfaceSymbols)
        End Try

        Return colSymbols

    End Function

    ''' <summary>
    ''' Prüft ob das Symbol mit einem Ausschlusskriterum übereinstimmt
    ''' </summary>
    Private Function ExcludeSymbolByProductionMethod(ByVal ThisSymbol As SurfFinishSymb, ByVal ExcludeList As List(Of String)) As Boolean

        Dim ThisExclude As String
        Dim MyMatch As Match
        ExcludeSymbolByProductionMethod = False

        For Each ThisExclude In ExcludeList
            ' Each pattern is a regular expression matched anywhere in the production method, so
            ' pattern "ab" also hits "xaby". An empty list excludes nothing.
            MyMatch = Regex.Match(ThisSymbol.ProductionMethod, ThisExclude)
            If MyMatch.Success Then
                ExcludeSymbolByProductionMethod = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Same test as the production method check, but applied to SamplingLength. Example: pattern
    ''' "Rz" excludes a symbol whose sampling length is "Rz10".
    ''' </summary>
    Private Function ExcludeSymbolByRoughness(ByVal ThisSymbol As SurfFinishSymb, ByVal ExcludeList As List(Of String)) As Boolean

        Dim ThisExclude As String
        Dim MyMatch As Match
        ExcludeSymbolByRoughness = False

        For Each ThisExclude In ExcludeList
            MyMatch = Regex.Match(ThisSymbol.SamplingLength, ThisExclude)
            If MyMatch.Success Then
                ExcludeSymbolByRoughness = True
                Exit For
            End If
        Next

    End Function

End Module
