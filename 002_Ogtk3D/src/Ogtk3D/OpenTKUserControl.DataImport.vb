' Turns mesh data into the control's drawing data: either one interleaved GPU vertex buffer plus
' an index buffer, or, while selecting, per-item access lists keyed by id. ImportData and
' ImportFacettedData lay the buffer out as a red marker vertex at slot 0, then facets, edges and
' points, each followed by reserved slots, and record each range's start and count in shared
' fields. BindData uploads the arrays and leaves the vertex buffer bound to ArrayBuffer. The three
' normal methods read and rewrite that buffer in place using ColorLoopStart and FacetCount.
' ClearData and the dynamic import zero those counts.
Imports OpenTK
Imports OpenTK.Graphics.OpenGL

Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits UserControl

#Region "BindData(ref Vertex[] vertexData, ref int[] indexData"

    ''' <summary>
    ''' Assigns the vertex and index data to the corresponding buffers.
    ''' </summary>
    ''' <param name="vertexData"></param>
    ''' <param name="indexData"></param>
    ''' <remarks></remarks>
    Public Sub BindData(ByRef vertexData As Vertex(), ByRef indexData As Integer())
        ' Old buffers are deleted first, so each call replaces the uploaded data instead of adding
        ' to it.
        Call DeleteGpuBuffers()

        If indexData IsNot Nothing Then
            If indexData.Count > 0 Then
                ' Byte size of the index data at 4 bytes per Integer; for example, 36 indices give
                ' 144 bytes. Empty or missing index data leaves no element buffer created.
                _deviceContextHandle = New IntPtr(indexData.Count * 4)

                GL.GenBuffers(1, _colorBufferHandle)
                GL.BindBuffer(BufferTarget.ElementArrayBuffer, _colorBufferHandle)
                GL.BufferData(BufferTarget.ElementArrayBuffer, _deviceContextHandle, indexData, BufferUsageHint.DynamicCopy)
            End If
        End If

        If vertexData IsNot Nothing Then
            ' Byte size at a 32-byte stride per Vertex, the same stride the normal methods use for
            ' their offsets; for example, 10 vertices give 320 bytes.
            _glContextHandle = New IntPtr(vertexData.Count * 32)

            GL.GenBuffers(1, _vboHandle)
            ' This buffer stays bound to ArrayBuffer after the call, and the GetBufferSubData and
            ' BufferSubData calls in the normal methods read and write through that binding.
            GL.BindBuffer(BufferTarget.ArrayBuffer, _vboHandle)
            GL.BufferData(BufferTarget.ArrayBuffer, _glContextHandle, vertexData, BufferUsageHint.DynamicCopy)
        End If

        ' Runs after the upload so the vertex pointers are set up against the buffer just bound.
        Call ConfigureVertexPointers()
    End Sub

#End Region

#Region "ClearData"

    ''' <summary>
    ''' Clears the user control.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearData()
        ' Clears the history, the access lists, the GPU buffers and the layout counts, so nothing
        ' is drawn afterwards.
        Call ResetHighlights()

        'Delete old history
        _history = New History()

        'Delete older Access Lists
        PointVertices = New Dictionary(Of Integer, Vertex)
        _lineVertices = New Dictionary(Of Integer, Vertex())
        _triangleVertices = New Dictionary(Of Integer, Vertex())

        Call DeleteGpuBuffers()
        ' With the counts at zero, SmoothVertexNormals and FlattenVertexNormals return at once
        ' until new data is imported.
        FacetCount = 0
        EdgeCount = 0
        PointCount = 0
        LastFacetIndex = 0
        ' Requests a repaint so the emptied state shows.
        Invalidate()
    End Sub

#End Region

