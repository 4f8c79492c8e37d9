Imports System.IO
Imports System.Text
Imports BraveRia
Imports OpenTK

''' <summary>
''' Tests of PolyFileWriter output and loading, and of IBFData cloning and its turning of element
''' kinds into display facets, edges and points.
''' </summary>
Public Class IbfTests
    Private Shared ReadOnly Body1 As Vector3()() = {New Vector3() {New Vector3(0, 0, 0), New Vector3(1, 0, 0), New Vector3(0, 1, 0)}}
    Private Shared ReadOnly Body2 As Vector3()() = {New Vector3() {New Vector3(1, 0, 0), New Vector3(0, 1, 0), New Vector3(0, 0, 2)}}
    ''' <summary>
    ''' Code page 1252 is a single-byte encoding, so each character of the decoded text sits at the
    ''' same offset as its byte, and offsets found in the text index straight into the bytes.
    ''' </summary>
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(1252)

    Private Shared Function NewWriter(Optional fileName As String = "") As PolyFileWriter
        ' The writer is built through Reminder.Behind; the file name is used later by WriteToFile
        ' and LoadFile.
        Return Reminder.Behind(Function() New PolyFileWriter("", fileName))
    End Function

    Private Shared Function Soup(colors As Dictionary(Of Integer, Color)) As Byte()
        ' Two bodies are written; Nothing is passed for the second argument and the colour map may
        ' be Nothing too.
        Using mem = NewWriter().WriteToMemory(New List(Of Vector3()()) From {Body1, Body2}, Nothing, colors)
            Return mem.ToArray()
        End Using
    End Function

    <Fact>
    Sub SoupWriterWritesHeaderCountsAndTheVertexSection()
        ' Runs once without colours and once with one entry mapping 3 to red; only the colour
        ' count tag is expected to change.
        For Each colors In {Nothing, New Dictionary(Of Integer, Color) From {{3, Color.Red}}}
            Dim bytes = Soup(colors)
            Dim text = Latin1.GetString(bytes)
            Assert.Contains("<set name=""bodiesCount"" value=""2"" />", text)
            ' The two bodies share (1,0,0) and (0,1,0), so their six corners give four distinct
            ' vertices.
            Assert.Contains("<set name=""vertexCount"" value=""4"" />", text)
            Assert.Equal(colors IsNot Nothing, text.Contains("<set name=""vertexIndexColorCount"" value=""1"" />"))
            ' The 16 hex digits after the second <lods> give the offset of the vertex data.
            Dim slot = text.IndexOf("<lods>", text.IndexOf("</lods>")) + 6
            Dim offset = Convert.ToInt32(text.Substring(slot, 16), 16)
            ' 10 is the length of "<vertices>", so the offset points at the first byte after the
            ' opening tag.
            Assert.Equal(text.IndexOf("<vertices>") + 10, offset)
            ' Each vertex is three Singles, 12 bytes, read from consecutive positions.
            Dim vertices = Enumerable.Range(0, 4).Select(Function(i) New Vector3(BitConverter.ToSingle(bytes, offset + 12 * i), BitConverter.ToSingle(bytes, offset + 12 * i + 4), BitConverter.ToSingle(bytes, offset + 12 * i + 8)))
            Assert.Equal(Body1(0).Concat(Body2(0)).Distinct(), vertices)
            ' Four vertices of 12 bytes take 48 bytes, after which the closing tag follows
            ' directly.
            Assert.Equal("</vertices>", text.Substring(offset + 48, 11))
        Next
    End Sub

    <Fact>
    Sub WriteToFileWritesWhatWriteToMemoryGives()
        Dim path1 = Path.GetTempFileName(), path2 = Path.GetTempFileName()
        ' The file name given to the constructor and the one passed as the third argument must
        ' both give the same bytes as writing to memory.
        NewWriter(path1).WriteToFile(New List(Of Vector3()()) From {Body1, Body2}, Nothing)
        NewWriter().WriteToFile(New List(Of Vector3()()) From {Body1, Body2}, Nothing, path2)
        Assert.Equal(Soup(Nothing), File.ReadAllBytes(path1))
        Assert.Equal(Soup(Nothing), File.ReadAllBytes(path2))
        File.Delete(path1)
        File.Delete(path2)
    End Sub

    <Fact>
    Sub LoadingNeedsAFileAndTheHiddenHeaderFormat()
        ' An empty name gives FileNotFoundException, while an existing but empty temporary file
        ' gives NotSupportedException.
        Assert.Throws(Of FileNotFoundException)(Sub() NewWriter().LoadFile(""))
        Dim path1 = Path.GetTempFileName()
        Assert.Throws(Of NotSupportedException)(Sub() NewWriter(path1).LoadFile(Nothing))
        File.Delete(path1)
    End Sub

    <Fact>
    Sub DeepCloneCopiesTheDataAndTheCloneBookkeeping()
        Dim body As New IBFData
        body.Triangles.Add({0, 1, 2})
        body.Circles.Add(New IBFData.Circle({0, 1, 2}, True))
        ' The source's reference string "-7" turns into reference 7 and the string "Clone Of
        ' Object 7" on the clone.
        body.CloneReferenceString = "-7"
        Dim copy = body.DeepClone()
        copy.Triangles(0)(0) = 9
        ' Changing the clone's triangle leaves the source's untouched, so the index arrays are
        ' copied, not shared.
        Assert.Equal(0, body.Triangles(0)(0))
        Assert.True(copy.IsClone)
        Assert.Equal(7, copy.CloneReference)
        Assert.Equal("Clone Of Object 7", copy.CloneReferenceString)
        Assert.True(copy.Circles(0).IsFullCircle)
        ' The copy constructor copies the elements but not the clone bookkeeping, which starts at
        ' -1 and "Original".
        Dim fresh As New IBFData(body)
        Assert.Equal({0, 1, 2}, fresh.Triangles(0))
        Assert.False(fresh.IsClone)
        Assert.Equal(-1, fresh.CloneReference)
        Assert.Equal("Original", fresh.CloneReferenceString)
    End Sub

    Private Shared Function Display(body As IBFData, Optional locations As List(Of Vector3) = Nothing) As (Facets As List(Of Integer()), Edges As List(Of Integer()), Points As List(Of Integer))
        Dim facets As New List(Of Integer()), edges As New List(Of Integer()), points As New List(Of Integer)
        body.ToDisplayData(If(locations, New List(Of Vector3)), facets, edges, points)
        Return (facets, edges, points)
    End Function

    <Fact>
    Sub ToDisplayDataTurnsEachElementKindIntoFacetsEdgesAndPoints()
        Dim body As New IBFData
        body.Triangles.Add({0, 1, 2})
        body.Quads.Add({0, 1, 2, 3})
        Dim d = Display(body)
        ' The quad 0,1,2,3 is split along 0–2 into two triangles; edges and points are counted per
        ' element with repeats kept: 3 + 4 = 7 of each.
        Assert.Equal({New Integer() {0, 1, 2}, New Integer() {0, 1, 2}, New Integer() {0, 2, 3}}, d.Facets)
        Assert.Equal(7, d.Edges.Count)
        Assert.Equal(7, d.Points.Count)

        body = New IBFData
        body.Polys.Add(New IBFData.Poly({0, 1, 2, 0, 2, 3}))
        d = Display(body)
        ' The poly's six indices are read as two triangles, and its edges and points come out
        ' distinct: the four sides plus the shared diagonal 0–2 make 5 edges, and there are 4
        ' points.
        Assert.Equal({New Integer() {0, 1, 2}, New Integer() {0, 2, 3}}, d.Facets)
        Assert.Equal(5, d.Edges.Count)
        Assert.Equal(4, d.Points.Count)

        ' A prism has six corners, a hexahedron eight; every corner is used and none beyond.
        For Each corners In {6, 8}
            body = New IBFData
            ' Indices start at 10 so that a fixed numbering from zero would show up as a mismatch.
            Dim element = Enumerable.Range(10, corners).ToArray()
            If corners = 6 Then body.Prisms.Add(element) Else body.Hexagonals.Add(element)
            d = Display(body)
            ' A prism gives two end triangles plus three sides split in two, 8 facets; a
            ' hexahedron gives six sides split in two, 12.
            Assert.Equal(If(corners = 6, 8, 12), d.Facets.Count)
            Assert.Equal(If(corners = 6, 9, 12), d.Edges.Count)
            Assert.Equal(element, d.Points)
            Assert.Equal(element, d.Facets.SelectMany(Function(f) f).Distinct().OrderBy(Function(i) i))
        Next
    End Sub

    <Fact>
    Sub ToDisplayDataBuildsCylinders()
        ' Two triangles of corners, one at z = 0 and one at z = 5.
        Dim locations As New List(Of Vector3) From {
            New Vector3(0, 0, 0), New Vector3(1, 0, 0), New Vector3(0, 1, 0),
            New Vector3(0, 0, 5), New Vector3(1, 0, 5), New Vector3(0, 1, 5)}
        Dim body As New IBFData
        body.Cylinders.Add(New IBFData.Cylinder({0, 1, 2, 3, 4, 5}, False))
        Dim d = Display(body, locations)
        Dim generated = body.Cylinders(0).GeneratedIndexes
        ' The facets are GeneratedIndexes taken three at a time, in order.
        Assert.Equal(generated.Length \ 3, d.Facets.Count)
        Assert.Equal(generated, d.Facets.SelectMany(Function(f) f))
        ' ToDisplayData adds generated points to the location list passed in.
        Assert.True(locations.Count > 6)
        Assert.All(d.Facets.SelectMany(Function(f) f), Sub(i) Assert.InRange(i, 0, locations.Count - 1))
        ' A centre index from four times the location count on wraps back onto the locations.
        Dim wrapped As New IBFData
        wrapped.Cylinders.Add(New IBFData.Cylinder({24, 1, 2, 3, 4, 5}, False))
        ' The wrapped body gets its own copy of the first six locations, and afterwards that copy
        ' equals the full list, so both bodies append the same points.
        Dim sameLocations = locations.Take(6).ToList()
        Assert.Equal(generated, Display(wrapped, sameLocations).Facets.SelectMany(Function(f) f))
        Assert.Equal(locations, sameLocations)
    End Sub

    <Fact>
    Sub NurbPatchesTessellateAlongTheirCurves()
        ' n by n control points on a grid, the inner ones raised to z = 2, without subdivision.
        For Each n In {3, 4}
            Dim locations As New List(Of Vector3)
            For v = 0 To n - 1
                For u = 0 To n - 1
                    ' Points with u or v on the border stay at z = 0; only inner points get z = 2.
                    locations.Add(New Vector3(u, v, If(u Mod (n - 1) = 0 OrElse v Mod (n - 1) = 0, 0, 2)))
                Next
            Next
            Dim body As New IBFData
            body.Nurbs.Add(New IBFData.NurbSurface(n, n, Enumerable.Range(0, n * n).ToArray(), 0))
            Dim d = Display(body, locations)
            ' That gives 8 facets for three by three points and 18 for four by four.
            Assert.Equal(2 * (n - 1) * (n - 1), d.Facets.Count)
            ' Indices are looked up in the list after ToDisplayData, which may have added points
            ' to it.
            Dim facets = d.Facets.Select(Function(f) f.Select(Function(i) locations(i)).ToArray()).ToList()
            ' A cross product longer than 0.1 means no facet has collapsed to a line or a point.
            Assert.All(facets, Sub(c) Assert.True(Vector3.Cross(c(1) - c(0), c(2) - c(0)).Length > 0.1))
            Dim used = facets.SelectMany(Function(c) c).ToList()
            ' The curves run from their first to their last control point, and the raised ones
            ' bulge to the Bezier height: 1 for three points, 4/3 for four.
            Assert.Equal({0F, 0F, n - 1.0F, n - 1.0F}, {used.Min(Function(p) p.X), used.Min(Function(p) p.Y), used.Max(Function(p) p.X), used.Max(Function(p) p.Y)})
            Assert.Equal(If(n = 3, 1, 4 / 3), used.Max(Function(p) p.Z), 4)
        Next
    End Sub
End Class
