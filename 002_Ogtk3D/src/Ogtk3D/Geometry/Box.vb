' Builds the twelve triangles of an axis-aligned cuboid and passes them to the inherited
' SetTriangles. Each constructor first reduces its arguments to six bounds, minX through maxZ, in
' a matching MakeBox overload. That overload then emits two triangles per face in one fixed order,
' so all three constructors give the same triangle layout for the same bounds. Only the two-corner
' overload reorders its inputs; the center-based overloads use their lengths as given.
Imports OpenTK

Namespace Ogtk3D.Geometry

    ''' <summary>
    ''' Define a cuboid 3D mesh. Note that all vectors must have a defined handedness. In OpenGL 
    ''' applications are usually right handed systems.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Box
        Inherits Shape

        ''' <summary>
        ''' Defines a new box
        ''' </summary>
        ''' <param name="minPoint">The bottom rear face start</param>
        ''' <param name="maxPoint">The upper front face corner</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal minPoint As Vector3, ByVal maxPoint As Vector3)
            ' The corners may be given in either order, because MakeBox sorts each axis before
            ' building faces.
            SetTriangles(MakeBox(minPoint, maxPoint))
        End Sub

        ''' <summary>
        ''' Defines a new box
        ''' </summary>
        ''' <param name="center"></param>
        ''' <param name="uniformLength"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal center As Vector3, ByVal uniformLength As Single)
            ' Equal half-lengths on every axis give a cube centred on center.
            SetTriangles(MakeBox(center, uniformLength))
        End Sub

        ''' <summary>
        ''' Defines a new box
        ''' </summary>
        ''' <param name="center"></param>
        ''' <param name="xLength"></param>
        ''' <param name="yLength"></param>
        ''' <param name="zLength"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal center As Vector3, ByVal xLength As Single, ByVal yLength As Single, ByVal zLength As Single)
            ' Each length spans its axis evenly on both sides of center.
            SetTriangles(MakeBox(center, xLength, yLength, zLength))
        End Sub

        ''' <summary>
        ''' Each triangle is its own three-element array, so shared corners are repeated rather than
        ''' indexed.
        ''' </summary>
        Private Shared Function MakeBox(ByVal minPoint As Vector3, ByVal maxPoint As Vector3) As Collections.ObjectModel.Collection(Of Vector3())

            Dim minX, minY, minZ, maxX, maxY, maxZ As Single
            ' Seeding the running minimum with Single.MaxValue and the maximum with
            ' Single.MinValue lets any ordinary coordinate replace the seed.
            Dim tempMin = New Vector3(Single.MaxValue)
            Dim tempMax = New Vector3(Single.MinValue)

            ' On each axis the smaller input is kept. For example, minPoint (2, 0, 5) and maxPoint
            ' (-1, 3, 1) give a minimum of (-1, 0, 1), and the checks below give a maximum of (2,
            ' 3, 5). A NaN coordinate fails every comparison, so the other point's value is used;
            ' if both are NaN, the seed stays.
            If minPoint.X < tempMin.X Then tempMin.X = minPoint.X
            If maxPoint.X < tempMin.X Then tempMin.X = maxPoint.X

            If minPoint.Y < tempMin.Y Then tempMin.Y = minPoint.Y
            If maxPoint.Y < tempMin.Y Then tempMin.Y = maxPoint.Y

            If minPoint.Z < tempMin.Z Then tempMin.Z = minPoint.Z
            If maxPoint.Z < tempMin.Z Then tempMin.Z = maxPoint.Z

            If minPoint.X > tempMax.X Then tempMax.X = minPoint.X
            If maxPoint.X > tempMax.X Then tempMax.X = maxPoint.X

            If minPoint.Y > tempMax.Y Then tempMax.Y = minPoint.Y
            If maxPoint.Y > tempMax.Y Then tempMax.Y = maxPoint.Y

            If minPoint.Z > tempMax.Z Then tempMax.Z = minPoint.Z
            If maxPoint.Z > tempMax.Z Then tempMax.Z = maxPoint.Z

            ' For non-NaN input each min is now no greater than its max, so the faces below do not
            ' depend on which corner the caller named first.
            minX = tempMin.X
            minY = tempMin.Y
            minZ = tempMin.Z

            maxX = tempMax.X
            maxY = tempMax.Y
            maxZ = tempMax.Z

            ' Triangles are appended in the order back, right, top, front, left, bottom, which
            ' matches the other two overloads.
            Dim vertexList As New Generic.List(Of Vector3())

            ' Back
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, maxY, minZ), New Vector3(maxX, minY, minZ)})
            ' Together with the triangle above, this covers the face in the plane z = minZ, split
            ' along the diagonal from (minX, minY, minZ) to (maxX, maxY, minZ).
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, maxY, minZ), New Vector3(maxX, maxY, minZ)})

            ' Right
            vertexList.Add(New Vector3() {New Vector3(maxX, minY, minZ), New Vector3(maxX, maxY, maxZ), New Vector3(maxX, minY, maxZ)})
            ' This pair covers the plane x = maxX, split from (maxX, minY, minZ) to (maxX, maxY,
            ' maxZ).
            vertexList.Add(New Vector3() {New Vector3(maxX, minY, minZ), New Vector3(maxX, maxY, minZ), New Vector3(maxX, maxY, maxZ)})

            ' Top
            vertexList.Add(New Vector3() {New Vector3(maxX, maxY, minZ), New Vector3(minX, maxY, maxZ), New Vector3(maxX, maxY, maxZ)})
            ' This pair covers the plane y = maxY, split from (maxX, maxY, minZ) to (minX, maxY,
            ' maxZ).
            vertexList.Add(New Vector3() {New Vector3(maxX, maxY, minZ), New Vector3(minX, maxY, minZ), New Vector3(minX, maxY, maxZ)})

            ' Front
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, minY, minZ), New Vector3(maxX, minY, maxZ)})
            ' This pair lies in the plane y = minY, split from (minX, minY, minZ) to (maxX, minY,
            ' maxZ).
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, minY, maxZ), New Vector3(minX, minY, maxZ)})

            ' Left
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, maxY, maxZ), New Vector3(minX, maxY, minZ)})
            ' This pair covers the plane x = minX, split from (minX, minY, minZ) to (minX, maxY,
            ' maxZ).
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, minY, maxZ), New Vector3(minX, maxY, maxZ)})

            ' Bottom
            vertexList.Add(New Vector3() {New Vector3(minX, minY, maxZ), New Vector3(maxX, minY, maxZ), New Vector3(maxX, maxY, maxZ)})
            ' This pair covers the plane z = maxZ. If any axis has equal min and max, the faces
            ' across it collapse to zero-area triangles.
            vertexList.Add(New Vector3() {New Vector3(minX, minY, maxZ), New Vector3(maxX, maxY, maxZ), New Vector3(minX, maxY, maxZ)})

            ' The Collection wraps the newly built list instead of copying it, and no other
            ' reference to that list is kept.
            Return New Collections.ObjectModel.Collection(Of Vector3())(vertexList)

        End Function


        ''' <summary>
        ''' Half the length is subtracted and added on every axis, so center (1, 1, 1) with length 2
        ''' gives bounds (0, 0, 0) to (2, 2, 2). Nothing is sorted, so a negative length leaves each
        ''' min above its max.
        ''' </summary>
        Private Shared Function MakeBox(ByVal center As Vector3, ByVal uniformLength As Single) As Collections.ObjectModel.Collection(Of Vector3())
            Dim minX, minY, minZ, maxX, maxY, maxZ As Single

            minX = center.X - (uniformLength / 2)
            minY = center.Y - (uniformLength / 2)
            minZ = center.Z - (uniformLength / 2)

            maxX = center.X + (uniformLength / 2)
            maxY = center.Y + (uniformLength / 2)
            maxZ = center.Z + (uniformLength / 2)

            ' These are the same twelve triangles, in the same order and planes, as in the
            ' two-corner overload.
            Dim vertexList As New Generic.List(Of Vector3())

            ' Back
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, maxY, minZ), New Vector3(maxX, minY, minZ)})
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, maxY, minZ), New Vector3(maxX, maxY, minZ)})

            ' Right
            vertexList.Add(New Vector3() {New Vector3(maxX, minY, minZ), New Vector3(maxX, maxY, maxZ), New Vector3(maxX, minY, maxZ)})
            vertexList.Add(New Vector3() {New Vector3(maxX, minY, minZ), New Vector3(maxX, maxY, minZ), New Vector3(maxX, maxY, maxZ)})

            ' Top
            vertexList.Add(New Vector3() {New Vector3(maxX, maxY, minZ), New Vector3(minX, maxY, maxZ), New Vector3(maxX, maxY, maxZ)})
            vertexList.Add(New Vector3() {New Vector3(maxX, maxY, minZ), New Vector3(minX, maxY, minZ), New Vector3(minX, maxY, maxZ)})

            ' Front
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, minY, minZ), New Vector3(maxX, minY, maxZ)})
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, minY, maxZ), New Vector3(minX, minY, maxZ)})

            ' Left
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, maxY, maxZ), New Vector3(minX, maxY, minZ)})
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, minY, maxZ), New Vector3(minX, maxY, maxZ)})

            ' Bottom
            vertexList.Add(New Vector3() {New Vector3(minX, minY, maxZ), New Vector3(maxX, minY, maxZ), New Vector3(maxX, maxY, maxZ)})
            vertexList.Add(New Vector3() {New Vector3(minX, minY, maxZ), New Vector3(maxX, maxY, maxZ), New Vector3(minX, maxY, maxZ)})

            Return New Collections.ObjectModel.Collection(Of Vector3())(vertexList)
        End Function

        ''' <summary>
        ''' Each axis uses its own half-length, so center (0, 0, 0) with lengths 4, 2 and 6 gives
        ''' bounds (-2, -1, -3) to (2, 1, 3). Negative lengths are not reordered.
        ''' </summary>
        Private Shared Function MakeBox(ByVal center As Vector3, ByVal xLength As Single, ByVal yLength As Single, ByVal zLength As Single) As Collections.ObjectModel.Collection(Of Vector3())
            Dim minX, minY, minZ, maxX, maxY, maxZ As Single

            minX = center.X - (xLength / 2)
            minY = center.Y - (yLength / 2)
            minZ = center.Z - (zLength / 2)

            maxX = center.X + (xLength / 2)
            maxY = center.Y + (yLength / 2)
            maxZ = center.Z + (zLength / 2)

            ' Face construction matches the other overloads, so a change to the triangle layout
            ' must be made in all three to keep the constructors consistent.
            Dim vertexList As New Generic.List(Of Vector3())

            ' Back
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, maxY, minZ), New Vector3(maxX, minY, minZ)})
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, maxY, minZ), New Vector3(maxX, maxY, minZ)})

            ' Right
            vertexList.Add(New Vector3() {New Vector3(maxX, minY, minZ), New Vector3(maxX, maxY, maxZ), New Vector3(maxX, minY, maxZ)})
            vertexList.Add(New Vector3() {New Vector3(maxX, minY, minZ), New Vector3(maxX, maxY, minZ), New Vector3(maxX, maxY, maxZ)})

            ' Top
            vertexList.Add(New Vector3() {New Vector3(maxX, maxY, minZ), New Vector3(minX, maxY, maxZ), New Vector3(maxX, maxY, maxZ)})
            vertexList.Add(New Vector3() {New Vector3(maxX, maxY, minZ), New Vector3(minX, maxY, minZ), New Vector3(minX, maxY, maxZ)})

            ' Front
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, minY, minZ), New Vector3(maxX, minY, maxZ)})
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(maxX, minY, maxZ), New Vector3(minX, minY, maxZ)})

            ' Left
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, maxY, maxZ), New Vector3(minX, maxY, minZ)})
            vertexList.Add(New Vector3() {New Vector3(minX, minY, minZ), New Vector3(minX, minY, maxZ), New Vector3(minX, maxY, maxZ)})

            ' Bottom
            vertexList.Add(New Vector3() {New Vector3(minX, minY, maxZ), New Vector3(maxX, minY, maxZ), New Vector3(maxX, maxY, maxZ)})
            vertexList.Add(New Vector3() {New Vector3(minX, minY, maxZ), New Vector3(maxX, maxY, maxZ), New Vector3(minX, maxY, maxZ)})

            Return New Collections.ObjectModel.Collection(Of Vector3())(vertexList)
        End Function

    End Class

End Namespace
