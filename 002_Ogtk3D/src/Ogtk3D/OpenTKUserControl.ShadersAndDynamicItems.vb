' Builds and validates the control's GLSL shader program, draws the stored points, edges and
' triangles in OpenGL immediate mode, and lets callers add and remove those items at runtime.
' Items live in three dictionaries keyed by an integer taken from NextBufferIndex. The Add methods
' fill them and record each addition in _history, DrawGeometry walks them in either a display pass
' or a selection pass, and the Remove methods delete by that same key. In the selection pass each
' primitive is painted with a colour derived from its key instead of its stored colour. Shader
' setters store new source text in fields and hand off to CompileAllShaders or RebuildShaders,
' while BuildShaderProgram compiles, links and activates a program and loads the camera matrices
' into it.
Imports OpenTK
Imports OpenTK.Graphics.OpenGL


Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits System.Windows.Forms.UserControl

#Region "Fields"

#End Region

#Region "Shader methods"

    ''' <summary>
    ''' Compiles the three sources, links them into one program, makes it current and uploads the
    ''' camera's projection and model-view matrices, returning every handle through the ByRef
    ''' arguments. All three stages are created and compiled unconditionally, so geometrySource has
    ''' to compile as well. A failing stage throws FormatException carrying its info log; the
    ''' program object is not created in that case.
    ''' </summary>
    Private Sub BuildShaderProgram(ByVal vertexSource As String, ByVal fragmentSource As String, ByVal geometrySource As String, ByRef vertexShader As Integer, ByRef fragmentShader As Integer, ByRef geometryShader As Integer, ByRef program As Integer)

        Dim loc_info As String = ""
        Dim status_code As Integer

        ResetStatics()

        'Create objects
        vertexShader = GL.CreateShader(ShaderType.VertexShader)
        fragmentShader = GL.CreateShader(ShaderType.FragmentShader)
        geometryShader = GL.CreateShader(ShaderType.GeometryShader)

        'Load shader code
        GL.ShaderSource(vertexShader, vertexSource)
        GL.ShaderSource(fragmentShader, fragmentSource)
        GL.ShaderSource(geometryShader, geometrySource)

        'Compile shaders
        GL.CompileShader(vertexShader)
        ' The log is read before the status so the exception message holds the compiler's text.
        ' CompileStatus is 1 (GL_TRUE) on success, so any other value, such as 0 for a syntax
        ' error, throws.
        GL.GetShaderInfoLog(vertexShader, loc_info)
        GL.GetShader(vertexShader, ShaderParameter.CompileStatus, status_code)
        If status_code <> 1 Then Throw New System.FormatException(loc_info)

        ' Stages are checked in the order vertex, fragment, geometry; the first failure stops the
        ' build, and later stages are never compiled.
        GL.CompileShader(fragmentShader)
        GL.GetShaderInfoLog(fragmentShader, loc_info)
        GL.GetShader(fragmentShader, ShaderParameter.CompileStatus, status_code)
        If status_code <> 1 Then Throw New System.FormatException(loc_info)

        GL.CompileShader(geometryShader)
        GL.GetShaderInfoLog(geometryShader, loc_info)
        GL.GetShader(geometryShader, ShaderParameter.CompileStatus, status_code)
        If status_code <> 1 Then Throw New System.FormatException(loc_info)

        'Create program
        program = GL.CreateProgram()
        GL.AttachShader(program, fragmentShader)
        GL.AttachShader(program, vertexShader)
        GL.AttachShader(program, geometryShader)

        'Link program
        ResetStatics()

        ' These bindings must come before LinkProgram, because GL applies BindAttribLocation only
        ' when the program is linked: slot 0 is in_position, 1 in_color and 2 in_indice.
        GL.BindAttribLocation(program, 0, "in_position")
        GL.BindAttribLocation(program, 1, "in_color")
        GL.BindAttribLocation(program, 2, "in_indice")

        ResetStatics()

        ' UseProgram follows the link directly because the glUniform calls below write to
        ' whichever program is currently in use.
        GL.LinkProgram(program)
        GL.UseProgram(program)

        ResetStatics()

        ' The projection location is kept in _gridSize and the model-view location in _gridStep.
        ' If a name is absent or optimised out, its location is -1, and GL ignores the matching
        ' UniformMatrix4 call.
        _gridSize = GL.GetUniformLocation(program, "projection_matrix")
        _gridStep = GL.GetUniformLocation(program, "modelview_matrix")

        ResetStatics()

        'Bind matrices
        GL.UniformMatrix4(_gridSize, False, _camera.ProjectionMatrix)
        ' Both matrices are sent untransposed (False) as _camera holds them at this moment;
        ' uniform values persist in the program, so later camera changes need another upload.
        GL.UniformMatrix4(_gridStep, False, _camera.ModelViewMatrix)

        ResetStatics()

    End Sub

    ''' <summary>
    ''' Test-compiles the source in a throwaway vertex shader and reports whether it compiled; info
    ''' receives the compiler log even on success, for example warnings. Like any GL call sequence,
    ''' it needs a current OpenGL context on the calling thread, and exceptions from the GL calls
    ''' reach the caller unchanged.
    ''' </summary>
    Public Shared Function ValidateVertexShader(program As String, ByRef info As String) As Boolean

        Dim loc_hShader As Integer
        Dim status_code As Integer

        Try

            'Load shader code
            info = ""
            loc_hShader = GL.CreateShader(ShaderType.VertexShader)
            GL.ShaderSource(loc_hShader, program)

            'Compile shaders
            GL.CompileShader(loc_hShader)

            GL.GetShaderInfoLog(loc_hShader, info)
            GL.GetShader(loc_hShader, ShaderParameter.CompileStatus, status_code)
            ' The shader is deleted as soon as its status is read, so validation leaves no GL
            ' object behind; only the log and the status survive.
            GL.DeleteShader(loc_hShader)

        Catch ex As Exception
            Throw
        End Try

        ' status_code is 1 only for a successful compile; a syntax error gives 0, and the function
        ' returns False.
        If status_code <> 1 Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Same procedure as ValidateVertexShader, but the text is compiled as a fragment stage, so the
    ''' rules for that stage are the ones checked.
    ''' </summary>
    Public Shared Function ValidateFragmentShader(program As String, ByRef info As String) As Boolean

        Dim loc_hShader As Integer
        Dim status_code As Integer

        Try

            'Load shader code
            info = ""
            loc_hShader = GL.CreateShader(ShaderType.FragmentShader)
            GL.ShaderSource(loc_hShader, program)

            'Compile shaders
            GL.CompileShader(loc_hShader)

            GL.GetShaderInfoLog(loc_hShader, info)
            GL.GetShader(loc_hShader, ShaderParameter.CompileStatus, status_code)
            GL.DeleteShader(loc_hShader)

        Catch ex As Exception
            Throw
        End Try

        If status_code <> 1 Then Return False Else Return True

    End Function


    ''' <summary>
    ''' Same procedure again, with the text compiled as a geometry stage.
    ''' </summary>
    Public Shared Function ValidateGeometryShader(program As String, ByRef info As String) As Boolean

        Dim loc_hShader As Integer
        Dim status_code As Integer

        Try

            'Load shader code
            info = ""
            loc_hShader = GL.CreateShader(ShaderType.GeometryShader)
            GL.ShaderSource(loc_hShader, program)

            'Compile shaders
            GL.CompileShader(loc_hShader)

            GL.GetShaderInfoLog(loc_hShader, info)
            GL.GetShader(loc_hShader, ShaderParameter.CompileStatus, status_code)
            GL.DeleteShader(loc_hShader)

        Catch ex As Exception
            Throw
        End Try

        If status_code <> 1 Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Stores the vertex source, then calls CompileAllShaders; the fragment and geometry fields
    ''' keep their current text.
    ''' </summary>
    Public Sub SetCustomVertexShader(program As String)
        _customVertexShader = program
        CompileAllShaders()
    End Sub

    Public Sub SetCustomFragmentShader(program As String)
        _customFragmentShader = program
        CompileAllShaders()
    End Sub

    ''' <summary>
    ''' Unlike the vertex and fragment setters, this one calls RebuildShaders after storing the
    ''' source.
    ''' </summary>
    Public Sub SetCustomGeometryShader(program As String)
        _customGeometryShader = program
        RebuildShaders()
    End Sub

    ''' <summary>
    ''' Replaces the vertex and fragment sources together, so one CompileAllShaders call covers
    ''' both; the geometry field is left as it was.
    ''' </summary>
    Public Sub SetCustomShaders(vertexProgram As String, fragmentProgram As String)
        _customVertexShader = vertexProgram
        _customFragmentShader = fragmentProgram
        CompileAllShaders()
    End Sub

    ''' <summary>
    ''' Replaces all three sources and makes a single RebuildShaders call, as
    ''' SetCustomGeometryShader does.
    ''' </summary>
    Public Sub SetCustomShaders(vertexProgram As String, fragmentProgram As String, geometryProgram As String)
        _customVertexShader = vertexProgram
        _customFragmentShader = fragmentProgram
        _customGeometryShader = geometryProgram
        RebuildShaders()
    End Sub

    ''' <summary>
    ''' Delegates entirely to LoadShaderSources; none of the _custom shader fields are written here.
    ''' </summary>
    Public Sub ResetShaders()
        LoadShaderSources()
    End Sub

#End Region

#Region "Points/Lines/Tris drawing"

    ''' <summary>
    ''' Axes are drawn in the display pass only, regardless of the Show flags. forSelection switches points,
    ''' edges and faces between stored colours and key-derived index colours, and leaves out the
    ''' kinds whose HitTest flag is off.
    ''' </summary>
    Private Sub DrawGeometry(ByVal forSelection As Boolean)

        ResetStatics()

        ' Draw order is axes, then points, edges and faces, each in its own Begin/End block, so
        ' later kinds are drawn over earlier ones where they overlap.
        If Not forSelection Then DrawAxes()

        ' A kind is drawn only while its Show flag is on; in the selection pass it also needs its
        ' HitTest flag, so a hidden kind is never drawn for selection even with HitTest on.
        If Me.ShowPoints AndAlso (Not forSelection OrElse Me.HitTestPoints) Then
            DrawPoints(forSelection)
        End If

        If Me.ShowEdges AndAlso (Not forSelection OrElse Me.HitTestEdges) Then
            DrawEdges(forSelection)
        End If

        If Me.ShowFaces AndAlso (Not forSelection OrElse Me.HitTestFaces) Then
            DrawFaces(forSelection)
        End If

        ResetStatics()

    End Sub

    Private Sub DrawPoints(ByVal forSelection As Boolean)

        ' An unset dictionary and an empty one both return before any GL state is touched, so no
        ' Begin/End pair is emitted.
        If PointVertices Is Nothing Then Exit Sub
        If PointVertices.Count = 0 Then Exit Sub

        'Ugly
        If forSelection = True Then

            ' The selection pass uses UniformPointSize and the display pass uses ColoredPointSize,
            ' so the pickable size of a point can differ from its visible size.
            GL.PointSize(Me.UniformPointSize)

            GL.Begin(PrimitiveType.Points)

            For Each pair As KeyValuePair(Of Integer, Vertex) In Me.PointVertices
                ' The colour comes from the dictionary key through ToColorIndexBytes, not from the
                ' vertex, so every pixel of this point carries a key-derived colour.
                GL.Color3(ToColorIndexBytes(pair.Key))
                GL.Vertex3(pair.Value.Position)
            Next

            GL.End()

        Else

            GL.PointSize(Me.ColoredPointSize)

            GL.Begin(PrimitiveType.Points)

            For Each pair As KeyValuePair(Of Integer, Vertex) In Me.PointVertices
                GL.Color3(pair.Value.ColorR, pair.Value.ColorG, pair.Value.ColorB)
                GL.Vertex3(pair.Value.Position)
            Next


            GL.End()

        End If

        ResetStatics()

    End Sub


    Private Sub DrawEdges(ByVal forSelection As Boolean)

        If _lineVertices Is Nothing Then Exit Sub
        If _lineVertices.Count = 0 Then Exit Sub

        'Ugly
        If forSelection = True Then

            ' Edges are drawn at UniformLineWidth for selection but at AxisLineWidth for display.
            GL.LineWidth(Me.UniformLineWidth)
            GL.Begin(PrimitiveType.Lines)

            Dim loc_index As Integer

            For Each pair As KeyValuePair(Of Integer, Vertex()) In Me._lineVertices

                ' The key colour is computed once per edge and repeated on both ends, so the whole
                ' segment has a single index colour.
                Dim loc_col As Byte() = ToColorIndexBytes(pair.Key)

                loc_index = 0

                ' Only elements 0 and 1 are sent, and Lines consumes vertices in pairs, so each
                ' entry becomes one separate segment; arrays need at least two vertices, and any
                ' extras are not drawn.
                While loc_index <= 1
                    GL.Color3(loc_col)
                    GL.Vertex3(pair.Value(loc_index).Position)
                    loc_index += 1
                End While

            Next

            GL.End()

        Else

            GL.LineWidth(Me.AxisLineWidth)
            GL.Begin(PrimitiveType.Lines)


            Dim loc_index As Integer

            For Each pair As KeyValuePair(Of Integer, Vertex()) In Me._lineVertices

                loc_index = 0

                While loc_index <= 1
                    ' Each end uses its own stored colour, so an edge added from two differently
                    ' coloured vertices keeps both colours.
                    GL.Color3(pair.Value(loc_index).ColorR, pair.Value(loc_index).ColorG, pair.Value(loc_index).ColorB)
                    GL.Vertex3(pair.Value(loc_index).Position)
                    loc_index += 1
                End While

            Next

            GL.End()

        End If

        ResetStatics()

    End Sub

    Private Sub DrawFaces(ByVal forSelection As Boolean)

        If _triangleVertices Is Nothing Then Exit Sub
        If _triangleVertices.Count = 0 Then Exit Sub

        ' Faces set no point size or line width, and Begin is issued before the branch because
        ' both passes emit the same Triangles primitive.
        GL.Begin(PrimitiveType.Triangles)

        If forSelection = True Then

            Dim loc_index As Integer
            For Each pair As KeyValuePair(Of Integer, Vertex()) In Me._triangleVertices
                loc_index = 0
                Dim loc_col As Byte() = ToColorIndexBytes(pair.Key)
                ' Elements 0 to 2 form one triangle per entry, and every corner gets the same key
                ' colour; arrays need at least three vertices, and any extras are not drawn.
                While loc_index <= 2
                    GL.Color3(loc_col)
                    GL.Vertex3(pair.Value(loc_index).Position)
                    loc_index += 1
                End While
            Next

        Else

            Dim loc_index As Integer
            For Each pair As KeyValuePair(Of Integer, Vertex()) In Me._triangleVertices
                loc_index = 0
                While loc_index <= 2
                    ' Each corner keeps its own stored colour in the display pass.
                    GL.Color3(pair.Value(loc_index).ColorR, pair.Value(loc_index).ColorG, pair.Value(loc_index).ColorB)
                    GL.Vertex3(pair.Value(loc_index).Position)
                    loc_index += 1
                End While
            Next

        End If

        GL.End()

        ResetStatics()

    End Sub

