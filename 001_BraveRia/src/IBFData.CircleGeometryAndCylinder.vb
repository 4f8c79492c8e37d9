' Builds fan-style index data for circles and arcs, and holds the defining data for cylinders.
' Circle.GenerateGeometry reads a centre, a radius point and an arc point from the shared vertex
' list and derives the plane normal. It then picks a sweep angle and segment count and appends the
' arc points to the end of that list. Finally it records index triples that fan out from the
' centre vertex. Cylinder keeps six defining vertex indexes and an optional capped flag.
' GenerateData records where the list ends before handing the list to BuildCylinderGeometry.
Namespace BraveRia
Partial Public Class IBFData
    Partial Public Class Circle

        ''' <summary>
        ''' verts is shared with other shapes, so points are only appended; the indexes already held
        ''' by other shapes stay valid.
        ''' </summary>
        Private Sub GenerateGeometry(ByRef verts As List(Of OpenTK.Vector3))
            Dim arcIndex As Integer
            Dim stepAngle As Single
            Dim isFull As Boolean = Support.IntLiterals.GetInt32(13736) <> 0
            ' The arc index may be stored signed; it is wrapped against the current vertex count,
            ' and its absolute value is used when it is read.
            Dim arcDefiningIndex As Integer = _definingIndexes(Support.IntLiterals.GetInt32(13740))
            Dim centerIndex As Integer

            'Match first key point on circle
            Dim center As New OpenTK.Vector3
            Dim radiusPoint As New OpenTK.Vector3
            Dim radius As Single
            Dim arcPoint As New OpenTK.Vector3
            Dim normal As New OpenTK.Vector3
            Dim rotation As OpenTK.Quaternion

            'Arc radian
            Dim segments As Integer
            Dim arcAngle As Single
            Dim lastNewIndex As Integer
            Dim firstNewIndex As Integer

            'Matches indexes of where data for ring is in DataRing
            Dim indexes As List(Of Integer)

            Dim vertexCount As Integer = verts.Count
            arcIndex = IBFData.WrapAngleIndex(arcDefiningIndex, vertexCount)
            ' _isFullCircle is derived from the wrapped arc index only in one HasValue state, so a
            ' value fixed earlier survives. The next line reads .Value, which throws
            ' InvalidOperationException if the flag is still empty.
            If If(_isFullCircle.HasValue, 1, 0) = Support.IntLiterals.GetInt32(13744) Then _isFullCircle = (arcIndex < Support.IntLiterals.GetInt32(13748))
            isFull = _isFullCircle.Value
            centerIndex = _definingIndexes(Support.IntLiterals.GetInt32(13752))

            ' Each defining index must lie inside verts, or the List indexer throws
            ' ArgumentOutOfRangeException.
            center = verts(centerIndex)
            radiusPoint = verts(_definingIndexes(Support.IntLiterals.GetInt32(13756)))
            ' With the centre at (0,0,0) and the radius point at (3,4,0), the radius is 5.
            radius = (radiusPoint - center).Length
            arcPoint = verts(Math.Abs(arcIndex))
            ' The normal comes from the cross product of two in-plane vectors, so (1,0,0)×(0,1,0)
            ' gives (0,0,1). Collinear points give a zero cross product, and the normal then has
            ' NaN components.
            normal = OpenTK.Vector3.Cross(radiusPoint - center, arcPoint - center).Normalized()
            ' The rotation turns either +Z or −Z onto the normal, depending on the sign test on
            ' normal.Z. The axis is the cross product of the two, and the angle is the angle
            ' between them.
            If If(Not (normal.Z >= Support.IntLiterals.GetSingle(13760)), 1, 0) = Support.IntLiterals.GetInt32(13764) Then
                rotation = OpenTK.Quaternion.FromAxisAngle(OpenTK.Vector3.Cross(OpenTK.Vector3.UnitZ, normal), OpenTK.Vector3.CalculateAngle(OpenTK.Vector3.UnitZ, normal))
            Else
                rotation = OpenTK.Quaternion.FromAxisAngle(OpenTK.Vector3.Cross(-OpenTK.Vector3.UnitZ, normal), OpenTK.Vector3.CalculateAngle(-OpenTK.Vector3.UnitZ, normal))
            End If

            ' A full circle takes a fixed sweep and segment count. A partial arc scales its count
            ' by its sweep.
            If isFull Then
                segments = Support.IntLiterals.GetInt32(13768)
                arcAngle = Support.IntLiterals.GetSingle(13772)
            Else
                ' CalculateAngle uses an arccosine, so the sweep of a partial arc lies between 0
                ' and π.
                arcAngle = OpenTK.Vector3.CalculateAngle(radiusPoint - center, arcPoint - center)
                ' The count is proportional to the sweep and is rounded with Math.Round using the
                ' digit count and MidpointRounding mode given.
                segments = CInt(Math.Round(Support.IntLiterals.GetSingle(13776) * arcAngle / Support.IntLiterals.GetDouble(13780), Support.IntLiterals.GetInt32(13788), CType(Support.IntLiterals.GetInt32(13792), MidpointRounding)))
            End If

            ' Particular segment counts are adjusted here before the count becomes the divisor of
            ' the step angle.
            If segments = Support.IntLiterals.GetInt32(13796) Then segments = Support.IntLiterals.GetInt32(13800)

            If segments = Support.IntLiterals.GetInt32(13804) Then segments -= Support.IntLiterals.GetInt32(13808)
            ' A sweep of π/2 with 4 segments gives a step of π/8.
            stepAngle = arcAngle / segments


            ' Taken before appending, so it is the index the first generated point receives.
            firstNewIndex = verts.Count

            If isFull Then
                IBFData.AddArcPoints(verts, center, radiusPoint, arcPoint, stepAngle, segments)
            Else
                ' The partial-arc call passes radiusPoint again as an extra argument.
                IBFData.AddArcPoints(verts, center, radiusPoint, arcPoint, stepAngle, segments, radiusPoint)
            End If
            lastNewIndex = verts.Count - Support.IntLiterals.GetInt32(13812)

            ' Keeps the last generated point's index on the instance for other members to read.
            Me._arcEndIndex = lastNewIndex

            indexes = New List(Of Integer)
            'Match first key point on ring
            If isFull Then
                indexes.Add(centerIndex)
                indexes.Add(lastNewIndex)
                indexes.Add(firstNewIndex)
            Else
                indexes.Add(centerIndex)
                indexes.Add(_definingIndexes(Support.IntLiterals.GetInt32(13816)))
                indexes.Add(firstNewIndex)
            End If

            ' Each pass emits centre, a generated point and a later generated point, sweeping
            ' consecutive points around the centre.
            For index = firstNewIndex To lastNewIndex - Support.IntLiterals.GetInt32(13820) Step Support.IntLiterals.GetInt32(13828)
                indexes.Add(centerIndex)
                indexes.Add(index)
                indexes.Add(index + Support.IntLiterals.GetInt32(13824))
            Next

            ' Replaces any index array from an earlier call.
            _generatedIndexes = indexes.ToArray
        End Sub
    End Class

    Partial Public Class Cylinder
        Const DefaultSegments As Integer = 50
        Dim _generatedIndices() As Integer
        Dim _definingIndices() As Integer
        ''' <summary>
        ''' Left empty by the constructors without isFullCircle; IsFullcylinderBase then returns a
        ''' fixed default.
        ''' </summary>
        Dim _isCapped As Boolean?
        ''' <summary>
        ''' Set by GenerateData to the vertex count before this cylinder's geometry is built.
        ''' </summary>
        Dim _vertexStartIndex As Integer
        Dim _arcEndIndexBottom As Integer
        Dim _arcEndIndexTop As Integer

        ''' <summary>
        ''' Stores the six indexes in slot positions of a new array; _isCapped stays empty.
        ''' </summary>
        Public Sub New(ByVal centerIndexBottom As Integer, ByVal radiusIndexBottom As Integer, ByVal arcIndexBottom As Integer, ByVal centerIndexTop As Integer, ByVal radiusIndexTop As Integer, ByVal arcIndexTop As Integer)
            Dim indices(Support.IntLiterals.GetInt32(14376) - 1) As Integer
            indices(Support.IntLiterals.GetInt32(14380)) = centerIndexBottom
            indices(Support.IntLiterals.GetInt32(14384)) = radiusIndexBottom
            indices(Support.IntLiterals.GetInt32(14388)) = arcIndexBottom
            indices(Support.IntLiterals.GetInt32(14392)) = centerIndexTop
            indices(Support.IntLiterals.GetInt32(14396)) = radiusIndexTop
            indices(Support.IntLiterals.GetInt32(14400)) = arcIndexTop
            _definingIndices = indices
        End Sub

        Public Sub New(ByVal definingIndices() As Integer)
            ' Clone gives the cylinder its own copy, so later changes to the caller's array do not
            ' reach it. A Nothing argument throws NullReferenceException.
            _definingIndices = CType(definingIndices.Clone, Integer())
        End Sub

        ''' <param name="isFullCircle">Whether is a complete circle or a partial one (representing an arc)</param>
        Public Sub New(ByVal centerIndexBottom As Integer, ByVal radiusIndexBottom As Integer, ByVal arcIndexBottom As Integer, ByVal centerIndexTop As Integer, ByVal radiusIndexTop As Integer, ByVal arcIndexTop As Integer, ByVal isFullCircle As Boolean)
            Dim indices(Support.IntLiterals.GetInt32(14404) - 1) As Integer
            indices(Support.IntLiterals.GetInt32(14408)) = centerIndexBottom
            indices(Support.IntLiterals.GetInt32(14412)) = radiusIndexBottom
            indices(Support.IntLiterals.GetInt32(14416)) = arcIndexBottom
            indices(Support.IntLiterals.GetInt32(14420)) = centerIndexTop
            indices(Support.IntLiterals.GetInt32(14424)) = radiusIndexTop
            indices(Support.IntLiterals.GetInt32(14428)) = arcIndexTop
            _definingIndices = indices
            ' Fixes the capped flag, so IsFullcylinderBase returns this value instead of the
            ' default.
            _isCapped = isFullCircle
        End Sub

        ''' <param name="isFullCircle">Whether is a complete circle or a partial one (representing an arc)</param>
        Public Sub New(ByVal definingIndices() As Integer, ByVal isFullCircle As Boolean)
            _definingIndices = CType(definingIndices.Clone, Integer())
            _isCapped = isFullCircle
        End Sub

        ''' <summary>Indexes of points which generate cylinder</summary>
        Public ReadOnly Property GeneratedIndexes() As Integer()
            Get
                ' Returns the stored array itself, not a copy, so a caller's writes change this
                ' cylinder's data.
                Return _generatedIndices
            End Get
        End Property
        ''' <summary>Indexes of points which define cylinder</summary>
        Public ReadOnly Property DefiningIndexes() As Integer()
            Get
                Return _definingIndices
            End Get
        End Property

        Public ReadOnly Property IsFullcylinderBase() As Boolean
            Get
                ' In one HasValue state a fixed default is returned; otherwise the stored flag is
                ' returned.
                If If(_isCapped.HasValue, 1, 0) = Support.IntLiterals.GetInt32(13864) Then Return Support.IntLiterals.GetInt32(13868) <> 0
                Return _isCapped.Value
            End Get
        End Property
        Public ReadOnly Property CenterIndexBottom() As Integer
            Get
                ' Reads one slot of the defining array; an array shorter than that slot throws
                ' IndexOutOfRangeException.
                Return _definingIndices(Support.IntLiterals.GetInt32(13872))
            End Get
        End Property
        Public ReadOnly Property CenterIndexTop() As Integer
            Get
                Return _definingIndices(Support.IntLiterals.GetInt32(13876))
            End Get
        End Property
        Public ReadOnly Property RadiusIndexBottom() As Integer
            Get
                Return _definingIndices(Support.IntLiterals.GetInt32(13880))
            End Get
        End Property
        Public ReadOnly Property RadiusIndexTop() As Integer
            Get
                Return _definingIndices(Support.IntLiterals.GetInt32(13884))
            End Get
        End Property
        Public ReadOnly Property ArcEndIndexBottom() As Integer
            Get
                Return _arcEndIndexBottom
            End Get
        End Property
        Public ReadOnly Property ArcEndIndexTop() As Integer
            Get
                Return _arcEndIndexTop
            End Get
        End Property

        Public Sub GenerateData(ByRef verts As List(Of OpenTK.Vector3))
            ' Recorded before BuildCylinderGeometry runs, so it is the index the first vertex
            ' added after this point would get.
            _vertexStartIndex = verts.Count
            BuildCylinderGeometry(verts)
        End Sub

        Public Function Clone() As IBFData.Cylinder
            ' Only the defining indexes are copied. The capped flag, generated indexes, start
            ' index and arc end indexes are not, so the clone reports the default from
            ' IsFullcylinderBase.
            Return New Cylinder(CType(_definingIndices.Clone, Integer()))
        End Function
    End Class
End Class
End Namespace
