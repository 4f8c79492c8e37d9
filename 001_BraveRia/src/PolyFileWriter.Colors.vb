' Declares event delegate types, an import-selection enum and the vertex-coloring step.
' ApplyColors pairs each IBFData entry with the OtherData dictionary at the same index, turns its
' "Color" string into a Color through ParseColor, and rebuilds every vertex that the entry's
' shapes reference with that color. Where entries share a vertex index, the later entry's color
' wins. The _overrideColors map is applied last, per vertex index, so it takes precedence over the
' per-entry colors.
Imports OpenTK
Imports Ogtk3D
Imports System.Drawing

Namespace BraveRia
Partial Public Class PolyFileWriter

	Public Delegate Sub DataAvailableEventHandler(sender As Object, e As EventArgs)
	Public Delegate Sub LoadFailedEventHandler(sender As Object, e As Exception)

	''' <summary>Declares which data to import</summary>
	Public Enum ImportData
		''' <summary>Import All Data</summary>
		All = 0
		''' <summary>Import only Geometry and Color (No GeoNames or OtherData)</summary>
		GeometryAndColor = 1
		''' <summary>Import Only Geometry</summary>
		Geometry = 2
	End Enum

	Private Sub ApplyColors(ByRef tmpVerts As Dictionary(Of Integer, Vertex), BFS As List(Of IBFData), OtherData() As Dictionary(Of String, String))
		' Any null or empty input returns at once, leaving tmpVerts unchanged; override colors are
		' then not applied either.
		If tmpVerts Is Nothing OrElse tmpVerts.Count < 1 OrElse BFS Is Nothing OrElse BFS.Count < 1 OrElse OtherData Is Nothing OrElse OtherData.Length < 1 Then Exit Sub
		' Only indexes present in both lists are processed; for example, 5 BFS entries and 3
		' dictionaries color entries 0 to 2 only.
		For i As Integer = 0 To Math.Min(BFS.Count, OtherData.Length) - 1
			Dim coloStr As String = ""
			' An entry with no "Color" key keeps its existing vertex colors.
			If OtherData(i).TryGetValue("Color", coloStr) = False Then Continue For
			Dim Col As Color = ParseColor(coloStr)
			For j As Integer = 0 To BFS(i).Circles.Count - 1
				For Each a As Integer In BFS(i).Circles(j).GeneratedIndexes
					' Each vertex is rebuilt from the old one plus the new color and written back
					' under the same key; reading an index absent from tmpVerts throws
					' KeyNotFoundException.
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Cylinders.Count - 1
				For Each a As Integer In BFS(i).Cylinders(j).GeneratedIndexes
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Hexagonals.Count - 1
				For Each a As Integer In BFS(i).Hexagonals(j)
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Nurbs.Count - 1
				For Each a As Integer In BFS(i).Nurbs(j).CurvePoints
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Polys.Count - 1
				For Each a As Integer In BFS(i).Polys(j).DefiningIndexes
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Prisms.Count - 1
				For Each a As Integer In BFS(i).Prisms(j)
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Pyramids.Count - 1
				For Each a As Integer In BFS(i).Pyramids(j)
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Quads.Count - 1
				For Each a As Integer In BFS(i).Quads(j)
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Tets.Count - 1
				For Each a As Integer In BFS(i).Tets(j)
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
			For j As Integer = 0 To BFS(i).Triangles.Count - 1
				For Each a As Integer In BFS(i).Triangles(j)
					tmpVerts(a) = New Vertex(tmpVerts(a), Col)
				Next
			Next
		Next
		' Keys that are absent from tmpVerts are skipped rather than added, so overrides never
		' create vertices.
		If _overrideColors IsNot Nothing AndAlso _overrideColors.Count > 0 Then
			For Each KV As KeyValuePair(Of Integer, Color) In _overrideColors
				If tmpVerts.ContainsKey(KV.Key) Then tmpVerts(KV.Key) = New Vertex(tmpVerts(KV.Key), KV.Value)
			Next
		End If
	End Sub

	''' <summary>
	''' Reads the string as RRGGBB or RRGGBBAA hex with alpha last; "FF000080" gives red with alpha
	''' 128. Mid is 1-based, any other length returns Color.Orange, and non-hex characters make
	''' Convert.ToByte throw.
	''' </summary>
	Private Function ParseColor(hex As String) As Color
		Dim A, R, G, B As Byte
		If hex.Length = 8 Then
			A = Convert.ToByte(Mid(hex, 7, 2), 16)
			R = Convert.ToByte(Mid(hex, 1, 2), 16)
			G = Convert.ToByte(Mid(hex, 3, 2), 16)
			B = Convert.ToByte(Mid(hex, 5, 2), 16)
		ElseIf hex.Length = 6 Then
			' The six-digit form is fully opaque.
			A = 255
			R = Convert.ToByte(Mid(hex, 1, 2), 16)
			G = Convert.ToByte(Mid(hex, 3, 2), 16)
			B = Convert.ToByte(Mid(hex, 5, 2), 16)
		Else
			Return Color.Orange
		End If
		Return Color.FromArgb(A, R, G, B)
	End Function
End Class
End Namespace
