' Manages the control's fixed-slot geometry on the GPU. Triangles, lines and points are written
' into reserved slots of the bound vertex buffer, and each slot's index-buffer entry sits
' BufferInitialized entries lower. Each add, update and remove passes the prior vertices to
' _history before changing anything, so the earlier state can be restored. Adds keep each slot's
' colour-index bytes, from which the item id is decoded. Item ids map to slots through one
' numbering over triangles, then lines, then points, and ids past that range are looked up in the
' point, line and triangle dictionaries instead. The buffer helpers act on whatever is bound to
' ArrayBuffer and ElementArrayBuffer, and the immediate-mode helpers draw the axes, the
' orbit-centre marker and a background quad.
Imports OpenTK
Imports OpenTK.Graphics.OpenGL
Imports negint = System.Int32
Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits UserControl

#Region "Axis fields/props and funcs"

    ''' <summary>
    ''' Draws unit-length red X, green Y and blue Z axes from the origin in immediate mode, and does
    ''' nothing until _isInitialized is set.
    ''' </summary>
    Private Sub DrawAxes()
        If _isInitialized Then
            Dim start As Vector3 = New Vector3(0, 0, 0)
            Dim length As Single = 1.0F

            ' Each axis is one Lines pair, so the colour set before a pair applies to both of its
            ' vertices, and all six vertices must stay between Begin and End.
            Gl.LineWidth(1.0F)
            Gl.Begin(PrimitiveType.Lines)
            Gl.Color3(Color.Red)
            Gl.Vertex3(start)
            Gl.Vertex3(start.X + length, start.Y, start.Z)

            Gl.Color3(Color.Green)
            Gl.Vertex3(start)
            Gl.Vertex3(start.X, start.Y + length, start.Z)

            Gl.Color3(Color.Blue)
            Gl.Vertex3(start)
            Gl.Vertex3(start.X, start.Y, start.Z + length)
            Gl.End()
        End If
    End Sub

#End Region

#Region "Orbit Center point fields/props and funcs"
    'to draw a point at the camera's orbit center'

    Private Sub DrawPoints()
        ' The orbit-centre marker is drawn only while _isCullingEnabled is true, at
        ' _camera.OrbitCenter with _pointDrawSize and _pointColor.
        If _isCullingEnabled Then
            Gl.PointSize(_pointDrawSize)
            Gl.Begin(PrimitiveType.Points)
            Gl.Color3(_pointColor)
            Gl.Vertex3(_camera.OrbitCenter)
            Gl.End()
        End If
    End Sub
#End Region

