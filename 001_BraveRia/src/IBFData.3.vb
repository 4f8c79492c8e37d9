Namespace BraveRia
Partial Public Class IBFData


#Region "Internal"

    ''' <summary>
    ''' Appends to the caller's lists without clearing them.
    ''' </summary>
    Private Sub SplitTriangles(ByRef triangles As List(Of Integer()), ByRef edges As List(Of Integer()), ByRef indices As List(Of Integer))

        ' An absent or empty store leaves all three lists unchanged.
        If _prismStore Is Nothing OrElse _prismStore.Count = 0 Then Exit Sub

        For Each record In _prismStore

            ' Elements 0-35 must exist: six triples, then nine pairs.
            triangles.Add(New Integer() {record(0), record(1), record(2)})
            triangles.Add(New Integer() {record(3), record(4), record(5)})
            triangles.Add(New Integer() {record(6), record(7), record(8)})
            triangles.Add(New Integer() {record(9), record(10), record(11)})
            triangles.Add(New Integer() {record(12), record(13), record(14)})
            triangles.Add(New Integer() {record(15), record(16), record(17)})
            edges.Add(New Integer() {record(18), record(19)})
            edges.Add(New Integer() {record(20), record(21)})
            edges.Add(New Integer() {record(22), record(23)})
            edges.Add(New Integer() {record(24), record(25)})
            edges.Add(New Integer() {record(26), record(27)})
            edges.Add(New Integer() {record(28), record(29)})
            edges.Add(New Integer() {record(30), record(31)})
            edges.Add(New Integer() {record(32), record(33)})
            edges.Add(New Integer() {record(34), record(35)})
            ' The trailing list runs from element 36 to Length - 4, so the last three elements are
            ' left out; a 45-element record yields elements 36-41.
            Dim lastIndex = record.Length - 4
            For i = 36 To lastIndex Step 1
                Call indices.Add(record(i))
            Next
        Next

    End Sub
#End Region

End Class
End Namespace
