Imports Ogtk3D
Imports Ogtk3D.Geometry
Imports OpenTK

''' <summary>Display settings, custom shaders, information, logging, geometry helpers and teardown.</summary>
Public Class DisplayTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets a new control holding the triangle
    ''' imported below.
    ''' </summary>
    Private ReadOnly _view As OpenTKUserControl = Host.Show()(0)

    Public Sub New()
        _view.ImportFacettedData({New Vector3() {New Vector3(-1, -1, 0), New Vector3(1, -1, 0), New Vector3(0, 1, 0)}},
                                 New Dictionary(Of Integer, Vertex), New List(Of Integer), True, True, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The disposal test has already disposed the control with its form.
        If Not _view.IsDisposed Then Host.Close(_view)
    End Sub

    Private Function Pixel(x As Integer, y As Integer) As Color
        Host.Render(_view)
        Using shot = _view.Screenshot
            ' Negative coordinates count from the right or bottom edge: -1 is the last column or
            ' row.
            Return shot.GetPixel(If(x < 0, shot.Width + x, x), If(y < 0, shot.Height + y, y))
        End Using
    End Function

    <Fact>
    Sub DisplayTogglesChangeThePicture()
        _view.ShowFaces = False
        ' (-0.3, -0.5) is a point inside the triangle, so it shows only when faces are drawn.
        Assert.False(Host.Shows(_view, -0.3F, -0.5F))
        _view.ShowFaces = True
        Assert.True(Host.Shows(_view, -0.3F, -0.5F))
        Dim start = Host.Picture(_view)
        For Each toggle As Action(Of Boolean) In {Sub(b) _view.ShowEdges = b, Sub(b) _view.ShowPoints = b, Sub(b) _view.ShowOriginTriad = b,
                                                 Sub(b) _view.ShowGlobalTriad = b, Sub(b) _view.ShowRotateCenter = b}
            ' Turning each feature off must change the picture; it is turned back on before the
            ' next.
            toggle(False)
            Assert.NotEqual(start, Host.Picture(_view))
            toggle(True)
        Next
        _view.LineSize = 8
        _view.PointSize = 15
        Assert.NotEqual(start, Host.Picture(_view))
        _view.Culling = Enums.CullMode.Front
        ' Culling front faces removes the triangle and culling back faces keeps it, so it faces
        ' the camera.
        Assert.False(Host.Shows(_view, -0.3F, -0.5F))
        _view.Culling = Enums.CullMode.Back
        Assert.True(Host.Shows(_view, -0.3F, -0.5F))
    End Sub

    <Fact>
    Sub BackgroundShowsTheColoursSet()
        _view.SetBackgroundColors(Color.Red, Color.Lime, Color.Blue, Color.Yellow)
        ' The property lists the third and fourth colours swapped: the arguments are top left, top
        ' right, bottom left, bottom right, and the property holds bottom right before bottom
        ' left.
        Assert.Equal({Color.Red, Color.Lime, Color.Yellow, Color.Blue}, _view.BackgroundColors)
        ' Each corner shows its colour, give or take the gradient's rounding.
        Dim corners = {Pixel(0, 0), Pixel(-1, 0), Pixel(0, -1), Pixel(-1, -1)}
        Dim expected = {Color.Red, Color.Lime, Color.Blue, Color.Yellow}
        For i = 0 To 3
            ' The sum of the three channel differences may be up to 6.
            Assert.InRange(Math.Abs(CInt(corners(i).R) - expected(i).R) + Math.Abs(CInt(corners(i).G) - expected(i).G) + Math.Abs(CInt(corners(i).B) - expected(i).B), 0, 6)
        Next
        _view.SetBackgroundColors(Color.Navy)
        _view.SetBottomRightBackgroundColor(Color.White)
        ' With one colour set, then the bottom-right corner changed, the bottom-left corner stays
        ' navy.
        Assert.Equal(Color.Navy.ToArgb(), Pixel(0, -1).ToArgb())
        Assert.Equal(Color.White.ToArgb(), Pixel(-1, -1).ToArgb())
    End Sub

    <Fact>
    Sub ProjectionClippingAndBoundingBoxShapeTheView()
        _view.SetBoundingBox(New Vector3(-4), New Vector3(4))
        Assert.Equal({New Vector3(-4), New Vector3(4)}, _view.BoundingBox)
        _view.ResetViews()
        ' A larger box moves the camera back, so the triangle's corner region is now background.
        Assert.False(Host.Shows(_view, 0.8F, -0.9F))
        _view.SetBoundingBox({New Vector3(-1), New Vector3(1)})
        _view.ResetViews()
        Assert.True(Host.Shows(_view, 0.8F, -0.9F))
        ' A near plane at 6.5 and a far plane at 5 each cut the triangle out; orthographic
        ' projection with a far plane of 10000 shows it again.
        _view.NearPlane = 6.5F
        Assert.False(Host.Shows(_view, -0.3F, -0.5F))
        _view.NearPlane = 0.01F
        _view.FarPlane = 5
        Assert.False(Host.Shows(_view, -0.3F, -0.5F))
        _view.FarPlane = 10000
        _view.ProjectionMode = Enums.ViewMode.Orthographic
        Assert.True(Host.Shows(_view, -0.3F, -0.5F))
    End Sub

    ''' <summary>
    ''' The 120 shaders use attribute and varying; the fragment shader puts the vertex colour's
    ''' alpha in green, so an opaque model draws lime.
    ''' </summary>
    Private Const Vertex120 As String = "#version 120
attribute vec3 vVertex;
attribute vec4 vColor;
varying float alpha;
void main() { gl_Position = gl_ModelViewProjectionMatrix * vec4(vVertex, 1.0); alpha = vColor.a; }"
    Private Const Green120 As String = "#version 120
varying float alpha;
void main() { gl_FragColor = vec4(0.0, alpha, 0.0, 1.0); }"
    Private Const Vertex150 As String = "#version 150 compatibility
in vec3 vVertex;
in vec4 vColor;
out float alpha;
void main() { gl_Position = gl_ModelViewProjectionMatrix * vec4(vVertex, 1.0); alpha = vColor.a; }"
    ''' <summary>
    ''' Passes each triangle through unchanged, carrying alpha on to the blue fragment shader.
    ''' </summary>
    Private Const Geometry150 As String = "#version 150 compatibility
