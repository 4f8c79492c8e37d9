' A camera for OpenTK's fixed-function OpenGL pipeline. It keeps a position and a forward/up/right
' frame, and builds a perspective or orthographic projection from the viewport size, near and far
' planes, field of view and an orthographic size. DollyIn, PanCameraXY, OrbitXY, SetCurrentView
' and Reset move that frame, and dolly and pan scale their steps by the orbit centre's distance
' along the view direction. SetupGLRenderMatrix is the per-frame call: it sets the GL viewport and
' loads the projection and a freshly built look-at matrix, or the external matrices when
' UseExternalData is set. Projection setters rebuild at once, so the constructor stores the
' viewport size first.
Imports OpenTK
Imports OpenTK.Graphics.OpenGL

Namespace Ogtk3D
Public Class Camera3D
    Private pViewportWidth As Integer
    Private pViewportHeight As Integer

    Private pProjectionMatrix As Matrix4
    ''' <summary>
    ''' Used only as the starting and reset value of pGlobalSize, the orthographic extent, not as an
    ''' angle.
    ''' </summary>
    Private Const defaultFov As Single = 3.5F
    ''' <summary>
    ''' Rebuilt by SetupGLRenderMatrix and CreateCameraInverseTransform, so it lags behind DollyIn
    ''' and PanCameraXY moves until the next render setup.
    ''' </summary>
    Private pViewMatrix As Matrix4
    Private pUsePosBasedTransformScaling As Boolean = True
    ''' <summary>
    ''' When set, rendering and the matrix getters use the externally supplied view and projection
    ''' instead of the camera's own.
    ''' </summary>
    Private pUseExternalData As Boolean = False
    Private pExternalViewMatrix As Matrix4
    Private pExternalProjectionMatrix As Matrix4
    Private pOrthographicView As Boolean = False
    Private pNearPlane As Single = 0.01F
    Private pFarPlane As Single = 10000
    ''' <summary>
    ''' Orthographic extent along the viewport's shorter side; DollyIn shrinks it to zoom and clamps
    ''' it to 0.000001..1000000.
    ''' </summary>
    Private pGlobalSize As Single = defaultFov
    Private pZoomSensitivity As Single = 1
    Private pCameraPos As Vector3 = New Vector3(0, 0, -1)
    Private pBoundingSphereSize As Single = 1
    ''' <summary>
    ''' Stays the default quaternion until the first Reset, orbit or view change calls
    ''' CreateCameraInverseTransform.
    ''' </summary>
    Private pCameraRot As Quaternion = Nothing
    Private pOrbitCenter As Vector3 = New Vector3(0, 0, 0)
    Private pFov As Single = MathHelper.PiOver4
    ''' <summary>
    ''' Cached tangent of half the field of view, which GetPosScale uses to turn a focus distance
    ''' into visible size; the Fov setter keeps it in step.
    ''' </summary>
    Private pTanFovDiv2 As Single = Math.Tan(pFov / 2)
    Private pApplyValuesToGL As Boolean = True
    Private pClipZoom As Boolean = True
    ''' <summary>
    ''' OrbitXY and SetCurrentView recompute right from the cross product of forward and up after
    ''' changing them.
    ''' </summary>
    Private pCameraForward As Vector3 = New Vector3(0, 0, 1)
    Private pCameraUp As Vector3 = New Vector3(0, 1, 0)
    Private pCameraRight As Vector3 = New Vector3(1, 0, 0)
    Private _ZoomInOut As Single = 1
    ''' <summary>
    ''' Stores the size and builds the initial perspective projection, since orthographic mode
    ''' starts off.
    ''' </summary>
    Public Sub New(ByVal viewportWidth As Integer, ByVal viewportHeight As Integer)
        ViewportSize(viewportWidth, viewportHeight)
    End Sub
    ''' <summary>
    ''' Numbering differs from Enums.ViewMode, where Perspective is 0 and Orthographic is 1.
    ''' </summary>
    Public Enum View As Integer
        Orthographic = 0
        Perspective = 1
    End Enum
    Public Property ViewMode() As Camera3D.View
        Get
            If pOrthographicView Then
                Return Camera3D.View.Orthographic
            Else
                Return Camera3D.View.Perspective
            End If
        End Get
        Set(ByVal value As Camera3D.View)
            ' Switching mode rebuilds the projection at once for the stored viewport size.
            pOrthographicView = (value = Camera3D.View.Orthographic)
            ViewportSize(pViewportWidth, pViewportHeight)
        End Set
    End Property
    Public Property NearPlane() As Single
        Get
            Return pNearPlane
        End Get
        Set(ByVal value As Single)
            pNearPlane = value
            RefreshViewportSize()
        End Set
    End Property
    Public Property FarPlane() As Single
        Get
            Return pFarPlane
        End Get
        Set(ByVal value As Single)
            pFarPlane = value
            RefreshViewportSize()
        End Set
    End Property
    Public Property Position() As Vector3
        Get
            Return pCameraPos
        End Get
        Set(ByVal value As Vector3)
            ' Only the field changes; the view matrix follows at the next SetupGLRenderMatrix or
            ' CreateCameraInverseTransform.
            pCameraPos = value
        End Set
    End Property
    Public Property BoundingSphereSize() As Single
        Get
            Return pBoundingSphereSize
        End Get
        Set(ByVal value As Single)
            ' Keeps the size positive, e.g. 0 becomes 0.000001.
            pBoundingSphereSize = MathHelper.Clamp(value, 0.000001F, 1000000000.0F)
        End Set
    End Property
    Public Property OrbitCenter() As Vector3
        Get
            Return pOrbitCenter
        End Get
        Set(ByVal value As Vector3)
            pOrbitCenter = value
        End Set
    End Property
    Public ReadOnly Property GetCameraViewMatrix() As Matrix4
        Get
            ' Built fresh on each read, so unlike ModelViewMatrix it always reflects the current
            ' position and frame.
            Return Matrix4.LookAt(pCameraPos, pCameraPos + pCameraForward, pCameraUp)
        End Get
    End Property
    ''' <summary>
    ''' Restores the default frame and orthographic size but keeps the position; a supplied
    ''' direction is normalized into forward while up and right are still set to +Y and +X.
    ''' </summary>
    Public Sub Reset(ByVal viewDirection As Vector3?)
        If (Not viewDirection.HasValue) Then
            pCameraForward = New Vector3(0, 0, 1)
        Else
            pCameraForward = New Vector3(viewDirection.Value.X, viewDirection.Value.Y, viewDirection.Value.Z)
            pCameraForward.Normalize()
        End If
        pCameraUp = New Vector3(0, 1, 0)
        pCameraRight = New Vector3(1, 0, 0)
        pGlobalSize = defaultFov
        RefreshViewportSize()
        ' Rebuilding here keeps ModelViewMatrix and CameraRotation consistent with the reset
        ' frame.
        CreateCameraInverseTransform()
    End Sub
    ''' <summary>
    ''' Same as Reset with no direction: forward +Z, up +Y, position unchanged.
    ''' </summary>
    Public Sub Reset()
        pCameraForward = New Vector3(0, 0, 1)
        pCameraUp = New Vector3(0, 1, 0)
        pCameraRight = New Vector3(1, 0, 0)
        pGlobalSize = defaultFov
        RefreshViewportSize()
        CreateCameraInverseTransform()
    End Sub
    ''' <summary>
    ''' Call on every resize: SetupGLRenderMatrix passes these stored values to GL.Viewport, and the
    ''' projection is rebuilt here for the current mode.
    ''' </summary>
    Public Sub ViewportSize(ByVal viewportWidth As Integer, ByVal viewportHeight As Integer)
        pViewportWidth = viewportWidth
        pViewportHeight = viewportHeight
        pViewportWidth = viewportWidth
        pViewportHeight = viewportHeight
        If (pOrthographicView) Then
            ' Example: 800x600 with pGlobalSize 3.5 gives a box 4.667 wide and 3.5 high.
            Dim ortho As Vector2 = CalculateOrthographicViewPort(pViewportWidth, pViewportHeight)
            pProjectionMatrix = Matrix4.CreateOrthographic(ortho.X, ortho.Y, pNearPlane, pFarPlane)
        Else
            Dim aspect As Single = GetAspectRatio
            pProjectionMatrix = Matrix4.CreatePerspectiveFieldOfView(pFov, aspect, pNearPlane, pFarPlane)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the projection from the stored size after a change to planes, field of view or
    ''' orthographic extent.
    ''' </summary>
    Public Sub RefreshViewportSize()
        If (pOrthographicView) Then
            Dim ortho As Vector2 = CalculateOrthographicViewPort(pViewportWidth, pViewportHeight)
            pProjectionMatrix = Matrix4.CreateOrthographic(ortho.X, ortho.Y, pNearPlane, pFarPlane)
        Else
            pProjectionMatrix = Matrix4.CreatePerspectiveFieldOfView(pFov, GetAspectRatio, pNearPlane, pFarPlane)
        End If
    End Sub
    ''' <summary>
    ''' Nothing reloads the last stored external matrix; a new value is stored even when
    ''' ApplyValuesToGL is off.
    ''' </summary>
    Public Sub SetCameraViewMatrix(ByVal viewMatrix As Matrix4?)
        If (viewMatrix.HasValue) Then
            pExternalViewMatrix = viewMatrix.Value
        End If
        If (pApplyValuesToGL) Then
            GL.MatrixMode(MatrixMode.Modelview)
            GL.LoadMatrix(pExternalViewMatrix)
        End If
    End Sub
    ''' <summary>
    ''' Same pattern as SetCameraViewMatrix, for the Projection matrix stack.
    ''' </summary>
    Public Sub SetProjectionMatrix(ByVal projectionMatrix As Matrix4?)
        If (projectionMatrix.HasValue) Then
            pExternalProjectionMatrix = projectionMatrix.Value
        End If
        If (pApplyValuesToGL) Then
            GL.MatrixMode(MatrixMode.Projection)
            GL.LoadMatrix(pExternalProjectionMatrix)
        End If
    End Sub
    ''' <summary>
    ''' Call after camera moves and before drawing; the viewport always covers the whole stored
    ''' size.
    ''' </summary>
    Public Sub SetupGLRenderMatrix()
        If (UseExternalData) Then
            GL.Viewport(0, 0, pViewportWidth, pViewportHeight)
            ' View is loaded before projection here, so when applied the Projection matrix mode is
            ' left active, unlike the other branch.
            SetCameraViewMatrix(Nothing)
            SetProjectionMatrix(Nothing)
        Else
            GL.Viewport(0, 0, pViewportWidth, pViewportHeight)
            ' Rebuilt here so moves from DollyIn and PanCameraXY, which do not rebuild it, take
            ' effect.
            pViewMatrix = Matrix4.LookAt(pCameraPos, pCameraPos + pCameraForward, pCameraUp)
            If (pApplyValuesToGL) Then
                GL.MatrixMode(MatrixMode.Projection)
                GL.LoadMatrix(pProjectionMatrix)
                GL.MatrixMode(MatrixMode.Modelview)
                GL.LoadMatrix(pViewMatrix)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the view matrix and caches its normalized rotation as CameraRotation.
    ''' </summary>
    Private Sub CreateCameraInverseTransform()
        pViewMatrix = Matrix4.LookAt(pCameraPos, pCameraPos + pCameraForward, pCameraUp)
        pCameraRot = pViewMatrix.ExtractRotation(True)
    End Sub
    ''' <summary>
    ''' Keeps pGlobalSize on the shorter side and scales the longer one by the ratio; Integer /
    ''' Integer yields Double in VB, so 800/600 is 1.333, not 1. A zero side yields an infinite or
    ''' NaN extent.
    ''' </summary>
    Private Function CalculateOrthographicViewPort(ByVal w As Integer, ByVal h As Integer) As Vector2
        If w >= h Then
            Return New Vector2(w / h * pGlobalSize, pGlobalSize)
        Else
            Return New Vector2(pGlobalSize, h / w * pGlobalSize)
        End If
    End Function
    ''' <summary>
    ''' Step is distance times the visible width at the focus depth times a depth-based speed; the
    ''' orthographic size shrinks by the same step times pZoomSensitivity, so both modes zoom.
    ''' Example: focus depth 10, 45° field, aspect 1: scale 2*10*0.414 = 8.28, speed 0.05, so
    ''' distance 1 moves 0.414 units.
    ''' </summary>
    Public Sub DollyIn(ByVal distance As Single)
        Dim doll As Single = distance * GetPosScale * GetRotationSpeed
        pCameraPos += doll * pCameraForward
        pGlobalSize -= doll * pZoomSensitivity
        pGlobalSize = MathHelper.Clamp(pGlobalSize, 0.000001, 1000000)
        ' Perspective needs no rebuild because only the position changed.
        If (pOrthographicView) Then
            RefreshViewportSize()
        End If
    End Sub
    ''' <summary>
    ''' Pixel offsets become world units: dividing by the viewport size and multiplying by the
    ''' visible width at the focus depth; dividing y by the aspect turns that width into the visible
    ''' height.
    ''' </summary>
    Public Sub PanCameraXY(ByVal x As Single, ByVal y As Single)
        Dim translation As Vector3
        Dim rotation As Matrix4
        Dim posScale As Single = GetPosScale()
        Dim tx As Single = x
        Dim ty As Single = y
        tx = tx / pViewportWidth * posScale
        ty = ty / pViewportHeight * posScale / GetAspectRatio()
        ' Offset is in view space (x right, y up); negating x moves the camera opposite to a
        ' horizontal drag.
        translation = New Vector3(-tx, ty, 0)
        rotation = Matrix4.CreateFromQuaternion(Matrix4.LookAt(pCameraPos, pCameraPos + pCameraForward, pCameraUp).ExtractRotation(True))
        ' The inverted view rotation carries the view-space offset into world space.
        pCameraPos += Vector3.TransformPosition(translation, rotation.Inverted)
    End Sub
    ''' <summary>
    ''' Without the centre, the pivot is the point 10 units ahead along forward.
    ''' </summary>
    Public Sub OrbitXY(ByVal x As Single, ByVal y As Single, ByVal useCenter As Boolean)
        Dim Target As Vector3
        If useCenter Then
            Target = pOrbitCenter
        Else
            Target = pCameraPos + (pCameraForward * 10)
        End If
        OrbitXY(x, y, Target)
    End Sub
    Public Sub OrbitXY(ByVal x As Single, ByVal y As Single)
        Dim Target As Vector3 = pCameraPos + (pCameraForward * 10)
        OrbitXY(x, y, Target)
    End Sub
    ''' <summary>
    ''' x and y are degrees: yaw about the current up, pitch about the current right. The offset
    ''' from the target turns with the frame, so the distance to the target stays the same.
    ''' </summary>
    Public Sub OrbitXY(ByVal x As Single, ByVal y As Single, ByVal orbitTarget As Vector3)
        Dim tx As Single = -x
        Dim ty As Single = -y
        Dim cameraDir As Vector3 = pCameraPos - orbitTarget
        Dim rotation As Quaternion = Quaternion.FromAxisAngle(pCameraUp, DegToRad(tx))
        Dim rotationVert As Quaternion = Quaternion.FromAxisAngle(pCameraRight, DegToRad(ty))
        Dim rotation_matrix As Matrix4 = Matrix4.CreateFromQuaternion(rotation * rotationVert)
        ' The matrix has no translation, so TransformPosition only rotates these directions.
        pCameraForward = Vector3.TransformPosition(pCameraForward, rotation_matrix)
        pCameraUp = Vector3.TransformPosition(pCameraUp, rotation_matrix)
        cameraDir = Vector3.TransformPosition(cameraDir, rotation_matrix)
        ' Renormalizing stops rounding drift from stretching the frame over many small orbits.
        pCameraForward.Normalize()
        pCameraUp.Normalize()
        pCameraPos = orbitTarget + cameraDir
        ' Right follows the new frame so the next pitch uses the rotated axis.
        pCameraRight = Vector3.Cross(pCameraForward, pCameraUp).Normalized
        CreateCameraInverseTransform()
    End Sub
    Private Shared Function DegToRad(ByVal a As Single) As Single
        Return CSng(Math.PI * a / 180.0)
    End Function
    ''' <summary>
    ''' Matches only when the normalized forward exactly equals an axis, as SetCurrentView leaves
    ''' it; any other direction, including near misses after orbiting, gives General.
    ''' </summary>
    Public Function GetCurrentView() As Enums.ViewDirection
        Select Case Me.pCameraForward.Normalized
            Case Vector3.UnitX
                Return Enums.ViewDirection.Back

            Case -Vector3.UnitX
                Return Enums.ViewDirection.Front

            Case Vector3.UnitY
                Return Enums.ViewDirection.Left

            Case -Vector3.UnitY
                Return Enums.ViewDirection.Right

            Case Vector3.UnitZ
                Return Enums.ViewDirection.Bottom

            Case -Vector3.UnitZ
                Return Enums.ViewDirection.Top

        End Select
        Return Enums.ViewDirection.General
    End Function
    ''' <summary>
    ''' Named directions set forward to an axis with up +Z, or +Y for Top and Bottom where Z is
    ''' parallel to forward; Closest snaps forward and up to their nearest axes; other values change
    ''' nothing.
    ''' </summary>
    Public Sub SetCurrentView(ByVal direction As Enums.ViewDirection)
        Dim newDir As Vector3, newUp As Vector3

        Select Case direction
            Case Enums.ViewDirection.Back
                newDir = Vector3.UnitX
                newUp = Vector3.UnitZ

            Case Enums.ViewDirection.Front
                newDir = -Vector3.UnitX
                newUp = Vector3.UnitZ

            Case Enums.ViewDirection.Left
                newDir = Vector3.UnitY
                newUp = Vector3.UnitZ

            Case Enums.ViewDirection.Right
                newDir = -Vector3.UnitY
                newUp = Vector3.UnitZ

            Case Enums.ViewDirection.Bottom
                newDir = Vector3.UnitZ
                newUp = Vector3.UnitY

            Case Enums.ViewDirection.Top
                newDir = -Vector3.UnitZ
                newUp = Vector3.UnitY

            Case Enums.ViewDirection.Closest
                ' Keys are angles in radians, so the first entry is the nearest axis; a tied angle
                ' keeps the axis added earlier.
                Dim angleResults As New SortedDictionary(Of Single, Vector3)
                Dim referenceDir As Vector3 = Me.pCameraForward

                ' Calculate angles to all positive and negative axes, in order of closest angle to farthest.
                Dim additionalDegrees As Single = Vector3.CalculateAngle(referenceDir, Vector3.UnitX)
                If Not angleResults.ContainsKey(additionalDegrees) Then
                    angleResults.Add(additionalDegrees, Vector3.UnitX)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, -Vector3.UnitX)
                If Not angleResults.ContainsKey(additionalDegrees) Then
                    angleResults.Add(additionalDegrees, -Vector3.UnitX)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, Vector3.UnitY)
                If Not angleResults.ContainsKey(additionalDegrees) Then
                    angleResults.Add(additionalDegrees, Vector3.UnitY)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, -Vector3.UnitY)
                If Not angleResults.ContainsKey(additionalDegrees) Then
                    angleResults.Add(additionalDegrees, -Vector3.UnitY)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, Vector3.UnitZ)
                If Not angleResults.ContainsKey(additionalDegrees) Then
                    angleResults.Add(additionalDegrees, Vector3.UnitZ)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, -Vector3.UnitZ)
                If Not angleResults.ContainsKey(additionalDegrees) Then
                    angleResults.Add(additionalDegrees, -Vector3.UnitZ)
                End If

                ' Example: forward (0.2,-0.1,0.97) is about 0.23 rad from +Z, closer than any
                ' other axis, so forward becomes +Z.
                newDir = angleResults.First.Value

                Dim upAngleResults As New SortedDictionary(Of Single, Vector3)
                referenceDir = Me.pCameraUp

                ' Calculate angles to all positive and negative axes, in order of closest angle to farthest.
                additionalDegrees = Vector3.CalculateAngle(referenceDir, Vector3.UnitX)
                If Not upAngleResults.ContainsKey(additionalDegrees) Then
                    upAngleResults.Add(additionalDegrees, Vector3.UnitX)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, -Vector3.UnitX)
                If Not upAngleResults.ContainsKey(additionalDegrees) Then
                    upAngleResults.Add(additionalDegrees, -Vector3.UnitX)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, Vector3.UnitY)
                If Not upAngleResults.ContainsKey(additionalDegrees) Then
                    upAngleResults.Add(additionalDegrees, Vector3.UnitY)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, -Vector3.UnitY)
                If Not upAngleResults.ContainsKey(additionalDegrees) Then
                    upAngleResults.Add(additionalDegrees, -Vector3.UnitY)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, Vector3.UnitZ)
                If Not upAngleResults.ContainsKey(additionalDegrees) Then
                    upAngleResults.Add(additionalDegrees, Vector3.UnitZ)
                End If

                additionalDegrees = Vector3.CalculateAngle(referenceDir, -Vector3.UnitZ)
                If Not upAngleResults.ContainsKey(additionalDegrees) Then
                    upAngleResults.Add(additionalDegrees, -Vector3.UnitZ)
                End If

                ' Up snaps on its own, by the same nearest-axis rule applied to pCameraUp.
                newUp = upAngleResults.First.Value

            Case Else
                Exit Sub
        End Select

        ' Take the target direction. The position keeps its distance from the orbit centre and
        ' looks at it.
        pCameraPos = pOrbitCenter - newDir * (pCameraPos - pOrbitCenter).Length
        pCameraForward = newDir

        ' Align pCameraUp with the target direction.
        pCameraUp = newUp

        pCameraRight = Vector3.Cross(pCameraForward, pCameraUp)

        ' Apply the view matrix.
        CreateCameraInverseTransform()
    End Sub

    Public Property Fov() As Single
        Get
            Return pFov
        End Get
        Set(ByVal value As Single)
            pFov = value
            ' Value is in radians; recaching the tangent makes dolly and pan scale with the new
            ' field.
            pTanFovDiv2 = CSng(Math.Tan(pFov / 2.0F))
            RefreshViewportSize()
        End Set
    End Property
    ''' <summary>
    ''' The projection the camera draws with: the external one while UseExternalData is set.
    ''' </summary>
    Public ReadOnly Property ProjectionMatrix() As Matrix4
        Get
            If pUseExternalData Then Return pExternalProjectionMatrix
            Return pProjectionMatrix
        End Get
    End Property
    ''' <summary>
    ''' Returns the cached matrix, which only SetupGLRenderMatrix and the frame-changing methods
    ''' refresh.
    ''' </summary>
    Public ReadOnly Property ModelViewMatrix() As Matrix4
        Get
            If pUseExternalData Then Return pExternalViewMatrix
            Return pViewMatrix
        End Get
    End Property
    ''' <summary>
    ''' When false, matrices are still computed and stored but no GL matrix calls are made;
    ''' SetupGLRenderMatrix still sets GL.Viewport.
    ''' </summary>
    Public Property ApplyValuesToGL() As Boolean
        Get
            Return pApplyValuesToGL
        End Get
        Set(ByVal value As Boolean)
            Me.pApplyValuesToGL = value
        End Set
    End Property
    Public Property ClipZoom() As Boolean
        Get
            Return pClipZoom
        End Get
        Set(ByVal value As Boolean)
            pClipZoom = value
        End Set
    End Property
    ''' <summary>
    ''' Reading reports General for any non-axis direction; writing Closest snaps the camera rather
    ''' than storing Closest.
    ''' </summary>
    Public Property SetView() As Enums.ViewDirection
        Get
            Return GetCurrentView()
        End Get
        Set(ByVal value As Enums.ViewDirection)
            SetCurrentView(value)
        End Set
    End Property

    Public Property UsePositionBasedTransformScaling() As Boolean
        Get
            Return pUsePosBasedTransformScaling
        End Get
        Set(ByVal value As Boolean)
            pUsePosBasedTransformScaling = value
        End Set
    End Property
    ''' <summary>
    ''' Rotation of the view matrix as of the last CreateCameraInverseTransform.
    ''' </summary>
    Public ReadOnly Property CameraRotation() As Quaternion
        Get
            Return pCameraRot
        End Get
    End Property
    ''' <summary>
    ''' Only switches which matrices are used; supply them through SetCameraViewMatrix and
    ''' SetProjectionMatrix.
    ''' </summary>
    Public Property UseExternalData() As Boolean
        Get
            Return Me.pUseExternalData
        End Get
        Set(ByVal value As Boolean)
            Me.pUseExternalData = value
        End Set
    End Property

    Public ReadOnly Property ViewUp() As Vector3
        Get
            Return (pCameraUp)
        End Get
    End Property
    Public ReadOnly Property ViewForward() As Vector3
        Get
            Return (pCameraForward)
        End Get
    End Property
    Public ReadOnly Property ViewRight() As Vector3
        Get
            Return (pCameraRight)
        End Get
    End Property
    ''' <summary>
    ''' A zero side gives aspect 1, so the perspective projection never divides by zero here.
    ''' </summary>
    Private Function GetAspectRatio() As Single
        Dim renderRatio As Single

        If (pViewportHeight = 0) OrElse (pViewportWidth = 0) Then
            renderRatio = 1.0F
        Else
            renderRatio = CSng(pViewportWidth / pViewportHeight)
        End If

        Return renderRatio
    End Function
    Public Property SetZoomScale() As Single
        Get
            Return _ZoomInOut
        End Get
        Set(ByVal value As Single)
            _ZoomInOut = value
        End Set
    End Property
    Public ReadOnly Property GetPosScaleValue As Single
        Get
            Return (GetPosScale)
        End Get
    End Property
    ''' <summary>
    ''' Focus depth is the orbit centre's distance projected on forward; the result is the visible
    ''' width there, 2·depth·tan(fov/2)·aspect. A centre in the camera plane gives 1; one behind the
    ''' camera gives a negative scale, reversing dolly and pan.
    ''' </summary>
    Private Function GetPosScale() As Single
        Dim focusTmp As Single

        Dim p As Vector3 = (pOrbitCenter - pCameraPos)

        Dim focusDist As Single = p.Length * Vector3.Dot(pCameraForward.Normalized(), p.Normalized)

        If (focusDist = 0.0F) Then
            focusTmp = 1.0F
        Else
            focusTmp = 2 * (focusDist * pTanFovDiv2) * GetAspectRatio()
        End If

        Return focusTmp
    End Function
    ''' <summary>
    ''' One percent of the focus depth clamped to 0.001..0.05: depth 3 gives 0.03, depths from 5
    ''' give 0.05, negative depths give 0.001, and zero gives 1.
    ''' </summary>
    Private Function GetRotationSpeed() As Single
        Dim speed As Single
        Dim p As Vector3 = (pOrbitCenter - pCameraPos)
        Dim focusDist As Single = p.Length * Vector3.Dot(pCameraForward.Normalized, p.Normalized)
        If (focusDist <> 0) Then
            speed = CSng(MathHelper.Clamp(0.01 * focusDist, 0.001, 0.05))
        Else
            speed = 1.0F
        End If
        Return speed
    End Function
    Public ReadOnly Property GetGlobalSize() As Single
        Get
            Return pGlobalSize
        End Get
    End Property
End Class
End Namespace