#End Region

#Region "Dynamic points, lines and triangles"

    ''' <summary>
    ''' Adds one point under a new key from NextBufferIndex and returns that key, which both
    ''' RemoveDynamicPoint and the selection colour use; ApplyColor receives the key along with the
    ''' colour. Dictionary.Add throws ArgumentException if the key is already present.
    ''' </summary>
    Public Function AddDynamicPoint(ByVal position As Vector3, ByVal color As Color) As Integer
        If Me.PointVertices Is Nothing Then Me.PointVertices = New Dictionary(Of Integer, Vertex)

        Dim loc_uidx As Integer = Me.NextBufferIndex

        Dim loc_vertex As New Vertex()

        Me.ApplyColor(loc_vertex, color, loc_uidx)

        loc_vertex.Position = position

        Me.PointVertices.Add(loc_uidx, loc_vertex)

        ' History receives the key, the vertex count 1, a new one-element vertex array and the key
        ' list.
        Me._history.Addition(loc_uidx, 1, New Vertex() {loc_vertex}, New Integer() {loc_uidx})

        Return loc_uidx
    End Function

    ''' <summary>
    ''' Rebuilds the point rather than storing vert: only Position and an opaque colour made from
    ''' ColorR, ColorG and ColorB (alpha forced to 255) are copied from it.
    ''' </summary>
    Public Function AddDynamicPoint(ByVal vert As Vertex) As Integer
        If Me.PointVertices Is Nothing Then Me.PointVertices = New Dictionary(Of Integer, Vertex)

        Dim loc_uidx As Integer = Me.NextBufferIndex

        Dim loc_vertex As New Vertex()

        Me.ApplyColor(loc_vertex, Color.FromArgb(255, vert.ColorR, vert.ColorG, vert.ColorB), loc_uidx)

        loc_vertex.Position = vert.Position

        Me.PointVertices.Add(loc_uidx, loc_vertex)

        Me._history.Addition(loc_uidx, 1, New Vertex() {loc_vertex}, New Integer() {loc_uidx})


        Return loc_uidx
    End Function

    ''' <summary>
    ''' Both ends share the same colour and key; the 2 passed to history is the number of vertices.
    ''' </summary>
    Public Function AddDynamicLine(ByVal position1 As Vector3, ByVal position2 As Vector3, ByVal color As Color) As Integer
        If Me._lineVertices Is Nothing Then Me._lineVertices = New Dictionary(Of Integer, Vertex())

        Dim loc_uidx As Integer = Me.NextBufferIndex

        Dim loc_vertex1 As New Vertex()
        Dim loc_vertex2 As New Vertex()

        Me.ApplyColor(loc_vertex1, color, loc_uidx)
        Me.ApplyColor(loc_vertex2, color, loc_uidx)

        loc_vertex1.Position = position1
        loc_vertex2.Position = position2

        Me._lineVertices.Add(loc_uidx, New Vertex() {loc_vertex1, loc_vertex2})

        Me._history.Addition(loc_uidx, 2, New Vertex() {loc_vertex1, loc_vertex2}, New Integer() {loc_uidx})


        Return loc_uidx
    End Function

    ''' <summary>
    ''' Accepts only an array of exactly two positions; Nothing or any other length returns -1 and
    ''' adds nothing, though _lineVertices is still created if it was unset. For example, three
    ''' positions give -1, not a line from the first two.
    ''' </summary>
    Public Function AddDynamicLine(ByVal positions() As Vector3, ByVal color As Color) As Integer
        If Me._lineVertices Is Nothing Then Me._lineVertices = New Dictionary(Of Integer, Vertex())

        If Not positions Is Nothing Then
            If positions.Length = 2 Then
                Dim loc_uidx As Integer = Me.NextBufferIndex

                Dim loc_vertex1 As New Vertex()
                Dim loc_vertex2 As New Vertex()

                Me.ApplyColor(loc_vertex1, color, loc_uidx)
                Me.ApplyColor(loc_vertex2, color, loc_uidx)

                loc_vertex1.Position = positions(0)
                loc_vertex2.Position = positions(1)

                Me._lineVertices.Add(loc_uidx, New Vertex() {loc_vertex1, loc_vertex2})

                Me._history.Addition(loc_uidx, 2, New Vertex() {loc_vertex1, loc_vertex2}, New Integer() {loc_uidx})

                Return loc_uidx
            End If
        End If

        Return -1


    End Function

    ''' <summary>
    ''' Each end keeps its own source colour, made opaque through FromArgb with alpha 255; only
    ''' Position and R, G, B are taken from vert1 and vert2.
    ''' </summary>
    Public Function AddDynamicLine(ByVal vert1 As Vertex, ByVal vert2 As Vertex) As Integer
        If Me._lineVertices Is Nothing Then Me._lineVertices = New Dictionary(Of Integer, Vertex())

        Dim loc_uidx As Integer = Me.NextBufferIndex

        Dim loc_vertex1 As New Vertex()
        Dim loc_vertex2 As New Vertex()

        Me.ApplyColor(loc_vertex1, Color.FromArgb(255, vert1.ColorR, vert1.ColorG, vert1.ColorB), loc_uidx)
        Me.ApplyColor(loc_vertex2, Color.FromArgb(255, vert2.ColorR, vert2.ColorG, vert2.ColorB), loc_uidx)

        loc_vertex1.Position = vert1.Position
        loc_vertex2.Position = vert2.Position

        Me._lineVertices.Add(loc_uidx, New Vertex() {loc_vertex1, loc_vertex2})

        Me._history.Addition(loc_uidx, 2, New Vertex() {loc_vertex1, loc_vertex2}, New Integer() {loc_uidx})

        Return loc_uidx
    End Function

    ''' <summary>
    ''' Array form of the two-vertex overload: exactly two elements are required, otherwise the
    ''' result is -1.
    ''' </summary>
    Public Function AddDynamicLine(ByVal verts As Vertex()) As Integer
        If Me._lineVertices Is Nothing Then Me._lineVertices = New Dictionary(Of Integer, Vertex())

        If Not verts Is Nothing Then
            If verts.Length = 2 Then
                Dim loc_uidx As Integer = Me.NextBufferIndex

                Dim loc_vertex1 As New Vertex()
                Dim loc_vertex2 As New Vertex()

                Me.ApplyColor(loc_vertex1, Color.FromArgb(255, verts(0).ColorR, verts(0).ColorG, verts(0).ColorB), loc_uidx)
                Me.ApplyColor(loc_vertex2, Color.FromArgb(255, verts(1).ColorR, verts(1).ColorG, verts(1).ColorB), loc_uidx)

                loc_vertex1.Position = verts(0).Position
                loc_vertex2.Position = verts(1).Position

                Me._lineVertices.Add(loc_uidx, New Vertex() {loc_vertex1, loc_vertex2})

                Me._history.Addition(loc_uidx, 2, New Vertex() {loc_vertex1, loc_vertex2}, New Integer() {loc_uidx})

                Return loc_uidx
            End If
        End If

        Return -1
    End Function

    ''' <summary>
    ''' All three corners share one colour and the key, and the count 3 goes to history.
    ''' </summary>
    Public Function AddDynamicTri(ByVal position1 As Vector3, ByVal position2 As Vector3, ByVal position3 As Vector3, ByVal color As Color) As Integer
        If Me._triangleVertices Is Nothing Then Me._triangleVertices = New Dictionary(Of Integer, Vertex())

        Dim loc_uidx As Integer = Me.NextBufferIndex

        Dim loc_vertex1 As New Vertex()
        Dim loc_vertex2 As New Vertex()
        Dim loc_vertex3 As New Vertex()

        Me.ApplyColor(loc_vertex1, color, loc_uidx)
        Me.ApplyColor(loc_vertex2, color, loc_uidx)
        Me.ApplyColor(loc_vertex3, color, loc_uidx)

        loc_vertex1.Position = position1
        loc_vertex2.Position = position2
        loc_vertex3.Position = position3

        _triangleVertices.Add(loc_uidx, New Vertex() {loc_vertex1, loc_vertex2, loc_vertex3})
        _history.Addition(loc_uidx, 3, New Vertex() {loc_vertex1, loc_vertex2, loc_vertex3}, New Integer() {loc_uidx})
        Return loc_uidx
    End Function

    Public Function AddDynamicTri(ByVal positions() As Vector3, ByVal color As Color) As Integer
        If Me._triangleVertices Is Nothing Then Me._triangleVertices = New Dictionary(Of Integer, Vertex())

        ' Unlike the array line overloads, this one accepts longer arrays: five positions still
        ' add a triangle from elements 0 to 2 and ignore the rest. Nothing or fewer than three
        ' positions returns -1.
        If positions Is Nothing Then Return -1
        If positions.Length < 3 Then Return -1

        Dim loc_uidx As Integer = Me.NextBufferIndex

        Dim loc_vertex1 As New Vertex()
        Dim loc_vertex2 As New Vertex()
        Dim loc_vertex3 As New Vertex()

        Me.ApplyColor(loc_vertex1, color, loc_uidx)
        Me.ApplyColor(loc_vertex2, color, loc_uidx)
        Me.ApplyColor(loc_vertex3, color, loc_uidx)

        loc_vertex1.Position = positions(0)
        loc_vertex2.Position = positions(1)
        loc_vertex3.Position = positions(2)

        _triangleVertices.Add(loc_uidx, New Vertex() {loc_vertex1, loc_vertex2, loc_vertex3})
        _history.Addition(loc_uidx, 3, New Vertex() {loc_vertex1, loc_vertex2, loc_vertex3}, New Integer() {loc_uidx})
        Return loc_uidx

    End Function

    ''' <summary>
    ''' Corner colours are taken per vertex and forced opaque, and each corner is a new Vertex given
    ''' only the source Position and colour.
    ''' </summary>
    Public Function AddDynamicTri(ByVal vert1 As Vertex, ByVal vert2 As Vertex, ByVal vert3 As Vertex) As Integer
        If Me._triangleVertices Is Nothing Then Me._triangleVertices = New Dictionary(Of Integer, Vertex())

        Dim loc_uidx As Integer = Me.NextBufferIndex

        Dim loc_vertex1 As New Vertex()
        Dim loc_vertex2 As New Vertex()
        Dim loc_vertex3 As New Vertex()

        Me.ApplyColor(loc_vertex1, Color.FromArgb(255, vert1.ColorR, vert1.ColorG, vert1.ColorB), loc_uidx)
        Me.ApplyColor(loc_vertex2, Color.FromArgb(255, vert2.ColorR, vert2.ColorG, vert2.ColorB), loc_uidx)
        Me.ApplyColor(loc_vertex3, Color.FromArgb(255, vert3.ColorR, vert3.ColorG, vert3.ColorB), loc_uidx)

        loc_vertex1.Position = vert1.Position
        loc_vertex2.Position = vert2.Position
        loc_vertex3.Position = vert3.Position

        _triangleVertices.Add(loc_uidx, New Vertex() {loc_vertex1, loc_vertex2, loc_vertex3})
        _history.Addition(loc_uidx, 3, New Vertex() {loc_vertex1, loc_vertex2, loc_vertex3}, New Integer() {loc_uidx})

        Return loc_uidx
    End Function

    ''' <summary>
    ''' Requires exactly three vertices, which is stricter than the Vector3-array overload, since
    ''' that one takes three or more.
    ''' </summary>
    Public Function AddDynamicTri(ByVal verts() As Vertex) As Integer
        If Me._triangleVertices Is Nothing Then Me._triangleVertices = New Dictionary(Of Integer, Vertex())

        If Not verts Is Nothing Then
            If verts.Length = 3 Then
                Dim loc_uidx As Integer = Me.NextBufferIndex

                Dim loc_vertex1 As New Vertex()
                Dim loc_vertex2 As New Vertex()
                Dim loc_vertex3 As New Vertex()

                Me.ApplyColor(loc_vertex1, Color.FromArgb(255, verts(0).ColorR, verts(0).ColorG, verts(0).ColorB), loc_uidx)
                Me.ApplyColor(loc_vertex2, Color.FromArgb(255, verts(1).ColorR, verts(1).ColorG, verts(1).ColorB), loc_uidx)
                Me.ApplyColor(loc_vertex3, Color.FromArgb(255, verts(2).ColorR, verts(2).ColorG, verts(2).ColorB), loc_uidx)

                loc_vertex1.Position = verts(0).Position
                loc_vertex2.Position = verts(1).Position
                loc_vertex3.Position = verts(2).Position

                _triangleVertices.Add(loc_uidx, New Vertex() {loc_vertex1, loc_vertex2, loc_vertex3})
                _history.Addition(loc_uidx, 3, New Vertex() {loc_vertex1, loc_vertex2, loc_vertex3}, New Integer() {loc_uidx})

                Return loc_uidx
            End If
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Returns True only when the key existed and its entry was removed; an unset dictionary or an
    ''' unknown key gives False. Only PointVertices changes here, and no _history call is made.
    ''' </summary>
    Public Function RemoveDynamicPoint(ByVal index As Integer) As Boolean

        If Not Me.PointVertices Is Nothing Then
            If Me.PointVertices.ContainsKey(index) = True Then
                Dim loc_status As Boolean = Me.PointVertices.Remove(index)

                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Same rule as RemoveDynamicPoint, applied to _lineVertices.
    ''' </summary>
    Public Function RemoveDynamicLine(ByVal index As Integer) As Boolean

        If Not Me._lineVertices Is Nothing Then
            If Me._lineVertices.ContainsKey(index) = True Then
                Dim loc_status As Boolean = Me._lineVertices.Remove(index)

                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Same rule as RemoveDynamicPoint, applied to _triangleVertices.
    ''' </summary>
    Public Function RemoveDynamicTri(ByVal index As Integer) As Boolean

        If Not Me._triangleVertices Is Nothing Then
            If Me._triangleVertices.ContainsKey(index) = True Then
                Dim loc_status As Boolean = Me._triangleVertices.Remove(index)

                Return True
            End If
        End If

        Return False

    End Function


#End Region


End Class
End Namespace
