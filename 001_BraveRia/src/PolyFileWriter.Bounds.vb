' Scans geometry before it is written and reports shape counts, distinct-vertex numbering and
' axis-aligned bounding boxes. Two input forms are handled: group lists, where each polygon is an
' array of Vector3 positions, and indexed data, where IBFData records hold integer indexes into a
' shared vertex list. Each method works only on its arguments and hands results back through its
' return value and ByRef parameters, so the methods can be called in any order and keep no state
' between calls.
Imports OpenTK
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace BraveRia
Partial Public Class PolyFileWriter

#Region "Vertex Count"
#Region "Meshes with No ZValue"
    ''' <summary>
    ''' Numbers each distinct position from 1 upward in first-seen order, walking groups, then
    ''' polygons, then vertices, and returns how many distinct positions there are. Example:
    ''' polygons [A,B,C] and [C,B,D] map A=1, B=2, C=3, D=4 and return 4. Matching uses exact
    ''' Vector3 equality, so two points that differ only slightly get separate numbers.
    ''' </summary>
    Private Function AssignVertexIndices(ByVal GroupList As List(Of Vector3()()), ByRef VertMap As Dictionary(Of Vector3, Integer)) As Integer
        Dim VertexIndex As Integer = 1

        ' A new dictionary is always created, so any map the caller passes in is replaced rather
        ' than added to.
        VertMap = New Dictionary(Of Vector3, Integer)
        For Each Group As Vector3()() In GroupList
            For Each Polys As Vector3() In Group
                For Each v As Vector3 In Polys
                    If VertMap.ContainsKey(v) = False Then
                        VertMap.Add(v, VertexIndex)
                        VertexIndex += 1
                    End If
                Next
            Next
        Next
        ' VertexIndex is one past the last number assigned, so subtracting one gives the distinct
        ' count; with no vertices this returns 0.
        Return VertexIndex - 1
    End Function
#End Region

#Region "Meshes with a ZValue"

    ''' <summary>
    ''' Returns the number of polygons (the sum of each group's length), not the number of vertices,
    ''' while min and max come back as the box enclosing every vertex.
    ''' </summary>
    Private Function ComputeBounds(ByVal GroupList As List(Of Vector3()()), ByRef min As Vector3, ByRef max As Vector3) As Integer
        ' Starting at the extreme Single values lets the first vertex overwrite both corners; if
        ' there are no vertices at all, min stays above max, which marks an empty box.
        min = New Vector3(Single.MaxValue)
        max = New Vector3(Single.MinValue)
        Dim totalCount As Integer = 0

        For Each Group As Vector3()() In GroupList
            totalCount += Group.Length
            For Each Polys As Vector3() In Group
                For Each v As Vector3 In Polys
                    ' Each axis is tested on its own and the min and max checks are separate Ifs,
                    ' so one vertex can set both corners on the same axis.
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next
        Next
        Return totalCount
    End Function

    ''' <summary>
    ''' Gives the same polygon count as ComputeBounds without the cost of visiting vertices.
    ''' </summary>
    Private Function CountShapes(ByVal GroupList As List(Of Vector3()())) As Integer
        Dim totalCount As Integer = 0
        For Each Group As Vector3()() In GroupList
            totalCount += Group.Length
        Next

        Return totalCount
    End Function
#End Region

#Region "Objects with a ZValue"

    ''' <summary>
    ''' Returns the total number of shape entries across the ten collections of every record, and
    ''' sets min and max to the box around every vertex that some shape references. Vertices in
    ''' VertexList that no shape uses do not affect the box. Each stored integer is used directly as
    ''' a zero-based position in VertexList, so an index outside the list throws.
    ''' </summary>
    Private Function ComputeIndexedBounds(ByVal VertexList As List(Of Vector3), ByVal BFData As List(Of IBFData),
                                                            ByRef min As Vector3, ByRef max As Vector3) As Integer
        ' As in ComputeBounds, when no shape references a vertex, min is left above max.
        min = New Vector3(Single.MaxValue)
        max = New Vector3(Single.MinValue)

        Dim totalCount As Integer = 0
        ' Counting runs as its own pass, so every shape kind is counted even when its entries hold
        ' no indexes.
        For i As Integer = 0 To BFData.Count - 1
            totalCount += BFData(i).Circles.Count
            totalCount += BFData(i).Cylinders.Count
            totalCount += BFData(i).Hexagonals.Count
            totalCount += BFData(i).Nurbs.Count
            totalCount += BFData(i).Polys.Count
            totalCount += BFData(i).Prisms.Count
            totalCount += BFData(i).Pyramids.Count
            totalCount += BFData(i).Quads.Count
            totalCount += BFData(i).Tets.Count
            totalCount += BFData(i).Triangles.Count
        Next

        For i As Integer = 0 To BFData.Count - 1
            ' With an empty collection Index is -1 and the loop 0 To -1 does not run, so empty
            ' kinds are skipped without a check.
            Dim Index As Integer = BFData(i).Circles.Count - 1
            For j As Integer = 0 To Index
                ' Circles and cylinders take their vertices from GeneratedIndexes, while the
                ' fixed-shape kinds below are enumerated directly as integer collections.
                For Each vb As Integer In BFData(i).Circles(j).GeneratedIndexes
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Cylinders.Count - 1
            For j As Integer = 0 To Index
                For Each vb As Integer In BFData(i).Cylinders(j).GeneratedIndexes
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Hexagonals.Count - 1
            For j As Integer = 0 To Index
                ' Hexagonals, like prisms, pyramids, quads, tets and triangles, is treated as an
                ' integer collection with no named member.
                For Each vb As Integer In BFData(i).Hexagonals(j)
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Nurbs.Count - 1
            For j As Integer = 0 To Index
                ' Only PerimeterPoints are included for NURBS entries, so the box covers those
                ' points and nothing else stored on the entry.
                For Each vb As Integer In BFData(i).Nurbs(j).PerimeterPoints
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Polys.Count - 1
            For j As Integer = 0 To Index
                ' Polygons use their PointIndexes, which can hold any number of vertices.
                For Each vb As Integer In BFData(i).Polys(j).PointIndexes
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Prisms.Count - 1
            For j As Integer = 0 To Index
                For Each vb As Integer In BFData(i).Prisms(j)
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Pyramids.Count - 1
            For j As Integer = 0 To Index
                For Each vb As Integer In BFData(i).Pyramids(j)
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Quads.Count - 1
            For j As Integer = 0 To Index
                For Each vb As Integer In BFData(i).Quads(j)
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Tets.Count - 1
            For j As Integer = 0 To Index
                For Each vb As Integer In BFData(i).Tets(j)
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next

            Index = BFData(i).Triangles.Count - 1
            For j As Integer = 0 To Index
                For Each vb As Integer In BFData(i).Triangles(j)
                    Dim v As Vector3 = VertexList(vb)
                    If v.X < min.X Then min.X = v.X
                    If v.Y < min.Y Then min.Y = v.Y
                    If v.Z < min.Z Then min.Z = v.Z
                    If v.X > max.X Then max.X = v.X
                    If v.Y > max.Y Then max.Y = v.Y
                    If v.Z > max.Z Then max.Z = v.Z
                Next
            Next
        Next

        ' The count covers every record and kind, whatever their vertex indexes contain.
        Return totalCount
    End Function
#End Region
#End Region

End Class
End Namespace
