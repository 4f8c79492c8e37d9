' Part of an OpenTK-backed Windows Forms control that fits the camera to the loaded geometry and
' builds the GLSL programs it draws with. ComputeBounds scans one vertex range into _boundingBox.
' ResetViews reads that box, falls back to a cube when the box is unusable, resets the camera and
' hands off to FitCameraToBounds, which places the camera in front of the box. Size changes flow
' from SizeChanged through ResizeGlControl to UpdateViewportSize and on to the camera. Shader
' sources are compiled and linked into a base program and an overlay program, whose handles live
' in fields that DeleteShadersAndPrograms later frees; most steps do nothing until _glReady is
' set.
Imports OpenTK
Imports OpenTK.Graphics
Imports OpenTK.Graphics.OpenGL

Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits System.Windows.Forms.UserControl

#Region "glbAuto"
    ''' <summary>
    ''' Sets the control's startup state. The RGBA arrays are read by index in BindUniforms, which
    ''' sends only their first three entries.
    ''' </summary>
    Private Sub InitializeDefaults()
        SetBackgroundColors(Color.Gray, Color.White)

        _ambientColor = New Single() {0.2F, 0.2F, 0.2F, 1}
        _diffuseColor = New Single() {0.4F, 0.4F, 0.4F, 1}
        _pointSize = 10
        ' Besides the camera, BindUniforms normalizes this vector into the light direction, so
        ' changing it also moves the lighting.
        _cameraTarget = New OpenTK.Vector3(1, 1, 4)

        _isLoaded = True
        _showGrid = True
        _showAxes = True
        _showNormals = True
        _showBounds = True
        _useAntialiasing = True
        _nearPlane = 0.001F
        _farPlane = 1
        _isWireframe = False
        _isShaded = True
        _cullMode = Enums.CullMode.None
        _pointColor = Color.HotPink
        _edgeColor = Color.Black
        _axisColor = Color.DarkViolet
    End Sub
#End Region

