' Hosts an OpenTK GLControl inside a WinForms UserControl and holds all of the viewer's state:
' camera, display toggles, vertex dictionaries for points, lines and triangles, GL buffer and
' shader handles, and the events it exposes. The constructor runs a fixed sequence: it decides
' whether logging is on, then calls InitializeComponent and InitializeDefaults, sets _isReady and
' calls TryInitialize. When logging is on, it writes a step message after each stage. Any
' exception is logged and rethrown, so a half-built control is never returned.
#Region "Importaciones"
Imports OpenTK
Imports OpenTK.Graphics.OpenGL
Imports System.Drawing
Imports OpenTK.Platform
Imports Ogtk3D.Enums
Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Design
Imports Bootstrap
#End Region


Namespace Ogtk3D
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class OpenTKUserControl
    Inherits System.Windows.Forms.UserControl

#Region "Declarations"
#Region "Constants"
    Const VersionText As String = "openTK3D viewer version3.0a, internal"
    Const EncodedToken As String = "<LICENSE_TOKEN>"
    ''' <summary>
    ''' OpenGL's DynamicCopy hint means the buffer contents change often and are filled by GL itself
    ''' and read by GL commands, not by the application.
    ''' </summary>
    Const VertexBufferUsage As BufferUsageHint = BufferUsageHint.DynamicCopy
#End Region
#Region "Fields"
    ''' <summary>
    ''' The GLControl is created as a field initializer, so it already exists when
    ''' InitializeComponent runs. WithEvents lets Handles clauses attach to its events.
    ''' </summary>
    Friend WithEvents OpenGlView As GLControl = New GLControl

    ''' <summary>
    ''' A Vector3 built from one Single sets all three components to that value, so each coordinate
    ''' starts at Single.MaxValue.
    ''' </summary>
    Private _defaultPosition As Vector3 = New Vector3(Single.MaxValue)
    Private _isPanning As Boolean = False
    Private _isLicenseValid As Boolean = False
    Private _licenseKey As String = ""
    Private _isRenderEnabled As Boolean = True
    Private _isSelecting As Boolean = False
    Private _isLoaded As Boolean
    Private _showGrid As Boolean
    Private _showAxes As Boolean
    Private _showNormals As Boolean
    Private _showBounds As Boolean
    Private _useAntialiasing As Boolean
    Private _nearPlane As Single
    Private _farPlane As Single
    Private _isWireframe As Boolean
    Private _isShaded As Boolean
    Private _lastMousePosition As System.Drawing.Point = New System.Drawing.Point()
    Private _isMouseDown As Boolean = False
    Private _enableMouseInput As Boolean = True
    Private _camera As Camera3D
    Private QuadColor4 As System.Drawing.Color
    Private QuadColor1 As System.Drawing.Color
    Private QuadColor3 As System.Drawing.Color
    Private QuadColor2 As System.Drawing.Color
    ''' <summary>
    ''' The two corners start at (-1,-1,-1) and (1,1,1), a cube of side 2 around the origin, until
    ''' real geometry replaces them.
    ''' </summary>
    Private _boundingBox As Vector3() = New Vector3() {New Vector3(-1.0F), New Vector3(1.0F)}
    Private _ambientColor As Single()
    Private _diffuseColor As Single()
    Private _pointSize As Single
    Private _cameraTarget As Vector3
    Private _cullMode As Enums.CullMode
    Private AxisLineWidth As Single = 1.0F
    Private ColoredPointSize As Single = 3.0F
    Private UniformLineWidth As Single = 30.0F
    Private UniformPointSize As Single = 50.0F
    Private _frameCounter As Integer
    Private _vertexCount As Integer
    Private _faceCount As Integer
    Private _elapsedSeconds As Double
    Private _isInitialized As Boolean = True
    Private ShowAxes As Boolean = True
    Private _isCullingEnabled As Boolean = True
    Private _pointColor As System.Drawing.Color
    Private _pointDrawSize As Single = 5.0F
    Private _isSnapEnabled As Boolean = True
    Private _edgeColor As System.Drawing.Color
    Private _axisColor As System.Drawing.Color
    ''' <summary>
    ''' Points map an Integer key to a single Vertex, while the line and triangle dictionaries below
    ''' map each key to a Vertex array.
    ''' </summary>
    Private PointVertices As Dictionary(Of Integer, Vertex) = New Dictionary(Of Integer, Vertex)
    Private _lineVertices As Dictionary(Of Integer, Vertex()) = New Dictionary(Of Integer, Vertex())
    Private _triangleVertices As Dictionary(Of Integer, Vertex()) = New Dictionary(Of Integer, Vertex())
    Private _history As History = New History
    ''' <summary>
    ''' OpenGL never hands out zero as a buffer name, so zero here marks a buffer that has not been
    ''' generated yet.
    ''' </summary>
    Private _vboHandle As UInteger = 0UI
    Private _colorBufferHandle As UInteger = 0UI
    ''' <summary>
    ''' IntPtr zero is the null native handle for the GL context and device context until real ones
    ''' are stored.
    ''' </summary>
    Private _glContextHandle As IntPtr = New IntPtr(0)
    Private _deviceContextHandle As IntPtr = New IntPtr(0)
    Private ColorLoopStart As Integer = 0
    Private EdgeStart As Integer = 0
    Private PointStart As Integer = 0
    Private BufferInitialized As Integer = 1
    Private FacetCount As Integer = 0
    Private EdgeCount As Integer = 0
    Private PointCount As Integer = 0
    ''' <summary>
    ''' Facet, edge and point capacities each start at 1000 entries.
    ''' </summary>
    Private FacetBufferSize As Integer = 1000
    Private EdgeBufferSize As Integer = 1000
    Private PointBufferSize As Integer = 1000
    Private FacetStartIndex As Integer
    Private EdgeEndIndex As Integer
    Private TriangleEndIndex As Integer
    Private LastFacetIndex As Integer = 0

    Public Event Ready As EventHandler(Of EventArgs)
    Public Event Refreshed As EventHandler(Of EventArgs)
    Public Event ItemClicked As EventHandler(Of EventArgs)
    Public Event MouseDownPost As EventHandler(Of System.Windows.Forms.MouseEventArgs)
    Public Event MouseUpPost As EventHandler(Of System.Windows.Forms.MouseEventArgs)
    Public Event MouseMovePost As EventHandler(Of System.Windows.Forms.MouseEventArgs)
    Public Event MouseLeavePost As EventHandler(Of EventArgs)
    Public Event MouseEnterPost As EventHandler(Of EventArgs)
    Public Event MouseWheelPost As EventHandler(Of System.Windows.Forms.MouseEventArgs)
    Public Event MouseDoubleClickPost As EventHandler(Of System.Windows.Forms.MouseEventArgs)

    Private _gridSize As Integer
    Private _gridStep As Integer
    ''' <summary>
    ''' Uniform locations, shader names and program names are kept as Integer, the type OpenTK's
    ''' GL.GetUniformLocation, GL.CreateShader and GL.CreateProgram return.
    ''' </summary>
    Private _lightDirUniform As Integer
    Private _ambientUniform As Integer
    Private _diffuseUniform As Integer
    Private _rotateStep As Integer
    Private _overlayVertexShader As Integer
    Private _overlayFragmentShader As Integer
    Private _overlayProgram As Integer
    Private _baseVertexShader As Integer
    Private _baseFragmentShader As Integer
    Private _baseProgram As Integer
    Private _colorMode As Integer
    Private _baseVertexSource As String
    Private _baseFragmentSource As String
    Private _customVertexShader As String
    Private _customFragmentShader As String
    Private _customGeometryShader As String
    Private AxisLabels As Dictionary(Of String, TextSprite)
    Private _currentIntersect As Intersect = New Intersect
    Private _selection As Selection = New Selection
    Private _components As IContainer

    ''' <summary>
    ''' Logging and the GL driver information are Shared, so every instance in the process sees the
    ''' same values; the start-up flags belong to each control, so each one starts for itself.
    ''' </summary>
    Private Shared _isLogEnabled As Boolean = False
    Private _glReady As Boolean = False
    Private Shared _glInfo As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private _formShownFlag As Boolean = False
    Private _isValidationEnabled As Boolean = False
    Private _isDiagnosticsEnabled As Boolean = False
    Private _handleCreatedFlag As Boolean = False
    Private _isReady As Boolean = False
    Private _invalidatedFlag As Boolean = False
    Private _isDisposing As Boolean = False
    ''' <summary>
    ''' Shared, so every instance reads the same default scale of 1.0.
    ''' </summary>
    Private Shared _defaultScale As Single = 1.0F
