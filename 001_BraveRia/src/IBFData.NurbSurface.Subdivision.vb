Namespace BraveRia
Partial Public Class IBFData
    Partial Public Class NurbSurface

        ''' <summary>
        ''' This subroutine resamples the curves along the first direction and creates new triangles from them. Points that do not exist yet are added to the vertices.
        ''' </summary>
        ''' <param name="lVertices">This List contains all the points without duplicates and is used by reference. This list is modified within the method, so ensure that the underlying collection is not enumerated at the time of execution.</param>
        ''' <param name="aTriangles">The array contains all the new triangles which are delivered by reference. This array is ALWAYS re-instantiated within the method.</param>
        ''' <param name="aCurves">The array is just used as reference and will be transformed within the routine itself.</param>
        ''' <remarks></remarks>
        Private Sub SubdivideU(ByRef lVertices As List(Of OpenTK.Vector3), ByRef aTriangles As List(Of Integer)(), ByRef aCurves As List(Of OpenTK.Vector3)())

            'This dictionary maintains the triangle coordinates
            Dim dicVertices As Dictionary(Of OpenTK.Vector3, Integer()) = New Dictionary(Of OpenTK.Vector3, Integer())

            'Those are arrays of the new curves
            Dim aaCurvesderived As List(Of OpenTK.Vector3)()
            Dim geometryDerived As List(Of OpenTK.Vector3)()
            Dim polys As List(Of OpenTK.Vector3)()
            Dim indexes As List(Of Integer)()

            Dim numContainsKeyDictionary As Integer

            'Filling the dictionary with the already existing curves.
            Dim iPolyNumber As Integer, iVertexNumber As Integer
            ' Only curves 0 to Length-3 and positions 2 to Count-3 are registered. Points of the
            ' last two curves, and the two outer points at each curve end, are never found for
            ' reuse and always receive new indices. aCurves must have at least as many curves and
            ' points as aTriangles, since it is indexed with the same bounds.
            For iPolyNumber = 0 To aTriangles.Length - 3
                For iVertexNumber = 2 To aTriangles(iPolyNumber).Count - 3
                    Dim current As OpenTK.Vector3 = aCurves(iPolyNumber)(iVertexNumber)
                    ' For duplicate coordinates the first position found is kept.
                    If dicVertices.ContainsKey(current) = False Then
                        'Adding both - the coords and the index where to find it
                        dicVertices.Add(current, New Integer() {iPolyNumber, iVertexNumber})
                    End If
                Next
            Next

            'Filling the arrays with the resampled curves (i.e. as lists of coordinates)
            ReDim aaCurvesderived(aCurves.Length - 1)
            ReDim geometryDerived(aCurves.Length - 1)
            Dim n As Integer = aCurves.Length - 1
            For iPolyNumber = 0 To n
                aaCurvesderived(iPolyNumber) = New List(Of OpenTK.Vector3)
                ' The endpoints are copied rather than evaluated, so they stay exactly equal to
                ' the input points. An empty curve throws here.
                aaCurvesderived(iPolyNumber).Add(aCurves(iPolyNumber)(0)) 'Adding the first point
                Dim im As Integer = Me._divisionsU - 1
                For iVertexNumber = 1 To im
                    ' Evenly spaced parameters i/_divisionsU. With _divisionsU = 4 this gives 0.25,
                    ' 0.5 and 0.75, so each curve becomes 5 points. With _divisionsU of 1 or less
                    ' only the two endpoints remain.
                    Dim weight As Single = 1.0F / Me._divisionsU * iVertexNumber
                    Dim pToAdd As OpenTK.Vector3 = BSplineEvaluator.Evaluate(aCurves(iPolyNumber), weight)
                    aaCurvesderived(iPolyNumber).Add(pToAdd)
                Next
                aaCurvesderived(iPolyNumber).Add(aCurves(iPolyNumber)(aCurves(iPolyNumber).Count - 1))
            Next

            'Now producing the geometry which is derived from the curves.
            Dim p As IBFData.NurbSurface.BezierConverter
            Dim n8 As Integer = aaCurvesderived.Length - 1
            For iPolyNumber = 0 To n8
                p = New IBFData.NurbSurface.BezierConverter(aaCurvesderived(iPolyNumber))
                geometryDerived(iPolyNumber) = New List(Of OpenTK.Vector3)(p.ComputedPoints)
            Next

            ' New indices continue from lVertices.Count, so each appended vertex's index equals
            ' its position in lVertices.
            numContainsKeyDictionary = lVertices.Count

            'Now, iterating over all points, with an appropriate copying. If a point already exists, then its
            'number will be added to the polynode. If not, a new index number will be given to the point!
            ReDim polys(geometryDerived.Length - 1)
            ReDim indexes(geometryDerived.Length - 1)
            Dim n9 As Integer = geometryDerived.Length - 1
            For iPolyNumber = 0 To n9
                polys(iPolyNumber) = New List(Of OpenTK.Vector3)
                indexes(iPolyNumber) = New List(Of Integer)

                Dim n10 As Integer = geometryDerived(iPolyNumber).Count - 1
                For iVertexNumber = 0 To n10
                    'Retrieving data which point number the vertex has (if already exists)
                    Dim indexOwner(0 To 1) As Integer
                    Dim newVertex As OpenTK.Vector3 = geometryDerived(iPolyNumber)(iVertexNumber)
                    ' The lookup uses exact Vector3 equality, so a resampled point only reuses an
                    ' index when every component matches exactly; nearby points are not merged.
                    If dicVertices.TryGetValue(newVertex, indexOwner) Then
                        ' This reads the incoming aTriangles, so the replacement at the end must
                        ' stay after this loop.
                        Dim index As Integer = aTriangles(indexOwner(0))(indexOwner(1)) 'Retrieving the index from the initial list of triangles

                        'Both, the point and its index are added
                        polys(iPolyNumber).Add(newVertex)
                        indexes(iPolyNumber).Add(index)
                    Else
                        ' The new point is not put into dicVertices, so the same new coordinate
                        ' met twice in this pass gets two indices.
                        lVertices.Add(newVertex)

                        polys(iPolyNumber).Add(newVertex)
                        indexes(iPolyNumber).Add(numContainsKeyDictionary)

                        numContainsKeyDictionary += 1
                    End If
                Next
            Next

            'Now replacing the old lists with the modified ones
            aTriangles = indexes
            aCurves = polys
        End Sub

        ''' <summary>
        ''' This subroutine resamples the curves in both directions and creates new triangles from them. Points that do not exist yet are added to the vertices.
        ''' </summary>
        ''' <param name="lVertices">This List contains all the points without duplicates and is used by reference. This list is modified within the method, so ensure that the underlying collection is not enumerated at the time of execution.</param>
        ''' <param name="aTriangles">The array contains all the new triangles which are delivered by reference. This array is ALWAYS re-instantiated within the method.</param>
        ''' <param name="aCurves">The array is just used as reference and will be transformed within the routine itself.</param>
        ''' <remarks></remarks>
        Private Sub SubdivideV(ByRef lVertices As List(Of OpenTK.Vector3), ByRef aTriangles As List(Of Integer)(), ByRef aCurves As List(Of OpenTK.Vector3)())

            'This dictionary maintains the triangle coordinates
            Dim dicVertices As Dictionary(Of OpenTK.Vector3, Integer()) = New Dictionary(Of OpenTK.Vector3, Integer())

            'Those are arrays of the new curves in both directions aa and bb.
            Dim aaCurvesderived As List(Of OpenTK.Vector3)()
            Dim bbCurvesderived As List(Of OpenTK.Vector3)()

            Dim cCurvesderived As List(Of OpenTK.Vector3)()
            Dim dCurvesderived As List(Of OpenTK.Vector3)()
            Dim geometrydiv As List(Of OpenTK.Vector3)()
            Dim indexes As List(Of Integer)()
            Dim numIndexe As Integer()

            Dim numContainsKeyDictionary As Integer

            'Filling the dictionary with the already existing curves.
            Dim iPolyNumber As Integer, iVertexNumber As Integer
            ' Same registration bounds as in SubdivideU: the last two curves and the two outer
            ' points at each end are never reused.
            For iPolyNumber = 0 To aTriangles.Length - 3
                For iVertexNumber = 2 To aTriangles(iPolyNumber).Count - 3
                    Dim current As OpenTK.Vector3 = aCurves(iPolyNumber)(iVertexNumber)
                    If dicVertices.ContainsKey(current) = False Then
                        dicVertices.Add(current, New Integer() {iPolyNumber, iVertexNumber})
                    End If
                Next
            Next

            'Filling the array with the resampled curves (i.e. as lists of coordinates)
            ReDim aaCurvesderived(aCurves.Length - 1)
            Dim n As Integer = aCurves.Length - 1
            For iPolyNumber = 0 To n
                aaCurvesderived(iPolyNumber) = New List(Of OpenTK.Vector3)
                aaCurvesderived(iPolyNumber).Add(aCurves(iPolyNumber)(0)) 'Adding the first point
                ' Resampled at as many evenly spaced parameters as the curve has points. With 5
                ' points the weights are 0.25, 0.5 and 0.75, so the count is unchanged. A
                ' single-point curve yields that point twice.
                Dim m As Integer = aCurves(iPolyNumber).Count - 2
                For iVertexNumber = 1 To m
                    Dim weight As Single = 1.0F / (aCurves(iPolyNumber).Count - 1) * iVertexNumber
                    aaCurvesderived(iPolyNumber).Add(BSplineEvaluator.Evaluate(aCurves(iPolyNumber), weight))
                Next
                aaCurvesderived(iPolyNumber).Add(aCurves(iPolyNumber)(aCurves(iPolyNumber).Count - 1))
            Next

            'Now collecting the orthogonal curves.
            ReDim bbCurvesderived(aCurves(0).Count - 1)
            Dim n1 As Integer = bbCurvesderived.Length - 1
            For iVertexNumber = 0 To n1
                bbCurvesderived(iVertexNumber) = New List(Of OpenTK.Vector3)
            Next
            Dim n2 As Integer = aCurves.Length - 1
            For iPolyNumber = 0 To n2
                Dim n2a As Integer = aCurves(iPolyNumber).Count - 1
                For iVertexNumber = 0 To n2a
                    ' Transposes the grid: column j collects the j-th point of every curve.
                    bbCurvesderived(iVertexNumber).Add(aaCurvesderived(iPolyNumber)(iVertexNumber))
                Next
            Next

            'Now doing the second (orthogonal) pass
            ReDim cCurvesderived(bbCurvesderived.Length - 1)
            Dim n3 As Integer = bbCurvesderived.Length - 1
            For iVertexNumber = 0 To n3
                cCurvesderived(iVertexNumber) = New List(Of OpenTK.Vector3)
                cCurvesderived(iVertexNumber).Add(bbCurvesderived(iVertexNumber)(0)) 'Adding the first point
                ' Each column becomes _divisionsV+1 points. For example, 4 gives 0.25, 0.5 and 0.75
                ' plus both ends.
                Dim n4 As Integer = Me._divisionsV - 1
                For iPolyNumber = 1 To n4
                    Dim weight As Single = 1.0F / Me._divisionsV * iPolyNumber
                    Dim pToAdd As OpenTK.Vector3 = BSplineEvaluator.Evaluate(bbCurvesderived(iVertexNumber), weight)
                    cCurvesderived(iVertexNumber).Add(pToAdd)
                Next
                cCurvesderived(iVertexNumber).Add(bbCurvesderived(iVertexNumber)(bbCurvesderived(iVertexNumber).Count - 1))
            Next

            'Now turning the curves back into the first direction.
            ReDim dCurvesderived(cCurvesderived(0).Count - 1)
            Dim n5 As Integer = dCurvesderived.Length - 1
            For iPolyNumber = 0 To n5
                dCurvesderived(iPolyNumber) = New List(Of OpenTK.Vector3)
            Next
            Dim n6 As Integer = cCurvesderived.Length - 1
            For iVertexNumber = 0 To n6
                Dim n6a As Integer = cCurvesderived(iVertexNumber).Count - 1
                For iPolyNumber = 0 To n6a
                    dCurvesderived(iPolyNumber).Add(cCurvesderived(iVertexNumber)(iPolyNumber))
                Next
            Next

            'Now making the last step and produce the geometry which is derived from the curves.
            ReDim geometrydiv(dCurvesderived.Length - 1)
            Dim n7 As Integer = dCurvesderived.Length - 1
            Dim line As IBFData.NurbSurface.BezierConverter
            For iPolyNumber = 0 To n7
                line = New IBFData.NurbSurface.BezierConverter(dCurvesderived(iPolyNumber))
                geometrydiv(iPolyNumber) = New List(Of OpenTK.Vector3)(line.ComputedPoints)
            Next

            'Now, iterating over all points. If a point already exists, then its
            'number will be added to the polynode. If not, a new index number will be given to the point!
            ReDim indexes(geometrydiv.Length - 1)
            ReDim numIndexe(0 To 1)
            ' As in SubdivideU, a new index equals the vertex's position in lVertices.
            numContainsKeyDictionary = lVertices.Count
            Dim n8 As Integer = geometrydiv.Length - 1
            For iPolyNumber = 0 To n8
                indexes(iPolyNumber) = New List(Of Integer)
                Dim n9 As Integer = geometrydiv(iPolyNumber).Count - 1
                For iVertexNumber = 0 To n9
                    'Retrieving data which point number the vertex has (if already exists)
                    If dicVertices.TryGetValue(geometrydiv(iPolyNumber)(iVertexNumber), numIndexe) Then
                        ' Reads the incoming aTriangles, so the replacement must stay after this
                        ' loop.
                        indexes(iPolyNumber).Add(aTriangles(numIndexe(0))(numIndexe(1))) 'Retrieving the index from the initial list of triangles
                    Else
                        lVertices.Add(geometrydiv(iPolyNumber)(iVertexNumber))
                        indexes(iPolyNumber).Add(numContainsKeyDictionary)
                        numContainsKeyDictionary += 1
                    End If
                Next
            Next

            'Now replacing the old lists with the modified ones
            aTriangles = indexes
            aCurves = geometrydiv
        End Sub

    End Class

End Class
End Namespace
