' Draws screen-space overlays for the OpenGL view and recolors model geometry. SetOrthoProjection
' and RestoreMatrices push and pop both matrix stacks, so a flat pass such as DrawQuad's
' four-corner gradient can run between them without disturbing the 3D camera. DrawAxes draws a
' small orientation gizmo turned by the camera rotation and labelled with sprites that
' InitializeAxisLabels builds on first use. The recolor methods read ranges of 32-byte Vertex
' records back from the bound array buffer, pass each one through ApplyHighlightColor and write
' them back. They then recolor the side dictionaries and call Invalidate to repaint, while
' DefineCamera and DefineProjection switch the camera over to externally supplied matrices.
Imports OpenTK
Imports OpenTK.Graphics.OpenGL
Imports Bootstrap


Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits UserControl

    'Ogl camera object

#Region "glVertexPointer viewport"

    ''' <summary>
    ''' Sets a 2D projection spanning the given rectangle, with an identity modelview. Both stacks
    ''' are pushed, so each call must be paired with RestoreMatrices. The near bound is the negated
    ''' magnitude of the camera near plane, so the clip range reaches to both sides of z = 0.
    ''' </summary>
    Private Sub SetOrthoProjection(leftViewport As Single, bottomViewport As Single, rightViewport As Single, topViewport As Single)
        'Entering in 2D perspective
        GL.MatrixMode(MatrixMode.Projection)
        GL.PushMatrix()
        GL.LoadIdentity()
        GL.Ortho(leftViewport, rightViewport, bottomViewport, topViewport, -System.Math.Abs(_camera.NearPlane), _camera.FarPlane)
        GL.MatrixMode(MatrixMode.Modelview)
        GL.PushMatrix()
        GL.LoadIdentity()
    End Sub

    ''' <summary>
    ''' Pops in the reverse order of SetOrthoProjection (modelview, then projection) and ends with
    ''' modelview selected.
    ''' </summary>
    Private Shared Sub RestoreMatrices()
        'returning to 3D perspective
        GL.MatrixMode(MatrixMode.Modelview)
        GL.PopMatrix()
        GL.MatrixMode(MatrixMode.Projection)
        GL.PopMatrix()
        GL.MatrixMode(MatrixMode.Modelview)
    End Sub

    ''' <summary>
    ''' Vertices go top-left, bottom-left, bottom-right, top-right, which is counter-clockwise in
    ''' the y-up ortho space. Each corner gets its own QuadColor, so with smooth shading the fill
    ''' blends between the four colors.
    ''' </summary>
    Private Sub DrawQuad(leftViewport As Single, bottomViewport As Single, rightViewport As Single, topViewport As Single, depth As Single)
        GL.Begin(PrimitiveType.Quads)

        GL.Color3(QuadColor1)
        GL.Vertex3(leftViewport, topViewport, depth)

        GL.Color3(QuadColor2)
        GL.Vertex3(leftViewport, bottomViewport, depth)

        GL.Color3(QuadColor3)
        GL.Vertex3(rightViewport, bottomViewport, depth)

        GL.Color3(QuadColor4)
        GL.Vertex3(rightViewport, topViewport, depth)
        GL.End()
    End Sub

    Private Sub DrawAxes(originCoordinateX As Single, originCoordinateY As Single, originSize As Single, depth As Single)
        'showing vertexPointer origin
        If ShowAxes Then
            If AxisLabels Is Nothing Then
                InitializeAxisLabels()
            End If

            ' Both matrices are reset and the ortho box is multiplied into the modelview matrix.
            ' The box is centered on the control, so (0,0) is its middle and one unit is one
            ' pixel.
            GL.MatrixMode(MatrixMode.Projection)
            GL.PushMatrix()
            GL.LoadIdentity()
            GL.MatrixMode(MatrixMode.Modelview)
            GL.PushMatrix()
            GL.LoadIdentity()
            GL.Ortho(-Width / 2, Width / 2, -Height / 2, Height / 2, -System.Math.Abs(_camera.NearPlane), _camera.FarPlane)

            ' Converts the pixel origin, measured from the bottom-left corner, into this centered
            ' space. For example, Width 800, Height 600 and origin (50, 50) give (-350, -250,
            ' -30). The / operator divides in floating point, so odd sizes give half-pixel values.
            Dim origin As Vector3 = New Vector3(CSng(originCoordinateX - (Width / 2)), CSng(originCoordinateY - (Height / 2)), -30)
            Dim xAxes As Vector3 = Vector3.UnitX * originSize
            Dim yAxes As Vector3 = Vector3.UnitY * originSize
            Dim zAxes As Vector3 = Vector3.UnitZ * originSize


            'SetPointers to front
            GL.DepthFunc(DepthFunction.Always)

            ' Rotating the unit axes by the camera rotation makes the gizmo turn with the scene
            ' while it stays fixed on screen.
            Dim cameraRotation As Quaternion = _camera.CameraRotation
            xAxes = Vector3.Transform(xAxes, cameraRotation)
            yAxes = Vector3.Transform(yAxes, cameraRotation)
            zAxes = Vector3.Transform(zAxes, cameraRotation)

            ' The Always depth test set above lets these lines and labels draw over the model.
            GL.LineWidth(AxisLineWidth * 1.5F)
            GL.Begin(PrimitiveType.Lines)
            GL.Color3(Color.DarkRed)
            GL.Vertex3(origin)
            GL.Vertex3(origin + xAxes)
            GL.Color3(Color.Green)
            GL.Vertex3(origin)
            GL.Vertex3(origin + yAxes)
            GL.Color3(Color.Blue)
            GL.Vertex3(origin)
            GL.Vertex3(origin + zAxes)
            GL.End()

            'Assigning text information for each axes
            AxisLabels(NameOf(xAxes)).Draw(origin + xAxes * 1.2F)
            ' NameOf yields "xAxes", "yAxes" and "zAxes", which are the dictionary keys. Each
            ' label sits 20% beyond its axis tip.
            AxisLabels(NameOf(yAxes)).Draw(origin + yAxes * 1.2F)
            AxisLabels(NameOf(zAxes)).Draw(origin + zAxes * 1.2F)

            ' Sets the depth test back to Less for ordinary drawing. The pops below undo the two
            ' pushes made at the start of this block.
            GL.DepthFunc(DepthFunction.Less)

            GL.MatrixMode(MatrixMode.Modelview)
            GL.PopMatrix()
            GL.MatrixMode(MatrixMode.Projection)
            GL.PopMatrix()
            GL.MatrixMode(MatrixMode.Modelview)
        End If
    End Sub

    Private Sub InitializeAxisLabels()
        Dim controlSize As Size = New Size(OpenGlView.Width, OpenGlView.Height)
        If AxisLabels Is Nothing Then
            ' Keys must match NameOf of the local axis variables in DrawAxes; if either side is
            ' renamed, the lookup there throws KeyNotFoundException.
            AxisLabels = New Dictionary(Of String, TextSprite)
            AxisLabels.Add("xAxes", New TextSprite(20, "X", Color.Red))
            AxisLabels.Add("yAxes", New TextSprite(20, "Y", Color.Green))
            AxisLabels.Add("zAxes", New TextSprite(20, "Z", Color.Blue))
        End If
    End Sub
