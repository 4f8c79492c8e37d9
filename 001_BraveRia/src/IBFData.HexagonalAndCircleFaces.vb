' Builds triangle, edge and key-point index lists from the stored hexahedra and circles, appending
' to lists the caller owns. Both methods add to the same three lists and never clear them, so
' results from both stores pile up side by side. Each method returns at once when its store is
' Nothing or empty. Circles also receive the shared locations list through GenerateData.
Namespace BraveRia
Partial Public Class IBFData

    Private Sub AddHexagonalFaces(
        ByRef facetList As List(Of Integer()),
        ByRef edgeList As List(Of Integer()),
        ByRef pointList As List(Of Integer))

        If (Me._hexagonalStore Is Nothing) OrElse (Me._hexagonalStore.Count = 0) Then Exit Sub

        ' A hexahedron has eight corners: 0-3 one face, 4-7 the opposite one in the same order.
        ' Each of its six quad faces adds two triangles, and twelve edges join the corners.
        For Each hexagonal As Integer() In Me._hexagonalStore

            ' The 0-3 face is wound 0,2,1 and the 4-7 face 4,5,6, so opposite faces run in
            ' reverse; each edge shared by two triangles is walked both ways, e.g. 1 to 0 here and
            ' 0 to 1 in the 0,1,5 triangle, keeping the surface consistently wound.
            facetList.Add(New Integer() {hexagonal(0), hexagonal(2), hexagonal(1)})
            facetList.Add(New Integer() {hexagonal(0), hexagonal(3), hexagonal(2)})

            facetList.Add(New Integer() {hexagonal(4), hexagonal(5), hexagonal(6)})
            facetList.Add(New Integer() {hexagonal(4), hexagonal(6), hexagonal(7)})

            facetList.Add(New Integer() {hexagonal(0), hexagonal(1), hexagonal(5)})
            facetList.Add(New Integer() {hexagonal(0), hexagonal(5), hexagonal(4)})

            facetList.Add(New Integer() {hexagonal(1), hexagonal(2), hexagonal(6)})
            facetList.Add(New Integer() {hexagonal(1), hexagonal(6), hexagonal(5)})

            facetList.Add(New Integer() {hexagonal(2), hexagonal(3), hexagonal(7)})
            facetList.Add(New Integer() {hexagonal(2), hexagonal(7), hexagonal(6)})

            facetList.Add(New Integer() {hexagonal(3), hexagonal(0), hexagonal(4)})
            facetList.Add(New Integer() {hexagonal(3), hexagonal(4), hexagonal(7)})

            'Segment
            edgeList.Add(New Integer() {hexagonal(0), hexagonal(1)})
            edgeList.Add(New Integer() {hexagonal(1), hexagonal(2)})
            edgeList.Add(New Integer() {hexagonal(2), hexagonal(3)})
            edgeList.Add(New Integer() {hexagonal(3), hexagonal(0)})

            edgeList.Add(New Integer() {hexagonal(4), hexagonal(5)})
            edgeList.Add(New Integer() {hexagonal(5), hexagonal(6)})
            edgeList.Add(New Integer() {hexagonal(6), hexagonal(7)})
            edgeList.Add(New Integer() {hexagonal(7), hexagonal(4)})
            ' These last four join each corner to its partner on the opposite face.
            edgeList.Add(New Integer() {hexagonal(0), hexagonal(4)})
            edgeList.Add(New Integer() {hexagonal(1), hexagonal(5)})
            edgeList.Add(New Integer() {hexagonal(2), hexagonal(6)})
            edgeList.Add(New Integer() {hexagonal(3), hexagonal(7)})

            ' The eight corners are the key vertices.
            For a As Integer = 0 To 7 Step 1
                ' Nothing is deduplicated, so hexahedra sharing a corner add it once each.
                pointList.Add(hexagonal(a))
            Next

        Next

    End Sub

    Private Sub GenerateCircleData(
        ByRef locations As List(Of OpenTK.Vector3),
        ByRef facetList As List(Of Integer()),
        ByRef edgeList As List(Of Integer()),
        ByRef pointList As List(Of Integer))

        If (Me._circleStore Is Nothing) OrElse (Me._circleStore.Count = 0) Then Exit Sub

        For Each circle As Circle In Me._circleStore

            circle.GenerateData(locations)
            ' GeneratedIndexes is read only after GenerateData has run on this circle.
            Dim indexes As Integer() = circle.GeneratedIndexes

            ' Consecutive triples form a strip: with 5 indexes, a runs 0 to 2, giving (0,1,2),
            ' (1,2,3), (2,3,4); under three indexes the loop does not run.
            For a As Integer = 0 To indexes.Length - 3 Step 1
                facetList.Add(New Integer() {
                indexes(a),
                indexes(a + 1),
                    indexes(a + 2)
                })
            Next

            ' Edges join neighbours from the second index on, so with 5 indexes they are (1,2),
            ' (2,3), (3,4).
            For a As Integer = 0 To indexes.Length - 3 Step 1
                edgeList.Add(New Integer() {
                indexes(a + 1),
                    indexes(a + 2)
                })
            Next

            If circle.IsFullCircle = True Then
                edgeList.Add(New Integer() {
                circle.CenterIndex,
                    circle.ArcEndIndex
                })
                edgeList.Add(New Integer() {
                circle.CenterIndex,
                    circle.RadiusIndex
                })
            End If

            ' Only the first index becomes a key point, so at least one index is needed here.
            pointList.Add(indexes(0))

        Next

    End Sub

End Class
End Namespace
