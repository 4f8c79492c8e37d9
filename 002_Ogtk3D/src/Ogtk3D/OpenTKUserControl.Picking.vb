' Implements colour-based picking and highlighting for the control, plus the upload of vertex and
' index data to GPU buffers. RenderPickBuffer redraws the scene through HandleGlPaint and reads
' the pixel under the last mouse position. It turns that RGB into an item index and fetches the
' item's vertices, either from the bound vertex buffer or from the point, line and triangle
' dictionaries, then pairs them with a ray through the mouse point. HighlightItem and
' UnHighlightItem recolour an item's vertices in those same two stores, keeping its original
' colour in _selection so it can be restored. The buffer reads and writes address vertices by byte
' offset in whatever array buffer BindData left bound.
Imports Ogtk3D.Geometry

Imports OpenTK
Imports OpenTK.Graphics.OpenGL

Namespace Ogtk3D
    Partial Public Class OpenTKUserControl
        Inherits UserControl

#Region "Event handlers"

        ''' <summary>
        ''' Marks the key as handled, which stops default WinForms processing of it, then forwards
        ''' the same arguments to KeyUpPost subscribers.
        ''' </summary>
        Private Sub RaiseKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
            e.Handled = True
            RaiseEvent KeyUpPost(sender, e)
        End Sub

        ''' <summary>
        ''' Same pattern as RaiseKeyUp: the key-down is consumed here and re-raised as KeyDownPost.
        ''' </summary>
        Private Sub RaiseKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            e.Handled = True
            RaiseEvent KeyDownPost(sender, e)
        End Sub

        ''' <summary>
        ''' Same pattern for character input: handled first, then re-raised as KeyPressPost.
        ''' </summary>
        Private Sub RaiseKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
            e.Handled = True
            RaiseEvent KeyPressPost(sender, e)
        End Sub

#End Region