#Region "Add Points/TRIs/Lines (updated with VBO)"

    ''' <summary>
    ''' Writes the first three vertices into the next free triangle slots at FacetStartIndex. Extra
    ''' vertices are ignored, and fewer than three do nothing.
    ''' </summary>
    Public Sub AddStaticTri(vertices As Vertex())
        If (vertices Is Nothing) Then Exit Sub   'below require 3 verts
        If Not (vertices.Length >= 3) Then Exit Sub

        ' When lines or points exist, the add is refused unless three slots remain before
        ' EdgeStart or PointStart. With EdgeStart 30, FacetStartIndex 27 passes because 27 > 27 is
        ' false, but 28 is refused.
        If (EdgeCount > 0) AndAlso (FacetStartIndex > EdgeStart - 3) Then Exit Sub
        If (PointCount > 0) AndAlso (FacetStartIndex > PointStart - 3) Then Exit Sub

        ' Both reads cover the same three slots, because the index entry for a vertex slot sits
        ' BufferInitialized entries lower.
        Dim oldIndexes = ReadIndexBuffer(FacetStartIndex - BufferInitialized, 3)
        Dim modifiedVertices = ReadVertexBuffer(FacetStartIndex, 3)

        ' The slot's pick id is decoded from the colour-index bytes of its first vertex, and the
        ' old vertices and indices go to history before they are overwritten.
        Dim itemId = DecodeColorIndex(New Byte() {modifiedVertices(0).ColorIndexR, modifiedVertices(0).ColorIndexG, modifiedVertices(0).ColorIndexB})
        _history.Addition(itemId, 3, modifiedVertices, oldIndexes)

        ' Only position, normal and ARGB colour are copied, so the colour-index bytes and the
        ' slot's pick id stay in place. The index buffer is not written.
        For index = 0 To 2
            modifiedVertices(index).Position = vertices(index).Position
            modifiedVertices(index).Normal = vertices(index).Normal
            modifiedVertices(index).ColorA = vertices(index).ColorA
            modifiedVertices(index).ColorR = vertices(index).ColorR
            modifiedVertices(index).ColorG = vertices(index).ColorG
            modifiedVertices(index).ColorB = vertices(index).ColorB
        Next
        WriteVertexBuffer(FacetStartIndex, 3, modifiedVertices)

        ' Both values advance only after the write, which keeps FacetStartIndex on the next free
        ' slot.
        FacetStartIndex += 3
        FacetCount += 3
    End Sub

    ''' <summary>
    ''' Builds three vertices that share one face normal and passes them to the Vertex() overload,
    ''' which does the capacity checks.
    ''' </summary>
    Public Sub AddStaticTri(positions As Vector3(), colors As Color())
        If positions Is Nothing Then Exit Sub
        If Not (positions.Length >= 3) Then Exit Sub
        If (colors Is Nothing OrElse colors.Length = 0) Then Exit Sub

        Dim verts As Vertex() = New Vertex(2) {}

        ' The normal is the normalized cross product of the two edges from positions(0). The
        ' counter-clockwise points (0,0,0), (1,0,0), (0,1,0) give (0,0,1).
        Dim tNormal As Vector3 = Vector3.Cross(positions(1) - positions(0), positions(2) - positions(0)).Normalized()
        ' One colour paints all three vertices. With two colours only the third vertex gets
        ' colors(1). Three or more give one colour each, and any extras are ignored.
        Select Case colors.Length
            Case 1
                verts(0) = New Vertex(positions(0), tNormal, colors(0))
                verts(1) = New Vertex(positions(1), tNormal, colors(0))
                verts(2) = New Vertex(positions(2), tNormal, colors(0))
            Case 2
                verts(0) = New Vertex(positions(0), tNormal, colors(0))
                verts(1) = New Vertex(positions(1), tNormal, colors(0))
                verts(2) = New Vertex(positions(2), tNormal, colors(1))
            Case Is >= 3
                verts(0) = New Vertex(positions(0), tNormal, colors(0))
                verts(1) = New Vertex(positions(1), tNormal, colors(1))
                verts(2) = New Vertex(positions(2), tNormal, colors(2))
        End Select

        AddStaticTri(verts)
    End Sub

    ''' <summary>
    ''' Single-colour form of the triangle add: it uses the same face normal and leaves capacity
    ''' checks to the Vertex() overload.
    ''' </summary>
    Public Sub AddStaticTri(positions As Vector3(), color As Color)
        If positions Is Nothing Then Exit Sub
        If Not (positions.Length >= 3) Then Exit Sub

        Dim verts As Vertex() = New Vertex(2) {}

        Dim tNormal As Vector3 = Vector3.Cross(positions(1) - positions(0), positions(2) - positions(0)).Normalized()
        verts(0) = New Vertex(positions(0), tNormal, color)
        verts(1) = New Vertex(positions(1), tNormal, color)
        verts(2) = New Vertex(positions(2), tNormal, color)

        AddStaticTri(verts)
    End Sub

    ''' <summary>
    ''' Line counterpart of the Vertex() triangle add. It takes the first two vertices, keeps each
    ''' slot's colour-index bytes, and advances EdgeEndIndex and EdgeCount by two.
    ''' </summary>
    Public Sub AddStaticLine(vertices As Vertex())
        If (vertices Is Nothing) OrElse (vertices.Length < 2) Then Exit Sub

        ' Lines fill slots upward toward PointStart and are refused once fewer than two slots
        ' remain before it.
        If (PointCount > 0) AndAlso (EdgeEndIndex > PointStart - 2) Then Exit Sub

        ' The old index entries and vertices at the two slots are read back so _history can
        ' restore them.
        Dim oldIndexes = ReadIndexBuffer(EdgeEndIndex - BufferInitialized, 2)
        Dim modifiedVertices = ReadVertexBuffer(EdgeEndIndex, 2)

        Dim itemId = DecodeColorIndex(New Byte() {modifiedVertices(0).ColorIndexR, modifiedVertices(0).ColorIndexG, modifiedVertices(0).ColorIndexB})
        _history.Addition(itemId, 2, modifiedVertices, oldIndexes)

        For index = 0 To 1
            modifiedVertices(index).Position = vertices(index).Position
            modifiedVertices(index).Normal = vertices(index).Normal
            modifiedVertices(index).ColorA = vertices(index).ColorA
            modifiedVertices(index).ColorR = vertices(index).ColorR
            modifiedVertices(index).ColorG = vertices(index).ColorG
            modifiedVertices(index).ColorB = vertices(index).ColorB
        Next
        WriteVertexBuffer(EdgeEndIndex, 2, modifiedVertices)

        EdgeEndIndex += 2
        EdgeCount += 2
    End Sub

    Public Sub AddStaticLine(positions As Vector3(), colors As Color())
        If positions Is Nothing Then Exit Sub
        If Not (positions.Length >= 2) Then Exit Sub
        If (colors Is Nothing OrElse colors.Length = 0) Then Exit Sub

        ' The capacity check is repeated here, so no vertices are built for a line that the
        ' Vertex() overload would refuse.
        If (PointCount > 0) AndAlso (EdgeEndIndex > PointStart - 2) Then Exit Sub

        Dim verts As Vertex() = New Vertex(1) {}
        ' One colour paints both ends. Two or more give one colour each, and any extras are
        ' ignored.
        Select Case colors.Length
            Case 1
                verts(0) = New Vertex(positions(0), colors(0))
                verts(1) = New Vertex(positions(1), colors(0))
            Case Is >= 2
                verts(0) = New Vertex(positions(0), colors(0))
                verts(1) = New Vertex(positions(1), colors(1))
        End Select

        AddStaticLine(verts)
    End Sub

    ''' <summary>
    ''' Single-colour line add. It uses only the first two positions and checks the same slot limit
    ''' before building vertices.
    ''' </summary>
    Public Sub AddStaticLine(positions As Vector3(), color As Color)
        If positions Is Nothing OrElse positions.Length < 2 Then Exit Sub
        If PointCount > 0 AndAlso EdgeEndIndex > PointStart - 2 Then Exit Sub

        Dim verts As Vertex() = New Vertex(1) {}
        verts(0) = New Vertex(positions(0), color)
        verts(1) = New Vertex(positions(1), color)

        AddStaticLine(verts)
    End Sub

    ''' <summary>
    ''' Points are written at TriangleEndIndex, which grows by one per point alongside PointCount.
    ''' No slot limit is checked here.
    ''' </summary>
    Public Sub AddStaticPoint(vert As Vertex)

        Dim oldIndexes = ReadIndexBuffer(TriangleEndIndex - BufferInitialized, 1)
        Dim modifiedVertices = ReadVertexBuffer(TriangleEndIndex, 1)

        Dim itemId = DecodeColorIndex(New Byte() {modifiedVertices(0).ColorIndexR, modifiedVertices(0).ColorIndexG, modifiedVertices(0).ColorIndexB})
        _history.Addition(itemId, 1, modifiedVertices, oldIndexes)

        modifiedVertices(0).Position = vert.Position
        modifiedVertices(0).Normal = vert.Normal
        modifiedVertices(0).ColorA = vert.ColorA
        modifiedVertices(0).ColorR = vert.ColorR
        modifiedVertices(0).ColorG = vert.ColorG
        modifiedVertices(0).ColorB = vert.ColorB

        WriteVertexBuffer(TriangleEndIndex, 1, modifiedVertices)

        TriangleEndIndex += 1
        PointCount += 1
    End Sub

    ''' <summary>
    ''' Wraps a position and colour in a Vertex and defers to the Vertex overload.
    ''' </summary>
    Public Sub AddStaticPoint(position As Vector3, color As Color)

        Dim vert As New Vertex(position, color)
        AddStaticPoint(vert)
    End Sub
#End Region

#Region "IndexMapping Helper Methods"

    ''' <summary>
    ''' Items share one numbering, with triangles first, then lines, then points, each kind with
    ''' its reserved slots. The first id of a kind follows from where its slots start, so items
    ''' added into the reserve keep the ids their slots carry. Triangle item 2 maps to vertex slot
    ''' ColorLoopStart + 6.
    ''' </summary>
    Private Function GetTriangleIndex(index As Integer) As Integer
        ' Each triangle takes three consecutive slots from ColorLoopStart.
        Return ColorLoopStart + index * 3
    End Function

    ''' <summary>
    ''' Uses integer division. With ColorLoopStart 10 and EdgeStart 40, line ids start at 10.
    ''' </summary>
    Private Function FirstLineId() As Integer
        Return (EdgeStart - ColorLoopStart) \ 3
    End Function

    ''' <summary>
    ''' With PointStart 60 as well, point ids start at 10 + 20 \ 2 = 20.
    ''' </summary>
    Private Function FirstPointId() As Integer
        Return FirstLineId() + (PointStart - EdgeStart) \ 2
    End Function

    Private Function GetLineIndex(index As Integer) As Integer
        ' With those values, line id 12 maps to slot 40 + (12 - 10) * 2 = 44.
        Return EdgeStart + (index - FirstLineId()) * 2
    End Function

    Private Function GetPointIndex(index As Integer) As Integer
        ' With those values, point id 23 maps to slot 60 + 3 = 63.
        Return PointStart + (index - FirstPointId())
    End Function

    Private Function IsTriangleIndex(index As Integer) As Boolean
        Return index >= ColorLoopStart - BufferInitialized AndAlso index < FirstLineId()
    End Function

    Private Function IsLineIndex(index As Integer) As Boolean
        Return index >= FirstLineId() AndAlso index < FirstPointId()
    End Function

    Private Function IsPointIndex(index As Integer) As Boolean
        ' Point ids run up to LastFacetIndex, the same bound IsValidIndex uses, so a valid id that
        ' fits none of the kinds has no slot to change.
        Return index >= FirstPointId() AndAlso index < LastFacetIndex
    End Function

    ''' <summary>
    ''' Only the upper bound is checked here. The Is*Index tests decide the kind, and an index from
    ''' LastFacetIndex on falls through to the dictionary-held items.
    ''' </summary>
    Private Function IsValidIndex(index As Integer) As Boolean
        Return index < LastFacetIndex
    End Function

#End Region

#Region "VBO/IBO buffer access"

    ''' <summary>
    ''' Offsets and counts are in four-byte index entries, so offset 6 starts at byte 24. The data
    ''' comes from whatever buffer is bound to ElementArrayBuffer.
    ''' </summary>
    Private Shared Function ReadIndexBuffer(offset As Integer, count As Integer) As Integer()
        Dim rawIndices As UInteger() = New UInteger(count - 1) {}
        Dim indices As Integer() = New Integer(count - 1) {}
        GL.GetBufferSubData(Of UInteger)(BufferTarget.ElementArrayBuffer, New IntPtr(offset * 4), New IntPtr(count * 4), rawIndices)
        For i As Integer = 0 To rawIndices.Length - 1
            ' CInt throws OverflowException for a stored value above Int32.MaxValue.
            indices(i) = CInt(rawIndices(i))
        Next
        Return indices
    End Function

    Private Shared Function ReadVertexBuffer(offset As Integer, count As Integer) As Vertex()
        Dim vertices As Vertex() = New Vertex(count - 1) {}
        ' Each vertex is taken as 32 bytes, so slot 5 starts at byte 160. This constant and the
        ' ones in WriteVertexBuffer must match the Vertex layout.
        GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(offset * 32), New IntPtr(count * 32), vertices)
        Return vertices
    End Function

    Private Shared Sub WriteIndexBuffer(offset As Integer, count As Integer, data As Integer())
        ' Integers are written into four-byte index entries. Non-negative values keep the same
        ' bits as the unsigned values ReadIndexBuffer reads.
        GL.BufferSubData(Of Integer)(BufferTarget.ElementArrayBuffer, New IntPtr(offset * 4), New IntPtr(count * 4), data)
    End Sub

    Private Shared Sub WriteVertexBuffer(offset As Integer, count As Integer, data As Vertex())
        GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(offset * 32), New IntPtr(count * 32), data)
    End Sub

    ''' <summary>
    ''' Blanks an item rather than growing anything. Indices become a fresh zeroed array, and
    ''' vertices keep their other fields through ReDim Preserve while each position is set from
    ''' _defaultPosition. Both caller arrays are replaced through ByRef.
    ''' </summary>
    Private Sub ResizeBuffers(ByRef indices As Integer(), ByRef vertices As Vertex(), count As Integer)
        indices = New Integer(count - 1) {}
        ReDim Preserve vertices(count - 1)
        For i As Integer = 0 To count - 1
            indices(i) = 0
            vertices(i).Position = New Vector3(_defaultPosition)
        Next
    End Sub

