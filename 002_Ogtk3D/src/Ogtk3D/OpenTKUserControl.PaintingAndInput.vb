' Draws the 3D view into the OpenGL child control and turns mouse input on it into camera moves
' and picking. HandleGlPaint and RenderScene each draw either the visible frame or, when the
' sender's text equals the selection marker, a pick pass that is never shown; only the visible
' frame swaps buffers and raises Refreshed. HitTestShapes draws each given shape in a colour built
' from its index and reads one pixel back to find the hit. All three share _isRenderEnabled as a
' guard: each exits while it is False, clears it while drawing and sets it again at the end. The
' mouse handlers share _isWireframe (button held) and _isShaded (no move yet), so only a press and
' release with no move event between them counts as a click.
Imports OpenTK
Imports OpenTK.Graphics.OpenGL
Imports System.Drawing.Imaging
Imports OpenTK.Graphics
Imports OpenTK.Input

Namespace Ogtk3D

Partial Public Class OpenTKUserControl
    Inherits System.Windows.Forms.UserControl

#Region "Painting"

    ''' <summary>
    ''' Paint handler for the OpenGL control; makes its context current before any GL call so the
    ''' drawing goes to this control.
    ''' </summary>
    Private Sub HandleGlPaint(sender As Object, e As System.EventArgs)
        If Not _glReady OrElse Not _isRenderEnabled Then Exit Sub
        OpenGlView.MakeCurrent()

        ' While _isSelecting is set, the frame is drawn by RenderScene, which leaves out the
        ' shader-drawn lines, points and surfaces below. _isPanning records that this branch has
        ' run once, so its two log entries are written only on the first such frame.
        If _isSelecting Then
            If Not _isPanning AndAlso _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6382))
            End If
            Me.RenderScene(sender, e)
            If Not _isPanning Then
                If _isLogEnabled Then
                    AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6407))
                End If
                _isPanning = True
            End If
            Exit Sub
        End If

        ' Cleared while drawing so that a nested paint or a HitTestShapes call returns at once;
        ' both endings of this method set it back to True.
        _isRenderEnabled = False
        Dim sw As New Stopwatch()
        sw.Start()

        ' The selection pass is told apart only by the sender's text matching the marker that
        ' RenderPickBuffer sends. That pass draws pick colours and is never shown.
        Dim selection As Boolean = sender.ToString() = Bootstrap.EmbeddedStrings.ReadString(6430)

        ResetStatics()

        If Not selection Then
            GL.Clear(ClearBufferMask.DepthBufferBit)
            GL.ClearColor(Color.LightBlue)
        Else
            ClearPickBuffer()
        End If

        _camera.ApplyValuesToGL = True
        _camera.SetupGLRenderMatrix()

        GL.UseProgram(0)

        ' The frame and, later, the overlay and axes belong only to the visible pass; the pick
        ' pass draws geometry and the shader passes alone.
        If Not selection Then
            RenderFrame()
            ResetStatics()
        End If

        DrawGeometry(selection)
        ResetStatics()

        ' Push matrix
        GL.MatrixMode(MatrixMode.Projection)
        ' Both matrix stacks keep the camera for the shader draws, which read it from the
        ' fixed-function matrices. The pops below restore them for RenderPointsOverlay and DrawAxes.
        GL.PushMatrix()

        GL.MatrixMode(MatrixMode.Modelview)
        GL.PushMatrix()

        ' Setting Buffers
        GL.BindBuffer(BufferTarget.ArrayBuffer, _vboHandle)
        GL.BindBuffer(BufferTarget.ElementArrayBuffer, _colorBufferHandle)

        ' Setting Shader to use
        GL.UseProgram(_baseProgram)

        BindUniforms(_baseProgram, False)

        ' Initialize locations
        _frameCounter = GL.GetAttribLocation(_baseProgram, "vVertex")
        ' In this method _frameCounter, _vertexCount and _faceCount hold attribute locations, not
        ' counts; -1 means the program lacks that input.
        _faceCount = GL.GetAttribLocation(_baseProgram, "vColor")

        ' Initialize Verts array
        If _frameCounter > -1 Then
            GL.EnableVertexAttribArray(_frameCounter)
            ' Each vertex takes 32 bytes: normal at byte 0, position at 12, display colour at 24
            ' and pick colour at 28. So the position of vertex 2 starts at byte 2*32+12 = 76.
            GL.VertexAttribPointer(_frameCounter, 3, VertexAttribPointerType.Float, False, 32, 12)
        End If

        ' Initialize Colors array
        If _faceCount > -1 AndAlso Not selection Then
            GL.EnableVertexAttribArray(_faceCount)
            GL.VertexAttribPointer(_faceCount, 4, VertexAttribPointerType.UnsignedByte, True, 32, 24)
        ElseIf _faceCount > -1 Then
            If selection Then
                GL.EnableVertexAttribArray(_faceCount)
                GL.VertexAttribPointer(_faceCount, 4, VertexAttribPointerType.UnsignedByte, True, 32, 28)
            End If
        End If

        ' Draw lines and points first
        If _colorBufferHandle > 0 AndAlso _showGrid Then
            ' In the pick pass lines are drawn only when _showBounds is set and use
            ' UniformLineWidth; the visible pass draws them whenever _showGrid is set, with
            ' AxisLineWidth.
            If selection AndAlso _showBounds Then
                GL.LineWidth(UniformLineWidth)
                GL.DrawArrays(PrimitiveType.Lines, EdgeStart, EdgeCount)
            ElseIf Not selection Then
                GL.LineWidth(AxisLineWidth)
                GL.DrawArrays(PrimitiveType.Lines, EdgeStart, EdgeCount)
            End If
        End If

        If _colorBufferHandle > 0 AndAlso _showAxes Then
            ' Points follow the same pattern: in the pick pass they need _useAntialiasing as well
            ' as _showAxes.
            If selection AndAlso _useAntialiasing Then
                GL.PointSize(UniformPointSize)
                GL.DrawArrays(PrimitiveType.Points, PointStart, PointCount)
            ElseIf Not selection Then
                GL.PointSize(ColoredPointSize)
                GL.DrawArrays(PrimitiveType.Points, PointStart, PointCount)
            End If
        End If

        ' Draw elements surfaces
        If selection Then
            ' The pick pass keeps the base program and sets _vertexCount to -1, so no normal array
            ' is enabled for its surfaces.
            GL.UseProgram(_baseProgram)
            BindUniforms(_baseProgram, False)
            ' Initialize locations
            _frameCounter = GL.GetAttribLocation(_baseProgram, "vVertex")
            _vertexCount = -1
            _faceCount = GL.GetAttribLocation(_baseProgram, "vColor")
        Else
            GL.UseProgram(_overlayProgram)
            BindUniforms(_overlayProgram, True)
            ' Initialize locations
            _frameCounter = GL.GetAttribLocation(_overlayProgram, "vVertex")
            _vertexCount = GL.GetAttribLocation(_overlayProgram, "vNormal")
            _faceCount = GL.GetAttribLocation(_overlayProgram, "vColor")
        End If

        ' Surfaces need a positive buffer handle, a vColor input and _isLoaded; in the pick pass
        ' they are also drawn only when _showNormals is set.
        If _colorBufferHandle > 0 AndAlso _faceCount > -1 AndAlso _isLoaded Then
            ' Initialize Verts array
            If _frameCounter > -1 Then
                GL.EnableVertexAttribArray(_frameCounter)
                GL.VertexAttribPointer(_frameCounter, 3, VertexAttribPointerType.Float, False, 32, 12)
            End If

            If Not selection Then
                If _vertexCount > -1 Then
                    GL.EnableVertexAttribArray(_vertexCount)
                    GL.VertexAttribPointer(_vertexCount, 3, VertexAttribPointerType.Float, False, 32, 0)
                End If

                ' Initialize Vec4 array - Colors
                GL.EnableVertexAttribArray(_faceCount)
                GL.VertexAttribPointer(_faceCount, 4, VertexAttribPointerType.UnsignedByte, True, 32, 24)

                GL.DrawArrays(PrimitiveType.Triangles, ColorLoopStart, FacetCount)
            ElseIf _showNormals Then
                ' Initialize Vec4 array - Colors
                GL.EnableVertexAttribArray(_faceCount)
                GL.VertexAttribPointer(_faceCount, 4, VertexAttribPointerType.UnsignedByte, True, 32, 28)

                GL.DrawArrays(PrimitiveType.Triangles, ColorLoopStart, FacetCount)
            End If
        End If

        ' Clean up
        GL.MatrixMode(MatrixMode.Projection)
        ' These pops match the two pushes above, so the camera matrices reach the overlay
        ' unchanged by the shader draws.
        GL.PopMatrix()

        GL.MatrixMode(MatrixMode.Modelview)
        GL.PopMatrix()

        If Not selection Then

            ' Un-use Shader
            GL.UseProgram(0)

            RenderPointsOverlay()
            ResetStatics()
            DrawAxes(45.0F, 45.0F, 30.0F, 2.0F)
            ResetStatics()
        End If

        ResetStatics()
        ' Waits for all GL work to end, so the stopwatch time covers the finished drawing.
        GL.Finish()

        ' Swap buffers
        If Not selection Then
            OpenGlView.SwapBuffers()
            sw.Stop()
            ' Stores the elapsed time in milliseconds.
            _elapsedSeconds = sw.Elapsed.TotalMilliseconds
            _isRenderEnabled = True
            RaiseEvent Refreshed(sender, e)
        Else
            sw.Stop()
            _elapsedSeconds = sw.Elapsed.TotalMilliseconds
            _isRenderEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Draws the same stages as HandleGlPaint but without the shader-drawn lines, points and
    ''' surfaces, writing a log step after each stage when logging is on.
    ''' </summary>
    Private Sub RenderScene(sender As Object, e As System.EventArgs)
        If Not _glReady OrElse Not _isRenderEnabled Then Exit Sub

        _isRenderEnabled = False
        Dim sw As New Stopwatch()
        sw.Start()

        Dim selection As Boolean = sender.ToString() = Bootstrap.EmbeddedStrings.ReadString(6430)

        If _isLogEnabled Then
            AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6445) & AppLog.LogStep.ToString())
        End If

        ResetStatics()

        If Not selection Then
            GL.Clear(ClearBufferMask.DepthBufferBit)
            GL.ClearColor(Color.LightBlue)
        Else
            ClearPickBuffer()
        End If

        If _isLogEnabled Then AppLog.WriteIncStep()

        _camera.ApplyValuesToGL = True
        _camera.SetupGLRenderMatrix()

        If _isLogEnabled Then AppLog.WriteIncStep()

        If Not selection Then
            RenderFrame()
            ResetStatics()
        End If

        If _isLogEnabled Then AppLog.WriteIncStep()

        DrawGeometry(selection)
        ResetStatics()

        If _isLogEnabled Then AppLog.WriteIncStep()

        If Not selection Then
            ' Un-use Shader
            If Not _isSelecting Then
                GL.UseProgram(0)
            End If

            RenderPointsOverlay()
            ResetStatics()
            DrawAxes(45.0F, 45.0F, 30.0F, 2.0F)
            ResetStatics()
        End If

        If _isLogEnabled Then AppLog.WriteIncStep()

        ResetStatics()
        GL.Finish()

        ' Swap buffers
        If Not selection Then
            OpenGlView.SwapBuffers()
            sw.Stop()
            _elapsedSeconds = sw.Elapsed.TotalMilliseconds
            _isRenderEnabled = True
            RaiseEvent Refreshed(sender, e)
        Else
            sw.Stop()
            _elapsedSeconds = sw.Elapsed.TotalMilliseconds
            _isRenderEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Returns the index of the shape drawn at hitTestLocation, or -1 for a miss, a busy or unready
    ''' view, or a null or empty array.
    ''' </summary>
    Public Function HitTestShapes(ByVal shapes() As Ogtk3D.Geometry.Shape, ByVal hitTestLocation As Point) As Integer
        If Not _glReady OrElse Not _isRenderEnabled OrElse
               shapes Is Nothing OrElse shapes.Length = 0 Then Return -1
        _isRenderEnabled = False
        OpenGlView.MakeCurrent()
        Dim sw As New Stopwatch()
        sw.Start()

        ResetStatics()

        ' Set background color
        GL.ClearColor(Color.White)

        ' Clears colour as well as depth, so any pixel no shape covers reads back as white.
        GL.Clear(ClearBufferMask.DepthBufferBit Or ClearBufferMask.ColorBufferBit)

        ' Do transformations
        _camera.ApplyValuesToGL = True
        _camera.SetupGLRenderMatrix()

        GL.UseProgram(0)

        ' One immediate-mode batch draws every shape; the colour set before a shape's triangles
        ' applies to all of its vertices, so the colour at a pixel names the shape.
        GL.Begin(PrimitiveType.Triangles)
        Dim shpIdx As Integer = 0
        For shpIdx = 0 To shapes.Length - 1
            Dim colorIndex As Byte() = ToColorIndexBytes(shpIdx)
            GL.Color3(colorIndex(0), colorIndex(1), colorIndex(2))

            Dim mesh As Collections.ObjectModel.Collection(Of Vector3()) = shapes(shpIdx).GetTris
            For Each msh As Vector3() In mesh
                For idx As Integer = 0 To msh.Length - 1
                    GL.Vertex3(msh(idx))
                Next
            Next
        Next
        GL.End()

        ResetStatics()
        GL.Finish()

        ' Reads the colour left at the clicked point after GL.Finish has completed the drawing.
        Dim bCol As Byte() = ReadPixelColor(hitTestLocation.X, hitTestLocation.Y)
        Dim bgCol() As Byte = New Byte() {255, 255, 255}
        Dim hitIdx As Integer
        ' Pure white is the cleared background, so it counts as a miss.
        If bCol IsNot Nothing AndAlso bCol.SequenceEqual(bgCol) Then
            _isRenderEnabled = True
            hitIdx = -1
        Else
            hitIdx = DecodeColorIndex(bCol)
            _isRenderEnabled = True
            ' A decoded index outside the array is a miss: with three shapes, a decoded 5 returns
            ' -1.
            If hitIdx < 0 OrElse hitIdx >= shapes.Length Then hitIdx = -1
        End If

        sw.Stop()
        _elapsedSeconds = sw.Elapsed.TotalMilliseconds
        _isRenderEnabled = True

        Return hitIdx
    End Function

