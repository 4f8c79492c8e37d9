Imports Ogtk3D
Imports OpenTK

''' <summary>
''' The control in ForcedMode (immediate mode only), which it takes when GL is below 2.0. Mesa
''' reads the version override once per process, so these tests have a test process of their own.
''' </summary>
Public Class ForcedModeTests
    ''' <summary>
    ''' A shared constructor runs before the class is first used, so the variable is set before
    ''' Host.Show makes the first GL context in this process.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MESA_GL_VERSION_OVERRIDE", "1.4")
    End Sub

    ''' <summary>
    ''' A triangle with its bottom edge at y = -1 and its apex at y = 1.
    ''' </summary>
    Private Shared ReadOnly Triangle As Vector3()() = {New Vector3() {New Vector3(-1, -1, 0), New Vector3(1, -1, 0), New Vector3(0, 1, 0)}}

    ''' <summary>
    ''' Calls the protected OnMouseDown and OnMouseUp through reflection at an offset in pixels from
    ''' the centre; Single fails unless exactly one ItemClicked was raised.
    ''' </summary>
    Private Shared Function Click(view As OpenTKUserControl, x As Integer, y As Integer) As Intersect
        Dim hits As New List(Of Intersect)
        AddHandler view.ItemClicked, Sub(s, e) hits.Add(DirectCast(e, SelectionEventArgs).Intersection)
        For Each name In {"OnMouseDown", "OnMouseUp"}
            GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(view,
                {New MouseEventArgs(MouseButtons.Left, 1, view.Width \ 2 + x, view.Height \ 2 + y, 0)})
        Next
        Return hits.Single()
    End Function

    <Fact>
    Sub FacesPickAsTheirOwnIdAndKindsNotDrawnAreLeftOut()
        Dim view = Host.Show()(0)
        Assert.True(view.ForcedMode)
        view.ImportFacettedData(Triangle, New Dictionary(Of Integer, Vertex), New List(Of Integer), True, True, True)
        ' Half a unit below the centre lies inside the triangle; one unit below lies on its bottom
        ' edge, which picks as a line.
        Dim hit = Click(view, 0, Host.Unit(view) \ 2)
        Assert.Equal(Intersect.IntersectedType.Facet, hit.IntersectedItem)
        Assert.Equal(0, hit.IntersectionIndex)
        Assert.Equal(Intersect.IntersectedType.Line, Click(view, 0, Host.Unit(view)).IntersectedItem)

        ' Imported with faces only and face hit-testing off, the bottom edge is no longer there to
        ' hit, so the click finds nothing.
        view.ImportFacettedData(Triangle, New Dictionary(Of Integer, Vertex), New List(Of Integer), True, False, False)
        view.HitTestFaces = False
        Assert.False(Click(view, 0, Host.Unit(view)).HasIntersection)
        Host.Close(view)
    End Sub
End Class