#End Region
#End Region


    ''' <summary>
    ''' Stage order matters: InitializeComponent must come before OpenGlView.Created is read for the
    ''' log, and InitializeDefaults runs before TryInitialize so that initialisation sees the
    ''' default settings.
    ''' </summary>
    Public Sub New()
        Try
            ' The shared flag is only ever switched on here, never off. Once one instance finds
            ' the local log file, later instances keep logging even if the file is gone.
            If AppLog.HasLocalLogFile Then
                _isLogEnabled = True
            End If
            ' Every log write below is gated on the same flag, so without the file the constructor
            ' does no logging work at all.
            If _isLogEnabled Then
                AppLog.Clear()
                AppLog.WriteLog(EmbeddedStrings.ReadString(6520))
                AppLog.WriteIncStep()
            End If
            InitializeComponent()
            If _isLogEnabled Then
                ' Control.Created reports whether the hosted GL control's window has been created
                ' at this point.
                AppLog.WriteLog(EmbeddedStrings.ReadString(6539) & OpenGlView.Created.ToString())
                AppLog.WriteIncStep()
            End If
            InitializeDefaults()
            If _isLogEnabled Then
                AppLog.WriteLog(EmbeddedStrings.ReadString(6554))
                AppLog.WriteIncStep()
            End If
            ' Set before TryInitialize runs.
            _isReady = True
            ' Nothing is passed for both sender and event arguments because TryInitialize is
            ' called directly here rather than raised by an event.
            TryInitialize(Nothing, Nothing)
            If _isLogEnabled Then
                AppLog.WriteLog(EmbeddedStrings.ReadString(6573))
                AppLog.WriteIncStep()
            End If
        Catch ex As Exception
            If _isLogEnabled Then
                AppLog.WriteLog(Err.Description)
                AppLog.WriteLog(Err.Description)
            End If
            ' A bare Throw rethrows the original exception with its stack trace intact, so the
            ' caller that is creating the control sees the real failure.
            Throw
        End Try
    End Sub
End Class
End Namespace
