' Holds circle definitions and converts the stored cylinder, polygon and NURBS shapes into flat
' index lists for triangles, edges and single points. Each shape routine walks one store.
' Cylinders and NURBS surfaces first append their vertices to the shared vertex list. Each routine
' then copies index arrays into the caller's triangle, edge and point lists in fixed-size groups.
' Shared helpers give an edge one key whatever the order of its ends, lay points along an arc in
' the plane of three given points, and fold overflowing step indexes back into range.
Namespace BraveRia
Partial Public Class IBFData

    Partial Public Class Circle
        Private Const SegmentCount As Integer = 15
        Private _generatedIndexes As Integer()
        Private _definingIndexes As Integer()
        ''' <summary>
        ''' Stays Nothing when a constructor without the flag is used, and IsFullCircle then reports
        ''' False.
        ''' </summary>
        Private _isFullCircle As Boolean? = Nothing
        Private _generatedStart As Integer
        Private _arcEndIndex As Integer

        ''' <summary>
        ''' The order matters: the first index becomes CenterIndex (slot 0), the second RadiusIndex
        ''' (slot 1), and the third is kept in slot 2.
        ''' </summary>
        Public Sub New(centerIndex As Integer, radiusIndex As Integer, arcIndex As Integer)
            Me._definingIndexes = New Integer() {centerIndex, radiusIndex, arcIndex}
        End Sub

        Public Sub New(centerIndex As Integer, radiusIndex As Integer, arcIndex As Integer, isFullCircle As Boolean)
            Me._definingIndexes = New Integer() {centerIndex, radiusIndex, arcIndex}
            Me._isFullCircle = isFullCircle
        End Sub

        Public Sub New(definingIndices As Integer())
            ' The input array is cloned, so later edits to the caller's array do not change this
            ' circle.
            Me._definingIndexes = DirectCast(definingIndices.Clone(), Integer())
        End Sub

        Public Sub New(definingIndices As Integer(), isFullCircle As Boolean)
            Me._definingIndexes = DirectCast(definingIndices.Clone(), Integer())
            Me._isFullCircle = isFullCircle
        End Sub

        Public ReadOnly Property GeneratedIndexes As Integer()
            Get
                Return Me._generatedIndexes
            End Get
        End Property

        Public ReadOnly Property DefiningIndexes As Integer()
            Get
                Return Me._definingIndexes
            End Get
        End Property

        Public ReadOnly Property IsFullCircle As Boolean
            Get
                If Not Me._isFullCircle.HasValue Then
                    Return False
                End If
                Return Me._isFullCircle.Value
            End Get
        End Property

        Public ReadOnly Property CenterIndex As Integer
            Get
                Return Me._definingIndexes(0)
            End Get
        End Property

        Public ReadOnly Property RadiusIndex As Integer
            Get
                Return Me._definingIndexes(1)
            End Get
        End Property

        Public ReadOnly Property ArcEndIndex As Integer
            Get
                Return Me._arcEndIndex
            End Get
        End Property

        Public Sub GenerateData(ByRef verts As List(Of OpenTK.Vector3))
            ' The vertex count is recorded before generation, so it is the list position where
            ' this circle's new vertices begin.
            Me._generatedStart = verts.Count
            Me.GenerateGeometry(verts)
        End Sub

        Public Function Clone() As IBFData.Circle
            ' Only the defining indexes and the full-circle flag are copied. The generated
            ' indexes, generated start and arc end index of the copy stay at their defaults.
            Dim copy As New Circle(DirectCast(Me._definingIndexes.Clone(), Integer()))
            copy._isFullCircle = Me._isFullCircle
            Return copy
        End Function
    End Class

    ''' <summary>
    ''' Appends each cylinder's vertices to Vertices, then reads its generated indexes as triangles,
    ''' edges and one point. Returns with nothing added when the store is Nothing or empty.
    ''' </summary>
    Private Sub GenerateCylinderData(ByRef Vertices As List(Of OpenTK.Vector3), ByRef triIndex As List(Of Integer()), ByRef arcIndex As List(Of Integer()), ByRef radIndex As List(Of Integer))
        Dim index As Integer
        Dim store = Me._cylinderStore
        If store Is Nothing OrElse store.Count = 0 Then
            Return
        End If
        For Each cyl As Cylinder In Me._cylinderStore
            cyl.GenerateData(Vertices)
            Dim indx = cyl.GeneratedIndexes
            ' Every three entries from entry 0 are one triangle.
            index = 0
            ' Testing index against Length - 3 keeps index + 2 in bounds. A trailing group of one
            ' or two entries is ignored, so 8 entries give two triangles.
            Do While index <= indx.Length - 3
                triIndex.Add(New Integer() {indx(index), indx(index + 1), indx(index + 2)})
                index += 3
            Loop
            ' Edges are the first two corners of each triangle from the second on: entries 3-4,
            ' 6-7 and so on.
            index = 3
            Do While index <= indx.Length - 3
                arcIndex.Add(New Integer() {indx(index), indx(index + 1)})
                index += 3
            Loop
            ' A full cylinder also gets two edges that join the top and bottom rims, one at the
            ' arc end and one at the radius point.
            If cyl.IsFullcylinderBase = True Then
                arcIndex.Add(New Integer() {cyl.ArcEndIndexTop, cyl.ArcEndIndexBottom})
                arcIndex.Add(New Integer() {cyl.RadiusIndexTop, cyl.RadiusIndexBottom})
            End If
            ' Each cylinder adds exactly one point: the second entry of its generated indexes.
            radIndex.Add(indx(1))
        Next
    End Sub

    ''' <summary>
    ''' Polygons generate no vertices here. Their stored indexes already refer to the vertex list
    ''' and are copied out in groups of three, two and one.
    ''' </summary>
    Private Sub GeneratePolyData(ByRef triIndex As List(Of Integer()), ByRef arcIndex As List(Of Integer()), ByRef radIndex As List(Of Integer))
        Dim index As Integer
        Dim store = Me._polyStore
        If store Is Nothing OrElse store.Count = 0 Then
            Return
        End If
        For Each poly As Poly In Me._polyStore
            index = 0
            Do While index <= poly.DefiningIndexes.Length - 3
                triIndex.Add(New Integer() {poly.DefiningIndexes(index), poly.DefiningIndexes(index + 1), poly.DefiningIndexes(index + 2)})
                index += 3
            Loop
            index = 0
            ' Edge indexes are consumed as consecutive pairs, so 5 entries give two edges and the
            ' last entry is dropped.
            Do While index <= poly.EdgeIndexes.Length - 2
                arcIndex.Add(New Integer() {poly.EdgeIndexes(index), poly.EdgeIndexes(index + 1)})
                index += 2
            Loop
            index = 0
            Do While index <= poly.PointIndexes.Length - 1
                radIndex.Add(poly.PointIndexes(index))
                index += 1
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Each surface first appends its vertices. Its facet triples then go to triIndex, both its
    ''' curve points and its knot points go to the point list, and its curve indexes go to the edge
    ''' list as pairs.
    ''' </summary>
    Private Sub GenerateNurbData(ByRef Vertices As List(Of OpenTK.Vector3), ByRef triIndex As List(Of Integer()), ByRef arcIndex As List(Of Integer()), ByRef radIndex As List(Of Integer))
        Dim index As Integer
        Dim store = Me._nurbStore
        If store Is Nothing OrElse store.Count = 0 Then
            Return
        End If
        For Each nurbs As NurbSurface In Me._nurbStore
            nurbs.GenerateData(Vertices)
            index = 0
            Do While index <= nurbs.Facets.Length - 3
                triIndex.Add(New Integer() {nurbs.Facets(index), nurbs.Facets(index + 1), nurbs.Facets(index + 2)})
                index += 3
            Loop
            index = 0
            Do While index <= nurbs.CurvePoints.Length - 1
                radIndex.Add(nurbs.CurvePoints(index))
                index += 1
            Loop
            index = 0
            Do While index <= nurbs.KnotPoints.Length - 1
                radIndex.Add(nurbs.KnotPoints(index))
                index += 1
            Loop
            index = 0
            ' Entries are read as consecutive pairs, such as 0-1 and 2-3, with index stepping by
            ' 2.
            Do While index <= nurbs.BezierCurves.Length - 1
                arcIndex.Add(New Integer() {nurbs.BezierCurves(index), nurbs.BezierCurves(index + 1)})
                index += 2
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Records an undirected edge in a two-level map. The smaller index is always the outer key, so
    ''' (7, 3) and (3, 7) both set Dict(3)(7). Marking an edge again just sets True again, with no
    ''' duplicate entry.
    ''' </summary>
    Friend Shared Sub MarkEdge(ByRef Dict As Dictionary(Of Integer, Dictionary(Of Integer, Boolean)), indxA As Integer, indxB As Integer)
        Dim Indx1, Indx2 As Integer
        If indxA < indxB Then
            Indx1 = indxA
            Indx2 = indxB
        Else
            Indx1 = indxB
            Indx2 = indxA
        End If
        If (Dict.ContainsKey(Indx1)) Then
            If Dict.Item(Indx1).ContainsKey(Indx2) Then
                Dict.Item(Indx1).Item(Indx2) = True
            Else
                Dict.Item(Indx1).Add(Indx2, True)
            End If
        Else
            Dim newPair As New Dictionary(Of Integer, Boolean)
            newPair.Add(Indx2, True)
            Dict.Add(Indx1, newPair)
        End If
    End Sub

    Friend Shared Sub AddArcPoints(ByRef Vertices As List(Of OpenTK.Vector3), ByVal center As OpenTK.Vector3, ByVal radius As OpenTK.Vector3, ByVal arc As OpenTK.Vector3, ByVal angle As Single, ByVal maxIndex As Integer)
        Dim index As Integer
        ' The cross product of the two spokes is the normal of the plane through center, radius
        ' and arc. Its sign depends on the order of the three points.
        Dim normal As OpenTK.Vector3 = OpenTK.Vector3.Cross(radius - center, arc - center).Normalized
        Dim test As Boolean = normal.Z >= 0
        Dim direction As OpenTK.Vector3
        ' The working axis is +Z or -Z, whichever lies on the same side as the normal. This keeps
        ' the tilt below at 90 degrees or less.
        If test = False Then
            direction = -OpenTK.Vector3.UnitZ
        Else
            direction = OpenTK.Vector3.UnitZ
        End If
        Dim radiusLength As Single = (radius - center).Length
        ' Rotates the working axis onto the plane normal, which carries points laid out in the XY
        ' plane into the arc's plane.
        Dim quat1 As OpenTK.Quaternion = OpenTK.Quaternion.FromAxisAngle(OpenTK.Vector3.Cross(direction, normal), OpenTK.Vector3.CalculateAngle(direction, normal))
        Dim quat2 As OpenTK.Quaternion
        ' The start vector is the Y axis scaled to the radius length. The first point therefore
        ' lies at that distance from center but not necessarily at the radius point.
        Dim v As OpenTK.Vector3 = OpenTK.Vector3.UnitY * radiusLength
        ' Adds maxIndex + 1 points, with point k at angle * k radians around the axis. For
        ' example, angle = pi/2 and maxIndex = 4 give 0, 90, 180, 270 and 360 degrees, so the
        ' first and last points coincide.
        For index = 0 To maxIndex
            quat2 = OpenTK.Quaternion.FromAxisAngle(direction, angle * index)
            Dim rotated As OpenTK.Vector3 = OpenTK.Vector3.Transform(v, quat2)
            rotated = OpenTK.Vector3.Transform(rotated, quat1)
            Vertices.Add(rotated + center)
        Next
    End Sub

    Friend Shared Sub AddArcPoints(ByRef Vertices As List(Of OpenTK.Vector3), ByVal center As OpenTK.Vector3, ByVal radius As OpenTK.Vector3, ByVal arc As OpenTK.Vector3, ByVal angle As Single, ByVal maxIndex As Integer, ByVal pointZ As OpenTK.Vector3)
        Dim index As Integer
        Dim normal As OpenTK.Vector3 = OpenTK.Vector3.Cross(radius - center, arc - center).Normalized
        Dim test As Boolean = normal.Z >= 0
        Dim direction As OpenTK.Vector3
        If test = False Then
            direction = -OpenTK.Vector3.UnitZ
        Else
            direction = OpenTK.Vector3.UnitZ
        End If
        Dim radiusLength As Single = (radius - center).Length
        Dim quat1 As OpenTK.Quaternion = OpenTK.Quaternion.FromAxisAngle(OpenTK.Vector3.Cross(direction, normal), OpenTK.Vector3.CalculateAngle(direction, normal))
        Dim quat2 As OpenTK.Quaternion
        ' The start vector comes from pointZ instead. quat4 applies the inverse tilt to move it
        ' into the XY frame, and quat1 later undoes that tilt, so step 0 reproduces pointZ. The
        ' distance from pointZ to center sets the radius.
        Dim v = pointZ - center
        Dim quat4 As OpenTK.Quaternion = OpenTK.Quaternion.FromAxisAngle(OpenTK.Vector3.Cross(direction, normal), -1 * OpenTK.Vector3.CalculateAngle(direction, normal))
        v = OpenTK.Vector3.Transform(v, quat4)
        For index = 0 To maxIndex
            quat2 = OpenTK.Quaternion.FromAxisAngle(direction, angle * index)
            Dim rotated As OpenTK.Vector3 = OpenTK.Vector3.Transform(v, quat2)
            rotated = OpenTK.Vector3.Transform(rotated, quat1)
            Vertices.Add(rotated + center)
        Next
    End Sub

    ''' <summary>
    ''' Brings an overflowing step index back by whole multiples of maxValue. Values up to maxValue,
    ''' negatives included, are returned unchanged. With maxValue = 15: 15 stays 15, 16 becomes 1,
    ''' 29 becomes 14 and 30 becomes 0.
    ''' </summary>
    Friend Shared Function WrapAngleIndex(valueToAdjust As Integer, ByRef maxValue As Integer) As Integer
        If valueToAdjust <= maxValue Then
            Return valueToAdjust
        End If
        If valueToAdjust < 2 * maxValue Then
            Return valueToAdjust - maxValue
        End If
        If valueToAdjust < 3 * maxValue Then
            Return valueToAdjust - 2 * maxValue
        End If
        If valueToAdjust < 4 * maxValue Then
            Return valueToAdjust - 3 * maxValue
        End If
        ' Inputs of 4 * maxValue or more lose exactly 4 * maxValue, so with maxValue = 15 an input
        ' of 80 gives 20, which is still above maxValue.
        Return valueToAdjust - 4 * maxValue
    End Function

End Class
End Namespace
