Imports Ogtk3D
Imports OpenTK

''' <summary>
''' The control under GL 3.0, at or below the version where the lit program was once compiled over
''' the pick program. Mesa reads the version override once per process, so these tests have a test
''' process of their own.
''' </summary>
Public Class Gl30Tests
    Shared Sub New()
        Environment.SetEnvironmentVariable("MESA_GL_VERSION_OVERRIDE", "3.0")
    End Sub

    <Fact>
    Sub FacesAreDrawn()
        Dim view = Host.Show()(0)
        Assert.Contains(view.GraphicsProperties.Values, Function(v) v.StartsWith("3.0 "))
        view.ImportFacettedData({New Vector3() {New Vector3(-1, -1, 0), New Vector3(1, -1, 0), New Vector3(0, 1, 0)}},
                                New Dictionary(Of Integer, Vertex), New List(Of Integer), True, False, False)
        Assert.True(Host.Shows(view, -0.3F, -0.5F))
        Assert.Equal(Graphics.OpenGL.ErrorCode.NoError, view.GetLastError)
        Host.Close(view)
    End Sub
End Class
