' Appends each stored prism's triangles, edges and corner indices to the three caller-owned lists,
' so prisms join a mesh assembled elsewhere. Nothing is added when the store is absent or empty.
Namespace BraveRia
Partial Public Class IBFData


#Region "Internal"

    ''' <summary>
    ''' Each record needs at least six entries, since corners 0 to 5 are read by position.
    ''' </summary>
    Private Sub AddPrismFaces(ByRef triangles As List(Of Integer()), ByRef edges As List(Of Integer()), ByRef indices As List(Of Integer))

        If _prismStore Is Nothing OrElse _prismStore.Count = 0 Then Exit Sub

        For Each record In _prismStore

            ' A prism has six corners: 0-2 one end, 3-5 the other in the same order. Each end is
            ' a triangle and each side a quad of two triangles; nine edges join the corners.
            triangles.Add(New Integer() {record(0), record(2), record(1)})
            triangles.Add(New Integer() {record(3), record(4), record(5)})
            ' Corners 0,1,4,3 form one side quad, split along diagonal 0-4 into triangles 0-1-4
            ' and 0-4-3.
            triangles.Add(New Integer() {record(0), record(1), record(4)})
            triangles.Add(New Integer() {record(0), record(4), record(3)})
            triangles.Add(New Integer() {record(1), record(2), record(5)})
            triangles.Add(New Integer() {record(1), record(5), record(4)})
            triangles.Add(New Integer() {record(2), record(0), record(3)})
            triangles.Add(New Integer() {record(2), record(3), record(5)})
            ' Edges shared with neighbouring prisms are added again, because nothing here checks
            ' for duplicates.
            edges.Add(New Integer() {record(0), record(1)})
            edges.Add(New Integer() {record(1), record(2)})
            edges.Add(New Integer() {record(2), record(0)})
            edges.Add(New Integer() {record(3), record(4)})
            edges.Add(New Integer() {record(4), record(5)})
            edges.Add(New Integer() {record(5), record(3)})
            edges.Add(New Integer() {record(0), record(3)})
            edges.Add(New Integer() {record(1), record(4)})
            edges.Add(New Integer() {record(2), record(5)})
            ' Each prism thus adds eight triangles, nine edges and six indices.
            For i = 0 To 5
                Call indices.Add(record(i))
            Next
        Next

    End Sub
#End Region

End Class
End Namespace