#Region "SetBufferLayout"

    ''' <summary>
    ''' Sets the current buffer layout and the last used index.
    ''' </summary>
    ''' <param name="startFacets"></param>
    ''' <param name="endFacets"></param>
    ''' <param name="startEdges"></param>
    ''' <param name="endEdges"></param>
    ''' <param name="startPoints"></param>
    ''' <param name="endPoints"></param>
    Private Sub SetBufferLayout(ByVal startFacets As Integer, ByVal endFacets As Integer, ByVal startEdges As Integer, ByVal endEdges As Integer, ByVal startPoints As Integer, ByVal endPoints As Integer)
        ' Although named end, the second value of each pair is stored as a count, not as an end
        ' index.
        ColorLoopStart = startFacets
        FacetCount = endFacets

        EdgeStart = startEdges
        EdgeCount = endEdges

        PointStart = startPoints
        PointCount = endPoints

        ' Each end is a start plus a count in items: one vertex per point, two per edge, three per
        ' facet, using integer division. Example: facets 1 and 9, edges 10 and 4, and points 14
        ' and 3 give 4, 12 and 17, so LastFacetIndex is 17.
        Dim pointEnd As Integer = PointStart + PointCount
        Dim edgeEnd As Integer = EdgeStart + EdgeCount \ 2
        Dim facetEnd As Integer = ColorLoopStart + FacetCount \ 3

        LastFacetIndex = Math.Max(pointEnd, Math.Max(edgeEnd, facetEnd))
    End Sub

#End Region

#Region "Vertex manipulation"

    ''' <summary>
    ''' Used to manipulate vertex data. (e.g. smoothing is easily implemented.)
    ''' </summary>
    ''' <param name="vertexDictionary"></param>
    ''' <remarks></remarks>
    Public Sub ModifyVertexNormal(ByVal vertexDictionary As Dictionary(Of Vector3, Vector3))
        If vertexDictionary Is Nothing Then
            Exit Sub
        ElseIf vertexDictionary.Count = 0 Then
            Exit Sub
        End If

        ' FacetCount is a vertex count, not a triangle count; at 0 the array is empty and nothing
        ' is read or changed.
        Dim facetAccessArray(FacetCount - 1) As Vertex

        ' Reads the FacetCount facet vertices from byte ColorLoopStart * 32 of the buffer bound to
        ' ArrayBuffer. Example: ColorLoopStart 1 and FacetCount 9 read 9 vertices (288 bytes) from
        ' byte 32.
        Call GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(ColorLoopStart * 32), New IntPtr(FacetCount * 32), facetAccessArray)

        For facetIndex As Integer = 0 To facetAccessArray.Length - 1
            ' Positions are matched exactly as Vector3 keys, so a vertex whose position differs
            ' only slightly keeps its normal.
            If vertexDictionary.ContainsKey(facetAccessArray(facetIndex).Position) Then
                ' The vertex is replaced by one built from it and the mapped vector, which becomes
                ' its new normal.
                facetAccessArray(facetIndex) = New Vertex(facetAccessArray(facetIndex), vertexDictionary(facetAccessArray(facetIndex).Position))
            End If
        Next

        ' Writes the range back at the same offset. Unlike the other two normal methods, this one
        ' does not call Invalidate, so the change shows on the next repaint.
        Call GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(ColorLoopStart * 32), New IntPtr(FacetCount * 32), facetAccessArray)
    End Sub

    ''' <summary>
    ''' Smooths the current vertex normals.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SmoothVertexNormals()
        ' At 0 there is no facet range to read.
        If FacetCount = 0 Then
            Exit Sub
        End If

        Dim numberVisibleFacetVertices As Integer = FacetCount
        Dim facetAccessArray(numberVisibleFacetVertices - 1) As Vertex
        Call GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(ColorLoopStart * 32), New IntPtr(numberVisibleFacetVertices * 32), facetAccessArray)

        ' Maps each distinct position to the sum of the normals of all facet vertices there.
        ' Example: normals (0,0,1) and (1,0,0) at one position sum to (1,0,1), which becomes about
        ' (0.707,0,0.707) below.
        Dim helperDictionary As Dictionary(Of Vector3, Vector3) = New Dictionary(Of Vector3, Vector3)()
        Dim normalSetDuplicate As List(Of Vector3)

        For j = 0 To facetAccessArray.Length - 1
            If helperDictionary.ContainsKey(facetAccessArray(j).Position) Then
                helperDictionary(facetAccessArray(j).Position) += facetAccessArray(j).Normal
            Else
                helperDictionary.Add(facetAccessArray(j).Position, facetAccessArray(j).Normal)
            End If
        Next

        ' The keys are copied into a list so the loop can write into the dictionary without
        ' enumerating its key collection at the same time.
        normalSetDuplicate = New List(Of Vector3)(helperDictionary.Keys)

        For Each uniquePosition As Vector3 In normalSetDuplicate
            helperDictionary(uniquePosition) = helperDictionary(uniquePosition).Normalized()
        Next

        ' Every vertex takes the averaged normal of its position, so facets meeting at a corner
        ' shade continuously across it.
        For i = 0 To facetAccessArray.Length - 1
            facetAccessArray(i) = New Vertex(facetAccessArray(i), helperDictionary(facetAccessArray(i).Position))
        Next i


        Call GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(ColorLoopStart * 32), New IntPtr(numberVisibleFacetVertices * 32), facetAccessArray)

        Invalidate()
    End Sub

    ''' <summary>
    ''' Flattens the current vertex normals by using the facet normals as the vertex normals.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FlattenVertexNormals()
        If FacetCount = 0 Then
            Exit Sub
        End If

        Dim numberVisibleFacetVertices As Integer = FacetCount
        Dim facetAccessArray(numberVisibleFacetVertices - 1) As Vertex

        Call GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(ColorLoopStart * 32), New IntPtr(numberVisibleFacetVertices * 32), facetAccessArray)

        Dim normal As Vector3
        Dim index As Integer

        ' Treats each run of three vertices as one triangle; for example, FacetCount 9 visits i =
        ' 0, 3 and 6. When the count is not a multiple of three, the leftover vertices are not
        ' changed.
        For i As Integer = 0 To facetAccessArray.Length - 3 Step 3
            ' Uses (p1 - p0) x (p2 - p0), the same order as ImportData, so the side the normal
            ' points to follows the winding of the stored vertices.
            normal = Vector3.Cross((facetAccessArray(i + 1).Position - facetAccessArray(i).Position), (facetAccessArray(i + 2).Position - facetAccessArray(i).Position)).Normalized()

            For index = 0 To 2
                ' All three vertices get the same face normal, giving a hard shading edge at every
                ' triangle border.
                facetAccessArray(i + index) = New Vertex(facetAccessArray(i + index), normal)
            Next
        Next

        Call GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(ColorLoopStart * 32), New IntPtr(numberVisibleFacetVertices * 32), facetAccessArray)

        Invalidate()
    End Sub