layout(triangles) in;
layout(triangle_strip, max_vertices = 3) out;
in float alpha[];
out float a;
void main() { for (int i = 0; i < 3; i++) { gl_Position = gl_in[i].gl_Position; a = alpha[i]; EmitVertex(); } EndPrimitive(); }"
    Private Const Blue150 As String = "#version 150 compatibility
in float a;
out vec4 color;
void main() { color = vec4(0.0, 0.0, a, 1.0); }"

    Private Function FaceColour() As Color
        ' The same point as (-0.3, -0.5) in Shows, in pixels: right and below are positive on
        ' screen.
        Return Pixel(CInt(_view.Width / 2 - 0.3 * Host.Unit(_view)), CInt(_view.Height / 2 + 0.5 * Host.Unit(_view)))
    End Function

    <Fact>
    Sub CustomShadersDrawTheModelAndBadOnesReportTheirLog()
        Dim info As String = Nothing
        Assert.True(OpenTKUserControl.ValidateVertexShader(Vertex120, info))
        Assert.True(OpenTKUserControl.ValidateFragmentShader(Green120, info))
        Assert.True(OpenTKUserControl.ValidateGeometryShader(Geometry150, info))
        ' Invalid source fails validation and leaves its compiler log, containing "error", in
        ' info.
        Assert.False(OpenTKUserControl.ValidateFragmentShader("nonsense", info))
        Assert.Contains("error", info)
        Dim original = FaceColour()
        _view.SetCustomShaders(Vertex120, Green120)
        Assert.Equal(Color.Lime.ToArgb(), FaceColour().ToArgb())
        ' A bad vertex shader throws with its log in the message and leaves the green shaders in
        ' use.
        Dim failure = Assert.Throws(Of FormatException)(Sub() _view.SetCustomVertexShader("nonsense"))
        Assert.Contains("error", failure.Message)
        Assert.Equal(Color.Lime.ToArgb(), FaceColour().ToArgb())
        _view.SetCustomShaders(Vertex150, Blue150, Geometry150)
        Assert.Equal(Color.Blue.ToArgb(), FaceColour().ToArgb())
        _view.ResetShaders()
        ' ResetShaders brings back exactly the colour drawn before any custom shader.
        Assert.Equal(original, FaceColour())
    End Sub

    <Fact>
    Sub InformationDescribesTheScene()
        Host.Render(_view)
        ' One triangle gives one facet, three edges and three vertices.
        Assert.Equal({1, 3, 3}, {_view.TotalFacets, _view.TotalEdges, _view.TotalVertices})
        Assert.True(_view.FrameDrawTimeInMS > 0)
        Assert.Contains(_view.GraphicsProperties.Values, Function(v) v.Contains("Mesa"))
        Assert.Equal(OpenTK.Graphics.OpenGL.ErrorCode.NoError, _view.GetLastError)
        Assert.False(_view.ForcedMode)
        Assert.False(_view.IsInDesignMode)
    End Sub

    <Fact>
    Sub LogRecordsWritesStepsAndTheControlsStart()
        ' The folder name ends with a separator, since the file path is built by appending
        ' LogFileName to LogBaseFolder.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(folder)
        AppLog.SetLogFile(folder)
        ' The file exists only after the first write.
        Assert.False(AppLog.HasLocalLogFile)
        AppLog.WriteLog("first")
        AppLog.WriteIncStep()
        Assert.True(AppLog.HasLocalLogFile)
        Assert.StartsWith("first" & Environment.NewLine & "Step ", AppLog.FileContents)
        Assert.True(IO.File.Exists(AppLog.LogBaseFolder & AppLog.LogFileName))
        ' With the log file there, a new control logs its start-up.
        Dim other = Host.Show()(0)
        ' A control started while the log file exists writes more than ten lines.
        Assert.True(AppLog.FileContents.Split(ChrW(10)).Length > 10)
        Host.Close(other)
        AppLog.Clear()
        Assert.Equal("", AppLog.FileContents)
        AppLog.SetLogFile(IO.Path.Combine(folder, "missing") & IO.Path.DirectorySeparatorChar)
        ' A log folder that does not exist makes the next write throw.
        Assert.Throws(Of IO.DirectoryNotFoundException)(Sub() AppLog.WriteLog("lost"))
        ' Where the log folder beside the library can't be made, the log goes to application data.
        Dim blocker = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(AppLog).Assembly.Location), "Log")
        ' A file named Log beside the library keeps a folder of that name from being made there.
        IO.File.WriteAllText(blocker, "")
        Try
            AppLog.SetLogFile("")
            AppLog.WriteLog("moved")
            Assert.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppLog.LogBaseFolder)
            Assert.EndsWith("moved" & Environment.NewLine, AppLog.FileContents)
        Finally
            IO.File.Delete(blocker)
            ' Points the log back at the test folder whatever happened.
            AppLog.SetLogFile(folder)
        End Try
    End Sub

    <Fact>
    Sub GeometryHelpersIntersect()
        ' Corner pairs (2,0,2) and (0,2,0) span 0 to 2 on each axis; the two other constructors
        ' must give the same triangles in the same order.
        Dim boxes = {New Box(New Vector3(2, 0, 2), New Vector3(0, 2, 0)), New Box(New Vector3(1), 2.0F), New Box(New Vector3(1), 2, 2, 2)}
        For Each box In boxes
            Assert.Equal(boxes(0).GetTris.SelectMany(Function(t) t), box.GetTris.SelectMany(Function(t) t))
        Next
        ' Six faces of two triangles each.
        Assert.Equal(12, boxes(0).GetTris.Count)
        ' Every triangle faces out of the box.
        Assert.All(boxes(0).GetTris, Sub(t) Assert.True(Vector3.Dot(Vector3.Cross(t(1) - t(0), t(2) - t(0)), (t(0) + t(1) + t(2)) / 3 - New Vector3(1)) > 0))

        Dim plane As New Plane(New Vector3(0, 0, 5), New Vector3(0, 0, 1))
        Assert.Equal(New Vector3(0, 0, 5), plane.Intersects(New Ray(Vector3.Zero, Vector3.UnitZ)).Value)
        Assert.Equal(New Vector3(0, 0, 5), New Plane(New Vector3(0, 0, 5), New Vector3(1, 0, 5), New Vector3(0, 1, 5)).Intersects(New Ray(Vector3.Zero, Vector3.UnitZ)).Value)
        ' A ray along x runs parallel to the plane z = 5 and gives Nothing.
        Assert.Null(plane.Intersects(New Ray(Vector3.Zero, Vector3.UnitX)))
        ' A limited ray reaches the plane only as far as its current length.
        Dim limited As New Ray(Vector3.Zero, New Vector3(0, 0, 2), True)
        ' A limited ray of length 2 from the origin stops short of z = 5.
        Assert.Null(plane.Intersects(limited))
        limited.EndPoint = New Vector3(0, 0, 10)
        Assert.Equal(10, limited.Length)
        Assert.True(plane.Intersects(limited).HasValue)
        limited.StartPoint = New Vector3(0, 0, 8)
        ' Moving the start to z = 8 leaves the segment from 8 to 10 wholly past the plane.
        Assert.Null(plane.Intersects(limited))

        Dim across As New Ray(New Vector3(-1, 0, 0), New Vector3(1, 0, 0))
        Dim above As New Ray(New Vector3(0, -1, 1), New Vector3(0, 1, 1))
        ' The rays cross at right angles, one at z = 0 and one at z = 1; the closest point
        ' returned lies on the first ray: (0,0,0) for across, (0,0,1) for above.
        Assert.Equal(New Vector3(0, 0, 0), across.ClosestIntersection(above).Value)
        Assert.Equal(New Vector3(0, 0, 1), Ray.ClosestIntersection(above, across).Value)
    End Sub

    <Fact>
    Sub DisposingTheFormDisposesTheControl()
        _view.FindForm().Dispose()
        Assert.True(_view.IsDisposed)
        ' After the form goes, a newly shown control still becomes ready.
        Assert.True(Host.Show()(0).IsReady)
    End Sub
End Class
