' Hosts the viewer control in a form.
Module Viewer
    Sub Main(args As String())
        Dim form As New Form With {.Text = "Ogtk3D viewer", .Width = 800, .Height = 600}
        Dim view As New Ogtk3D.OpenTKUserControl With {.Dock = DockStyle.Fill}
        form.Controls.Add(view)
        ' Mono raises Invalidated only on an explicit call, and the control starts on it.
        AddHandler form.Shown, Sub() view.Refresh()
        Application.Run(form)
    End Sub
End Module