#End Region

#Region "Mouse and Keyboard Events"

    Private Sub HandleViewMouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ' _isWireframe marks a held button for drags; _isShaded marks a possible click until the
        ' first move event clears it.
        _isWireframe = True
        _isShaded = True
        _lastMousePosition = New Point(e.X, e.Y)
        RaiseEvent MouseDownPost(sender, e)
    End Sub

    Private Sub HandleViewMouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        _isWireframe = False
        Dim mousePt As New Point(e.X, e.Y)

        ' Release within one pixel of the press on each axis is a click: a press at (100,100) and
        ' release at (101,99) passes, a release at (102,100) does not.
        If Math.Abs(_lastMousePosition.X - mousePt.X) < 2 AndAlso Math.Abs(_lastMousePosition.Y - mousePt.Y) < 2 Then
            ' Treat as a click
            If e.Button = MouseButtons.Left AndAlso _isShaded Then
                ' Runs the pick pass, which fills _currentIntersect and _selection before they are
                ' passed to ItemClicked.
                RenderPickBuffer()
                Dim args As New SelectionEventArgs()
                args.Intersection = _currentIntersect
                args.Selections = _selection
                RaiseEvent ItemClicked(Me, args)
                Me.Invalidate()
            ElseIf e.Button = MouseButtons.Middle AndAlso _isShaded Then
                ' Forces face hit testing and face display on for the pick pass so a face under
                ' the cursor can set the orbit centre, then restores both settings.
                Dim HitFaces As Boolean = Me.HitTestFaces
                Dim ShowFaceL As Boolean = Me.ShowFaces
                Me.HitTestFaces = True
                Me.ShowFaces = True
                RenderPickBuffer()
                If _currentIntersect.HasIntersection Then
                    _camera.OrbitCenter = _currentIntersect.IntersectionPoint
                End If
                Me.HitTestFaces = HitFaces
                Me.ShowFaces = ShowFaceL
                Me.Invalidate()
            End If

        End If
        RaiseEvent MouseUpPost(sender, e)
    End Sub

    Private Sub HandleViewMouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If _isWireframe Then
            ' Any move while the button is held clears the click state, even one with no change in
            ' position.
            _isShaded = False
            If _camera Is Nothing Then Exit Sub

            Dim deltaX As Single = e.X - _lastMousePosition.X
            Dim deltaY As Single = e.Y - _lastMousePosition.Y

            If deltaX <> 0 OrElse deltaY <> 0 Then
                If e.Button = MouseButtons.Left Then
                    _camera.OrbitXY(deltaX, deltaY, True)
                ElseIf e.Button = MouseButtons.Right Then
                    ' Pan and dolly steps are scaled by _farPlane, so larger scenes move more per
                    ' pixel.
                    _camera.PanCameraXY(deltaX * _farPlane, deltaY * _farPlane)
                ElseIf e.Button = MouseButtons.Middle Then
                    _camera.DollyIn(deltaY * _farPlane)
                End If
                ' Updated only after a real move, so each delta is measured from the last handled
                ' position.
                _lastMousePosition = New Point(e.X, e.Y)
                If _glReady Then OpenGlView.Invalidate()
            End If
        End If
        RaiseEvent MouseMovePost(sender, e)
    End Sub

    Private Sub HandleViewDragEnd(sender As Object, e As System.EventArgs)
        _isWireframe = False
        RaiseEvent MouseLeavePost(sender, e)
    End Sub

    Private Sub HandleViewDragCancel(sender As Object, e As System.EventArgs)
        _isWireframe = False
        RaiseEvent MouseEnterPost(sender, e)
    End Sub

    Private Sub HandleViewMouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim iClicks As Integer = e.Delta
        ' One wheel notch usually gives a Delta of 120, so with _nearPlane 0.1 the camera dollies
        ' by 120*0.1*10 = 120.
        _camera.DollyIn(iClicks * _nearPlane * 10.0F)

        If _glReady Then
            Me.Invalidate()
        End If

        RaiseEvent MouseWheelPost(sender, e)
    End Sub

    Private Sub HandleViewDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ' Resets the views only while a button is held, since _isWireframe is True only between
        ' press and release or drag end.
        If _isWireframe Then Me.ResetViews()
        RaiseEvent MouseDoubleClickPost(sender, e)
    End Sub
#End Region

End Class

End Namespace
