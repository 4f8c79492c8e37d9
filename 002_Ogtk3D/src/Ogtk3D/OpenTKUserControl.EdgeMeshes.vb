' Builds vertex and index data for an OpenTK view from polygon lists: line segments along creases
' and open boundaries, flat-shaded triangles, and black placeholder slots. The Append and Build
' methods take the running index and facesCount ByRef, so consecutive calls keep numbering the
' dictionary keys and per-primitive color codes where the previous call stopped. Each emitted
' triangle or segment raises facesCount once, and ApplyColor packs that counter into the vertex's
' color-index bytes. Edge detection works by ordering each edge's endpoints with OrderEndpoints
' and collecting face normals per edge in a nested dictionary through TryRegisterEdgeFace.
Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits System.Windows.Forms.UserControl

#Region "Edge meshes"
    ''' <summary>
    ''' Emits a two-vertex segment for every triangle edge shared by faces whose normals differ by
    ''' at least angleLimit (radians, as Vector3.CalculateAngle returns), and for every edge used by
    ''' only one face. Only the first three points of each polygon form edges, so a fourth element
    ''' is never treated as a vertex.
    ''' </summary>
    Private Sub BuildCreaseEdgeMesh(ByRef polys As OpenTK.Vector3()(),
                                    ByRef vertices As Dictionary(Of Integer, Vertex),
                                    ByRef indices As List(Of Integer),
                                    ByRef index As Integer,
                                    ByRef facesCount As Integer,
                                    ByRef color As System.Drawing.Color,
                                    ByVal angleLimit As Single)

        ' Records how many vertices existed before any edge segment is added.
        EdgeStart = vertices.Count

        Dim start_index = index

        ' Keyed by the lower endpoint, then the higher one; each list holds the normal of every
        ' face that used that edge so far. Endpoints must match exactly, so edges whose
        ' coordinates differ only by rounding are counted as separate edges.
        Dim edgesUsedOnlyOneTime As New Dictionary(Of OpenTK.Vector3, Dictionary(Of OpenTK.Vector3, List(Of OpenTK.Vector3)))

        For i As Integer = 0 To polys.Length - 1

            If polys(i).Length < 3 Then
                Continue For
            End If

            ' The normal follows the right-hand rule on points 0, 1, 2; collinear points give a
            ' zero cross product, which normalizing cannot turn into a unit vector.
            Dim normal As OpenTK.Vector3 = OpenTK.Vector3.Cross(polys(i)(1) - polys(i)(0), polys(i)(2) - polys(i)(0))
            Dim face_normal As OpenTK.Vector3 = normal.Normalized()
            Dim triangle_edges(1) As OpenTK.Vector3
            ' Ordering makes the edge (a,b) of one face and (b,a) of its neighbour land on the
            ' same dictionary entry.
            triangle_edges = OrderEndpoints({polys(i)(0), polys(i)(1)})
            ' False means an earlier face already registered this edge, so its list now holds at
            ' least two normals.
            If Not TryRegisterEdgeFace(edgesUsedOnlyOneTime, triangle_edges(0), triangle_edges(1), face_normal) Then
                Dim normals_for_this_edge As List(Of OpenTK.Vector3) = edgesUsedOnlyOneTime(triangle_edges(0))(triangle_edges(1))
                ' Example: normals (0,0,1) and (1,0,0) are about 1.571 radians apart, so the edge
                ' is emitted for any angleLimit up to that value; two coplanar faces give 0 and
                ' are emitted only when angleLimit is 0 or less.
                Dim angle_betweenThisNormals As Single = OpenTK.Vector3.CalculateAngle(normals_for_this_edge(0), normals_for_this_edge(1))

                'checking if angle between normals greter than limit
                If angle_betweenThisNormals >= angleLimit Then
                    'YES: add both vertices of this face edge
                    indices.Add(index)
                    indices.Add(index + 1)


                    ' Both endpoints take the current face's normal, not the averaged one.
                    AddVertex(vertices,
                              color, triangle_edges(0), face_normal, index, facesCount)

                    AddVertex(vertices,
                              color, triangle_edges(1), face_normal, index + 1, facesCount)

                    index += 2
                    ' One increment per segment, so both of its vertices share a single
                    ' color-index code.
                    facesCount = facesCount + 1

                End If
            End If

            'second edge
            If polys(i).Length >= 3 Then
                Dim tmp2_triangle_edges(1) As OpenTK.Vector3
                tmp2_triangle_edges = OrderEndpoints({polys(i)(1), polys(i)(2)})
                If Not TryRegisterEdgeFace(edgesUsedOnlyOneTime, tmp2_triangle_edges(0), tmp2_triangle_edges(1), face_normal) Then
                    Dim normals_for_this_edge As List(Of OpenTK.Vector3) = edgesUsedOnlyOneTime(tmp2_triangle_edges(0))(tmp2_triangle_edges(1))
                    Dim angle_betweenThisNormals As Single = OpenTK.Vector3.CalculateAngle(normals_for_this_edge(0), normals_for_this_edge(1))

                    'checking if angle between normals greter than limit
                    If angle_betweenThisNormals >= angleLimit Then
                        'YES: add both vertices of this face edge
                        indices.Add(index)
                        indices.Add(index + 1)
                        AddVertex(vertices,
                                  color, tmp2_triangle_edges(0), face_normal, index, facesCount)

                        AddVertex(vertices,
                                  color, tmp2_triangle_edges(1), face_normal, index + 1, facesCount)

                        index += 2
                        facesCount = facesCount + 1
                    End If
                End If

                'third edge
                Dim tmp3_triangle_edges(1) As OpenTK.Vector3
                tmp3_triangle_edges = OrderEndpoints({polys(i)(2), polys(i)(0)})
                If Not TryRegisterEdgeFace(edgesUsedOnlyOneTime, tmp3_triangle_edges(0), tmp3_triangle_edges(1), face_normal) Then
                    Dim normals_for_this_edge As List(Of OpenTK.Vector3) = edgesUsedOnlyOneTime(tmp3_triangle_edges(0))(tmp3_triangle_edges(1))
                    Dim angle_betweenThisNormals As Single = OpenTK.Vector3.CalculateAngle(normals_for_this_edge(0), normals_for_this_edge(1))

                    'checking if angle between normals greter than limit
                    If angle_betweenThisNormals >= angleLimit Then
                        'YES: add both vertices of this face edge
                        indices.Add(index)
                        indices.Add(index + 1)
                        AddVertex(vertices,
                                  color, tmp3_triangle_edges(0), face_normal, index, facesCount)

                        AddVertex(vertices,
                                  color, tmp3_triangle_edges(1), face_normal, index + 1, facesCount)

                        index += 2
                        facesCount = facesCount + 1
                    End If
                End If
            End If

        Next i

        'add vertices
        For Each firstV As KeyValuePair(Of OpenTK.Vector3, Dictionary(Of OpenTK.Vector3, List(Of OpenTK.Vector3))) In edgesUsedOnlyOneTime
            For Each secondV As KeyValuePair(Of OpenTK.Vector3, List(Of OpenTK.Vector3)) In firstV.Value
                ' A single normal means no other face shared this edge, so it is an open border
                ' and is emitted whatever the angle, using that face's normal. A lone triangle
                ' therefore yields three segments and six vertices.
                If secondV.Value.Count = 1 Then
                    indices.Add(index)
                    indices.Add(index + 1)
                    AddVertex(vertices,
                              color, firstV.Key, secondV.Value(0), index, facesCount)

                    AddVertex(vertices,
                              color, secondV.Key, secondV.Value(0), index + 1, facesCount)

                    index += 2
                    facesCount = facesCount + 1
                End If
            Next
        Next

        ' Counts vertices, two per segment, not segments.
        EdgeCount = index - start_index
        edgesUsedOnlyOneTime.Clear()
        edgesUsedOnlyOneTime = Nothing

        EdgeEndIndex = index
    End Sub

    Private Sub AppendFlatPolygons(ByRef polys As OpenTK.Vector3()(),
                                   ByRef vertices As Dictionary(Of Integer, Vertex),
                                   ByRef indices As List(Of Integer),
                                   ByRef index As Integer,
                                   ByRef facesCount As Integer,
                                   ByRef color As System.Drawing.Color)

        ' Each triangle gets three unshared vertices so it can carry its own flat normal.
        Dim start_index = index
        Dim i As Integer
        For i = 0 To polys.Length - 1

            If polys(i).Length = 3 Then
                Dim normal As OpenTK.Vector3 = OpenTK.Vector3.Cross(polys(i)(1) - polys(i)(0), polys(i)(2) - polys(i)(0))
                normal = normal.Normalized()
                For x As Integer = 0 To 2
                    Dim v As New Vertex()
                    ApplyColor(v, color, facesCount)

                    v.Normal = normal
                    v.Position = polys(i)(x)
                    vertices.Add(index + x, v)
                Next
            ElseIf polys(i).Length = 4 Then
                ' Four-element entries carry a ready normal in element 3 and only points 0 to 2
                ' become vertices.
                Dim normal As OpenTK.Vector3 = polys(i)(3)
                For x As Integer = 0 To 2
                    Dim v As New Vertex()
                    ApplyColor(v, color, facesCount)

                    v.Normal = normal
                    v.Position = polys(i)(x)
                    vertices.Add(index + x, v)
                Next
            Else
                ' Polygons with any other point count add nothing and do not advance index or
                ' facesCount.
                Continue For
            End If

            For x As Integer = 0 To 2
                indices.Add(index + x)
            Next
            index += 3
            facesCount = facesCount + 1


        Next

        'the vertex count
        FacetCount = index - start_index
        ' Holds the key just past the last facet vertex, i.e. where the next append would start.
        FacetStartIndex = index
    End Sub

    ''' <summary>
    ''' Reserves vertices_count polygons of polySize black vertices at _defaultPosition with
    ''' sequential indices. Example: polySize 4 and vertices_count 2 add keys index to index+7 and
    ''' raise facesCount by 2.
    ''' </summary>
    Private Sub AppendGridVertices(ByRef vertices As Dictionary(Of Integer, Vertex),
                                   ByRef indices As List(Of Integer),
                                   ByRef index As Integer,
                                   ByRef facesCount As Integer,
                                   ByVal vertices_count As Integer,
                                   ByVal polySize As Integer)
        Dim i, x As Integer
        Dim color As System.Drawing.Color = System.Drawing.Color.Black
        ' tmp keeps the real size for advancing index, because polySize is turned into an
        ' inclusive loop bound just below.
        Dim tmp = polySize
        polySize = polySize - 1


        For i = 0 To vertices_count - 1

            For x = 0 To polySize
                Dim v As New Vertex()
                ApplyColor(v, color, facesCount)
                v.Position = _defaultPosition
                vertices.Add(index + x, v)
            Next
            For x = 0 To polySize
                indices.Add(index + x)
            Next

            index += tmp
            facesCount = facesCount + 1
        Next

    End Sub
    ''' <summary>
    ''' Array counterpart of AppendGridVertices; both arrays must have room up to index +
    ''' vertices_count * polySize or an IndexOutOfRangeException is raised.
    ''' </summary>
    Private Sub FillGridVertices(ByRef vertices() As Vertex,
                                 ByRef indices() As Integer,
                                 ByRef index As Integer,
                                 ByRef facesCount As Integer,
                                 ByVal vertices_count As Integer,
                                 ByVal polySize As Integer)
        Dim i, x As Integer
        Dim color As System.Drawing.Color = System.Drawing.Color.Black
        polySize = polySize - 1

        For i = 0 To vertices_count - 1
            For x = 0 To polySize

                Dim v As New Vertex(_defaultPosition, color, facesCount)
                vertices(index) = v
                ' Each index slot written here gets 0, not the vertex position.
                indices(index) = 0
                index = index + 1

            Next

            facesCount = facesCount + 1
        Next
    End Sub


    Private Shared Sub ApplyColor(ByRef v As Vertex, ByVal color As System.Drawing.Color, ByVal facesCount As Integer)
        v.ColorA = 255
        v.ColorB = color.B
        v.ColorG = color.G
        v.ColorR = color.R

        ' facesCount is split into three bytes so each primitive carries a distinct 24-bit code in
        ' the color-index channels.
        Dim colorindex() As Byte = ToColorIndexBytes(facesCount)
        v.ColorIndexA = 255
        v.ColorIndexR = colorindex(0)
        v.ColorIndexG = colorindex(1)
        v.ColorIndexB = colorindex(2)
    End Sub

    Private Shared Function ToColorIndexBytes(ByVal index As Integer) As Byte()
        ' Integer division binds tighter than Mod, so this is (index \ 65536) Mod 256. Example:
        ' 70000 gives R=1, G=17, B=112, since 65536+17*256+112=70000. Values of 16777216 and above
        ' wrap, and a negative index gives a negative remainder that CByte rejects with an
        ' OverflowException.
        Dim R As Byte = CByte(index \ 65536 Mod 256)
        Dim G As Byte = CByte(index \ 256 Mod 256)
        Dim B As Byte = CByte(index Mod 256)

        Dim col(2) As Byte
        col(0) = R
        col(1) = G
        col(2) = B
        Return col
    End Function

    ''' <summary>
    ''' Returns True when the ordered edge is recorded for the first time and False when it is
    ''' already present, leaving the dictionary unchanged in that case.
    ''' </summary>
    Private Shared Function TryRegisterEdge(ByRef edgesOnlyOneTriangle As Dictionary(Of OpenTK.Vector3, Dictionary(Of OpenTK.Vector3, Boolean)),
                                            ByVal firstVert As OpenTK.Vector3,
                                            ByVal secondVert As OpenTK.Vector3) As Boolean
        Dim doesNotExist As Boolean = False
        Try
            If edgesOnlyOneTriangle.ContainsKey(firstVert) Then
                Select Case True
                    Case edgesOnlyOneTriangle(firstVert).ContainsKey(secondVert) = False
                        edgesOnlyOneTriangle(firstVert).Add(secondVert, True)
                        doesNotExist = True
                End Select

            Else
                Dim sd As New Dictionary(Of OpenTK.Vector3, Boolean)
                sd.Add(secondVert, True)
                edgesOnlyOneTriangle.Add(firstVert, sd)
                doesNotExist = True
            End If
        Catch ex As Exception
            Throw
        End Try

        Return doesNotExist
    End Function
    ''' <summary>
    ''' Returns True and starts a normal list on the first sighting of an edge; on later sightings
    ''' it appends the normal and returns False. Callers must pass endpoints already ordered by
    ''' OrderEndpoints.
    ''' </summary>
    Private Shared Function TryRegisterEdgeFace(ByRef edgesOnlyOneTriangle As Dictionary(Of OpenTK.Vector3, Dictionary(Of OpenTK.Vector3, List(Of OpenTK.Vector3))),
                                                ByVal firstVert As OpenTK.Vector3,
                                                ByVal secondVert As OpenTK.Vector3, ByVal facenormal As OpenTK.Vector3) As Boolean
        Dim doesNotExist As Boolean = False
        Try
            If edgesOnlyOneTriangle.ContainsKey(firstVert) Then
                Select Case True
                    Case edgesOnlyOneTriangle(firstVert).ContainsKey(secondVert) = False

                        Dim listOfNormals As New List(Of OpenTK.Vector3)
                        listOfNormals.Add(facenormal)
                        edgesOnlyOneTriangle(firstVert).Add(secondVert, listOfNormals)
                        doesNotExist = True
                    Case Else
                        ' A third face on the same edge grows the list further, but callers
                        ' compare only its first two entries.
                        edgesOnlyOneTriangle(firstVert)(secondVert).Add(facenormal)
                        doesNotExist = False
                End Select
            Else
                Dim sd As New Dictionary(Of OpenTK.Vector3, List(Of OpenTK.Vector3))
                Dim listOfNormals As New List(Of OpenTK.Vector3)
                listOfNormals.Add(facenormal)
                sd.Add(secondVert, listOfNormals)
                edgesOnlyOneTriangle.Add(firstVert, sd)
                doesNotExist = True
            End If
        Catch ex As Exception
            Throw
        End Try

        Return doesNotExist
    End Function

    ''' <summary>
    ''' Builds one vertex and stores it under index. Dictionary.Add raises an ArgumentException if
    ''' that key is already in use, so callers must keep index past every existing key.
    ''' </summary>
    Private Shared Sub AddVertex(ByRef vertices As Dictionary(Of Integer, Vertex),
                                 ByVal color As System.Drawing.Color,
                                 ByVal pos As OpenTK.Vector3,
                                 ByVal normal As OpenTK.Vector3,
                                 ByVal index As Integer,
                                 ByVal facesCount As Integer)


        Try
            Dim v As New Vertex()

            v.Normal = normal
            v.Position = pos
            ApplyColor(v, color, facesCount)
            vertices.Add(index, v)
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Sorts a two-point edge lexicographically by X, then Y, then Z. Example: (1,0,0) and (0,5,5)
    ''' are swapped because 1 &gt; 0. Already-ordered or identical points return the same array
    ''' object.
    ''' </summary>
    Private Shared Function OrderEndpoints(ByVal polyE As OpenTK.Vector3()) As OpenTK.Vector3()

        Try
            If polyE(0).X < polyE(1).X Then
                Return polyE
            ElseIf polyE(1).X = polyE(0).X AndAlso polyE(0).Y < polyE(1).Y Then
                Return polyE
            ElseIf polyE(1).X = polyE(0).X AndAlso polyE(1).Y = polyE(0).Y AndAlso polyE(0).Z < polyE(1).Z Then
                Return polyE

            ElseIf polyE(0).X > polyE(1).X Then
                Return New OpenTK.Vector3() {polyE(1), polyE(0)}
            ElseIf polyE(1).X = polyE(0).X AndAlso polyE(0).Y > polyE(1).Y Then
                Return New OpenTK.Vector3() {polyE(1), polyE(0)}
            ElseIf polyE(1).X = polyE(0).X AndAlso polyE(1).Y = polyE(0).Y AndAlso polyE(0).Z > polyE(1).Z Then
                Return New OpenTK.Vector3() {polyE(1), polyE(0)}
            Else
                ' Reached for equal points or when a comparison involves NaN.
                Return polyE
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

    Private Shared Sub ResetStatics()
    End Sub

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes base disposal run even if disposing the components throws.
        Try
            If (disposing AndAlso (Not _components Is Nothing)) Then
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim flags As OpenTK.Graphics.GraphicsContextFlags = OpenTK.Graphics.GraphicsContextFlags.ForwardCompatible
        Dim colorFormat As New OpenTK.Graphics.ColorFormat(32)
        Dim mode As New OpenTK.Graphics.GraphicsMode(colorFormat, 24)
        Me.OpenGlView = New OpenTK.GLControl(mode, 3, 3, flags)
        Me.SuspendLayout()
        '
        'OpenGlView
        '
        Me.OpenGlView.BackColor = System.Drawing.Color.Black
        Me.OpenGlView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OpenGlView.Enabled = False
        Me.OpenGlView.Location = New System.Drawing.Point(0, 0)
        Me.OpenGlView.Name = "glCtrl"
        Me.OpenGlView.Size = New System.Drawing.Size(150, 150)
        Me.OpenGlView.TabIndex = 0
        Me.OpenGlView.VSync = False
        '
        'OpenTKUserControl
        '
        Me.Controls.Add(Me.OpenGlView)
        Me.Name = "OpenTKUserControl"
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
