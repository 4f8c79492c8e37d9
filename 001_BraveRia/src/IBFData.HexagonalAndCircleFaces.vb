Namespace BraveRia
Partial Public Class IBFData

    Private Sub SplitTriangles2(
        ByRef pFaceGroupSegments3DData As List(Of Integer()),
        ByRef pFaceGroupSegments2DData As List(Of Integer()),
        ByRef pFaceGroupSegmentsIndexes As List(Of Integer))

        ' A missing or empty store leaves all three output lists unchanged.
        If (Me._hexagonalStore Is Nothing) OrElse (Me._hexagonalStore.Count = 0) Then Exit Sub

        ' A hexahedron has eight corners: 0-3 one face, 4-7 the opposite one in the same order.
        ' Each of its six quad faces adds two triangles, and twelve edges join the corners.
        For Each spArc As Integer() In Me._hexagonalStore

            pFaceGroupSegments3DData.Add(New Integer() {spArc(0), spArc(2), spArc(1)})
            pFaceGroupSegments3DData.Add(New Integer() {spArc(0), spArc(3), spArc(2)})

            pFaceGroupSegments3DData.Add(New Integer() {spArc(4), spArc(5), spArc(6)})
            pFaceGroupSegments3DData.Add(New Integer() {spArc(4), spArc(6), spArc(7)})

            pFaceGroupSegments3DData.Add(New Integer() {spArc(0), spArc(1), spArc(5)})
            pFaceGroupSegments3DData.Add(New Integer() {spArc(0), spArc(5), spArc(4)})

            pFaceGroupSegments3DData.Add(New Integer() {spArc(1), spArc(2), spArc(6)})
            pFaceGroupSegments3DData.Add(New Integer() {spArc(1), spArc(6), spArc(5)})

            pFaceGroupSegments3DData.Add(New Integer() {spArc(2), spArc(3), spArc(7)})
            pFaceGroupSegments3DData.Add(New Integer() {spArc(2), spArc(7), spArc(6)})

            pFaceGroupSegments3DData.Add(New Integer() {spArc(3), spArc(0), spArc(4)})
            pFaceGroupSegments3DData.Add(New Integer() {spArc(3), spArc(4), spArc(7)})

            'Segment
            pFaceGroupSegments2DData.Add(New Integer() {spArc(0), spArc(1)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(1), spArc(2)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(2), spArc(3)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(3), spArc(0)})

            pFaceGroupSegments2DData.Add(New Integer() {spArc(4), spArc(5)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(5), spArc(6)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(6), spArc(7)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(7), spArc(4)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(0), spArc(4)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(1), spArc(5)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(2), spArc(6)})
            pFaceGroupSegments2DData.Add(New Integer() {spArc(3), spArc(7)})

            ' The eight corners are the key vertices.
            For a As Integer = 0 To 7 Step 1
                pFaceGroupSegmentsIndexes.Add(spArc(a))
            Next

        Next

    End Sub

    Private Sub BuildCircleIndices(
        ByRef pFaceGroupVerticesData As List(Of OpenTK.Vector3),
        ByRef pFaceGroupSegments3DData As List(Of Integer()),
        ByRef pFaceGroupSegments2DData As List(Of Integer()),
        ByRef pFaceGroupSegmentsIndexes As List(Of Integer))

        If (Me._circleStore Is Nothing) OrElse (Me._circleStore.Count = 0) Then Exit Sub

        For Each pCircle As Circle In Me._circleStore

            ' Vertices are appended to the shared list first, and GeneratedIndexes is read only
            ' after that.
            pCircle.GenerateData(pFaceGroupVerticesData)
            Dim parrRadialData As Integer() = pCircle.GeneratedIndexes

            ' Consecutive triples form a strip. N indices give N - 2 triangles, so 5 indices give
            ' 3. With fewer than 3 indices the loop never runs.
            For a As Integer = 0 To parrRadialData.Length - 3 Step 1
                pFaceGroupSegments3DData.Add(New Integer() {
                parrRadialData(a),
                parrRadialData(a + 1),
                    parrRadialData(a + 2)
                })
            Next

            ' Pairs start at a + 1, so the first index is never joined to the second by a line.
            For a As Integer = 0 To parrRadialData.Length - 3 Step 1
                pFaceGroupSegments2DData.Add(New Integer() {
                parrRadialData(a + 1),
                    parrRadialData(a + 2)
                })
            Next

            ' Full circles also get lines from the centre to the arc end and to the radius vertex.
            If pCircle.IsFullCircle = True Then
                pFaceGroupSegments2DData.Add(New Integer() {
                pCircle.CenterIndex,
                    pCircle.ArcEndIndex
                })
                pFaceGroupSegments2DData.Add(New Integer() {
                pCircle.CenterIndex,
                    pCircle.RadiusIndex
                })
            End If

            ' An empty index array would fail here.
            pFaceGroupSegmentsIndexes.Add(parrRadialData(0))

        Next

    End Sub

End Class
End Namespace