#End Region

#Region "Remove/Update Points/Lines/Tris (updated with VBO)"

    ''' <summary>
    ''' Removal takes one of two paths. Ids below LastFacetIndex are blanked in their buffer slots.
    ''' Other ids are deleted from the point, line or triangle dictionary, checked in that order, so
    ''' the first one holding the id wins.
    ''' </summary>
    Public Sub RemoveItem(index As Integer)

        ' negint is an alias for Int32.
        Dim dsIndex As negint
        If _glReady = False Then Exit Sub

        If IsValidIndex(index) Then

            Dim modifiedRangeOffsets As Integer() = New Integer(2) {}
            Dim reMoldedVertices As Vertex() = New Vertex(2) {}
            Dim itmLength As Integer = 0

            If IsTriangleIndex(index) Then
                dsIndex = GetTriangleIndex(index)
                itmLength = 3
            ElseIf IsLineIndex(index) Then
                dsIndex = GetLineIndex(index)
                itmLength = 2
            ElseIf IsPointIndex(index) Then
                dsIndex = GetPointIndex(index)
                itmLength = 1
            End If

            ' An id below LastFacetIndex that fits no kind leaves itmLength at 0 and changes
            ' nothing, but the control is still invalidated.
            If itmLength > 0 Then

                modifiedRangeOffsets = ReadIndexBuffer(dsIndex - BufferInitialized, itmLength)
                reMoldedVertices = ReadVertexBuffer(dsIndex, itmLength)
                ' History gets the slot contents before ResizeBuffers zeroes the indices and moves
                ' the positions. Both buffers are then written back over the same slots, while the
                ' counters and free-slot positions stay as they are.
                _history.Removal(index, itmLength, reMoldedVertices, modifiedRangeOffsets)
                ResizeBuffers(modifiedRangeOffsets, reMoldedVertices, itmLength)
                WriteIndexBuffer(dsIndex - BufferInitialized, itmLength, modifiedRangeOffsets)
                WriteVertexBuffer(dsIndex, itmLength, reMoldedVertices)
            End If

        ElseIf PointVertices IsNot Nothing AndAlso PointVertices.ContainsKey(index) Then
            ' For dictionary items, history gets the id itself in place of index-buffer entries.
            _history.Removal(index, 1, New Vertex() {PointVertices(index)}, New Integer() {index})
            Dim success As Boolean = PointVertices.Remove(index)
        ElseIf _lineVertices IsNot Nothing AndAlso _lineVertices.ContainsKey(index) Then
            _history.Removal(index, 2, New Vertex() {_lineVertices(index)(0), _lineVertices(index)(1)}, New Integer() {index})
            _lineVertices.Remove(index)
        ElseIf _triangleVertices IsNot Nothing AndAlso _triangleVertices.ContainsKey(index) Then
            _history.Removal(index, 3, New Vertex() {_triangleVertices(index)(0), _triangleVertices(index)(1), _triangleVertices(index)(2)}, New Integer() {index})
            Dim success As Boolean = _triangleVertices.Remove(index)
        End If
        ' Every path past the _glReady check requests a repaint, including an id that matched
        ' nothing.
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Moves an item's vertices but keeps their normals and colours, so a moved triangle keeps its
    ''' old face normal. A null or too-short newLocations changes nothing.
    ''' </summary>
    Public Sub UpdateItem(index As Integer, newLocations As Vector3())

        Dim dsIndex As negint
        If _glReady = False Then Exit Sub

        Dim indx As Integer

        If IsValidIndex(index) Then
            Dim modifiedRangeOffsets As Integer() = New Integer(2) {}
            Dim reMoldedVertices As Vertex() = New Vertex(2) {}
            Dim itmLength As Integer = 0

            If IsTriangleIndex(index) Then
                dsIndex = GetTriangleIndex(index)
                itmLength = 3
            ElseIf IsLineIndex(index) Then
                dsIndex = GetLineIndex(index)
                itmLength = 2
            ElseIf IsPointIndex(index) Then
                dsIndex = GetPointIndex(index)
                itmLength = 1
            End If

            If itmLength > 0 Then
                ' Buffer items need at least as many positions as the item has vertices, and any
                ' extra positions are ignored.
                If newLocations IsNot Nothing AndAlso newLocations.Length >= itmLength Then

                    modifiedRangeOffsets = ReadIndexBuffer(dsIndex - BufferInitialized, itmLength)
                    reMoldedVertices = ReadVertexBuffer(dsIndex, itmLength)
                    _history.Modification(index, itmLength, reMoldedVertices, modifiedRangeOffsets)

                    For indx = 0 To itmLength - 1
                        reMoldedVertices(indx).Position = newLocations(indx)
                    Next
                    WriteVertexBuffer(dsIndex, itmLength, reMoldedVertices)
                End If
            End If

        ElseIf PointVertices IsNot Nothing AndAlso PointVertices.ContainsKey(index) Then
            If newLocations Is Nothing OrElse newLocations.Length < 1 Then Exit Sub

            _history.Modification(index, 1, New Vertex() {PointVertices(index)}, New Integer() {index})
            ' The stored vertex is copied, changed and written back into the dictionary under the
            ' same id.
            Dim modifiedVertex As Vertex = PointVertices(index).Clone()
            modifiedVertex.Position = newLocations(0)
            PointVertices(index) = modifiedVertex

        ElseIf _lineVertices IsNot Nothing AndAlso _lineVertices.ContainsKey(index) Then
            If newLocations Is Nothing OrElse newLocations.Length < 2 Then Exit Sub

            _history.Modification(index, 2, New Vertex() {_lineVertices(index)(0), _lineVertices(index)(1)}, New Integer() {index})
            ' The loop stops after two entries, so only the first two positions are used. Each
            ' entry of the stored array is replaced in place.
            For indx = 0 To newLocations.Length - 1 'Length 2
                If indx > 1 Then
                    Exit For
                End If
                Dim modifiedVertex As Vertex = _lineVertices(index)(indx).Clone()
                modifiedVertex.Position = newLocations(indx)
                _lineVertices(index)(indx) = modifiedVertex
            Next

        ElseIf _triangleVertices IsNot Nothing AndAlso _triangleVertices.ContainsKey(index) Then
            If newLocations Is Nothing OrElse newLocations.Length < 3 Then Exit Sub

            _history.Modification(index, 3, New Vertex() {_triangleVertices(index)(0), _triangleVertices(index)(1), _triangleVertices(index)(2)}, New Integer() {index})
            ' Likewise, only the first three positions reach the stored triangle array.
            For indx = 0 To newLocations.Length - 1 'Length 3
                If indx > 2 Then
                    Exit For
                End If
                Dim modifiedVertex As Vertex = _triangleVertices(index)(indx).Clone()
                modifiedVertex.Position = newLocations(indx)
                _triangleVertices(index)(indx) = modifiedVertex
            Next

        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Routes ids the same way as the position overload, but whole vertices replace the stored
    ''' ones.
    ''' </summary>
    Public Sub UpdateItem(index As Integer, newVertices As Vertex())

        Dim dsIndex As negint
        If _glReady = False Then Exit Sub

        Dim indx As Integer

        If IsValidIndex(index) Then
            Dim modifiedRangeOffsets As Integer() = New Integer(2) {}
            Dim reMoldedVertices As Vertex() = New Vertex(2) {}
            Dim itmLength As Integer = 0

            If IsTriangleIndex(index) Then
                dsIndex = GetTriangleIndex(index)
                itmLength = 3
            ElseIf IsLineIndex(index) Then
                dsIndex = GetLineIndex(index)
                itmLength = 2
            ElseIf IsPointIndex(index) Then
                dsIndex = GetPointIndex(index)
                itmLength = 1
            End If

            If itmLength > 0 Then
                If newVertices IsNot Nothing AndAlso newVertices.Length >= itmLength Then

                    modifiedRangeOffsets = ReadIndexBuffer(dsIndex - BufferInitialized, itmLength)
                    reMoldedVertices = ReadVertexBuffer(dsIndex, itmLength)
                    _history.Modification(index, itmLength, reMoldedVertices, modifiedRangeOffsets)
                    ' As in the add methods, position, normal and the ARGB colour come from the
                    ' caller's vertices, and the index colour stays the item's own pick id.
                    For indx = 0 To itmLength - 1
                        reMoldedVertices(indx) = New Vertex(newVertices(indx), newVertices(indx).Normal, index)
                    Next
                    WriteVertexBuffer(dsIndex, itmLength, reMoldedVertices)
                End If
            End If

        ElseIf PointVertices IsNot Nothing AndAlso PointVertices.ContainsKey(index) Then
            If newVertices Is Nothing OrElse newVertices.Length < 1 Then Exit Sub

            _history.Modification(index, 1, New Vertex() {PointVertices(index)}, New Integer() {index})
            ' Dictionary items take the caller's vertex as given, colour-index bytes included,
            ' whereas buffer items keep their pick id.
            PointVertices(index) = newVertices(0)

        ElseIf _lineVertices IsNot Nothing AndAlso _lineVertices.ContainsKey(index) Then
            If newVertices Is Nothing OrElse newVertices.Length < 2 Then Exit Sub

            _history.Modification(index, 2, New Vertex() {_lineVertices(index)(0), _lineVertices(index)(1)}, New Integer() {index})
            For indx = 0 To newVertices.Length - 1 'Length 2
                If indx > 1 Then
                    Exit For
                End If
                _lineVertices(index)(indx) = newVertices(indx)
            Next

        ElseIf _triangleVertices IsNot Nothing AndAlso _triangleVertices.ContainsKey(index) Then
            If newVertices Is Nothing OrElse newVertices.Length < 3 Then Exit Sub

            _history.Modification(index, 3, New Vertex() {_triangleVertices(index)(0), _triangleVertices(index)(1), _triangleVertices(index)(2)}, New Integer() {index})
            ' Only the first three vertices are stored, and each one replaces the matching entry
            ' of the triangle's array.
            For indx = 0 To newVertices.Length - 1 'Length 3
                If indx > 2 Then
                    Exit For
                End If
                _triangleVertices(index)(indx) = newVertices(indx)
            Next

        End If
        Me.Invalidate()
    End Sub

#End Region

#Region "Orbit center overlay render code"
    ''' <summary>
    ''' DepthFunction.Always draws the marker over all geometry. Less is set afterwards, rather than
    ''' whatever function was set before.
    ''' </summary>
    Private Sub RenderPointsOverlay()
        GL.DepthFunc(DepthFunction.Always)
        DrawPoints()
        GL.DepthFunc(DepthFunction.Less)
    End Sub
#End Region

#Region "Planes/Grids IMM render code"

    ''' <summary>
    ''' Draws a full-view quad just inside the far plane through an orthographic projection centred
    ''' on the view. An 800×600 view gives left -400, right 400, top -300 and bottom 300.
    ''' </summary>
    Private Sub RenderFrame()
        If _glReady Then
            Dim viewWidth As Single = OpenGlView.Width
            Dim viewHeight As Single = OpenGlView.Height
            Dim top As Single = -viewHeight / 2.0F
            Dim left As Single = -viewWidth / 2.0F
            Dim bottom As Single = viewHeight / 2.0F
            Dim right As Single = viewWidth / 2.0F
            ' With FarPlane 1000 the quad sits at -999.99, just in front of the far clip plane, so
            ' it is not clipped away.
            Dim farClipBorder As Single = -_camera.FarPlane + 0.01F

            ResetStatics()
            ' The background is drawn whatever the cull mode, which PopAttrib restores.
            GL.PushAttrib(AttribMask.EnableBit)
            GL.Disable(EnableCap.CullFace)
            ' With depth testing disabled, OpenGL also skips depth-buffer writes, so the quad
            ' neither hides nor is hidden by later geometry.
            GL.Disable(EnableCap.DepthTest)
            SetOrthoProjection(left, top, right, bottom)
            ResetStatics()
            DrawQuad(left, top, right, bottom, farClipBorder)
            ResetStatics()
            RestoreMatrices()
            ' Depth testing is turned on before PopAttrib, which then restores every enable flag
            ' that PushAttrib saved, cull face included.
            GL.Enable(EnableCap.DepthTest)
            GL.PopAttrib()
            ResetStatics()
        End If
    End Sub

#End Region

End Class
End Namespace