#Region " --- Space Bounds Limits --- "

    ''' <summary>
    ''' Fills _boundingBox from a single vertex range, chosen with points first, then facets, then
    ''' edges; the other ranges are not scanned even when they hold data. Returns before GL is ready
    ''' or when all three counts are zero, leaving any earlier box in place.
    ''' </summary>
    Private Sub ComputeBounds()

        If Not _glReady Then
            Return
        End If

        If FacetCount = 0 AndAlso EdgeCount = 0 AndAlso PointCount = 0 Then
            Return
        End If

        Dim first As Integer
        Dim last As Integer
        If PointCount > 0 Then
            first = PointStart
            last = first + PointCount
        ElseIf FacetCount > 0 Then
            first = ColorLoopStart
            last = first + FacetCount
        Else
            first = EdgeStart
            last = first + EdgeCount
        End If

        ' Gets the bounds of the vertices in the buffer.
        Dim currentVertex As Vertex
        ' Starting at the opposite extremes lets the first kept vertex set both corners. If no
        ' vertex is kept, the box keeps these values, which ResetViews reads as no box.
        Dim lowerCorner As Vector3 = New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
        Dim upperCorner As Vector3 = New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)

        For Each currentVertex In ReadVertexBuffer(first, last - first)
            ' A vertex whose X reaches _defaultPosition.X is left out of the box on all three
            ' axes, not just X.
            If currentVertex.Position.X >= _defaultPosition.X Then
                Continue For
            End If

            If currentVertex.Position.X > upperCorner.X Then
                upperCorner.X = currentVertex.Position.X
            End If

            If currentVertex.Position.Y > upperCorner.Y Then
                upperCorner.Y = currentVertex.Position.Y
            End If

            If currentVertex.Position.Z > upperCorner.Z Then
                upperCorner.Z = currentVertex.Position.Z
            End If

            If currentVertex.Position.X < lowerCorner.X Then
                lowerCorner.X = currentVertex.Position.X
            End If

            If currentVertex.Position.Y < lowerCorner.Y Then
                lowerCorner.Y = currentVertex.Position.Y
            End If

            If currentVertex.Position.Z < lowerCorner.Z Then
                lowerCorner.Z = currentVertex.Position.Z
            End If
        Next

        ' Index 0 is the lower corner and index 1 the upper, the order ResetViews and
        ' FitCameraToBounds rely on.
        _boundingBox = New Vector3() {lowerCorner, upperCorner}
    End Sub

    ''' <summary>
    ''' Runs on each SizeChanged of the control and forwards to ResizeGlControl only once GL is
    ''' ready and the view exists.
    ''' </summary>
    Private Sub HandleResize2(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged

        If (Not _glReady) Then
            Return
        End If

        If OpenGlView Is Nothing Then
            Return
        End If
        ResizeGlControl(sender, e)
    End Sub

    Private Sub ResizeGlControl(ByVal sender As Object, ByVal e As EventArgs)
        If (Not _glReady) Then
            Return
        End If

        If OpenGlView Is Nothing Then
            Return
        End If

        Try
            ' The GL view is stretched to fill the control before the camera is told, so
            ' UpdateViewportSize reads the new width and height.
            OpenGlView.Width = Me.Width
            OpenGlView.Height = Me.Height

            UpdateViewportSize()

            Me.Invalidate()
        Catch generatedExceptionName As Exception
            ' The exception reaches the caller unchanged.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Passes the GL view's pixel size to the camera. When the camera, GL or the view is missing,
    ''' the camera's viewport stays as it was.
    ''' </summary>
    Private Sub UpdateViewportSize()
        If _camera Is Nothing Then
            Return
        End If

        If (Not _glReady) Then
            Return
        End If

        If OpenGlView Is Nothing Then
            Return
        End If

        Dim w As Integer = OpenGlView.Width
        Dim h As Integer = OpenGlView.Height

        _camera.ViewportSize(w, h)
    End Sub

#End Region

#Region "--- Reset Camera View ---"

    ''' <summary> Resets camera position to be perpendicular to the screen, and zooms to fit the
    ''' viewport. </summary>
    Public Sub ResetViews()

        If Not _glReady Then
            Return
        End If

        If _camera Is Nothing Then
            Return
        End If

        ' The sphere size is taken from the box as ComputeBounds left it, before the fallback
        ' below can replace it.
        If _boundingBox IsNot Nothing AndAlso _boundingBox(0).X <> Single.MaxValue Then
            ' Half the box diagonal. A box from -1 to 1 gives √12 / 2 ≈ 1.73. A box that still
            ' holds ComputeBounds' starting extreme counts as no box.
            _camera.BoundingSphereSize = (_boundingBox(1) - _boundingBox(0)).Length / 2.0F
        Else
            _camera.BoundingSphereSize = 1
        End If

        ' A missing box, one still at its starting extremes, or one with zero diagonal becomes the
        ' cube from -1 to 1 on each axis, so the fit below works on a box of nonzero size.
        If _boundingBox Is Nothing OrElse _boundingBox(0).X = Single.MaxValue OrElse _boundingBox(1).X = Single.MaxValue OrElse (_boundingBox(0) - _boundingBox(1)).Length = 0 Then
            _boundingBox = New OpenTK.Vector3() {New OpenTK.Vector3(-1), New OpenTK.Vector3(1)}
        End If

        ' The plain reset comes first; FitCameraToBounds then sets the orbit center, resets again
        ' with a view direction and sets the position, and the repaint shows the result.
        _camera.Reset()
        FitCameraToBounds()
        Me.Invalidate()
    End Sub


    ''' <summary>
    ''' Places the camera on the +Z side of the box, centered on it in X and Y and looking along -Z
    ''' at its middle. With no box it uses the cube from -1 to 1.
    ''' </summary>
    Private Sub FitCameraToBounds()
        If Not _glReady Then
            Return
        End If

        Dim center As Vector3
        Dim lowerBoundsLimit As Vector3
        Dim upperBoundsLimit As Vector3

        '' Default values
        If _boundingBox Is Nothing Then
            center = New Vector3(0, 0, 0)
            lowerBoundsLimit = New OpenTK.Vector3(-1, -1, -1)
            upperBoundsLimit = New OpenTK.Vector3(1, 1, 1)
        Else
            ' Midpoint of the two corners; for (-1,-1,-1) and (1,1,1) this is the origin.
            center = _boundingBox(0) + (_boundingBox(1) - _boundingBox(0)) / 2.0F
            lowerBoundsLimit = _boundingBox(0)
            upperBoundsLimit = _boundingBox(1)
        End If

        Dim cameraUp As Vector3 = New Vector3(0, 1, 0)

        ' Zooms to fit the screen viewport size (Assumes perpendicular view)
        Dim scaleY As Single

        ' Compares the box's extent per pixel on each axis and keeps the tighter one. In an 800 by
        ' 600 view, a box 2 wide and 2 tall gives 0.0025 against about 0.0033, so the height, 2,
        ' is kept.
        If (upperBoundsLimit.X - lowerBoundsLimit.X) / Me.OpenGlView.Width >= (upperBoundsLimit.Y - lowerBoundsLimit.Y) / Me.OpenGlView.Height Then
            scaleY = upperBoundsLimit.X - lowerBoundsLimit.X
        Else
            scaleY = upperBoundsLimit.Y - lowerBoundsLimit.Y
        End If

        ' The camera sits distance / (2·tan(Fov/2)) beyond the box's upper Z face. At that depth a
        ' view angle of Fov spans exactly distance, which is twice the kept extent, so the box
        ' fills about half the view at its front face.
        Dim distance As Double = scaleY * 2

        Dim position As New Vector3()

        position = New Vector3()
        ' X and Y match the box center, so the direction below has no X or Y part.
        position.X = (upperBoundsLimit.X + lowerBoundsLimit.X) / 2.0F
        position.Y = (upperBoundsLimit.Y + lowerBoundsLimit.Y) / 2.0F
        position.Z = CSng(upperBoundsLimit.Z + distance / (2 * Math.Tan(_camera.Fov / 2.0F)))

        Dim direction As New Vector3()
        direction = New Vector3()
        direction.X = (upperBoundsLimit.X + lowerBoundsLimit.X) / 2.0F - position.X
        direction.Y = (upperBoundsLimit.Y + lowerBoundsLimit.Y) / 2.0F - position.Y
        ' Points from the camera to the box center. For the -1..1 box this is (0, 0, -c) with c
        ' positive, and Normalize turns it into (0, 0, -1).
        direction.Z = (upperBoundsLimit.Z + lowerBoundsLimit.Z) / 2.0F - position.Z

        direction.Normalize()

        _camera.OrbitCenter = center

        _camera.Reset(direction)
        _camera.Position = position
    End Sub


#End Region

    ''' <summary>
    ''' Picks the pass-through sources for the base program and the per-pixel sources for the
    ''' overlay program, then compiles both. The source fields must be set before CompileAllShaders
    ''' reads them.
    ''' </summary>
    Private Sub LoadShaderSources()

        _baseVertexSource = Shaders.PassThroughVertShaders
        _baseFragmentSource = Shaders.PassThroughFragShader
        _customVertexShader = Shaders.PerPixelVertShaders
        _customFragmentShader = Shaders.PerPixelFragShader

        If _isLogEnabled Then
            AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5550))
        End If

        CompileAllShaders()
        '--- GL ---
    End Sub

