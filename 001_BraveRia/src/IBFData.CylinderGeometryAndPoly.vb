' Turns index definitions into triangle, edge and point index lists over a shared point list. For
' a cylinder segment, six defining indices give two end profiles; an arc is appended to the point
' list at each end, and the arcs and their edge points are stitched into a flat triangle list. A
' Poly takes a flat triangle list and, on first request, derives its flagged edges and the
' distinct points they touch. A NurbSurface keeps a width-by-height grid of knot point indices
' together with flags saying whether to subdivide along U and V.
Namespace BraveRia
Partial Public Class IBFData

    Partial Public Class Cylinder

        ''' <summary>
        ''' Appends two arcs to allPoints, which grows and is passed ByRef, and stores triangles in
        ''' _generatedIndices as consecutive triples. It also records the index of each arc's last
        ''' point in _arcEndIndexBottom and _arcEndIndexTop.
        ''' </summary>
        Private Sub BuildCylinderGeometry(ByRef allPoints As List(Of OpenTK.Vector3))
            Dim centerA As Int32 = _definingIndices(0)
            Dim nIndexA As Int32 = IBFData.WrapAngleIndex(centerA, allPoints.Count)
            ' _isCapped is decided only on the first build, from the sign of the wrapped index for
            ' end A. Later builds keep that value even if the point count changes.
            If Not _isCapped.HasValue Then _isCapped = (nIndexA < 0)
            Dim isCapped As Boolean = _isCapped.Value
            Dim eA0D1 As Int32 = _definingIndices(1)
            Dim eA0D2 As Int32 = _definingIndices(2)
            Dim centerB As Int32 = _definingIndices(3)
            Dim nIndexB As Int32 = IBFData.WrapAngleIndex(centerB, allPoints.Count)
            Dim eB0D1 As Int32 = _definingIndices(4)
            Dim eB0D2 As Int32 = _definingIndices(5)
            '//the ray for thickness
            Dim ray0() As OpenTK.Vector3 = {allPoints(eA0D2), allPoints(eB0D2)}
            Dim ray1() As OpenTK.Vector3 = {allPoints(eA0D1), allPoints(eB0D1)}
            Dim rayLen0() As Single = {(ray1(0) - ray0(0)).Length, (ray1(1) - ray0(1)).Length}
            ' A wrapped index can be negative, which is also what marks a cap, so its absolute
            ' value is used to read the centre point.
            Dim center0() As OpenTK.Vector3 = {allPoints(Math.Abs(nIndexA)), allPoints(Math.Abs(nIndexB))}
            ' The cross product of the edge chord and the vector to the centre gives the normal of
            ' the plane holding each end profile.
            Dim normal() As OpenTK.Vector3 = {OpenTK.Vector3.Cross(ray1(0) - ray0(0), center0(0) - ray0(0)).Normalized, OpenTK.Vector3.Cross(ray1(1) - ray0(1), center0(1) - ray0(1)).Normalized}
            Dim norm() As OpenTK.Quaternion = {OpenTK.Quaternion.FromAxisAngle(OpenTK.Vector3.Cross(OpenTK.Vector3.UnitZ, normal(0)), OpenTK.Vector3.CalculateAngle(OpenTK.Vector3.UnitZ, normal(0))), OpenTK.Quaternion.FromAxisAngle(OpenTK.Vector3.Cross(OpenTK.Vector3.UnitZ, normal(1)), OpenTK.Vector3.CalculateAngle(OpenTK.Vector3.UnitZ, normal(1)))}
            '//now find the knots.
            Dim knots() As Int32
            Dim angle() As Single
            '//this is the code that handles the items in the lists.
            If isCapped Then
                knots = {2, 2}
                angle = {1.0F, 1.0F}
            Else
                ' The angle is measured at the D2 point, between the chord to D1 and the direction
                ' to the centre.
                angle = {OpenTK.Vector3.CalculateAngle(ray1(0) - ray0(0), center0(0) - ray0(0)), OpenTK.Vector3.CalculateAngle(ray1(1) - ray0(1), center0(1) - ray0(1))}
                ' This works out to round(2 × angle), with halves rounded away from zero. For
                ' example, an angle of π/2 ≈ 1.571 gives 3.14, so 3 knots, and π/4 gives 1.57, so
                ' 2 knots.
                knots = {CInt(Math.Round(CSng(Math.PI / 2) * angle(0) / (Math.PI / 4), 0, MidpointRounding.AwayFromZero)), CInt(Math.Round(CSng(Math.PI / 2) * angle(1) / (Math.PI / 4), 0, MidpointRounding.AwayFromZero))}
            End If
            ' A count of zero would later mean dividing by zero for the increment, so it is raised
            ' to 1. A count of 4 is lowered to 3.
            If knots(0) = 0 Then knots(0) = 1
            If knots(1) = 0 Then knots(1) = 1
            If knots(0) = 4 Then knots(0) -= 1
            If knots(1) = 4 Then knots(1) -= 1
            '//at this point we know the knots
            Dim knotIncrement() As Single = {angle(0) / knots(0), angle(1) / knots(1)}
            ' Arc A's points start at the current end of the list, so the first appended point
            ' gets this index.
            Dim arcStartA As Int32 = allPoints.Count
            IBFData.AddArcPoints(allPoints, ray0(0), ray1(0), center0(0), knotIncrement(0), knots(0), ray1(0))
            Dim arcEndA As Int32 = allPoints.Count - 1
            IBFData.AddArcPoints(allPoints, ray0(1), ray1(1), center0(1), knotIncrement(1), knots(1), ray1(1))
            Dim arcEndB As Int32 = allPoints.Count - 1
            _arcEndIndexBottom = arcEndA
            _arcEndIndexTop = arcEndB
            '//now because the cylinder is outlined the points are generated in an ordered fashion.
            Dim arcStartB As Int32 = arcEndA + 1
            ' quadStep is the number of points arc A added. Pairing index i on arc A with i +
            ' quadStep on arc B matches corresponding points only when both arcs add the same
            ' number of points.
            Dim quadStep As Int32 = arcStartB - arcStartA '//increment to a set of quads from one arcStartA
            Dim ret As New List(Of Int32)
            ' Two triangles join the edge points eA0D1 and eB0D1 to the first point of each arc
            ' before the strip between the arcs begins.
            ret.Add(eA0D1)
            ret.Add(arcStartA)
            ret.Add(eB0D1)
            ret.Add(arcStartB)
            ret.Add(eB0D1)
            ret.Add(arcStartA)
            ' Example: arc A at indices 10–13 and arc B at 14–17 give quadStep 4. This loop emits
            ' (10,11,14), (11,12,15) and (12,13,16).
            For i0 As Int32 = arcStartA To arcEndA - 1 Step 1
                ret.Add(i0)
                ret.Add(i0 + 1)
                ret.Add(i0 + quadStep)
            Next
            ' Continuing the example, this loop emits (15,14,11), (16,15,12) and (17,16,13), which
            ' closes each quad between the two arcs.
            For i0 As Int32 = arcStartB To arcEndB - 1 Step 1
                ret.Add(i0 + 1)
                ret.Add(i0)
                ret.Add(i0 - quadStep + 1)
            Next
            _generatedIndices = ret.ToArray
        End Sub

    End Class

    ''' <summary>
    ''' Wraps a flat triangle list of point indices. Edge and point lists are built lazily from it.
    ''' </summary>
    Public Class Poly

        Dim _triangleIndexes() As Int32
        Dim _definingIndexes() As Int32
        Dim _edgeIndexes() As Int32
        Dim _pointIndexes() As Int32

        Public Sub New(ByVal definingIndexes As Int32())
            ' The array is copied, so later changes to the caller's array do not affect this
            ' polygon.
            _definingIndexes = CType(definingIndexes.Clone, Int32())
        End Sub

        Public ReadOnly Property DefiningIndexes() As Int32()
            Get
                Return _definingIndexes
            End Get
        End Property

        Public ReadOnly Property EdgeIndexes() As Int32()
            Get
                If _edgeIndexes Is Nothing Then GenerateData()
                Return _edgeIndexes
            End Get
        End Property

        Public ReadOnly Property PointIndexes() As Int32()
            Get
                ' _edgeIndexes and _pointIndexes are assigned together in BuildTopology, so
                ' checking one of them is enough to know both exist.
                If _edgeIndexes Is Nothing Then GenerateData()
                Return _pointIndexes
            End Get
        End Property

        Public Sub GenerateData()
            BuildTopology()
        End Sub

        Public Function Clone() As IBFData.Poly
            ' Only the definition is copied; the clone rebuilds its edges and points the first
            ' time they are requested.
            Return New IBFData.Poly(CType(_definingIndexes.Clone, Int32()))
        End Function

        Private Sub BuildTopology()
            Dim edgeMap As New Dictionary(Of Int32, Dictionary(Of Int32, Boolean))
            Dim pointMap As New Dictionary(Of Int32, Boolean)
            Dim edges As New List(Of Int32)
            ' Reads the definition as triples. A length that is not a multiple of 3 makes i0 + 1
            ' or i0 + 2 run past the end.
            For i0 As Int32 = 0 To _definingIndexes.Length - 1 Step 3
                IBFData.MarkEdge(edgeMap, _definingIndexes(i0), _definingIndexes(i0 + 1))
                IBFData.MarkEdge(edgeMap, _definingIndexes(i0), _definingIndexes(i0 + 2))
                IBFData.MarkEdge(edgeMap, _definingIndexes(i0 + 1), _definingIndexes(i0 + 2))
            Next
            For Each startPoint As KeyValuePair(Of Int32, Dictionary(Of Int32, Boolean)) In edgeMap
                For Each endPoint As KeyValuePair(Of Int32, Boolean) In startPoint.Value
                    ' MarkEdge holds a Boolean for each edge, and only edges marked True are
                    ' output, as start/end pairs, with their endpoints collected.
                    If endPoint.Value Then
                        If Not pointMap.ContainsKey(startPoint.Key) Then pointMap.Add(startPoint.Key, True)
                        If Not pointMap.ContainsKey(endPoint.Key) Then pointMap.Add(endPoint.Key, True)
                        edges.Add(startPoint.Key)
                        edges.Add(endPoint.Key)
                    End If
                Next
            Next
            For Each pointIndex As Int32 In edges
                If Not pointMap.ContainsKey(pointIndex) Then pointMap.Add(pointIndex, True)
            Next
            _edgeIndexes = edges.ToArray
            ' The point list holds each qualifying index once, in the dictionary's key order.
            _pointIndexes = New Int32(pointMap.Count - 1) {}
            pointMap.Keys.CopyTo(_pointIndexes, 0)
        End Sub

    End Class

    Partial Public Class NurbSurface
        Dim _perimeterPoints() As Int32
        Dim _knotPoints() As Int32
        Dim _curvePoints() As Int32
        Dim _perimeterEdges() As Int32
        Dim _bezierCurves() As Int32
        Dim _controlEdges() As Int32
        Dim _facets() As Int32
        Dim _uCount As Int32
        Dim _vCount As Int32
        Dim _alongU As Boolean = True
        Dim _alongV As Boolean = True
        Dim _divisionsU As Int32 = 3
        Dim _divisionsV As Int32 = 3
        ''' <summary>
        ''' knotPoints is a row-major-sized grid; for example, widthU 3 and heightV 2 need exactly 6
        ''' indices, otherwise ArgumentOutOfRangeException is thrown.
        ''' </summary>
        Public Sub New(ByVal widthU As Int32, ByVal heightV As Int32, ByVal knotPoints As Int32())
            _knotPoints = knotPoints.Clone
            If _knotPoints.Length <> widthU * heightV Then Throw New ArgumentOutOfRangeException
            _vCount = heightV
            _uCount = widthU
        End Sub
        Public Sub New(ByVal widthU As Int32, ByVal heightV As Int32, ByVal knotPoints As Int32(), ByVal subDivide As Boolean)
            Me.New(widthU, heightV, knotPoints)
            _alongU = subDivide
            _alongV = subDivide
        End Sub
        Public Sub New(ByVal widthU As Int32, ByVal heightV As Int32, ByVal knotPoints As Int32(), ByVal subDivide As Int32)
            Me.New(widthU, heightV, knotPoints)
            ' A level of 0 turns off both directions, 1 subdivides along U only, and 2 or more
            ' subdivides along both.
            _alongU = subDivide > 0
            _alongV = subDivide > 1
        End Sub

        ''' <summary>
        ''' These properties return the stored arrays themselves, so any change a caller makes to an
        ''' element changes this surface.
        ''' </summary>
        Public ReadOnly Property PerimeterPoints() As Int32()
            Get
                Return _perimeterPoints
            End Get
        End Property

        Public ReadOnly Property KnotPoints() As Int32()
            Get
                Return _knotPoints
            End Get
        End Property

        Public ReadOnly Property CurvePoints() As Int32()
            Get
                Return _curvePoints
            End Get
        End Property

        Public ReadOnly Property BezierCurves() As Int32()
            Get
                Return _bezierCurves
            End Get
        End Property

        Public ReadOnly Property PerimeterEdges() As Int32()
            Get
                Return _perimeterEdges
            End Get
        End Property

        Public ReadOnly Property ControlEdges() As Int32()
            Get
                Return _controlEdges
            End Get
        End Property
    End Class

End Class
End Namespace