#Region "Highlights"

        ''' <summary>
        ''' Returns the three RGB bytes of one pixel at a window position, read from the current
        ''' read buffer. The current viewport is queried so the Y flip uses its height.
        ''' </summary>
        Private Shared Function ReadPixelColor(ByVal x As Integer, ByVal y As Integer) As Byte()
            Dim data(2) As Byte
            Dim viewport(3) As Integer
            GL.GetInteger(GetPName.Viewport, viewport)
            ' Window Y grows downward but GL reads from the bottom-left, so Y is flipped against
            ' the viewport height: with a height of 600 (rows 0 to 599), mouse Y 10 reads row 589.
            GL.ReadPixels(Of Byte)(x, viewport(3) - 1 - y, 1, 1, OpenTK.Graphics.OpenGL.PixelFormat.Rgb, OpenTK.Graphics.OpenGL.PixelType.UnsignedByte, data)
            Return data
        End Function

        ''' <summary>
        ''' Packs the three bytes as a base-256 number with red most significant. For example, bytes
        ''' (0, 1, 2) give 0*65536 + 1*256 + 2 = 258, and white (255, 255, 255) gives 16777215. The
        ''' bytes are multiplied by Integer values, so the arithmetic is done in Integer and cannot
        ''' overflow a Byte.
        ''' </summary>
        Private Shared Function DecodeColorIndex(ByVal rgb() As Byte) As Integer
            Return ((rgb(0) * CInt(256) * CInt(256)) + (rgb(1) * CInt(256)) + rgb(2) - 0) \ 1
        End Function

        ''' <summary>
        ''' Clears colour and depth to white. White is the colour RenderPickBuffer treats as
        ''' "nothing under the mouse", so any pixel no item covers reads back as a miss.
        ''' </summary>
        Private Sub ClearPickBuffer()
            If (_glReady) Then
                ' EnableBit and ColorBufferBit save the enable flags and the clear colour.
                ' PopAttrib then restores both, so the disables and the white clear colour only
                ' apply to this clear.
                GL.PushAttrib(AttribMask.EnableBit Or AttribMask.ColorBufferBit)
                GL.Disable(EnableCap.Fog)
                GL.Disable(EnableCap.Texture2D)
                GL.Disable(EnableCap.Dither)
                GL.Disable(EnableCap.Lighting)
                GL.Disable(EnableCap.LineStipple)
                GL.Disable(EnableCap.PolygonStipple)
                GL.Disable(EnableCap.CullFace)
                GL.Disable(EnableCap.Blend)
                GL.Disable(EnableCap.AlphaTest)
                GL.ClearColor(1.0F, 1.0F, 1.0F, 1.0F)
                GL.Clear(ClearBufferMask.ColorBufferBit Or ClearBufferMask.DepthBufferBit)
                GL.PopAttrib()
            End If
        End Sub

        ''' <summary>
        ''' Does nothing unless GL is ready and rendering is enabled. Otherwise it leaves
        ''' _currentIntersect as it was.
        ''' </summary>
        Private Sub RenderPickBuffer()
            If (_glReady) Then
                If (_isRenderEnabled) Then
                    ' Pure white decodes to the background set by ClearPickBuffer, not to an item.
                    Dim targetColor() As Byte = {255, 255, 255}
                    HandleGlPaint(Bootstrap.EmbeddedStrings.ReadString(6430), Nothing)
                    ' The pick pass has just drawn into the buffer, so the pixel under the stored
                    ' mouse position carries the colour-encoded index of the topmost item there.
                    Dim current As Byte() = ReadPixelColor(_lastMousePosition.X, _lastMousePosition.Y)
                    If (current.SequenceEqual(targetColor)) Then
                        ' A miss replaces the previous intersect with an empty one, so callers
                        ' never see a stale hit.
                        _currentIntersect = New Intersect()
                        Return
                    End If
                    Dim itemIndex = DecodeColorIndex(current)
                    ' Both arrays start with three zeroed slots. If neither fill method finds the
                    ' index, the Intersect is built from these defaults.
                    Dim pointIndexes(2) As Integer
                    Dim points(2) As Vector3

                    ' Indices below LastFacetIndex live in the GPU vertex buffer; the others are
                    ' looked up in the point, line and triangle dictionaries.
                    If itemIndex < LastFacetIndex Then
                        FillPrimitiveFromBuffer(itemIndex, points, pointIndexes)
                    Else
                        FillPrimitiveFromCache(itemIndex, points, pointIndexes)
                    End If

                    ' The ray is built from the same mouse position as the pixel read, so the
                    ' picked primitive and the ray refer to one screen point.
                    Dim pickRay As Ray = ScreenPointToRay(_lastMousePosition)
                    _currentIntersect = New Intersect(points, pointIndexes, itemIndex, pickRay, _lastMousePosition, Color.FromArgb(255, current(0), current(1), current(2)))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads the picked primitive's vertices back from the bound array buffer. Each Vertex is
        ''' 32 bytes, so vertex idx starts at byte idx*32. For example, a triangle at idx 10 reads
        ''' 96 bytes from offset 320. The ip values are vertex positions in the buffer (idx, idx+1,
        ''' ...), not item indices. If no Is*Index test matches, both arrays keep what the caller
        ''' passed.
        ''' </summary>
        Private Sub FillPrimitiveFromBuffer(ByVal index As Integer, ByRef points As Vector3(), ByRef ip As Integer())
            ' Triangle is tested before line and point, so the first matching classifier decides
            ' how many vertices are read.
            If (IsTriangleIndex(index)) Then
                Dim idx As Integer = GetTriangleIndex(index)
                Dim buff(2) As Vertex
                GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(96), buff)
                points = {buff(0).Position, buff(1).Position, buff(2).Position}
                ip = {idx, idx + 1, idx + 2}
            ElseIf (IsLineIndex(index)) Then
                Dim idx As Integer = GetLineIndex(index)
                Dim buff(1) As Vertex
                GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(64), buff)
                points = {buff(0).Position, buff(1).Position}
                ip = {idx, idx + 1}
            ElseIf (IsPointIndex(index)) Then
                Dim idx As Integer = GetPointIndex(index)
                Dim buff(0) As Vertex
                GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(32), buff)
                points = {buff(0).Position}
                ip = {idx}
            End If
        End Sub

        ''' <summary>
        ''' Looks the index up in the point dictionary first, then lines, then triangles, and
        ''' returns on the first hit. Each ip slot repeats the item index itself, since cached items
        ''' have no buffer position. A missing or Nothing dictionary is skipped, and if none holds
        ''' the key both arrays stay unchanged.
        ''' </summary>
        Private Sub FillPrimitiveFromCache(ByVal index As Integer, ByRef points As Vector3(), ByRef ip As Integer())
            If (PointVertices IsNot Nothing) Then
                If (PointVertices.ContainsKey(index)) Then
                    points = {PointVertices(index).Position}
                    ip = {index}
                    Return
                End If
            End If
            If (_lineVertices IsNot Nothing) Then
                If (_lineVertices.ContainsKey(index)) Then
                    points = {_lineVertices(index)(0).Position, _lineVertices(index)(1).Position}
                    ip = {index, index}
                    Return
                End If
            End If
            If (_triangleVertices IsNot Nothing) Then
                If (_triangleVertices.ContainsKey(index)) Then
                    points = {_triangleVertices(index)(0).Position, _triangleVertices(index)(1).Position, _triangleVertices(index)(2).Position}
                    ip = {index, index, index}
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds a pick ray through a mouse position. It unprojects the point twice, at depths 0
        ''' and 1, through the inverse of the camera's combined model-view and projection matrices,
        ''' and joins the two results. The viewport is read from GL so its width and height define
        ''' the screen-to-normalised mapping.
        ''' </summary>
        Private Function ScreenPointToRay(ByVal mouse As Point) As Ray
            ' http://nehe.gamedev.net/article/using_gluunproject/16013/
            Dim viewport(3) As Integer
            Dim modelView As Matrix4
            Dim projection As Matrix4

            modelView = _camera.ModelViewMatrix
            projection = _camera.ProjectionMatrix
            GL.GetInteger(GetPName.Viewport, viewport)
            Dim m As New Vector2(mouse.X, mouse.Y)
            Dim inverse As Matrix4 = Matrix4.Mult(modelView, projection)
            ' Inverting once here lets both unprojections reuse the same inverse matrix.
            inverse.Invert()
            Dim end0 As Vector3 = UnprojectScreenPoint(inverse, New Size(viewport(2), viewport(3)), m, 0.0F)
            Dim end1 As Vector3 = UnprojectScreenPoint(inverse, New Size(viewport(2), viewport(3)), m, 1.0F)
            Return New Ray(end0, end1)
        End Function

        ''' <summary>
        ''' Maps a pixel to normalised coordinates, transforms it by the given matrix and divides by
        ''' W. With an 800-pixel width, x 400 becomes 0 and x 0 becomes -1. Y is negated because
        ''' window rows grow downward: with a 600-pixel height, y 0 becomes +1.
        ''' </summary>
        Private Shared Function UnprojectScreenPoint(ByVal transform As Matrix4, ByVal viewportSize As Size, ByVal screenPoint As Vector2, ByVal depth As Single) As Vector3
            Dim v As New Vector4()

            v.X = 2.0F * screenPoint.X / CSng(viewportSize.Width) - 1.0F
            v.Y = -(2.0F * screenPoint.Y / CSng(viewportSize.Height) - 1.0F)
            v.Z = depth
            v.W = 1.0F

            Vector4.Transform(v, transform, v)
            ' Dividing by W turns the homogeneous result back into an ordinary 3D point.
            If (v.W > Single.Epsilon OrElse v.W < Single.Epsilon) Then
                v /= v.W
            End If

            Return New Vector3(v.X, v.Y, v.Z)
        End Function

        ''' <summary>
        ''' Recolours an item and records its original colour in _selection. An index already in
        ''' _selection is ignored, so a second call cannot overwrite the stored original with the
        ''' highlight colour. Items below LastFacetIndex are edited in the GPU buffer by read,
        ''' modify and write back; the rest are edited in the cached dictionaries. Invalidate then
        ''' triggers a repaint.
        ''' </summary>
        Public Sub HighlightItem(ByVal index As Integer, ByVal highlightColor As Color)
            If Not _selection.ContainsKey(index) Then
                If (_isSnapEnabled) Then
                    ' With snapping on, the highlight keeps its RGB but gets alpha 128, half
                    ' opacity.
                    highlightColor = Color.FromArgb(128, highlightColor)
                End If
                If (index < LastFacetIndex) Then
                    If (IsTriangleIndex(index)) Then
                        Dim idx As Integer = GetTriangleIndex(index)
                        Dim buff(2) As Vertex
                        GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(96), buff)
                        ' Only the first vertex's colour is saved, with a vertex count of 3.
                        ' UnHighlightItem later paints all three vertices with that one colour.
                        StoreOriginalColor(buff(0), index, 3)
                        For i As Integer = 0 To buff.Length - 1 Step 1
                            ApplyHighlightColor(buff(i), highlightColor)
                        Next
                        ' Writes the same 96-byte range back at the same offset, so only this
                        ' primitive's vertices change.
                        GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(96), buff)
                    ElseIf (IsLineIndex(index)) Then
                        Dim idx As Integer = GetLineIndex(index)
                        Dim buff(1) As Vertex
                        GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(64), buff)
                        StoreOriginalColor(buff(0), index, 2)
                        For i As Integer = 0 To buff.Length - 1 Step 1
                            ApplyHighlightColor(buff(i), highlightColor)
                        Next
                        GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(64), buff)
                    ElseIf (IsPointIndex(index)) Then
                        Dim idx As Integer = GetPointIndex(index)
                        Dim buff(0) As Vertex
                        GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(32), buff)
                        StoreOriginalColor(buff(0), index, 1)
                        For i As Integer = 0 To buff.Length - 1 Step 1
                            ApplyHighlightColor(buff(i), highlightColor)
                        Next
                        GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(32), buff)
                    End If
                ElseIf (PointVertices IsNot Nothing AndAlso PointVertices.ContainsKey(index)) Then
                    ' Point items are keyed by the item index directly, the same key
                    ' FillPrimitiveFromCache uses.
                    StoreOriginalColor(PointVertices(index), index, 1)
                    ApplyHighlightColor(PointVertices(index), highlightColor)
                ElseIf (_lineVertices IsNot Nothing AndAlso _lineVertices.ContainsKey(index)) Then
                    StoreOriginalColor(_lineVertices(index)(0), index, 2)
                    For i As Integer = 0 To 1 Step 1
                        ApplyHighlightColor(_lineVertices(index)(i), highlightColor)
                    Next
                ElseIf (_triangleVertices IsNot Nothing AndAlso _triangleVertices.ContainsKey(index)) Then
                    StoreOriginalColor(_triangleVertices(index)(0), index, 3)
                    For i As Integer = 0 To 2 Step 1
                        ApplyHighlightColor(_triangleVertices(index)(i), highlightColor)
                    Next
                End If
                Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Reverses HighlightItem. It paints every vertex of the item with the colour saved in
        ''' _selection, through the same buffer or dictionary branch, then removes the entry so the
        ''' item can be highlighted again. Indexes not in _selection are ignored.
        ''' </summary>
        Public Sub UnHighlightItem(ByVal index As Integer)
            If (_selection.ContainsKey(index)) Then
                Dim originalColor As Color = _selection.Item(index)

                If (index < LastFacetIndex) Then
                    If (IsTriangleIndex(index)) Then
                        Dim idx As Integer = GetTriangleIndex(index)
                        Dim buff(2) As Vertex
                        GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(96), buff)
                        For i As Integer = 0 To buff.Length - 1 Step 1
                            ApplyHighlightColor(buff(i), originalColor)
                        Next
                        GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(96), buff)
                    ElseIf (IsLineIndex(index)) Then
                        Dim idx As Integer = GetLineIndex(index)
                        Dim buff(1) As Vertex
                        GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(64), buff)
                        For i As Integer = 0 To buff.Length - 1 Step 1
                            ApplyHighlightColor(buff(i), originalColor)
                        Next
                        GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(64), buff)
                    ElseIf (IsPointIndex(index)) Then
                        Dim idx As Integer = GetPointIndex(index)
                        Dim buff(0) As Vertex
                        GL.GetBufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(32), buff)
                        For i As Integer = 0 To buff.Length - 1 Step 1
                            ApplyHighlightColor(buff(i), originalColor)
                        Next
                        GL.BufferSubData(Of Vertex)(BufferTarget.ArrayBuffer, New IntPtr(idx * 32), New IntPtr(32), buff)
                    End If
                ElseIf (PointVertices IsNot Nothing AndAlso PointVertices.ContainsKey(index)) Then
                    ApplyHighlightColor(PointVertices(index), originalColor)
                ElseIf (_lineVertices IsNot Nothing AndAlso _lineVertices.ContainsKey(index)) Then
                    For i As Integer = 0 To 1 Step 1
                        ApplyHighlightColor(_lineVertices(index)(i), originalColor)
                    Next
                ElseIf (_triangleVertices IsNot Nothing AndAlso _triangleVertices.ContainsKey(index)) Then
                    For i As Integer = 0 To 2 Step 1
                        ApplyHighlightColor(_triangleVertices(index)(i), originalColor)
                    Next
                End If
                ' The entry is removed only after the colours are restored, because the restore
                ' reads the saved colour from it.
                _selection.Remove(index)
                Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Copies all four channels, alpha included, into the vertex. This lets a restore also undo
        ''' the half alpha applied in snap mode.
        ''' </summary>
        Private Shared Sub ApplyHighlightColor(ByRef vert As Vertex, ByVal c As Color)
            vert.ColorA = c.A
            vert.ColorR = c.R
            vert.ColorG = c.G
            vert.ColorB = c.B
        End Sub

        ''' <summary>
        ''' Stores the vertex's ARGB as the item's original colour under the item index, along with
        ''' the vertex count n.
        ''' </summary>
        Private Sub StoreOriginalColor(ByVal v As Vertex, ByVal hash As Integer, ByVal n As Integer)
            Dim c As Color = Color.FromArgb(v.ColorA, v.ColorR, v.ColorG, v.ColorB)
            _selection.Add(hash, c, n)
        End Sub

        ''' <summary>
        ''' Restores every selected item through UnHighlightItem, which also removes it from
        ''' _selection. A final Invalidate requests the repaint even when nothing was selected.
        ''' </summary>
        Public Sub ResetHighlights()
            For Each i As Integer In _selection.SelectedIndexes
                UnHighlightItem(i)
            Next
            Invalidate()
        End Sub

        ''' <summary>
        ''' Deletes the vertex buffer and the element buffer that BindData made; 0 marks them gone.
        ''' </summary>
        Private Sub DeleteGpuBuffers()
            ' Zero is treated as "no buffer", so resetting the handle makes a repeated call skip
            ' the delete.
            If _vboHandle > 0 Then
                GL.DeleteBuffer(_vboHandle)
                _vboHandle = 0
            End If
            If _colorBufferHandle > 0 Then
                GL.DeleteBuffer(_colorBufferHandle)
                _colorBufferHandle = 0
            End If
        End Sub

        ''' <summary>
        ''' Describes the 32-byte Vertex layout for the currently bound array buffer: three float
        ''' normals at byte 0, three float positions at byte 12, and four unsigned-byte colour
        ''' channels after that. It must run after the array buffer is bound, since these offsets
        ''' are relative to that buffer.
        ''' </summary>
        Private Shared Sub ConfigureVertexPointers()
            GL.NormalPointer(NormalPointerType.Float, 32, New IntPtr(0))
            GL.VertexPointer(3, VertexPointerType.Float, 32, New IntPtr(12))
            GL.ColorPointer(4, ColorPointerType.UnsignedByte, 32, New IntPtr(24))
            GL.ColorPointer(4, ColorPointerType.UnsignedByte, 32, New IntPtr(28))
        End Sub

        ''' <summary>
        ''' Replaces the GPU data. It deletes the old buffers, uploads the indices as a
        ''' 4-bytes-per-entry element buffer and the dictionary values as a 32-bytes-per-vertex
        ''' array buffer, then sets the vertex pointers. For example, 100 vertices give 3200 bytes.
        ''' Vertices are stored in the dictionary's value order, so buffer offsets follow that
        ''' order, not the keys. Both buffers stay bound afterward, which the later GetBufferSubData
        ''' and BufferSubData calls depend on.
        ''' </summary>
        Public Sub BindData(ByRef vertexData As Dictionary(Of Integer, Vertex), ByRef indexData As List(Of Integer))
            DeleteGpuBuffers()
            If (indexData IsNot Nothing) Then
                ' An empty index list creates no element buffer, so _colorBufferHandle stays 0
                ' after the delete above.
                If (indexData.Count > 0) Then
                    _deviceContextHandle = New IntPtr(indexData.Count * 4)

                    GL.GenBuffers(1, _colorBufferHandle)
                    GL.BindBuffer(BufferTarget.ElementArrayBuffer, _colorBufferHandle)
                    GL.BufferData(Of Integer)(BufferTarget.ElementArrayBuffer, _deviceContextHandle, indexData.ToArray(), BufferUsageHint.DynamicCopy)
                End If
            End If
            If (vertexData IsNot Nothing) Then
                _glContextHandle = New IntPtr(vertexData.Count * 32)

                GL.GenBuffers(1, _vboHandle)
                GL.BindBuffer(BufferTarget.ArrayBuffer, _vboHandle)
                GL.BufferData(Of Vertex)(BufferTarget.ArrayBuffer, _glContextHandle, vertexData.Values.ToArray(), BufferUsageHint.DynamicCopy)
            End If
            ConfigureVertexPointers()
        End Sub

        ''' <summary>
        ''' Same upload as the dictionary overload, but list position i maps directly to byte offset
        ''' i*32 in the array buffer.
        ''' </summary>
        Public Sub BindData(ByRef vertexData As List(Of Vertex), ByRef indexData As List(Of Integer))
            DeleteGpuBuffers()
            If (indexData IsNot Nothing) Then
                If (indexData.Count > 0) Then
                    _deviceContextHandle = New IntPtr(indexData.Count * 4)

                    GL.GenBuffers(1, _colorBufferHandle)
                    GL.BindBuffer(BufferTarget.ElementArrayBuffer, _colorBufferHandle)
                    GL.BufferData(Of Integer)(BufferTarget.ElementArrayBuffer, _deviceContextHandle, indexData.ToArray(), BufferUsageHint.DynamicCopy)
                End If
            End If
            If (vertexData IsNot Nothing) Then
                _glContextHandle = New IntPtr(vertexData.Count * 32)

                GL.GenBuffers(1, _vboHandle)
                GL.BindBuffer(BufferTarget.ArrayBuffer, _vboHandle)
                GL.BufferData(Of Vertex)(BufferTarget.ArrayBuffer, _glContextHandle, vertexData.ToArray(), BufferUsageHint.DynamicCopy)
            End If
            ' Runs even when vertexData is Nothing, so the pointers then refer to whatever array
            ' buffer is still bound.
            ConfigureVertexPointers()
        End Sub

#End Region

    End Class
End Namespace