#End Region

#Region "Data conversion"

    ''' <summary>
    ''' Builds the GPU vertex and index arrays from indexed vertices and lists of facet, edge and
    ''' point indices. It records where each range starts and how many vertices it has, then uploads
    ''' the result.
    ''' </summary>
    Public Sub ImportData(ByVal vertexData As Dictionary(Of Integer, Vertex), _
                          ByVal facetIndexData As List(Of Integer()), ByVal edgeIndexData As List(Of Integer()), ByVal pointIndexData As List(Of Integer))
        ' Only vertexData is checked; missing or empty vertex data leaves the current buffers and
        ' layout untouched.
        If vertexData Is Nothing Then
            Exit Sub
        ElseIf vertexData.Count = 0 Then
            Exit Sub
        End If

        BufferInitialized = 1

        ' Reserves slots for all facet, edge and point vertices, the reserved slots of each kind,
        ' and the marker. Example: 2 facets, 3 edges, 4 points and no reserved slots give 6 + 6 +
        ' 4 + 1 = 17. VB arrays declared with 17 as upper bound hold 18 elements.
        Dim totalSize = facetIndexData.Count * 3 + FacetBufferSize * 3 + edgeIndexData.Count * 2 + EdgeBufferSize * 2 + pointIndexData.Count + PointBufferSize + BufferInitialized
        Dim pColRelInd(totalSize) As Integer
        Dim vertexDataArray(totalSize) As Vertex

        Dim iCtr As Integer = 1
        Dim facetNormalRelativeIndex As Integer = 0

        Dim normal As Vector3

        ' This offset is added to each source index in pColRelInd. For facets it is 1, past the
        ' marker slot, and it is reset to the current slot before the edges and before the points.
        Dim relativeIndex As Integer = iCtr

        'Index 0 holds the red marker vertex.
        vertexDataArray(0) = New Vertex(_defaultPosition, Color.Red, 0)

        ColorLoopStart = 1

        '-------------------------------------------------------------------------
        ' facets
        For Each indexArray In facetIndexData
            ' Computes one flat normal per facet from its first three indices; all of the facet's
            ' vertices share it.
            normal = Vector3.Cross(vertexData(indexArray(1)).Position - vertexData(indexArray(0)).Position, vertexData(indexArray(2)).Position - vertexData(indexArray(0)).Position).Normalized()

            For Each index As Integer In indexArray
                pColRelInd(iCtr) = index + relativeIndex
                ' facetNormalRelativeIndex is the item id carried in each vertex. It steps once
                ' per facet, edge and point across all three sections, so ids do not repeat
                ' between facets, edges and points.
                vertexDataArray(iCtr) = New Vertex(vertexData(index), normal, facetNormalRelativeIndex)
                iCtr += 1
            Next

            facetNormalRelativeIndex += 1
        Next

        'Number of elements in current buffer.
        FacetStartIndex = iCtr
        ' Counts vertices, not facets: 2 triangles starting at slot 1 leave iCtr at 7, giving
        ' FacetCount 6.
        FacetCount = iCtr - ColorLoopStart

        If FacetBufferSize > 0 Then
            ' Fills FacetBufferSize reserved items of three vertices each after the facets,
            ' matching the space counted in totalSize.
            Call FillGridVertices(vertexDataArray, pColRelInd, iCtr, facetNormalRelativeIndex, FacetBufferSize, 3)
        End If
        '-------------------------------------------------------------------------

        '-------------------------------------------------------------------------
        ' edges
        EdgeStart = iCtr
        relativeIndex = iCtr

        For Each indexArray In edgeIndexData
            For Each index As Integer In indexArray
                pColRelInd(iCtr) = index + relativeIndex
                ' Edge vertices keep their source data but take _edgeColor; each edge gets one id
                ' shared by its two vertices.
                vertexDataArray(iCtr) = New Vertex(vertexData(index), _edgeColor, facetNormalRelativeIndex)
                iCtr += 1
            Next

            facetNormalRelativeIndex += 1
        Next

        'Number of elements in current buffer.
        EdgeEndIndex = iCtr
        EdgeCount = iCtr - EdgeStart

        If EdgeBufferSize > 0 Then
            Call FillGridVertices(vertexDataArray, pColRelInd, iCtr, facetNormalRelativeIndex, EdgeBufferSize, 2)
        End If
        '-------------------------------------------------------------------------

        '-------------------------------------------------------------------------
        ' points
        PointStart = iCtr
        relativeIndex = iCtr

        For Each index As Integer In pointIndexData
            pColRelInd(iCtr) = index + relativeIndex
            ' Each point is a single vertex with its own id, coloured _axisColor.
            vertexDataArray(iCtr) = New Vertex(vertexData(index), _axisColor, facetNormalRelativeIndex)

            iCtr += 1
            facetNormalRelativeIndex += 1
        Next

        'Number of elements in current buffer.
        TriangleEndIndex = iCtr
        PointCount = iCtr - PointStart

        If PointBufferSize > 0 Then
            Call FillGridVertices(vertexDataArray, pColRelInd, iCtr, facetNormalRelativeIndex, PointBufferSize, 1)
        End If
        '-------------------------------------------------------------------------

        ' The ids run from 0 to one below this.
        LastFacetIndex = facetNormalRelativeIndex

        Try
            Call BindData(vertexDataArray, pColRelInd)
        Catch ex As Exception
            Throw
        End Try

        ' Reached only after a successful upload, since a failure in BindData is rethrown before
        ' this line.
        Call ResetViews()
    End Sub

#End Region

#Region "Facetted data"

    ''' <summary>
    ''' Convenience overload: draws facets only, uses the default colours, uploads the buffers and
    ''' passes a feature angle of 360.
    ''' </summary>
    Public Sub ImportFacettedData(ByVal data As Vector3()(), ByRef vertexBuffer As Dictionary(Of Integer, Vertex), ByRef indexBuffer As List(Of Integer))
        ImportFacettedData(data, vertexBuffer, indexBuffer, True, False, False, Nothing, Nothing, Nothing, True, 360.0F)
    End Sub

    ''' <summary>
    ''' The caller chooses which kinds to draw; the colours fall back to their defaults and the
    ''' buffers are uploaded.
    ''' </summary>
    Public Sub ImportFacettedData(ByVal data As Vector3()(), ByRef vertexBuffer As Dictionary(Of Integer, Vertex), ByRef indexBuffer As List(Of Integer), ByVal drawFacets As Boolean, ByVal drawEdges As Boolean, ByVal drawPoints As Boolean)
        ImportFacettedData(data, vertexBuffer, indexBuffer, drawFacets, drawEdges, drawPoints, Nothing, Nothing, Nothing, True, 360.0F)
    End Sub

    Public Sub ImportFacettedData(ByVal data As Vector3()(), ByRef vertexBuffer As Dictionary(Of Integer, Vertex), ByRef indexBuffer As List(Of Integer), ByVal drawFacets As Boolean, ByVal drawEdges As Boolean, ByVal drawPoints As Boolean, ByRef facetColor As Nullable(Of Color), ByRef edgeColor As Nullable(Of Color), ByRef pointColor As Nullable(Of Color))
        ImportFacettedData(data, vertexBuffer, indexBuffer, drawFacets, drawEdges, drawPoints, facetColor, edgeColor, pointColor, True, 360.0F)
    End Sub

    ''' <summary>
    ''' Same defaults as above, except that the upload is optional.
    ''' </summary>
    Public Sub ImportFacettedData(ByVal data As Vector3()(), ByRef vertexBuffer As Dictionary(Of Integer, Vertex), ByRef indexBuffer As List(Of Integer), ByVal drawFacets As Boolean, ByVal drawEdges As Boolean, ByVal drawPoints As Boolean, ByRef facetColor As Nullable(Of Color), ByRef edgeColor As Nullable(Of Color), ByRef pointColor As Nullable(Of Color), ByVal assignBuffers As Boolean)
        ImportFacettedData(data, vertexBuffer, indexBuffer, drawFacets, drawEdges, drawPoints, facetColor, edgeColor, pointColor, assignBuffers, 360.0F)
    End Sub

    ''' <summary>
    ''' Builds the buffer layout from polygons given as position arrays. It appends into fresh
    ''' vertex and index collections, returns them through the ByRef parameters, and optionally
    ''' uploads them.
    ''' </summary>
    Public Sub ImportFacettedData(ByVal data As Vector3()(), ByRef vertexBuffer As Dictionary(Of Integer, Vertex), ByRef indexBuffer As List(Of Integer), _
                                        ByVal drawFacets As Boolean, ByVal drawEdges As Boolean, ByVal drawPoints As Boolean, _
                                        ByRef facetColor As Nullable(Of Color), ByRef edgeColor As Nullable(Of Color), ByRef pointColor As Nullable(Of Color), _
                                        ByVal assignBuffers As Boolean, ByVal featureAngleInDeg As Single)

        ' While selecting, the data goes to the access lists instead, and the ByRef collections
        ' are left as they were passed.
        If _isSelecting Then
            ImportDynamicFacettedData(data, drawFacets, drawEdges, drawPoints, facetColor, edgeColor, pointColor, featureAngleInDeg)
            Exit Sub
        End If

        ' Missing colours fall back to orange for facets, _edgeColor for edges and _axisColor for
        ' points.
        Dim fColor As Color = If(facetColor Is Nothing, Color.Orange, facetColor.Value)
        Dim eColor As Color = If(edgeColor Is Nothing, _edgeColor, edgeColor.Value)
        Dim pColor As Color = If(pointColor Is Nothing, _axisColor, pointColor.Value)

        Dim numberCount As Integer = 0
        ' dataCount starts at 1 because the marker vertex takes the first slot.
        Dim dataCount As Integer = 1

        BufferInitialized = 1

        If data IsNot Nothing AndAlso Not data.Length = 0 Then
            ' A Nothing vertexBuffer skips everything. Any other vertexBuffer is replaced by a new
            ' dictionary, so the caller's original instance is not filled.
            If vertexBuffer IsNot Nothing Then
                Try
                    vertexBuffer = New Dictionary(Of Integer, Vertex)
                    indexBuffer = New List(Of Integer)

                    ' The marker vertex is added first, so facets begin at slot 1 as
                    ' ColorLoopStart states.
                    Call AddVertex(vertexBuffer, Color.Red, New Vector3(0.0F), Vector3.UnitZ, 0, 0)

                    ColorLoopStart = 1
                    FacetCount = 0
                    FacetStartIndex = dataCount

                    '#######################################################
                    'facets

                    ' The reserved slots of each kind are appended whether or not that kind is
                    ' drawn, so the ids of the kinds after it stay where the id helpers expect.
                    If drawFacets Then
                        Call AppendFlatPolygons(data, vertexBuffer, indexBuffer, dataCount, numberCount, fColor)
                    End If
                    If FacetBufferSize > 0 Then
                        Call AppendGridVertices(vertexBuffer, indexBuffer, dataCount, numberCount, FacetBufferSize, 3)
                    End If
                    '#######################################################

                    '#######################################################
                    'edges

                    EdgeStart = vertexBuffer.Count
                    EdgeEndIndex = dataCount
                    EdgeCount = 0

                    ' Exactly 360 draws all edges, while any other value, including one above 360,
                    ' takes the crease path. ImportDynamicFacettedData instead treats any value
                    ' from 360 up as all edges.
                    If featureAngleInDeg = 360.0F Then
                        If drawEdges = True Then
                            Call BuildEdgeBuffers(data, vertexBuffer, indexBuffer, dataCount, numberCount, eColor)
                        End If
                    Else
                        If drawEdges = True Then
                            ' Converts degrees to radians; for example, 30 gives about 0.5236.
                            Call BuildCreaseEdgeMesh(data, vertexBuffer, indexBuffer, dataCount, numberCount, eColor, CType((featureAngleInDeg / 180.0F) * Math.PI, Single))
                        End If
                    End If
                    If EdgeBufferSize > 0 Then
                        Call AppendGridVertices(vertexBuffer, indexBuffer, dataCount, numberCount, EdgeBufferSize, 2)
                    End If
                    '#######################################################

                    '#######################################################
                    'points

                    PointStart = vertexBuffer.Count
                    TriangleEndIndex = dataCount
                    PointCount = 0

                    If drawPoints Then
                        ' Points are built by BuildTriangleBuffers using the point colour.
                        Call BuildTriangleBuffers(data, vertexBuffer, indexBuffer, dataCount, numberCount, pColor)
                    End If
                    If PointBufferSize > 0 Then
                        Call AppendGridVertices(vertexBuffer, indexBuffer, dataCount, numberCount, PointBufferSize, 1)
                    End If
                    '#######################################################
                    LastFacetIndex = numberCount
                Catch ex As Exception
                    Throw
                End Try

                ' With assignBuffers False, the collections and layout fields are still updated,
                ' but nothing is uploaded and ResetViews is not called.
                If assignBuffers Then
                    Try
                        Call BindData(vertexBuffer, indexBuffer)
                    Catch ex As Exception
                        Throw
                    End Try

                    Call ResetViews()
                End If
            End If
        End If
    End Sub
#End Region

#Region "Dynamic data"

    ''' <summary>
    ''' Fills the per-item access lists instead of GPU buffers. Triangles, edges and points are each
    ''' stored under a running id, and edges are filtered by the feature angle.
    ''' </summary>
    Public Sub ImportDynamicFacettedData(ByVal data As Vector3()(), ByVal drawFacets As Boolean, ByVal drawEdges As Boolean, ByVal drawPoints As Boolean, ByRef facetColor As Nullable(Of Color), ByRef edgeColor As Nullable(Of Color), ByRef pointColor As Nullable(Of Color), ByVal featureAngleInDeg As Single)
        Dim fColor As Color = If(facetColor Is Nothing, Color.Orange, facetColor.Value)
        Dim eColor As Color = If(edgeColor Is Nothing, _edgeColor, edgeColor.Value)
        Dim pColor As Color = If(pointColor Is Nothing, _axisColor, pointColor.Value)

        BufferInitialized = 1

        Dim index As Integer
        Dim normal As Vector3

        ' For example, 30 degrees gives about 0.5236 rad. This is compared against the angle
        ' between the two face normals stored for a shared edge.
        Dim featureAngleInRad As Single = CType((featureAngleInDeg / 180.0F) * Math.PI, Single)

        If data IsNot Nothing AndAlso data.Length > 0 Then
            Try
                ' Keyed by one edge endpoint, then by the other, and holds the normals of the
                ' triangles registered on that edge.
                Dim triangleNormalDictionary As Dictionary(Of Vector3, Dictionary(Of Vector3, List(Of Vector3))) = New Dictionary(Of Vector3, Dictionary(Of Vector3, List(Of Vector3)))()

                ' Records positions already emitted as points, so each distinct position yields
                ' one point.
                Dim helperDictionary As Dictionary(Of Vector3, Boolean) = New Dictionary(Of Vector3, Boolean)()

                Dim iCtr As Integer

                Dim edgeNormals As List(Of Vector3)

                ' iCtr numbers triangles, edges and points in the order met, and each item is
                ' stored under its id, which its pick colour encodes. A triangle's three vertices
                ' share one id. Kinds not drawn are left out.
                iCtr = 0

                'Access lists for the dynamic buffer mode.
                _triangleVertices = New Dictionary(Of Integer, Vertex())()
                _lineVertices = New Dictionary(Of Integer, Vertex())()
                PointVertices = New Dictionary(Of Integer, Vertex)()

                'only complete mesh is processed!
                'check feature angle and sort out the edges creating a feature (evaluated during insertion).
                If featureAngleInDeg >= 360.0F Then
                    ' Example with one triangle and all kinds drawn: the triangle gets id 0, its
                    ' three new edges get ids 1 to 3, and its three points get ids 4 to 6.
                    For Each dataArray In data
                        If dataArray.Length = 3 Then
                            ' Computed as (p2 - p0) x (p1 - p0), the opposite order to ImportData
                            ' and FlattenVertexNormals. Polygons of another length add no facet
                            ' and keep the previous normal, but their first three positions still
                            ' form edges.
                            normal = Vector3.Cross(dataArray(2) - dataArray(0), dataArray(1) - dataArray(0)).Normalized()
                            If drawFacets Then
                                _triangleVertices.Add(iCtr, New Vertex() {New Vertex(dataArray(0), normal, fColor, iCtr), New Vertex(dataArray(1), normal, fColor, iCtr), New Vertex(dataArray(2), normal, fColor, iCtr)})
                                iCtr += 1
                            End If
                        End If

                        ' Endpoints pass through OrderEndpoints before lookup, so an edge met from
                        ' two triangles is looked up under the same key pair.
                        Dim linePositions = OrderEndpoints(New Vector3() {dataArray(0), dataArray(1)})

                        ' The edge is added only when TryRegisterEdgeFace returns True; its
                        ' vertices carry the current triangle's normal.
                        If TryRegisterEdgeFace(triangleNormalDictionary, linePositions(0), linePositions(1), normal) AndAlso drawEdges Then
                            _lineVertices.Add(iCtr, New Vertex() {New Vertex(dataArray(0), normal, eColor, iCtr), New Vertex(dataArray(1), normal, eColor, iCtr)})
                            iCtr += 1
                        End If

                        linePositions = OrderEndpoints(New Vector3() {dataArray(0), dataArray(2)})

                        If TryRegisterEdgeFace(triangleNormalDictionary, linePositions(0), linePositions(1), normal) AndAlso drawEdges Then
                            _lineVertices.Add(iCtr, New Vertex() {New Vertex(dataArray(0), normal, eColor, iCtr), New Vertex(dataArray(2), normal, eColor, iCtr)})
                            iCtr += 1
                        End If

                        linePositions = OrderEndpoints(New Vector3() {dataArray(1), dataArray(2)})

                        If TryRegisterEdgeFace(triangleNormalDictionary, linePositions(0), linePositions(1), normal) AndAlso drawEdges Then
                            _lineVertices.Add(iCtr, New Vertex() {New Vertex(dataArray(1), normal, eColor, iCtr), New Vertex(dataArray(2), normal, eColor, iCtr)})
                            iCtr += 1
                        End If

                        ' Points come from every position of the polygon, not only the first
                        ' three, and the first polygon to reach a position sets that point's
                        ' normal.
                        For index = 0 To dataArray.Length - 1
                            If drawPoints AndAlso Not helperDictionary.ContainsKey(dataArray(index)) Then
                                helperDictionary.Add(dataArray(index), True)
                                PointVertices.Add(iCtr, New Vertex(dataArray(index), normal, pColor, iCtr))
                                iCtr += 1
                            End If
                        Next
                    Next dataArray
                Else
                    For Each dataArray In data
                        If dataArray.Length = 3 Then
                            normal = Vector3.Cross(dataArray(2) - dataArray(0), dataArray(1) - dataArray(0)).Normalized()
                            If drawFacets Then
                                _triangleVertices.Add(iCtr, New Vertex() {New Vertex(dataArray(0), normal, fColor, iCtr), New Vertex(dataArray(1), normal, fColor, iCtr), New Vertex(dataArray(2), normal, fColor, iCtr)})
                                iCtr += 1
                            End If
                        End If

                        Dim linePositions = OrderEndpoints(New Vector3() {dataArray(0), dataArray(1)})

                        ' A False result is followed by reading the two normals stored for this
                        ' edge, and the edge is drawn when they are at least featureAngleInRad
                        ' apart. At 30 degrees, faces at right angles (about 1.571 rad) give an
                        ' edge, but coplanar faces (0 rad) do not.
                        If Not TryRegisterEdgeFace(triangleNormalDictionary, linePositions(0), linePositions(1), normal) Then
                            edgeNormals = triangleNormalDictionary(linePositions(0))(linePositions(1))

                            If Vector3.CalculateAngle(edgeNormals(0), edgeNormals(1)) >= featureAngleInRad AndAlso drawEdges Then
                                _lineVertices.Add(iCtr, New Vertex() {New Vertex(dataArray(0), normal, eColor, iCtr), New Vertex(dataArray(1), normal, eColor, iCtr)})
                                iCtr += 1
                            End If
                        End If

                        linePositions = OrderEndpoints(New Vector3() {dataArray(0), dataArray(2)})

                        If Not TryRegisterEdgeFace(triangleNormalDictionary, linePositions(0), linePositions(1), normal) Then
                            edgeNormals = triangleNormalDictionary(linePositions(0))(linePositions(1))

                            If Vector3.CalculateAngle(edgeNormals(0), edgeNormals(1)) >= featureAngleInRad AndAlso drawEdges Then
                                _lineVertices.Add(iCtr, New Vertex() {New Vertex(dataArray(0), normal, eColor, iCtr), New Vertex(dataArray(2), normal, eColor, iCtr)})
                                iCtr += 1
                            End If
                        End If

                        linePositions = OrderEndpoints(New Vector3() {dataArray(1), dataArray(2)})

                        If Not TryRegisterEdgeFace(triangleNormalDictionary, linePositions(0), linePositions(1), normal) Then
                            edgeNormals = triangleNormalDictionary(linePositions(0))(linePositions(1))

                            If Vector3.CalculateAngle(edgeNormals(0), edgeNormals(1)) >= featureAngleInRad AndAlso drawEdges Then
                                _lineVertices.Add(iCtr, New Vertex() {New Vertex(dataArray(1), normal, eColor, iCtr), New Vertex(dataArray(2), normal, eColor, iCtr)})
                                iCtr += 1
                            End If
                        End If

                        For index = 0 To dataArray.Length - 1
                            If drawPoints AndAlso Not helperDictionary.ContainsKey(dataArray(index)) Then
                                helperDictionary.Add(dataArray(index), True)
                                PointVertices.Add(iCtr, New Vertex(dataArray(index), normal, pColor, iCtr))
                                iCtr += 1
                            End If
                        Next
                    Next dataArray
                End If

                ' The buffer layout is zeroed, so SmoothVertexNormals and FlattenVertexNormals
                ' return at once and ModifyVertexNormal reads nothing. In this mode the data lives
                ' only in the access lists.
                ColorLoopStart = 1
                FacetCount = 0
                EdgeStart = 0
                EdgeCount = 0
                PointStart = 0
                PointCount = 0
                LastFacetIndex = 0
            Catch ex As Exception
                Throw
            End Try

            ' Runs only when data was given; empty or missing data leaves the previous access
            ' lists in place.
            Call ResetViews()
        End If
    End Sub

#End Region

End Class
End Namespace
