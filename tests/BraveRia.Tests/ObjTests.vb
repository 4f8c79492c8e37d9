Imports System.IO
Imports BraveRia
Imports OpenTK

Public Class ObjTests

    <Fact>
    Sub MissingFileRaisesLoadFailedAndGivesNothing()
        Dim obj = Reminder.Behind(Function() New OBJ("", Path.Combine(Path.GetTempPath(), "missing.obj")))
        Dim failure As Exception = Nothing
        Dim available = False
        AddHandler obj.LoadFailed, Sub(sender, e) failure = e
        AddHandler obj.DataAvailable, Sub(sender, e) available = True
        obj.LoadData()
        Assert.IsType(Of FileNotFoundException)(failure)
        Assert.False(available)
        Assert.Null(obj.ToVector3())
        Assert.Equal(New Vector3(), obj.MaterialKD("none"))
        Assert.Empty(obj.GetColors())
        Assert.Empty(obj.GetNormals())
    End Sub

    <Fact>
    Sub SimplifyPolysFansLargeFaces()
        Dim result = OBJ.SimplifyPolys({New Integer() {0, 1, 2}, New Integer() {0, 1, 2, 3, 4}})
        Assert.Equal({New Integer() {0, 1, 2}, New Integer() {0, 1, 2}, New Integer() {0, 2, 3}, New Integer() {0, 3, 4}}, result)
        Assert.Empty(OBJ.SimplifyPolys(Nothing))
    End Sub
End Class