#Region "--- Shaders Uniform variables ---"


    ''' <summary>
    ''' Looks up uniform locations by name in programHandle and uploads the camera matrices, plus
    ''' the lighting values when hasNormals is set. GL.Uniform calls write to the program currently
    ''' in use, so the caller must already have made programHandle current.
    ''' </summary>
    Private Sub BindUniforms(ByVal programHandle As Integer, ByVal hasNormals As Boolean)
        ResetStatics()

        _gridSize = GL.GetUniformLocation(programHandle, Bootstrap.EmbeddedStrings.ReadString(5575))
        _gridStep = GL.GetUniformLocation(programHandle, Bootstrap.EmbeddedStrings.ReadString(5610))

        If hasNormals Then
            _lightDirUniform = GL.GetUniformLocation(programHandle, Bootstrap.EmbeddedStrings.ReadString(5643))
            _ambientUniform = GL.GetUniformLocation(programHandle, Bootstrap.EmbeddedStrings.ReadString(5670))
            _diffuseUniform = GL.GetUniformLocation(programHandle, Bootstrap.EmbeddedStrings.ReadString(5701))
            _rotateStep = GL.GetUniformLocation(programHandle, Bootstrap.EmbeddedStrings.ReadString(5734))
        End If

        ResetStatics()
        ' A location of -1 means the linked program has no active uniform of that name, so the
        ' upload is skipped.
        If _gridSize > -1 Then
            ' The projection matrix goes to _gridSize and the model-view matrix to _gridStep, the
            ' same pairing CompileShaderProgram uses.
            GL.UniformMatrix4(_gridSize, False, _camera.ProjectionMatrix)
        End If

        If _gridStep > -1 Then
            GL.UniformMatrix4(_gridStep, False, _camera.ModelViewMatrix)
        End If

        If (hasNormals) Then
            ' A normalized copy goes up and the stored field keeps what was set. The default
            ' (1, 1, 4) has length √18 ≈ 4.24 and goes up as about (0.24, 0.24, 0.94).
            Dim lightDirection As Vector3 = _cameraTarget.Normalized()
            If _lightDirUniform > -1 Then
                GL.Uniform3(_lightDirUniform, lightDirection.X, lightDirection.Y, lightDirection.Z)
            End If

            If _ambientUniform > -1 Then
                GL.Uniform3(_ambientUniform, _ambientColor(0), _ambientColor(1), _ambientColor(2))
            End If

            If _diffuseUniform > -1 Then
                GL.Uniform3(_diffuseUniform, _diffuseColor(0), _diffuseColor(1), _diffuseColor(2))
            End If

            If _rotateStep > -1 Then
                ' Sends _pointSize, 10 by default, as a single value.
                GL.Uniform1(_rotateStep, _pointSize)
            End If
        End If

        ResetStatics()
    End Sub

#End Region '--- Shaders Uniform variables ---

#Region "--- Shader programs ---"

    ''' <summary>
    ''' Builds the base program, then the overlay program, writing each handle back through ByRef
    ''' into its fields. Each compile leaves its program in use and rewrites _gridSize and
    ''' _gridStep, so after both calls these refer to the overlay program.
    ''' </summary>
    Private Sub CompileAllShaders()
        CompileShaderProgram(_baseVertexSource, _baseFragmentSource, _baseVertexShader, _baseFragmentShader, _baseProgram)

        If _isLogEnabled Then
            AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5753))
        End If

        CompileShaderProgram(_customVertexShader, _customFragmentShader, _overlayVertexShader, _overlayFragmentShader, _overlayProgram)

        If _isLogEnabled Then
            AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5780))
        End If

        ResetStatics()

        If _isLogEnabled Then
            AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5803))
        End If
    End Sub

    ''' <summary>
    ''' Recompiles the base program as CompileAllShaders does, but builds the overlay through
    ''' BuildShaderProgram, which also takes the geometry shader source and _colorMode.
    ''' </summary>
    Private Sub RebuildShaders()
        CompileShaderProgram(_baseVertexSource, _baseFragmentSource, _baseVertexShader, _baseFragmentShader, _baseProgram)
        BuildShaderProgram(_customVertexShader, _customFragmentShader, _customGeometryShader, _overlayVertexShader, _overlayFragmentShader, _colorMode, _overlayProgram)
        ResetStatics()
    End Sub

    ''' <summary>
    ''' A handle of zero was never created, so only created objects are deleted. Each program is
    ''' deleted before its shaders.
    ''' </summary>
    Private Sub DeleteShadersAndPrograms()
        If _overlayProgram <> 0 Then
            GL.DeleteProgram(_overlayProgram)
        End If

        If _overlayFragmentShader <> 0 Then
            GL.DeleteShader(_overlayFragmentShader)
        End If

        If _overlayVertexShader <> 0 Then
            GL.DeleteShader(_overlayVertexShader)
        End If

        If _baseProgram <> 0 Then
            GL.DeleteProgram(_baseProgram)
        End If

        If _baseFragmentShader <> 0 Then
            GL.DeleteShader(_baseFragmentShader)
        End If

        If _baseVertexShader <> 0 Then
            GL.DeleteShader(_baseVertexShader)
        End If
    End Sub

    ''' <summary>
    ''' Compiles both sources, links them into a new program and makes it current, returning the
    ''' three handles through ByRef. The vertex shader is checked before the fragment source is
    ''' loaded, so a bad vertex source throws with the fragment handle created but empty.
    ''' </summary>
    Private Sub CompileShaderProgram(ByVal vertexSource As String, ByVal fragmentSource As String, ByRef vertexShaderHandle As Integer, ByRef fragmentShaderHandle As Integer, ByRef programHandle As Integer)
        Dim status As Integer
        Dim info As String = ""

        Try
            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5836))
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5871) & _glReady.ToString())
                If Me.Parent Is Nothing Then
                    AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5886))
                Else
                    AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5909) & Me.Parent.Name)
                End If
            End If

            vertexShaderHandle = GL.CreateShader(ShaderType.VertexShader)
            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5924))
            End If

            fragmentShaderHandle = GL.CreateShader(ShaderType.FragmentShader)
            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5955))
            End If

            GL.ShaderSource(vertexShaderHandle, vertexSource)
            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(5982))
            End If

            GL.CompileShader(vertexShaderHandle)
            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6007))
            End If

            GL.GetShaderInfoLog(vertexShaderHandle, info)
            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6034))
            End If

            GL.GetShader(vertexShaderHandle, ShaderParameter.CompileStatus, status)
            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6053))
            End If

            ' GL reports a successful compile as 1. Any other value throws FormatException
            ' carrying the info log.
            If status <> 1 Then
                If _isLogEnabled Then
                    AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6088) & info)
                End If
                Throw New FormatException(info)
            End If

            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6113))
            End If

            GL.ShaderSource(fragmentShaderHandle, fragmentSource)
            GL.CompileShader(fragmentShaderHandle)
            GL.GetShaderInfoLog(fragmentShaderHandle, info)
            GL.GetShader(fragmentShaderHandle, ShaderParameter.CompileStatus, status)

            If status <> 1 Then
                If _isLogEnabled Then
                    AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6088) & info)
                End If
                Throw New FormatException(info)
            End If

            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6146))
            End If

            programHandle = GL.CreateProgram()
            GL.AttachShader(programHandle, fragmentShaderHandle)
            GL.AttachShader(programHandle, vertexShaderHandle)

            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6183))
            End If

            ' Attribute slots 0, 1 and 2 are bound before LinkProgram because GL applies these
            ' bindings only when linking. Vertex data must be laid out in those slots.
            GL.BindAttribLocation(programHandle, 0, Bootstrap.EmbeddedStrings.ReadString(6218))
            GL.BindAttribLocation(programHandle, 1, Bootstrap.EmbeddedStrings.ReadString(6241))
            GL.BindAttribLocation(programHandle, 2, Bootstrap.EmbeddedStrings.ReadString(6260))
            GL.LinkProgram(programHandle)
            ' Making the program current here is what lets the matrix uploads below land in it.
            GL.UseProgram(programHandle)

            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6277))
            End If

            _gridSize = GL.GetUniformLocation(programHandle, Bootstrap.EmbeddedStrings.ReadString(5575))
            _gridStep = GL.GetUniformLocation(programHandle, Bootstrap.EmbeddedStrings.ReadString(5610))

            ' GL ignores uploads to location -1, so a program without these uniforms still gets
            ' through this step.
            GL.UniformMatrix4(_gridSize, False, _camera.ProjectionMatrix)
            GL.UniformMatrix4(_gridStep, False, _camera.ModelViewMatrix)

            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6306))
            End If

            ResetStatics()
        Catch ex As Exception
            If _isLogEnabled Then
                AppLog.WriteLog(Bootstrap.EmbeddedStrings.ReadString(6343))
                AppLog.WriteLog(Err.Description)
                AppLog.WriteLog(ex.StackTrace)
            End If
            Throw
        End Try
    End Sub

#End Region '--- Shader programs ---

End Class
End Namespace