#End Region

#Region "private fields for model"

#End Region

#Region "public methods for model"

    Public Sub ChangeFacetColor(facetIndex As Integer, newColor As Color)
        ' Facets below LastFacetIndex live in the GPU buffer; the others exist only in the
        ' _triangleVertices side list.
        If facetIndex < LastFacetIndex Then
            If IsTriangleIndex(facetIndex) Then
                ' GetTriangleIndex gives the facet's first vertex. Each Vertex is 32 bytes, so
                ' three vertices span 96 bytes: start vertex 10 reads bytes 320 to 415 of
                ' whichever buffer is bound to ArrayBuffer.
                Dim startFacetVertex As Integer = GetTriangleIndex(facetIndex)
                Dim facetVertexArray(2) As Vertex
                GL.GetBufferSubData(BufferTarget.ArrayBuffer, New IntPtr(startFacetVertex * 32), New IntPtr(96), facetVertexArray)

                'Changing point color
                For i As Integer = 0 To facetVertexArray.Length - 1
                    ApplyHighlightColor(facetVertexArray(i), newColor)
                Next
                ' The edited copies are written back over the same byte range.
                GL.BufferSubData(BufferTarget.ArrayBuffer, New IntPtr(startFacetVertex * 32), New IntPtr(96), facetVertexArray)
            End If
        Else
            ' A facet at or beyond LastFacetIndex changes only if the side dictionary holds it.
            ' Other indices do nothing, but the view is still invalidated.
            If _triangleVertices IsNot Nothing AndAlso _triangleVertices.ContainsKey(facetIndex) Then
                For i As Integer = 0 To 2
                    ApplyHighlightColor(_triangleVertices(facetIndex)(i), newColor)
                Next
            End If
        End If
        Invalidate()
    End Sub

    Public Sub ChangeAllFacetColors(newColor As Color)
        If FacetCount > 0 Then
            ' Despite its name, this is a byte length: FacetCount Vertex records of 32 bytes each,
            ' starting at vertex ColorLoopStart. For example, FacetCount 300 and ColorLoopStart 12
            ' read 9600 bytes from offset 384.
            Dim firstVertexSpherePointerIndex As Integer = FacetCount * 32

            Dim firstTriangleGemetryPosition As Integer = ColorLoopStart * 32
            Dim trianglestArray(FacetCount - 1) As Vertex
            GL.GetBufferSubData(BufferTarget.ArrayBuffer, New IntPtr(firstTriangleGemetryPosition), New IntPtr(firstVertexSpherePointerIndex), trianglestArray)
            For i As Integer = 0 To trianglestArray.Length - 1
                ApplyHighlightColor(trianglestArray(i), newColor)
            Next
            GL.BufferSubData(BufferTarget.ArrayBuffer, New IntPtr(firstTriangleGemetryPosition), New IntPtr(firstVertexSpherePointerIndex), trianglestArray)
        End If

        If _triangleVertices IsNot Nothing Then
            ' Keys are copied into a list so each entry can be reached by position; all three
            ' vertices of every stored triangle are recolored.
            Dim quadranglekeys As List(Of Integer) = New List(Of Integer)(_triangleVertices.Keys)
            For i As Integer = 0 To quadranglekeys.Count - 1
                For j As Integer = 0 To 2
                    ApplyHighlightColor(_triangleVertices(quadranglekeys(i))(j), newColor)
                Next
            Next
        End If
        Invalidate()
    End Sub

    Public Sub ChangeAllEdgeColors(newColor As Color)
        If EdgeCount > 0 Then
            ' Uses the same byte arithmetic as the facets, over EdgeCount records starting at
            ' vertex EdgeStart.
            Dim firstVertexSpherePointerIndex As Integer = EdgeCount * 32
            Dim firstEdgeGemetryPosition As Integer = EdgeStart * 32
            Dim edgestArray(EdgeCount - 1) As Vertex
            GL.GetBufferSubData(BufferTarget.ArrayBuffer, New IntPtr(firstEdgeGemetryPosition), New IntPtr(firstVertexSpherePointerIndex), edgestArray)
            For i As Integer = 0 To edgestArray.Length - 1
                ApplyHighlightColor(edgestArray(i), newColor)
            Next
            GL.BufferSubData(BufferTarget.ArrayBuffer, New IntPtr(firstEdgeGemetryPosition), New IntPtr(firstVertexSpherePointerIndex), edgestArray)
        End If

        If _lineVertices IsNot Nothing Then
            ' Each _lineVertices entry holds two vertices, one per line end.
            Dim triangleKeys As List(Of Integer) = New List(Of Integer)(_lineVertices.Keys)
            For i As Integer = 0 To triangleKeys.Count - 1
                For j As Integer = 0 To 1
                    ApplyHighlightColor(_lineVertices(triangleKeys(i))(j), newColor)
                Next
            Next
        End If
        Invalidate()
    End Sub

    Public Sub ChangeAllPointColors(newColor As Color)

        If PointCount > 0 Then
            ' Uses the same byte arithmetic again, over PointCount records starting at vertex
            ' PointStart.
            Dim firstVertexSpherePointerIndex As Integer = PointCount * 32
            Dim firstPointGemetryPosition As Integer = PointStart * 32
            Dim pointsArray(PointCount - 1) As Vertex
            GL.GetBufferSubData(BufferTarget.ArrayBuffer, New IntPtr(firstPointGemetryPosition), New IntPtr(firstVertexSpherePointerIndex), pointsArray)
            For i As Integer = 0 To pointsArray.Length - 1
                ApplyHighlightColor(pointsArray(i), newColor)
            Next
            GL.BufferSubData(BufferTarget.ArrayBuffer, New IntPtr(firstPointGemetryPosition), New IntPtr(firstVertexSpherePointerIndex), pointsArray)
        End If

        ' PointVertices holds a single Vertex per key, so there is no inner loop.
        If PointVertices IsNot Nothing Then
            Dim pointsKeys As List(Of Integer) = New List(Of Integer)(PointVertices.Keys)
            Dim pointsKeysCount As Integer = pointsKeys.Count - 1
            For i As Integer = 0 To pointsKeysCount
                ApplyHighlightColor(PointVertices(pointsKeys(i)), newColor)
            Next
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' Define the camera view matrix
    ''' </summary>
    Public Sub DefineCamera(cameraViewMatrix As Matrix4)
        ' Calls made before GL is ready, or while no camera exists, are silently ignored.
        If _glReady Then
            If _camera IsNot Nothing Then
                ' From here on the camera draws with both external matrices; the other one starts
                ' as the camera's own.
                If Not _camera.UseExternalData Then _camera.SetProjectionMatrix(_camera.ProjectionMatrix)
                _camera.SetCameraViewMatrix(cameraViewMatrix)
                ' The flag is raised last, after both external matrices hold values.
                _camera.UseExternalData = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Define the camera projection matrix
    ''' </summary>
    Public Sub DefineProjection(projectionMatrix As Matrix4)
        If _glReady Then
            If _camera IsNot Nothing Then
                ' Mirrors DefineCamera: on the first switch, the external view matrix is seeded
                ' from the camera's current ModelViewMatrix, so only the projection changes.
                If Not _camera.UseExternalData Then _camera.SetCameraViewMatrix(_camera.ModelViewMatrix)
                _camera.SetProjectionMatrix(projectionMatrix)
                _camera.UseExternalData = True
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
