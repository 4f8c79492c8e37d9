' Builds the vertex dictionary and index list that BindData receives, either from a mesh
' description (ImportMeshData) or as an empty reserved layout (GenerateBufferSpace).
' ImportMeshData turns faces, edges or points into arrays of positions and hands them to
' ImportFacettedData, then optionally recolours facet vertices by position. BuildTriangleBuffers,
' BuildEdgeBuffers and TryAddEdge append vertices to a shared dictionary keyed by vertex index,
' advancing vertexIndex and indice by reference. Along the way they set range fields such as
' PointStart, PointCount, EdgeStart, EdgeCount and the end indices, which mark where each kind of
' primitive sits in the combined buffer. Both public methods finish by calling BindData and then
' ResetViews, in that order.
Imports OpenTK

Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits UserControl

#Region "Public methods"


    ''' <summary>
    ''' edgeIndexes and pointIndexes are only read here, despite being ByRef, and only when
    ''' facetIndexes is empty, with edges taking priority over points.
    ''' </summary>
    Public Sub ImportMeshData(ByVal locations As List(Of Vector3), ByVal facetIndexes As List(Of Integer()), _
                                  ByRef edgeIndexes As List(Of Integer()),
                                  ByRef pointIndexes As List(Of Integer),
                                  ByVal vertexColor As Dictionary(Of Integer, Byte()),
                                  ByVal defaultColor As Nullable(Of Color),
                                  ByVal edgeColor As Nullable(Of Color),
                                  ByVal pointColor As Nullable(Of Color))

        ' Filled by ImportFacettedData, possibly recoloured below, then bound as one unit.
        Dim vertices As New Dictionary(Of Integer, Vertex)
        Dim indices As New List(Of Integer)

        Dim facettedLocations As New List(Of Vector3())

        Dim i As Integer

        ' Fan triangulation: a face of n indices gives n-2 triangles sharing its first corner, each
        ' its own entry. For example, the quad 0,1,2,3 gives 0,1,2 and 0,2,3.
        For i = 0 To facetIndexes.Count - 1
            Dim locs As New List(Of Vector3)
            ' Faces of one or two indices are kept as they are, as a single point or segment
            ' entry.
            If facetIndexes(i).Length > 2 Then
                For j = 1 To facetIndexes(i).Length - 2
                    facettedLocations.Add({locations(facetIndexes(i)(0)), locations(facetIndexes(i)(j)), locations(facetIndexes(i)(j + 1))})
                Next
                Continue For
            Else
                For j = 0 To facetIndexes(i).Length - 1
                    locs.Add(locations(facetIndexes(i)(j)))
                Next
            End If
            facettedLocations.Add(locs.ToArray)
        Next

        ' This fallback runs only when there are no faces: each edge becomes one entry, otherwise
        ' each listed point, otherwise every location becomes its own one-point entry.
        If locations.Count > 0 Then
            If facetIndexes.Count = 0 Then
                If edgeIndexes.Count > 0 Then 'lines
                    For i = 0 To edgeIndexes.Count - 1
                        Dim locs As New List(Of Vector3)
                        For j = 0 To edgeIndexes(i).Length - 1
                            locs.Add(locations(edgeIndexes(i)(j)))
                        Next
                        facettedLocations.Add(locs.ToArray)
                    Next
                ElseIf pointIndexes.Count > 0 Then
                    For i = 0 To pointIndexes.Count - 1
                        facettedLocations.Add(New Vector3() {locations(pointIndexes(i))})
                    Next
                Else
                    For i = 0 To locations.Count - 1
                        facettedLocations.Add(New Vector3() {locations(i)})
                    Next
                End If
            End If
        End If


        ' When nothing was produced, the existing buffers and views are left untouched.
        If facettedLocations.Count <> 0 Then

            ImportFacettedData(facettedLocations.ToArray, vertices, indices, True, True, True, defaultColor, edgeColor, pointColor, False)

            ' Colours are keyed by position, so every vertex at the same coordinates ends up with
            ' the same colour, whichever location index it came from.
            Dim locationColor As New Dictionary(Of Vector3, Byte())

            If vertexColor IsNot Nothing Then

                ' Keys at or beyond locations.Count are ignored. When two keys share a position,
                ' the later one in enumeration order wins; with indices 4 and 7 at the same point,
                ' whichever comes last sets the colour.
                For Each kv As KeyValuePair(Of Integer, Byte()) In vertexColor
                    If kv.Key < locations.Count Then
                        If Not locationColor.ContainsKey(locations(kv.Key)) Then
                            locationColor.Add(locations(kv.Key), kv.Value)
                            Continue For
                        End If
                    End If
                    If kv.Key < locations.Count Then
                        If locationColor.ContainsKey(locations(kv.Key)) Then
                            locationColor(locations(kv.Key)) = kv.Value
                        End If
                    End If
                Next

                ' The first FacetCount indices are the facet vertices.
                For i = 0 To FacetCount - 1
                    ' Positions with no colour entry fall back to the RGB of defaultColor, so this
                    ' recolouring needs defaultColor to hold a value whenever vertexColor is
                    ' given.
                    Dim vertexIndex As Integer = indices(i)
                    Dim loc As Vector3 = vertices(vertexIndex).Position
                    If locationColor.ContainsKey(loc) Then
                        vertices(vertexIndex) = New Vertex(vertices(vertexIndex), locationColor(loc))
                    Else
                        vertices(vertexIndex) = New Vertex(vertices(vertexIndex), New Byte() {defaultColor.Value.R,
                                                                                              defaultColor.Value.G,
                                                                                              defaultColor.Value.B})
                    End If
                Next

            End If

            ' Exceptions from BindData propagate unchanged, and ResetViews runs only after a
            ' successful bind.
            Try
                BindData(vertices, indices)
            Catch ex As Exception
                Throw
            End Try

            ResetViews()

        End If

    End Sub


    ''' <summary>
    ''' Lays out one marker vertex followed by reserved facet, edge and point blocks, so later
    ''' imports can fill slots without resizing the buffers.
    ''' </summary>
    Public Sub GenerateBufferSpace()
        Dim vertices As New Dictionary(Of Integer, Vertex)
        Dim indices As New List(Of Integer)

        Try

            Dim vertexIndex As Integer = 0
            Dim i As Integer = 1

            BufferInitialized = 1
            ' vertex buffer
            AddVertex(vertices, Color.Red, New Vector3(0F), Vector3.UnitZ, 0, 0)

            ColorLoopStart = 1
            ' Only reserved slots so far: no triangle, line or point is in use yet.
            FacetCount = 0
            FacetStartIndex = i

            ' Each block is filled by AppendGridVertices with the vertices per primitive (3, 2,
            ' then 1); a size of zero or less skips that block.
            If FacetBufferSize > 0 Then
                AppendGridVertices(vertices, indices, i, vertexIndex, FacetBufferSize, 3)
            End If

            ' EdgeStart and PointStart come from vertices.Count after the previous block, while
            ' EdgeEndIndex and TriangleEndIndex record i before the next block is appended.
            EdgeStart = vertices.Count
            EdgeCount = 0
            EdgeEndIndex = i

            If EdgeBufferSize > 0 Then
                AppendGridVertices(vertices, indices, i, vertexIndex, EdgeBufferSize, 2)
            End If

            PointStart = vertices.Count
            PointCount = 0
            TriangleEndIndex = i

            If PointBufferSize > 0 Then
                AppendGridVertices(vertices, indices, i, vertexIndex, PointBufferSize, 1)

            End If

            ' LastFacetIndex keeps vertexIndex as it stands after all three reservations.
            LastFacetIndex = vertexIndex

        Catch ex As Exception
            Throw
        End Try

        Try
            BindData(vertices, indices)
        Catch ex As Exception
            Throw
        End Try

        ResetViews()

    End Sub

    ''' <summary>
    ''' container and indices are appended to in place; vertexIndex and indice come back advanced
    ''' for the caller.
    ''' </summary>
    Private Sub BuildTriangleBuffers(ByRef vertices As Vector3()(), ByRef container As Dictionary(Of Integer, Vertex), ByRef indices As List(Of Integer), ByRef vertexIndex As Integer, ByRef indice As Integer, ByRef itemColor As Color)

        Dim v As Integer
        ' Keeps the starting vertexIndex so PointCount can be taken as the number of vertices this
        ' call adds.
        Dim i As Integer = vertexIndex
        PointStart = container.Count
        Dim j As Integer

        ' Tracks positions already emitted anywhere in this call: each distinct position yields
        ' one vertex and one index, so triangles (A,B,C) and (A,C,D) give four vertices, not six.
        Dim added As New Dictionary(Of Vector3, Boolean)

        For f = 0 To vertices.Length - 1
            ' Only the first three entries are used as corners; a fourth entry is read as the face
            ' normal.
            If vertices(f).Length > 2 Then
                For v = 0 To 2
                    If Not added.ContainsKey(vertices(f)(v)) Then
                        added.Add(vertices(f)(v), True)
                        Dim normal As Vector3
                        If vertices(f).Length = 3 Then
                            ' Cross of the edges 0→1 and 0→2, normalised; corners (0,0,0),
                            ' (1,0,0), (0,1,0) give (0,0,1).
                            normal = Vector3.Cross(vertices(f)(1) - vertices(f)(0), vertices(f)(2) - vertices(f)(0)).Normalized
                        ElseIf vertices(f).Length = 4 Then
                            normal = vertices(f)(3)
                        Else
                            ' With more than four entries, Continue For moves on to the next
                            ' corner of the same face, and the position stays recorded in added.
                            Continue For
                        End If
                        AddVertex(container, itemColor, vertices(f)(v), normal, vertexIndex, indice)
                        indices.Add(vertexIndex)
                        vertexIndex += 1
                        indice = indice + 1
                    End If
                Next
            Else
                ' Point and segment entries share a fixed, unnormalised (1,1,1) normal.
                Dim normal As New Vector3(1F, 1F, 1F)
                For j = 0 To vertices(f).Length - 1
                    If Not added.ContainsKey(vertices(f)(j)) Then
                        added.Add(vertices(f)(j), True)
                        AddVertex(container, itemColor, vertices(f)(j), normal, vertexIndex, indice)
                        indices.Add(vertexIndex)
                        vertexIndex += 1
                        indice = indice + 1
                    End If
                Next
            End If

        Next
        ' TriangleEndIndex is left at the next free vertex index.
        PointCount = vertexIndex - i
        added.Clear()
        added = Nothing
        TriangleEndIndex = vertexIndex

    End Sub


    ''' <summary>
    ''' Emits one segment from the first two entries when TryRegisterEdge reports it as new: two
    ''' vertices sharing one normal, so vertexIndex advances by 2 while indice advances by 1 per
    ''' segment.
    ''' </summary>
    Private Function TryAddEdge(ByVal vertices As Vector3(), ByRef segments As Dictionary(Of Vector3, Dictionary(Of Vector3, Boolean)), ByRef container As Dictionary(Of Integer, Vertex), ByRef indices As List(Of Integer), ByRef vertexIndex As Integer, ByRef indice As Integer, ByVal itemColor As Color, ByVal normal As Vector3) As Boolean
        Dim newLine() As Vector3 = OrderEndpoints(New Vector3() {vertices(0), vertices(1)})
        Dim isNew As Boolean = TryRegisterEdge(segments, newLine(0), newLine(1))
        If isNew = True Then
            indices.Add(vertexIndex)
            indices.Add(vertexIndex + 1)
            AddVertex(container, itemColor, newLine(0), normal, vertexIndex, indice)
            AddVertex(container, itemColor, newLine(1), normal, vertexIndex + 1, indice)
            vertexIndex += 2
            indice += 1
        End If

        Return isNew
    End Function

    Private Sub BuildEdgeBuffers(ByRef vertices As Vector3()(), ByRef container As Dictionary(Of Integer, Vertex), ByRef indices As List(Of Integer), ByRef vertexIndex As Integer, ByRef indice As Integer, ByRef itemColor As Color)

        EdgeStart = container.Count
        Dim startIndex As Integer = vertexIndex
        ' Maps a first endpoint to its registered second endpoints, so a segment shared by several
        ' faces is written only once per call.
        Dim segments As New Dictionary(Of Vector3, Dictionary(Of Vector3, Boolean))
        For f = 0 To vertices.Length - 1

            Dim normal As Vector3
            ' For entries of two points or more than four, no normal is set on this pass; because
            ' the Dim has no initializer, VB keeps the value from the previous face, which is the
            ' zero vector on the first pass.
            If vertices(f).Length = 3 Then
                normal = Vector3.Cross(vertices(f)(1) - vertices(f)(0), vertices(f)(2) - vertices(f)(0)).Normalized
            ElseIf vertices(f).Length = 4 Then
                normal = vertices(f)(3)
            ElseIf vertices(f).Length < 2 Then
                Continue For
            End If

            ' Endpoints pass through OrderEndpoints before lookup, so the segments key follows
            ' that order rather than the face's winding; a True result is treated as a new
            ' segment, as in TryAddEdge.
            Dim ret() As Vector3 = OrderEndpoints(New Vector3() {vertices(f)(0), vertices(f)(1)})
            Dim segmentExist As Boolean = TryRegisterEdge(segments, ret(0), ret(1))
            If segmentExist = True Then

                indices.Add(vertexIndex)
                indices.Add(vertexIndex + 1)

                AddVertex(container, itemColor, ret(0), normal, vertexIndex, indice)
                AddVertex(container, itemColor, ret(1), normal, vertexIndex + 1, indice)
                vertexIndex += 2
                indice += 1

            End If

            Dim ret2(), ret3() As Vector3

            ' Entries of three or four points also contribute edges 1–2 and 2–0; a fourth entry is
            ' the normal, not a corner.
            If vertices(f).Length >= 3 Then
                ret2 = OrderEndpoints(New Vector3() {vertices(f)(1), vertices(f)(2)})
                segmentExist = TryRegisterEdge(segments, ret2(0), ret2(1))
                If segmentExist = True Then

                    indices.Add(vertexIndex)
                    indices.Add(vertexIndex + 1)

                    AddVertex(container, itemColor, ret2(0), normal, vertexIndex, indice)
                    AddVertex(container, itemColor, ret2(1), normal, vertexIndex + 1, indice)
                    vertexIndex += 2
                    indice += 1

                End If

                ret3 = OrderEndpoints(New Vector3() {vertices(f)(2), vertices(f)(0)})
                segmentExist = TryRegisterEdge(segments, ret3(0), ret3(1))
                If segmentExist = True Then

                    indices.Add(vertexIndex)
                    indices.Add(vertexIndex + 1)

                    AddVertex(container, itemColor, ret3(0), normal, vertexIndex, indice)
                    AddVertex(container, itemColor, ret3(1), normal, vertexIndex + 1, indice)
                    vertexIndex += 2
                    indice += 1

                End If

            End If

        Next

        ' Counts vertices, two per new segment: two triangles whose shared edge is recognised as
        ' existing give five segments, so EdgeCount is 10.
        EdgeCount = vertexIndex - startIndex

        segments.Clear()
        segments = Nothing
        EdgeEndIndex = vertexIndex

    End Sub

#End Region


End Class
End Namespace
