' Exposes the control's design-time settings (display flags, colors, buffer sizes, license key and
' model bounding box) and runs its one-time OpenGL start-up. Several Windows Forms lifecycle
' handlers each set one readiness flag, subscribe TryInitialize to the parent form's Shown event
' and call TryInitialize, which calls InitializeGl only once every flag is set. InitializeGl
' checks the license and makes the view's GL context current. It reads the driver version through
' QueryGlInfo to choose between a shader path and an older path, then sets depth and blend state,
' creates the camera, hooks input and paint handlers and raises Ready. Disposing the control
' deletes its shaders, programs and GPU buffers.
Imports System.Runtime.InteropServices
Imports OpenTK.Platform
Imports OpenTK.Graphics
Imports OpenTK.Graphics.OpenGL
Imports OpenTK
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.ComponentModel.Design
Imports System.Collections.ObjectModel
Imports Bootstrap

Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits System.Windows.Forms.UserControl


#Region "graphic display properties"

    ''' <summary>
    ''' Backed by ShowAxes; the setter invalidates the control so the change shows on the next
    ''' paint, while EdgeColor and PointColor below only store their value.
    ''' </summary>
    <Description("Gets or Sets whether the global triad is to be shown"), Category("Display")> _
    Public Property ShowGlobalTriad() As Boolean
        Get
            Return ShowAxes
        End Get
        Set(ByVal value As Boolean)
            ShowAxes = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The flag read and written here is _isCullingEnabled, which every ShowRotateCenter overload
    ''' shares, so setting any overload changes what all of them return.
    ''' </summary>
    <Description("Gets or Sets whether the rotation center is to be shown"), Category("Display")> _
    Public Property ShowRotateCenter() As Boolean
        Get
            Return _isCullingEnabled
        End Get
        Set(ByVal value As Boolean)
            _isCullingEnabled = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Parameterized overload, used in Visual Basic as ShowRotateCenter(color) = True. Both the
    ''' getter and the setter store the argument in _pointColor, so even reading the property
    ''' replaces the stored color.
    ''' </summary>
    Public Property ShowRotateCenter(ByVal color As Color) As Boolean
        Get
            _pointColor = color
            Return _isCullingEnabled
        End Get
        Set(ByVal value As Boolean)
            _pointColor = color
            _isCullingEnabled = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Like the color overload, reading stores the argument: reading ShowRotateCenter(4.0F) leaves
    ''' _pointDrawSize at 4.0 whatever it held before.
    ''' </summary>
    Public Property ShowRotateCenter(ByVal size As Single) As Boolean
        Get
            _pointDrawSize = size
            Return _isCullingEnabled
        End Get
        Set(ByVal value As Boolean)
            _pointDrawSize = size
            _isCullingEnabled = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Combines the two overloads above: size and color are stored on get as well as on set, and
    ''' only the setter triggers a repaint.
    ''' </summary>
    Public Property ShowRotateCenter(ByVal color As Color, ByVal size As Single) As Boolean
        Get
            _pointDrawSize = size
            _pointColor = color
            Return _isCullingEnabled
        End Get
        Set(ByVal value As Boolean)
            _pointDrawSize = size
            _pointColor = color
            _isCullingEnabled = value
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "custom colors"

    <Category("Colors"), Description("Gets or Sets the color of edge lines")> _
    Public Property EdgeColor() As Color
        Get
            Return _edgeColor
        End Get
        Set(ByVal value As Color)
            _edgeColor = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in _axisColor; the ShowRotateCenter overloads write _pointColor instead.
    ''' </summary>
    <Category("Colors"), Description("Gets or Sets the color of point vertices")> _
    Public Property PointColor() As Color
        Get
            Return _axisColor
        End Get
        Set(ByVal value As Color)
            _axisColor = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Read only property to access to actual model bounding box
    ''' </summary>
    Public ReadOnly Property BoundingBox() As ReadOnlyCollection(Of Vector3)
        Get

            ' Lazy default: on the first read with no box set, a cube from (-1,-1,-1) to (1,1,1)
            ' is stored before ComputeBounds runs. If ComputeBounds throws, the exception reaches
            ' the caller and the cube stays, so the next read does not retry.
            If _boundingBox Is Nothing Then
                _boundingBox = New Vector3() {New Vector3(-1), New Vector3(1)}
                Try
                    ComputeBounds()
                Catch ex As Exception
                    Throw
                End Try
            End If

            ' ReadOnlyCollection wraps the current array without copying it; SetBoundingBox swaps
            ' in a new array, so a collection returned earlier keeps showing the old box.
            Return New ReadOnlyCollection(Of Vector3)(_boundingBox)

        End Get
    End Property


    ''' <summary>
    ''' Takes element 0 as the minimum and element 1 as the maximum, as given. Nothing, or an array
    ''' with fewer than two points, leaves the box unchanged, and elements past index 1 are ignored.
    ''' </summary>
    Public Sub SetBoundingBox(ByVal minMaxPoints As Vector3())

        If minMaxPoints Is Nothing Then
            Exit Sub
        End If
        If minMaxPoints.Length <= 1 Then
            Exit Sub
        End If

        _boundingBox = New Vector3() {minMaxPoints(0), minMaxPoints(1)}

    End Sub

    ''' <summary>
    ''' Stores both points without reordering; this box is what BoundingBox then returns, since the
    ''' getter computes bounds only while the field is Nothing.
    ''' </summary>
    Public Sub SetBoundingBox(ByVal minPoint As Vector3, ByVal maxPoint As Vector3)
        _boundingBox = New Vector3() {minPoint, maxPoint}
    End Sub

#Region "Buffer sizes"

    ''' <summary>
    ''' These three properties only store sizes for buffers allocated later; nothing here resizes
    ''' existing buffers or checks the value.
    ''' </summary>
    <Description("Gets or Sets the buffer size to be pre-allocated for new faces"), Category("Buffers")> _
    Public Property NewFacetBufferSize() As Integer
        Get
            Return FacetBufferSize
        End Get
        Set(ByVal value As Integer)
            FacetBufferSize = value
        End Set
    End Property

    <Category("Buffers"), Description("Gets or Sets the buffer size to be pre-allocated for new edges")> _
    Public Property NewEdgeBufferSize() As Integer
        Get
            Return EdgeBufferSize
        End Get
        Set(ByVal value As Integer)
            EdgeBufferSize = value
        End Set
    End Property

    <Description("Gets or Sets the buffer size to be pre-allocated for new points"), Category("Buffers")> _
    Public Property NewPointBufferSize() As Integer
        Get
            Return PointBufferSize
        End Get
        Set(ByVal value As Integer)
            PointBufferSize = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' The key is handed to LicenseChecker only inside InitializeGl, which runs once, so a key set
    ''' after initialization is not checked by this code.
    ''' </summary>
    <Description("License key to use for this control"), Category("License")> _
    Public Property LicenseKey() As String
        Get
            Return _licenseKey
        End Get
        Set(ByVal value As String)
            _licenseKey = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the notice through NagPrompt; if that fails, the error text goes to a message box and
    ''' the exception is rethrown into InitializeGl, which then stops before any GL call.
    ''' </summary>
    Private Sub ShowLicenseNag()
        Try
            NagPrompt.ShowNag(EmbeddedStrings.ReadString(5051))
        Catch ex As Exception
            Dim retval As MsgBoxResult
            retval = MsgBox(Err.Description, MsgBoxStyle.OkOnly)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Subscribes TryInitialize to the Shown event of the form holding this control, which is how
    ''' TryInitialize receives the form as sender. Every lifecycle handler below calls this, and
    ''' each call adds another subscription, so Shown runs TryInitialize once per earlier call; with
    ''' no parent nothing is subscribed.
    ''' </summary>
    Private Sub HookParentShown()
        If _isDisposing Then
            Exit Sub
        End If
        If _isLogEnabled Then
            AppLog.WriteLog(EmbeddedStrings.ReadString(5084))
        End If
        If Not Me.Parent Is Nothing Then
            AddHandler Me.Parent.FindForm.Shown, AddressOf TryInitialize
        End If
    End Sub

    ''' <summary>
    ''' Runs on the inner view's Load event and sets _formShownFlag, one of the flags TryInitialize
    ''' requires.
    ''' </summary>
    Private Sub HandleControlLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenGlView.Load
        If _isDisposing Then
            Exit Sub
        End If
        If _isLogEnabled Then
            AppLog.WriteLog(EmbeddedStrings.ReadString(5103))
        End If
        _formShownFlag = True
        HookParentShown()
        TryInitialize(sender, e)
    End Sub

    ''' <summary>
    ''' Runs when the window handle is created and sets _isDiagnosticsEnabled, another flag
    ''' TryInitialize requires.
    ''' </summary>
    Private Sub HandleResize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
        If _isDisposing Then
            Exit Sub
        End If
        If _isLogEnabled Then
            AppLog.WriteLog(EmbeddedStrings.ReadString(5116))
        End If
        _isDiagnosticsEnabled = True
        HookParentShown()
        TryInitialize(sender, e)
    End Sub

    ''' <summary>
    ''' Runs on the control's own Load event; _handleCreatedFlag lets only the first Load call
    ''' TryInitialize, though later ones still subscribe to Shown. InitializeGl raises Load again
    ''' through OnLoad, but by then _isDisposing is True and this returns at once.
    ''' </summary>
    Private Sub HandleHandleCreated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If _isDisposing Then
            Exit Sub
        End If
        If _isLogEnabled Then
            AppLog.WriteLog(EmbeddedStrings.ReadString(5129))
        End If
        HookParentShown()
        If Not _handleCreatedFlag Then
            _handleCreatedFlag = True
            TryInitialize(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' The first invalidation sets _invalidatedFlag and tries to initialize; later ones only
    ''' subscribe again. Setting ShowGlobalTriad or ShowRotateCenter also lands here through
    ''' Invalidate.
    ''' </summary>
    Private Sub HandleInvalidated(ByVal sender As System.Object, ByVal e As System.Windows.Forms.InvalidateEventArgs) Handles Me.Invalidated
        If _isDisposing Then
            Exit Sub
        End If
        HookParentShown()
        If Not _invalidatedFlag Then
            _invalidatedFlag = True
            TryInitialize(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Gate for the one-time setup: InitializeGl runs only outside the designer, after the form's
    ''' Shown event, HandleCreated, the control's Load, a first Invalidated and the view's Load, and
    ''' with _isReady set elsewhere. Because these events can arrive in any order, each handler
    ''' calls this and the last missing flag lets it through.
    ''' </summary>
    Private Sub TryInitialize(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _isDisposing Then
            Exit Sub
        End If
        If sender IsNot Nothing Then
            If Not Me.Parent Is Nothing Then
                ' Only the Shown subscription passes the form as sender, so this records that the
                ' form has been shown; nothing here clears it.
                If sender.Equals(Me.Parent.FindForm) Then
                    _isValidationEnabled = True
                End If
            End If
        End If
        If Not IsInDesignMode AndAlso _isValidationEnabled Then
            If _isDiagnosticsEnabled AndAlso _handleCreatedFlag Then
                If _isReady AndAlso _invalidatedFlag AndAlso _formShownFlag AndAlso Not _isDisposing Then
                    ' Initialization complete
                    If _isLogEnabled Then
                        AppLog.WriteLog(EmbeddedStrings.ReadString(5142))
                    End If
                    Call InitializeGl(sender, e)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the GL setup once: _glReady blocks a second pass, and _isDisposing is set at once so
    ''' every handler above and TryInitialize return at their first check from then on. Order
    ''' matters: the context must be current before any GL call, and QueryGlInfo must run before
    ''' _defaultScale picks the render path.
    ''' </summary>
    Private Sub InitializeGl(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not _glReady Then

            If Not IsInDesignMode Then
                ' only start the initialization once
                _glReady = True

                ' we don't want and will not do any initialization inside the designer time
            End If

            _isDisposing = True

            If _isLogEnabled Then
                AppLog.WriteLog(EmbeddedStrings.ReadString(5165) + AppLog.LogStep.ToString())
            End If

            ' Check license
            LicenseChecker._licenseKey = _licenseKey
            ' On a failed check the key on LicenseChecker is cleared and the notice shown;
            ' _isLicenseValid is then set to True and setup continues, unless ShowLicenseNag
            ' throws.
            _isLicenseValid = LicenseChecker.IsLicensed()
            If Not _isLicenseValid Then
                LicenseChecker._licenseKey = ""
                ShowLicenseNag()
                _isLicenseValid = True
            End If

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            ' Each control draws through its own GL context.
            OpenGlView.MakeCurrent()
            ResetStatics()
            Dim glInfo As Dictionary(Of String, String) = QueryGlInfo()

            ' QueryGlInfo has just stored the parsed version in _defaultScale. A version such as
            ' "1.5.0" gives 1.5 and sets _isSelecting, which skips shader loading and the
            ' client-state arrays below; "4.6.0" gives 4.6 and keeps the shader path.
            If _defaultScale < 2.0F Then
                _isSelecting = True
            End If

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If
            ' Basic initialization
            ResetStatics()

            ' Back-face is selected as the cull mode but culling stays disabled, so enabling
            ' CullFace later culls back faces without another CullFace call.
            GL.ClearColor(Color.Blue)
            GL.Disable(EnableCap.CullFace)
            GL.CullFace(CullFaceMode.Back)

            ResetStatics()


            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            ' Create the camera
            Dim vpWidth As Integer = OpenGlView.Width
            Dim vpHeight As Integer = OpenGlView.Height
            ' The camera takes the view's current pixel size and starts 7.5 units along negative
            ' Z, orbiting the origin.
            _camera = New Camera3D(vpWidth, vpHeight)
            _camera.Position = New Vector3(0, 0, -7.5F)
            _camera.OrbitCenter = New Vector3(0, 0, 0)

            _camera.ApplyValuesToGL = False
            ResetStatics()


            ' Raises the OnLoad event
            Me.OnLoad(e)

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            ' default views
            ResetViews()

            UpdateViewportSize()

            If _isLogEnabled Then
                AppLog.WriteIncStep()
                AppLog.WriteLog(EmbeddedStrings.ReadString(5192))
            End If

            ' Shader sources are loaded only when _isSelecting is False, that is when the parsed
            ' GL version is 2.0 or higher.
            If Not _isSelecting Then
                LoadShaderSources()
            End If

            Call GL.Enable(OpenTK.Graphics.OpenGL.EnableCap.AlphaTest)
            ' GL_BLEND is not enabled in this method, so this function only takes effect once
            ' blending is enabled; SrcAlpha with One adds the alpha-weighted source onto the
            ' destination.
            Call GL.BlendFunc(BlendingFactorSrc.SrcAlpha, BlendingFactorDest.One)
            ResetStatics()

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            'Basic OpenGL settings
            Call GL.Enable(OpenTK.Graphics.OpenGL.EnableCap.DepthTest)
            ResetStatics()


            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            ' Both branches clear depth to 1.0 through different overloads; with the depth test
            ' and DepthFunc Less, a fragment is kept only if it is nearer than the stored depth.
            If _isSelecting Then
                GL.ClearDepth(1.0)
            Else
                GL.ClearDepth(1.0F)
            End If

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            GL.DepthFunc(DepthFunction.Less)
            ResetStatics()


            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            ' Color and vertex client arrays are enabled only on the version 2.0+ path.
            If Not _isSelecting Then
                GL.EnableClientState(ArrayCap.ColorArray)
                ResetStatics()
            End If

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            If Not _isSelecting Then
                GL.EnableClientState(ArrayCap.VertexArray)
                ResetStatics()
            End If

            If _isLogEnabled Then
                AppLog.WriteLog(EmbeddedStrings.ReadString(5215) + _isSelecting.ToString())
            End If

            If _isLogEnabled Then
                AppLog.WriteIncStep()
            End If

            If _isLogEnabled Then
                AppLog.WriteLog(EmbeddedStrings.ReadString(5238) + _enableMouseInput.ToString() + EmbeddedStrings.ReadString(5261) + _glReady.ToString())
            End If

            ' Input handlers are attached only when _enableMouseInput is set; AttachMouseEvents
            ' needs _glReady, which is already True here.
            If _enableMouseInput Then
                AttachMouseEvents()
            End If
            ' Painting is hooked once, whatever ApplyMouseMotion says.
            AddHandler OpenGlView.Paint, AddressOf HandleGlPaint
            ' Paint is hooked on both the view and the control so either surface redraws through
            ' HandleGlPaint, and Invalidate asks for the first paint.
            AddHandler Me.Paint, New System.Windows.Forms.PaintEventHandler(AddressOf Me.HandleGlPaint)
            Me.Invalidate()
            ResetStatics()

            ' Ready is raised last, so camera, GL state and handlers are all in place when
            ' subscribers run.
            If _isLogEnabled Then
                AppLog.WriteIncStep()
                AppLog.WriteLog(EmbeddedStrings.ReadString(5284))
            End If

            ' Raise event
            RaiseEvent Ready(sender, e)

        End If

    End Sub 'OpeNtK control initialization


    ''' <summary>
    ''' Each input event is bound on both the inner view and the control and routed to the same
    ''' handler; leaving ends a drag and entering cancels one. While _glReady is False nothing is
    ''' attached.
    ''' </summary>
    Private Sub AttachMouseEvents()
        ' Removing the handlers first keeps a second call from adding them twice.
        DetachMouseEvents()
        If _glReady Then
            ' Add event handlers
            AddHandler OpenGlView.MouseDown, AddressOf HandleViewMouseDown
            AddHandler Me.MouseDown, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewMouseDown)
            AddHandler OpenGlView.MouseUp, AddressOf HandleViewMouseUp
            AddHandler Me.MouseUp, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewMouseUp)
            AddHandler OpenGlView.MouseMove, AddressOf HandleViewMouseMove
            AddHandler Me.MouseMove, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewMouseMove)
            AddHandler OpenGlView.MouseLeave, AddressOf HandleViewDragEnd
            AddHandler Me.MouseLeave, New System.EventHandler(AddressOf Me.HandleViewDragEnd)
            AddHandler OpenGlView.MouseEnter, AddressOf HandleViewDragCancel
            AddHandler Me.MouseEnter, New System.EventHandler(AddressOf Me.HandleViewDragCancel)
            AddHandler OpenGlView.MouseWheel, AddressOf HandleViewMouseWheel
            AddHandler Me.MouseWheel, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewMouseWheel)
            AddHandler OpenGlView.MouseDoubleClick, AddressOf HandleViewDoubleClick
            AddHandler Me.MouseDoubleClick, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewDoubleClick)
            AddHandler OpenGlView.KeyDown, AddressOf RaiseKeyDown
            AddHandler Me.KeyDown, New System.Windows.Forms.KeyEventHandler(AddressOf Me.RaiseKeyDown)
            AddHandler OpenGlView.KeyUp, AddressOf RaiseKeyUp
            AddHandler Me.KeyUp, New System.Windows.Forms.KeyEventHandler(AddressOf Me.RaiseKeyUp)
            AddHandler OpenGlView.KeyPress, AddressOf RaiseKeyPress
            AddHandler Me.KeyPress, New System.Windows.Forms.KeyPressEventHandler(AddressOf Me.RaiseKeyPress)

            If _isLogEnabled Then
                AppLog.WriteLog(EmbeddedStrings.ReadString(5299))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the same pairs AttachMouseEvents adds. RemoveHandler with a freshly built delegate
    ''' still matches, because delegates compare equal when they name the same method on the same
    ''' object. Like attaching, it does nothing until _glReady is True.
    ''' </summary>
    Private Sub DetachMouseEvents()
        If _glReady Then
            ' Remove event handlers
            RemoveHandler OpenGlView.MouseDown, AddressOf HandleViewMouseDown
            RemoveHandler Me.MouseDown, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewMouseDown)
            RemoveHandler OpenGlView.MouseUp, AddressOf HandleViewMouseUp
            RemoveHandler Me.MouseUp, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewMouseUp)
            RemoveHandler OpenGlView.MouseMove, AddressOf HandleViewMouseMove
            RemoveHandler Me.MouseMove, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewMouseMove)
            RemoveHandler OpenGlView.MouseLeave, AddressOf HandleViewDragEnd
            RemoveHandler Me.MouseLeave, New System.EventHandler(AddressOf Me.HandleViewDragEnd)
            RemoveHandler OpenGlView.MouseEnter, AddressOf HandleViewDragCancel
            RemoveHandler Me.MouseEnter, New System.EventHandler(AddressOf Me.HandleViewDragCancel)
            RemoveHandler OpenGlView.MouseWheel, AddressOf HandleViewMouseWheel
            RemoveHandler Me.MouseWheel, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewMouseWheel)
            RemoveHandler OpenGlView.MouseDoubleClick, AddressOf HandleViewDoubleClick
            RemoveHandler Me.MouseDoubleClick, New System.Windows.Forms.MouseEventHandler(AddressOf Me.HandleViewDoubleClick)
            RemoveHandler OpenGlView.KeyDown, AddressOf RaiseKeyDown
            RemoveHandler Me.KeyDown, New System.Windows.Forms.KeyEventHandler(AddressOf Me.RaiseKeyDown)
            RemoveHandler OpenGlView.KeyUp, AddressOf RaiseKeyUp
            RemoveHandler Me.KeyUp, New System.Windows.Forms.KeyEventHandler(AddressOf Me.RaiseKeyUp)
            RemoveHandler OpenGlView.KeyPress, AddressOf RaiseKeyPress
            RemoveHandler Me.KeyPress, New System.Windows.Forms.KeyPressEventHandler(AddressOf Me.RaiseKeyPress)

            If _isLogEnabled Then
                AppLog.WriteLog(EmbeddedStrings.ReadString(5350))
            End If
        End If
    End Sub

#Region "        --------------------- OpeNtk GL Device management"

    ''' <summary>Collects the OpenGL driver information.</summary>
    Private Shared Function QueryGlInfo() As Dictionary(Of String, String)
        ' Being Shared, this function works only on shared state, so _defaultScale and _glInfo are
        ' not per control. InitializeGl calls it after MakeCurrent because GL.GetString reads the
        ' current context.
        Dim glInfos As New Dictionary(Of String, String)
        Try
            Dim glVersion As String = GL.GetString(StringName.Version)
            Dim glRenderer As String = GL.GetString(StringName.Renderer)
            Dim vendor As String = GL.GetString(StringName.Vendor)
            Dim glslVersion As String = GL.GetString(StringName.ShadingLanguageVersion)
            Dim glExtensions As String = GL.GetString(StringName.Extensions)
            glInfos.Add(EmbeddedStrings.ReadString(5407), glVersion)
            glInfos.Add(EmbeddedStrings.ReadString(5422), glRenderer)
            glInfos.Add(EmbeddedStrings.ReadString(5439), vendor)
            glInfos.Add(EmbeddedStrings.ReadString(5452), glslVersion)
            glInfos.Add(EmbeddedStrings.ReadString(5481), glExtensions)

            Dim _glMajorVersion As Single = 0
            Dim _glMinorVersion As Single = 0
            Dim _glMicroVersion As Single = 0

            ' The version is split on dots and at most three parts are parsed; a part that is not
            ' a plain number gives 0. For example "4.6.0 Vendor 1.2" splits into "4", "6", "0
            ' Vendor 1", "2": major 4, minor 6, micro 0.
            Dim glverparts() As String = glVersion.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
            If glverparts.Length >= 3 Then
                If Single.TryParse(glverparts(0), _glMajorVersion) = False Then
                    _glMajorVersion = 0
                End If
                If Single.TryParse(glverparts(1), _glMinorVersion) = False Then
                    _glMinorVersion = 0
                End If
                If Single.TryParse(glverparts(2), _glMicroVersion) = False Then
                    _glMicroVersion = 0
                End If
            ElseIf glverparts.Length = 2 Then
                If Single.TryParse(glverparts(0), _glMajorVersion) = False Then
                    _glMajorVersion = 0
                End If
                If Single.TryParse(glverparts(1), _glMinorVersion) = False Then
                    _glMinorVersion = 0
                End If
            ElseIf glverparts.Length = 1 Then
                If Single.TryParse(glverparts(0), _glMajorVersion) = False Then
                    _glMajorVersion = 0
                End If
            End If

            ' We assume the minor version is always 1 digit
            _defaultScale = _glMajorVersion + (_glMinorVersion / 10)

            ' The scale is major plus minor/10, so "4.6" gives 4.6 but "3.10" gives 3 + 1.0 = 4.0;
            ' it is also stored as text in the dictionary.
            glInfos.Add(EmbeddedStrings.ReadString(5502), _defaultScale.ToString())
            ' _glInfo holds the same dictionary instance that this function returns.
            _glInfo = glInfos


            If _isLogEnabled Then
                For Each keyval As KeyValuePair(Of String, String) In glInfos
                    AppLog.WriteLog(keyval.Key + EmbeddedStrings.ReadString(5529) + keyval.Value.ToString())
                Next
            End If

        Catch ex As Exception
            ' Any failure is logged when logging is on and rethrown, so InitializeGl stops before
            ' _isSelecting is decided.
            If _isLogEnabled Then
                AppLog.WriteLog(EmbeddedStrings.ReadString(5532) + Err.Description + EmbeddedStrings.ReadString(5545) + ex.StackTrace)
            End If
            Throw
        End Try
        Return glInfos
    End Function

    ''' <summary>
    ''' Runs on Disposed whether or not InitializeGl ever ran; shaders and programs are deleted
    ''' before the buffers.
    ''' </summary>
    Private Sub HandleOwnerDisposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' GL shaders, programs and buffers are released when this control is disposed, not when
        ' the GL view is.
        DeleteShadersAndPrograms()
        DeleteGpuBuffers()
    End Sub

#End Region

End Class
End Namespace
