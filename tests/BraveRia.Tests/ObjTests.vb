Imports System.IO
Imports BraveRia
Imports OpenTK

''' <summary>
''' Tests of OBJ loading events, its empty results after a failed load, ToMesh on an empty file and
''' SimplifyPolys.
''' </summary>
Public Class ObjTests

    <Fact>
    Sub MissingFileRaisesLoadFailedAndGivesNothing()
        ' The file name is in the temporary folder but is never created.
        Dim obj = Reminder.Behind(Function() New OBJ("", Path.Combine(Path.GetTempPath(), "missing.obj")))
        Dim failure As Exception = Nothing
        Dim available = False
        ' LoadFailed hands over the exception itself as its event argument.
        AddHandler obj.LoadFailed, Sub(sender, e) failure = e
        AddHandler obj.DataAvailable, Sub(sender, e) available = True
        obj.LoadData()
        Assert.IsType(Of FileNotFoundException)(failure)
        Assert.False(available)
        ' After the failure each query returns an empty result: Nothing, a zero vector for an
        ' unknown material, and empty colour and normal lists.
        Assert.Null(obj.ToVector3())
        Assert.Equal(New Vector3(), obj.MaterialKD("none"))
        Assert.Empty(obj.GetColors())
        Assert.Empty(obj.GetNormals())
    End Sub

    <Fact>
    Sub ALoadThatFailsRaisesOnlyLoadFailed()
        Dim file = Path.GetTempFileName()
        Dim obj = Reminder.Behind(Function() New OBJ("", file))
        Dim raised As New List(Of String)
        AddHandler obj.LoadFailed, Sub(sender, e) raised.Add("LoadFailed")
        AddHandler obj.DataAvailable, Sub(sender, e) raised.Add("DataAvailable")
        ' Another program holds the file open.
        Using held As New FileStream(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            obj.LoadData()
        End Using
        Assert.Equal({"LoadFailed"}, raised)
        raised.Clear()
        ' Once the file is released, the same object loads the empty file and raises only
        ' DataAvailable.
        obj.LoadData()
        Assert.Equal({"DataAvailable"}, raised)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Sub ToMeshReplacesEachRequestedArray()
        Dim file = Path.GetTempFileName()
        Dim obj = Reminder.Behind(Function() New OBJ("", file))
        Dim locations As Vector3() = Nothing, faces As Integer()() = Nothing, normals = {New Vector3(9)}
        Dim faceNormals = {New Integer() {9}}, textures = {New Vector2(9)}, faceTextures = {New Integer() {9}}
        ' Every array is replaced, including those that held a value before the call.
        obj.ToMesh(locations, faces, normals, faceNormals, textures, faceTextures)
        Assert.Empty(locations)
        Assert.Empty(faces)
        Assert.Empty(normals)
        Assert.Empty(faceNormals)
        Assert.Empty(textures)
        Assert.Empty(faceTextures)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Sub SimplifyPolysFansLargeFaces()
        Dim result = OBJ.SimplifyPolys({New Integer() {0, 1, 2}, New Integer() {0, 1, 2, 3, 4}})
        ' Larger faces are fanned from their first index: five indices give 0,1,2, then 0,2,3,
        ' then 0,3,4; triangles stay as they are.
        Assert.Equal({New Integer() {0, 1, 2}, New Integer() {0, 1, 2}, New Integer() {0, 2, 3}, New Integer() {0, 3, 4}}, result)
        ' Nothing gives an empty result rather than an exception.
        Assert.Empty(OBJ.SimplifyPolys(Nothing))
    End Sub
End Class
