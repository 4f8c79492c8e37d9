Imports OpenTK
Imports OpenTK.Graphics.OpenGL

Namespace BraveRia
Partial Public Class IBFData

    Partial Public Class NurbSurface

        Private Sub TessellatePatch(ByRef vrts As List(Of Vector3), ByVal ibfv As List(Of Integer)(), ByVal Pva As List(Of Vector3)(), ByVal global_scale As Boolean, ByVal local_scale As Boolean)
            Dim i, ia, ib As Integer

            Dim nvrts As New List(Of Vector3)
            Dim indsa As New List(Of Integer)
            Dim indsb As New List(Of Integer)
            Dim indsc As New List(Of Integer)
            Dim indsd As New List(Of Integer)

            If global_scale Then
                SubdivideU(vrts, ibfv, Pva)
            End If

            If local_scale Then
                SubdivideV(vrts, ibfv, Pva)
            End If

            ' New vertices are numbered from the current end of vrts. This count is taken after
            ' subdivision, which may add vertices.
            i = vrts.Count

            Dim ep1, ep2 As New List(Of Vector3)
            ' global control points for the edge bezier lines
            For ia = 0 To ibfv.Length - 1
                ep1.Add(vrts(ibfv(ia)(0)))
                ep2.Add(vrts(ibfv(ia)(ibfv(ia).Count - 1)))
            Next

            ' end points
            Dim epe As Integer()

            ' These are the four corner vertex indices: the first and last of the first row, then
            ' the first and last of the last row.
            epe = New Integer() {ibfv(0)(0), ibfv(0)(ibfv(0).Count - 1), ibfv(ibfv.Length - 1)(0), ibfv(ibfv.Length - 1)(ibfv(ibfv.Length - 1).Count - 1)}

            ' check duplicates in ibfs, add to one list only those which are not

            Dim vdic As New Dictionary(Of Vector3, Integer())

            Dim ia_end As Integer
            For ia = 0 To ibfv.Length - 1
                ia_end = ibfv(ia).Count - 1
                For ib = 0 To ia_end
                    ' Only exactly equal Vector3 values match. When a point repeats, its first
                    ' (row, column) position is the one kept.
                    If vdic.ContainsKey(Pva(ia)(ib)) = False Then : vdic.Add(Pva(ia)(ib), New Integer() {ia, ib}) : End If
                Next
            Next

            Dim ol As New List(Of Integer)
            ia_end = ibfv.Length - 1

            Dim ib_end As Integer
            For ia = 0 To ia_end
                ib_end = ibfv(ia).Count - 2
                For ib = 0 To ib_end
                    ol.Add(ibfv(ia)(ib))
                    ol.Add(ibfv(ia)(ib + 1))
                Next
            Next

            ia_end = ibfv.Length - 2
            For ia = 0 To ia_end
                ib_end = ibfv(ia).Count - 1
                For ib = 0 To ib_end
                    ol.Add(ibfv(ia)(ib))
                    ' This pairs each control point with the one in the same column of the next
                    ' row.
                    ol.Add(ibfv(ia + 1)(ib))
                Next
            Next

            EdgeIndices = ol.ToArray

            ' create the tensor mesh, add new points and existing controlpoints to vertices
            Dim sp, ep As Vector3
            Dim tv, tu As Single
            Dim fnd As Integer()
            Dim vi As Integer
            Dim toolp As Vector3
            For ia = 0 To Pva.Length - 1
                If ia = 0 Then
                    indsa.Add(epe(0))
                    indsb.Add(epe(0))
                ElseIf ia = Pva.Length - 1 Then
                    indsa.Add(epe(2))
                    indsb.Add(epe(2))
                Else
                    ' The row parameter runs evenly from 0 to 1. With 5 rows, row 2 gives tv =
                    ' 0.5. The first and last rows use the corner vertices instead, so they never
                    ' divide here.
                    tv = 1.0F / (Pva.Length - 1) * ia
                    sp = BSplineEvaluator.Evaluate(ep1, tv)
                    ep = BSplineEvaluator.Evaluate(ep2, tv)
                    fnd = New Integer(1) {}
                    If vdic.TryGetValue(sp, fnd) = False Then
                        ' The row's first control point is replaced by the left edge-curve point
                        ' before the row is sampled below, so the sampled row starts on that edge
                        ' curve. The end point is replaced the same way.
                        Pva(ia)(0) = sp
                        vrts.Add(sp)
                        indsc.Add(i)
                        indsa.Add(i)
                        indsb.Add(i)
                        i += 1
                    Else
                        ' The stored (row, column) position turns the matched point back into its
                        ' vertex index in ibfv.
                        vi = ibfv(fnd(0))(fnd(1))
                        indsc.Add(vi)
                        indsa.Add(vi)
                        indsb.Add(vi)
                    End If
                    If vdic.ContainsKey(ep) = False Then Pva(ia)(Pva(ia).Count - 1) = ep
                End If

                ' The row's two ends are added before and after this loop, so only its inner points
                ' are sampled here and each row holds Count indices, the stride the faces use.
                For ib = 1 To Pva(ia).Count - 2
                    tu = 1.0F / (Pva(ia).Count - 1) * ib
                    toolp = BSplineEvaluator.Evaluate(Pva(ia), tu)
                    If vdic.ContainsKey(toolp) = False Then
                        vrts.Add(toolp)
                        indsa.Add(i)
                        ' FaceIndices keeps the first and last rows in full, but only the two end
                        ' vertices of each interior row.
                        If ia = 0 OrElse ia = Pva.Length - 1 Then indsb.Add(i)
                        i += 1
                    Else
                        fnd = vdic(toolp)
                        vi = ibfv(fnd(0))(fnd(1))
                        indsa.Add(vi)
                        If ia = 0 OrElse ia = Pva.Length - 1 Then indsb.Add(vi)
                    End If
                Next

                ' add vertices belonging to the curve end
                If ia = 0 Then
                    indsa.Add(epe(1))
                    indsb.Add(epe(1))
                ElseIf ia = Pva.Length - 1 Then
                    indsa.Add(epe(3))
                    indsb.Add(epe(3))
                Else
                    If vdic.ContainsKey(ep) = False Then
                        vrts.Add(ep)
                        indsa.Add(i)
                        indsb.Add(i)
                        i += 1
                    Else
                        fnd = vdic(ep)
                        vi = ibfv(fnd(0))(fnd(1))
                        indsa.Add(vi)
                        indsb.Add(vi)
                    End If
                End If
            Next

            VertexIndices = indsa.ToArray
            FaceIndices = indsb.ToArray

            i = 0
            Dim tindsc As New List(Of Integer)
            ib_end = ibfv.Length - 1
            For ia = 0 To ib_end
                ia_end = ibfv(ia).Count - 2
                For ib = 0 To ia_end
                    tindsc.Add(indsa(i)) : tindsc.Add(indsa(i + 1)) : i += 1
                Next
                i += 1
            Next

            i = 0
            ib_end = ibfv.Length - 2
            For ia = 0 To ib_end
                ia_end = ibfv(ia).Count - 1
                For ib = 0 To ia_end
                    tindsc.Add(indsa(i)) : tindsc.Add(indsa(i + ibfv(ia).Count)) : i += 1
                Next
            Next

            LineIndices = tindsc.ToArray

            ' add faces

            Dim dic_a As New Dictionary(Of Integer, Dictionary(Of Integer, Boolean))

            Dim tisl As New List(Of Integer)
            i = 0

            ia_end = ibfv.Length - 2
            For ia = 0 To ia_end
                ib_end = ibfv(ia).Count - 2
                For ib = 0 To ib_end

                    ' Quad corners are i and i+1 on this row and i+Count+1 and i+Count on the
                    ' next. The stride into indsa is taken as ibfv(ia).Count, which is why i skips
                    ' once more at each row end.
                    Dim inda = New Integer() {indsa(i), indsa(i + 1), indsa(i + ibfv(ia).Count + 1), indsa(i + ibfv(ia).Count)}

                    tisl.Add(inda(0)) : tisl.Add(inda(1)) : tisl.Add(inda(2))
                    ' Both triangles share the diagonal 0-2 and keep the 0-1-2 winding, so they
                    ' face the same way.
                    tisl.Add(inda(0)) : tisl.Add(inda(2)) : tisl.Add(inda(3))

                    MarkEdge(dic_a, inda(0), inda(1)) : MarkEdge(dic_a, inda(1), inda(2))
                    MarkEdge(dic_a, inda(2), inda(3)) : MarkEdge(dic_a, inda(3), inda(0))

                    i += 1
                Next

                i += 1
            Next

            PatchIndices = tisl.ToArray

            ' convert dic to list of edge faces

            Dim edgf As New List(Of Integer)

            For Each kvp In dic_a
                For Each kval In kvp.Value
                    ' Only pairs flagged True by MarkEdge become boundary edges. Their order
                    ' follows the dictionary's enumeration.
                    If kval.Value = False Then Continue For
                    edgf.Add(kvp.Key)
                    edgf.Add(kval.Key)
                Next
            Next
            BoundaryEdges = edgf.ToArray

        End Sub

    End Class

End Class
End Namespace
