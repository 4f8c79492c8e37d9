Imports System.IO
Imports BraveRia
Imports OpenTK

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests of STL reading and writing in binary and ASCII; each test instance works in its own
''' temporary folder, made in the constructor and deleted with its contents in Dispose.
''' </summary>
Public Class StlTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets a new random folder.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Together the triangles span (1,2,3) to (5,6,15).
    ''' </summary>
    Private Shared ReadOnly Triangles As Vector3()() = {
        New Vector3() {New Vector3(1, 2, 3), New Vector3(5, 2, 3), New Vector3(1, 6, 3)},
        New Vector3() {New Vector3(1, 2, 3), New Vector3(1, 2, 15), New Vector3(5, 2, 3)}}

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    Private Function NewStl(name As String) As STL
        Return Reminder.Behind(Function() New STL("", Path.Combine(_folder, name)))
    End Function

    ''' <summary>A binary STL with the triangles above, each stored with normal (0,0,7).</summary>
    Private Function WriteBinary(name As String, Optional headerCount As Integer = 2) As STL
        ' The binary layout: an 80-byte header, an Integer count, then per facet 12 Singles
        ' (normal and three vertices) and a 2-byte attribute, 50 bytes a facet.
        Using w As New BinaryWriter(File.Create(Path.Combine(_folder, name)))
            w.Write(New Byte(79) {})
            ' The default count of 2 matches the records written; other values make the header
            ' disagree with the file length.
            w.Write(headerCount)
            For Each t In Triangles
                For Each v In {New Vector3(0, 0, 7), t(0), t(1), t(2)}
                    w.Write(v.X) : w.Write(v.Y) : w.Write(v.Z)
                Next
                w.Write(CShort(0))
            Next
        End Using
        Return NewStl(name)
    End Function

    <Fact>
    Sub ReadsBinaryInEachBehaviourAndLength()
        Dim stl = WriteBinary("b.stl")
        Assert.True(stl.IsBinary)
        For Each length In {STL.BinaryLength.HeaderBased, STL.BinaryLength.FileLength}
            stl.BinaryImport = length
            stl.ImportBehavior = STL.LoadBehavior.CalculateNormal
            Dim data = stl.ToVector3()
            Assert.Equal(2, data.Length)
            Assert.Equal(Triangles(1)(1), data(1)(1))
            ' The first triangle lies in the plane z = 3; (4,0,0) × (0,4,0) = (0,0,16), which
            ' normalised is (0,0,1), added as a fourth element.
            Assert.Equal(New Vector3(0, 0, 1), data(0)(3))
            Assert.True(stl.HeaderInfoMatches)
            stl.ImportBehavior = STL.LoadBehavior.ImportNormal
            ' ImportNormal gives back the stored (0,0,7) unscaled.
            Assert.Equal(New Vector3(0, 0, 7), stl.ToVector3()(1)(3))
            stl.ImportBehavior = STL.LoadBehavior.None
            data = stl.ToVector3()
            Assert.Equal(3, data(0).Length)
            Assert.Equal(Triangles(1)(2), data(1)(2))
        Next
        ' A header count past what fits in 50-byte records of an Integer is read to the file's end.
        stl = WriteBinary("big.stl", 50000000)
        stl.BinaryImport = STL.BinaryLength.FileLength
        For Each behavior In {STL.LoadBehavior.CalculateNormal, STL.LoadBehavior.ImportNormal, STL.LoadBehavior.None}
            stl.ImportBehavior = behavior
            Assert.Equal(2, stl.ToVector3().Length)
            Assert.False(stl.HeaderInfoMatches)
        Next
    End Sub

    <Fact>
    Sub ReadsAsciiWithAnyLineEnd()
        ' The lines end in CR LF, LF or CR alone, mixed within one file.
        File.WriteAllText(Path.Combine(_folder, "a.stl"), "solid x" & vbCrLf &
            "facet normal 0 0 7" & vbLf & " outer loop" & vbCr & "  vertex 1 2 3" & vbCrLf & "  vertex 5 2 3" & vbCrLf &
            "  vertex 1 6 3" & vbCrLf & " endloop" & vbCrLf & "endfacet" & vbCrLf & "endsolid x" & vbCrLf)
        Dim stl = NewStl("a.stl")
        Assert.False(stl.IsBinary)
        Dim data = stl.ToVector3()
        ' Without a behaviour set, the normal is calculated, (0,0,1), rather than the stored
        ' (0,0,7).
        Assert.Equal({Triangles(0)(0), Triangles(0)(1), Triangles(0)(2), New Vector3(0, 0, 1)}, data(0))
        stl.ImportBehavior = STL.LoadBehavior.ImportNormal
        Assert.Equal(New Vector3(0, 0, 7), stl.ToVector3()(0)(3))
        stl.ImportBehavior = STL.LoadBehavior.None
        Assert.Equal(3, stl.ToVector3()(0).Length)
    End Sub

    <Fact>
    Sub WritesAsciiAndBinaryThatReadBack()
        Dim loaded = WriteBinary("b.stl")
        ' Loading reads the header that WriteBinarySTL writes again.
        loaded.ToVector3()
        Dim ascii = NewStl("out-a.stl")
        ascii.WriteAscSTL(Triangles, True)
        Dim binary = NewStl("out-b.stl")
        ' The header of the loaded file (80 characters) is written again as 80 bytes.
        loaded.FileName = binary.FileName
        loaded.WriteBinarySTL(Triangles, True)
        ' 84 header bytes and two facets of 50 bytes each: 184.
        Assert.Equal(84 + 2 * 50, New FileInfo(binary.FileName).Length)
        For Each stl In {ascii, binary}
            stl.ImportBehavior = STL.LoadBehavior.None
            Assert.Equal(Triangles, stl.ToVector3())
        Next
        Assert.EndsWith("endsolid AUTOGEN" & vbCr, File.ReadAllText(ascii.FileName))
    End Sub

    <Fact>
    Sub WritersWithoutCalculationKeepTheStoredNormalAndCountWrittenFacets()
        Dim loaded = WriteBinary("b.stl")
        loaded.ImportBehavior = STL.LoadBehavior.ImportNormal
        ' A facet with its imported normal (0,0,7), one without a normal, one with two vertices.
        Dim data = {loaded.ToVector3()(0), Triangles(1), New Vector3() {Triangles(0)(0), Triangles(0)(1)}}
        For Each binary In {False, True}
            Dim stl = NewStl(If(binary, "n-b.stl", "n-a.stl"))
            If binary Then stl.WriteBinarySTL(data, False) Else stl.WriteAscSTL(data, False)
            stl.ImportBehavior = STL.LoadBehavior.ImportNormal
            Dim back = stl.ToVector3()
            Assert.Equal(2, back.Length)
            Assert.Equal({Triangles(0)(0), Triangles(0)(1), Triangles(0)(2), New Vector3(0, 0, 7)}, back(0))
            Assert.Equal(Vector3.Zero, back(1)(3))
        Next
    End Sub

    <Fact>
    Sub BoundingBoxBoundsTheModel()
        Dim stl = WriteBinary("b.stl")
        stl.LoadDataInfo = STL.DataInfo.CalcBoundingBox
        stl.ToVector3()
        ' The box is the per-axis minimum and maximum over all six vertices.
        Assert.Equal({New Vector3(1, 2, 3), New Vector3(5, 6, 15)}, stl.BoundingBox)
    End Sub

    <Fact>
    Sub MissingFileGivesNothingAndShortAsciiThrows()
        ' A missing file gives Nothing rather than an exception.
        Assert.Null(NewStl("none.stl").ToVector3())
        File.WriteAllText(Path.Combine(_folder, "s.stl"), "solid a")
        ' A file of only "solid a" is taken as ASCII and its read throws OverflowException.
        Assert.Throws(Of OverflowException)(Sub() NewStl("s.stl").ToVector3())
    End Sub

    <Fact>
    Sub RefusedLicenceShowsOneReminderAndTheObjectWorks()
        Dim first = NewStl("b.stl")
        Dim stl = WriteBinary("b.stl")
        ' Two objects have been constructed by now, yet Closed counts one.
        Assert.Equal(1, Reminder.Closed)
        Assert.Equal(2, stl.ToVector3().Length)
    End Sub
End Class
