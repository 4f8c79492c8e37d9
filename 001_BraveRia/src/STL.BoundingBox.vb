Imports OpenTK

Namespace BraveRia
Partial Public Class STL
    ''' <summary>
    ''' Calculate bounding box size
    ''' </summary>
    Private Sub CalculateBoundingBox(ByRef li As List(Of Vector3()))

        Dim c, last As Integer
        ' Runs only with LoadDataInfo CalcBoundingBox. Min and max start from their current
        ' values, an empty box on a new instance, and are never reset, so the box grows across
        ' loads.
        If _loadDataInfo = DataInfo.CalcBoundingBox Then
            last = 2
            ' Only indexes 0 to 2 are scanned, so the normal at index 3 never affects the box.
            For Each verts As Vector3() In li
                If verts.Length < 3 Then last = verts.Length - 1 Else last = 2
                For c = 0 To last
                    If verts(c).X > _boundingBoxMax.X Then _
                        _boundingBoxMax.X = verts(c).X
                    If verts(c).Y > _boundingBoxMax.Y Then _
                        _boundingBoxMax.Y = verts(c).Y
                    If verts(c).Z > _boundingBoxMax.Z Then _
                        _boundingBoxMax.Z = verts(c).Z
                    If verts(c).X < _boundingBoxMin.X Then _
                        _boundingBoxMin.X = verts(c).X
                    If verts(c).Y < _boundingBoxMin.Y Then _
                        _boundingBoxMin.Y = verts(c).Y
                    If verts(c).Z < _boundingBoxMin.Z Then _
                        _boundingBoxMin.Z = verts(c).Z
                Next
            Next
        End If
    End Sub
End Class
End Namespace
