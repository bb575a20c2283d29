''' <summary>
''' Collects dimension tolerance infos in a list sorted by a text key, so that equal entries appear
''' only once. Add builds the key from the value times 1000, zero-padded to ten digits, so that text
''' order follows numeric order for non-negative values. For example, 0.025 gives "0000000025.0000".
''' The tolerance strings or the class are then appended. When the key is a duplicate, the caller's
''' reference is set to Nothing.
''' </summary>
Friend Class DimTolList
	'Sorted list of dimensions with tolerances in selected Views
	Friend TolList As System.Collections.Generic.SortedList(Of String, VALRETIA.SolidEdge.Basic.SEDimTolInfo)
	Friend Sub New()
		TolList = New System.Collections.Generic.SortedList(Of String, VALRETIA.SolidEdge.Basic.SEDimTolInfo)
	End Sub
	'Add new Dimension with Tolerancec
	'TolType and Dimension Value
	Friend Sub Add(ByRef TolInfo As VALRETIA.SolidEdge.Basic.SEDimTolInfo)
		If TolInfo Is Nothing Then Exit Sub
		With TolInfo
			Dim sValue As Single
			Dim ssKey As String
			ssKey = ""
			sValue = CSng(TolInfo.Value * 1000)
			If TolInfo.HasTolerance Then
				ssKey = Format(sValue, "0000000000.0000") & ":" & TolInfo.UpperTolString & ":" & TolInfo.LowerTolString
			ElseIf TolInfo.HasClass Then
				ssKey = Format(sValue, "0000000000.0000") & TolInfo.Class
			End If
			If Not TolList.ContainsKey(ssKey) Then
				TolList.Add(ssKey, TolInfo)
			Else
				TolInfo = Nothing
			End If
		End With
	End Sub
End Class
