' Hosts the viewer control in a form and shows the STL file named on the command line, read by
' BraveRia.
Imports OpenTK

Module Viewer
    Sub Main(args As String())
        Dim form As New Form With {.Text = "Ogtk3D viewer", .Width = 800, .Height = 600}
        Dim view As New Ogtk3D.OpenTKUserControl With {.Dock = DockStyle.Fill}
        form.Controls.Add(view)
        Dim stl As New BraveRia.STL("", If(args.Length > 0, args(0), ""), form)
        stl.LoadDataInfo = BraveRia.STL.DataInfo.CalcBoundingBox
        Dim triangles As Vector3()() = stl.ToVector3()
        AddHandler view.Ready,
            Sub()
                If triangles Is Nothing Then Return
                view.SetBoundingBox(stl.BoundingBox)
                view.ImportFacettedData(triangles, New Dictionary(Of Integer, Ogtk3D.Vertex), New List(Of Integer), True, True, False)
            End Sub
        ' Mono raises Invalidated only on an explicit call, and the control starts on it.
        AddHandler form.Shown, Sub() view.Refresh()
        Application.Run(form)
    End Sub
End Module
