Imports OpenTK
Imports OpenTK.Graphics.OpenGL

Namespace BraveRia
Partial Public Class IBFData

    Partial Public Class NurbSurface

        Private Sub TessellatePatch(ByRef vertices As List(Of Vector3), ByVal rows As List(Of Integer)(), ByVal positions As List(Of Vector3)(), ByVal alongU As Boolean, ByVal alongV As Boolean)
            Dim i, ia, ib As Integer

            Dim curveIndices As New List(Of Integer)
            Dim perimeterIndices As New List(Of Integer)

            If alongU Then
                SubdivideU(vertices, rows, positions)
            End If

            If alongV Then
                SubdivideV(vertices, rows, positions)
            End If

            ' New vertices are numbered from the current end of vertices. This count is taken after
            ' subdivision, which may add vertices.
            i = vertices.Count

            Dim ep1, ep2 As New List(Of Vector3)
            ' global control points for the edge bezier lines
            For ia = 0 To rows.Length - 1
                ep1.Add(vertices(rows(ia)(0)))
                ep2.Add(vertices(rows(ia)(rows(ia).Count - 1)))
            Next

            ' end points
            Dim epe As Integer()

            ' These are the four corner vertex indices: the first and last of the first row, then
            ' the first and last of the last row.
            epe = New Integer() {rows(0)(0), rows(0)(rows(0).Count - 1), rows(rows.Length - 1)(0), rows(rows.Length - 1)(rows(rows.Length - 1).Count - 1)}

            ' check duplicates in ibfs, add to one list only those which are not

            Dim vdic As New Dictionary(Of Vector3, Integer())

            Dim ia_end As Integer
            For ia = 0 To rows.Length - 1
                ia_end = rows(ia).Count - 1
                For ib = 0 To ia_end
                    ' Only exactly equal Vector3 values match. When a point repeats, its first
                    ' (row, column) position is the one kept.
                    If vdic.ContainsKey(positions(ia)(ib)) = False Then : vdic.Add(positions(ia)(ib), New Integer() {ia, ib}) : End If
                Next
            Next

            Dim controlEdgeList As New List(Of Integer)
            ia_end = rows.Length - 1

            Dim ib_end As Integer
            For ia = 0 To ia_end
                ib_end = rows(ia).Count - 2
                For ib = 0 To ib_end
                    controlEdgeList.Add(rows(ia)(ib))
                    controlEdgeList.Add(rows(ia)(ib + 1))
                Next
            Next

            ia_end = rows.Length - 2
            For ia = 0 To ia_end
                ib_end = rows(ia).Count - 1
                For ib = 0 To ib_end
                    controlEdgeList.Add(rows(ia)(ib))
                    ' This pairs each control point with the one in the same column of the next
                    ' row.
                    controlEdgeList.Add(rows(ia + 1)(ib))
                Next
            Next

            _controlEdges = controlEdgeList.ToArray

            ' create the tensor mesh, add new points and existing controlpoints to vertices
            Dim sp, ep As Vector3
            Dim tv, tu As Single
            Dim fnd As Integer()
            Dim vi As Integer
            Dim toolp As Vector3
            For ia = 0 To positions.Length - 1
                If ia = 0 Then
                    curveIndices.Add(epe(0))
                    perimeterIndices.Add(epe(0))
                ElseIf ia = positions.Length - 1 Then
                    curveIndices.Add(epe(2))
                    perimeterIndices.Add(epe(2))
                Else
                    ' The row parameter runs evenly from 0 to 1. With 5 rows, row 2 gives tv =
                    ' 0.5. The first and last rows use the corner vertices instead, so they never
                    ' divide here.
                    tv = 1.0F / (positions.Length - 1) * ia
                    sp = BSplineEvaluator.Evaluate(ep1, tv)
                    ep = BSplineEvaluator.Evaluate(ep2, tv)
                    fnd = New Integer(1) {}
                    If vdic.TryGetValue(sp, fnd) = False Then
                        ' The row's first control point is replaced by the left edge-curve point
                        ' before the row is sampled below, so the sampled row starts on that edge
                        ' curve. The end point is replaced the same way.
                        positions(ia)(0) = sp
                        vertices.Add(sp)
                        curveIndices.Add(i)
                        perimeterIndices.Add(i)
                        i += 1
                    Else
                        ' The stored (row, column) position turns the matched point back into its
                        ' vertex index in rows.
                        vi = rows(fnd(0))(fnd(1))
                        curveIndices.Add(vi)
                        perimeterIndices.Add(vi)
                    End If
                    If vdic.ContainsKey(ep) = False Then positions(ia)(positions(ia).Count - 1) = ep
                End If

                ' The row's two ends are added before and after this loop, so only its inner points
                ' are sampled here and each row holds Count indices, the stride the faces use.
                For ib = 1 To positions(ia).Count - 2
                    tu = 1.0F / (positions(ia).Count - 1) * ib
                    toolp = BSplineEvaluator.Evaluate(positions(ia), tu)
                    If vdic.ContainsKey(toolp) = False Then
                        vertices.Add(toolp)
                        curveIndices.Add(i)
                        ' _perimeterPoints keeps the first and last rows in full, but only the two end
                        ' vertices of each interior row.
                        If ia = 0 OrElse ia = positions.Length - 1 Then perimeterIndices.Add(i)
                        i += 1
                    Else
                        fnd = vdic(toolp)
                        vi = rows(fnd(0))(fnd(1))
                        curveIndices.Add(vi)
                        If ia = 0 OrElse ia = positions.Length - 1 Then perimeterIndices.Add(vi)
                    End If
                Next

                ' add vertices belonging to the curve end
                If ia = 0 Then
                    curveIndices.Add(epe(1))
                    perimeterIndices.Add(epe(1))
                ElseIf ia = positions.Length - 1 Then
                    curveIndices.Add(epe(3))
                    perimeterIndices.Add(epe(3))
                Else
                    If vdic.ContainsKey(ep) = False Then
                        vertices.Add(ep)
                        curveIndices.Add(i)
                        perimeterIndices.Add(i)
                        i += 1
                    Else
                        fnd = vdic(ep)
                        vi = rows(fnd(0))(fnd(1))
                        curveIndices.Add(vi)
                        perimeterIndices.Add(vi)
                    End If
                End If
            Next

            _curvePoints = curveIndices.ToArray
            _perimeterPoints = perimeterIndices.ToArray

            i = 0
            Dim bezierIndices As New List(Of Integer)
            ib_end = rows.Length - 1
            For ia = 0 To ib_end
                ia_end = rows(ia).Count - 2
                For ib = 0 To ia_end
                    bezierIndices.Add(curveIndices(i)) : bezierIndices.Add(curveIndices(i + 1)) : i += 1
                Next
                i += 1
            Next

            i = 0
            ib_end = rows.Length - 2
            For ia = 0 To ib_end
                ia_end = rows(ia).Count - 1
                For ib = 0 To ia_end
                    bezierIndices.Add(curveIndices(i)) : bezierIndices.Add(curveIndices(i + rows(ia).Count)) : i += 1
                Next
            Next

            _bezierCurves = bezierIndices.ToArray

            ' add faces

            Dim dic_a As New Dictionary(Of Integer, Dictionary(Of Integer, Boolean))

            Dim facetIndices As New List(Of Integer)
            i = 0

            ia_end = rows.Length - 2
            For ia = 0 To ia_end
                ib_end = rows(ia).Count - 2
                For ib = 0 To ib_end

                    ' Quad corners are i and i+1 on this row and i+Count+1 and i+Count on the
                    ' next. The stride into curveIndices is taken as rows(ia).Count, which is why i skips
                    ' once more at each row end.
                    Dim inda = New Integer() {curveIndices(i), curveIndices(i + 1), curveIndices(i + rows(ia).Count + 1), curveIndices(i + rows(ia).Count)}

                    facetIndices.Add(inda(0)) : facetIndices.Add(inda(1)) : facetIndices.Add(inda(2))
                    ' Both triangles share the diagonal 0-2 and keep the 0-1-2 winding, so they
                    ' face the same way.
                    facetIndices.Add(inda(0)) : facetIndices.Add(inda(2)) : facetIndices.Add(inda(3))

                    MarkEdge(dic_a, inda(0), inda(1)) : MarkEdge(dic_a, inda(1), inda(2))
                    MarkEdge(dic_a, inda(2), inda(3)) : MarkEdge(dic_a, inda(3), inda(0))

                    i += 1
                Next

                i += 1
            Next

            _facets = facetIndices.ToArray

            ' convert dic to list of edge faces

            Dim perimeterEdgeList As New List(Of Integer)

            For Each kvp In dic_a
                For Each kval In kvp.Value
                    ' Only pairs flagged True by MarkEdge become boundary edges. Their order
                    ' follows the dictionary's enumeration.
                    If kval.Value = False Then Continue For
                    perimeterEdgeList.Add(kvp.Key)
                    perimeterEdgeList.Add(kval.Key)
                Next
            Next
            _perimeterEdges = perimeterEdgeList.ToArray

        End Sub

    End Class

End Class
End Namespace
