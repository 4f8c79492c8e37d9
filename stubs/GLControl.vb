' Stand-in for OpenTK.GLControl, which NuGet does not serve here: a UserControl that, once its
' window exists, makes a real OpenGL context for it through OpenTK 2.0's own X11 platform API.
Imports System.Reflection
Imports OpenTK.Graphics
Imports OpenTK.Platform

Namespace OpenTK
    Public Class GLControl
        Inherits UserControl

        Private ReadOnly _mode As GraphicsMode
        Private ReadOnly _flags As GraphicsContextFlags
        Private _context As GraphicsContext
        Private _window As IWindowInfo

        Public Sub New()
            Me.New(GraphicsMode.Default, 1, 0, GraphicsContextFlags.Default)
        End Sub

        ' The version asked for is not passed on: the control draws with immediate mode and the
        ' fixed-function matrices, which a core or forward-compatible context rejects, so the
        ' context is always the driver's compatibility one.
        Public Sub New(mode As GraphicsMode, major As Integer, minor As Integer, flags As GraphicsContextFlags)
            SetStyle(ControlStyles.Opaque Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
            DoubleBuffered = False
            _mode = mode
            _flags = flags And Not GraphicsContextFlags.ForwardCompatible
        End Sub

        Public Property VSync As Boolean
            Get
                Return _context IsNot Nothing AndAlso _context.SwapInterval <> 0
            End Get
            Set(value As Boolean)
                If _context IsNot Nothing Then _context.SwapInterval = If(value, 1, 0)
            End Set
        End Property

        Public Sub MakeCurrent()
            _context.MakeCurrent(_window)
        End Sub

        Public Sub SwapBuffers()
            _context.SwapBuffers()
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            Toolkit.Init()
            Dim x11 As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUIX11")
            Dim field = Function(name As String) x11.GetField(name, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Nothing)
            _window = Utilities.CreateX11WindowInfo(CType(field("DisplayHandle"), IntPtr), CInt(field("ScreenNo")),
                                                    Handle, CType(field("RootWindow"), IntPtr), IntPtr.Zero)
            _context = New GraphicsContext(_mode, _window, 1, 0, _flags)
            MakeCurrent()
            _context.LoadAll()
            MyBase.OnHandleCreated(e)
        End Sub

        Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
            If _context IsNot Nothing Then _context.Dispose()
            _context = Nothing
            MyBase.OnHandleDestroyed(e)
        End Sub
    End Class
End Namespace
