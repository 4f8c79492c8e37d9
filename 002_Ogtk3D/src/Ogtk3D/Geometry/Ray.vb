Imports OpenTK

Namespace Ogtk3D.Geometry
    ''' <summary>
    ''' Represents a ray in the n dimensional cartesian coordinate system [infinite in one direction].
    ''' </summary>
    ''' 
    Public Class Ray
        ''' <summary>
        ''' rayVar always holds the unit direction from pointOneVar towards pointTwoVar.
        ''' </summary>
        Private pointOneVar, pointTwoVar, rayVar As Vector3
        ''' <summary>
        ''' Distance between the two points before normalizing, e.g. (0,0,0) to (3,4,0) gives 5 and
        ''' direction (0.6,0.8,0).
        ''' </summary>
        Private lengthVar As Single
        ''' <summary>
        ''' When True, Plane.Intersects only accepts hits between StartPoint and Length units along
        ''' Direction.
        ''' </summary>
        Private isLimitedVar As Boolean = False

        ''' <summary>
        ''' Creates a new instance of the Ray class.
        ''' </summary>
        ''' <param name="point1">The start point.</param>
        ''' <param name="point2">The second point on the ray, the direction is determined by these points.</param>
        ''' 
        Public Sub New(ByVal point1 As Vector3, ByVal point2 As Vector3)
            pointOneVar = point1
            pointTwoVar = point2

            rayVar = pointTwoVar - pointOneVar
            ' Taken before Normalize, because afterwards the vector has length 1.
            lengthVar = rayVar.Length
            rayVar.Normalize()
        End Sub

        ''' <summary>
        ''' Creates a new instance of the Ray class.
        ''' </summary>
        ''' <param name="points">The points of this ray, in order.</param>
        ''' 
        Public Sub New(ByVal points As Vector3())
            If points Is Nothing = False Then
                ' With Nothing or fewer than two points, every field keeps its default: zero
                ' points, zero direction and zero length.
                If points.Length >= 2 Then
                    pointOneVar = points(0)
                    pointTwoVar = points(1)
                    rayVar = pointTwoVar - pointOneVar
                    lengthVar = rayVar.Length
                    rayVar.Normalize()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Creates a new instance of the Ray class.
        ''' </summary>
        ''' <param name="point1">The start point.</param>
        ''' <param name="point2">The second point on the ray, the direction is determined by these points.</param>
        ''' <param name="isLimited">Describes if the ray is infinite (False) or limited (True) by a length.</param>
        ''' 
        Public Sub New(ByVal point1 As Vector3, ByVal point2 As Vector3, ByVal isLimited As Boolean)
            pointOneVar = point1
            pointTwoVar = point2
            isLimitedVar = isLimited

            rayVar = pointTwoVar - pointOneVar
            lengthVar = rayVar.Length
            rayVar.Normalize()
        End Sub

        ''' <summary>
        ''' Gets or sets the start point of this ray.
        ''' </summary>
        ''' <value>A vector3.</value>
        Public Property StartPoint() As Vector3
            Get
                Return pointOneVar
            End Get
            Set(ByVal value As Vector3)
                pointOneVar = value
                ' EndPoint is kept and the direction and length are recomputed towards it.
                rayVar = pointTwoVar - pointOneVar
                lengthVar = rayVar.Length
                rayVar.Normalize()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the end point of this ray.
        ''' </summary>
        ''' <value>A vector3.</value>
        Public Property EndPoint() As Vector3
            Get
                Return pointTwoVar
            End Get
            Set(ByVal value As Vector3)
                pointTwoVar = value
                ' StartPoint is kept and the direction and length are recomputed from it.
                rayVar = pointTwoVar - pointOneVar
                lengthVar = rayVar.Length
                rayVar.Normalize()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the direction of this ray.
        ''' </summary>
        ''' <value>A vector3.</value>
        Public Property Direction() As Vector3
            Get
                Return rayVar
            End Get
            Set(ByVal value As Vector3)
                rayVar = value
                rayVar.Normalize()
                ' EndPoint becomes the point one unit along the new direction, so the two points
                ' still give Direction and the length.
                pointTwoVar = pointOneVar + rayVar
                lengthVar = rayVar.Length
            End Set
        End Property

        ''' <summary>
        ''' Gets the length of this ray.
        ''' </summary>
        ''' <value>A Single.</value>
        Public ReadOnly Property Length() As Single
            Get
                Return lengthVar
            End Get
        End Property

        ''' <summary>
        ''' Gets ot sets if the ray is limited (True) or infinite (false) by a length
        ''' </summary>
        ''' <value>A boolean.</value>

        Public Property IsLimited() As Boolean
            Get
                Return isLimitedVar
            End Get
            Set(ByVal value As Boolean)
                isLimitedVar = value
            End Set
        End Property

        ''' <summary>
        ''' Calculates the closest intersection of two rays.
        ''' </summary>
        ''' <param name="ray">The ray to calculate an intersection with</param>
        ''' <returns>Returns a nullable vector3 containing X, Y, Z coordinates of the intersection point, or nothing if they do not intersect.</returns>
        ''' 
        Public Function ClosestIntersection(ByVal ray As Ray) As Nullable(Of Vector3)
            If ray Is Nothing OrElse ray.Direction.Length = 0 Then
                Return Nothing
            End If

            ' Perpendicular to both directions, so it is the direction of the shortest segment
            ' between the two lines.
            Dim crossProduct As Vector3 = Vector3.Cross(rayVar, ray.Direction)
            ' This plane holds the other ray and that common perpendicular, so it meets this ray
            ' at its point closest to the other ray. If the rays cross, that is their crossing
            ' point. The other ray is used as an unlimited line.
            Dim plane As New Plane(ray.StartPoint, New Vector3() {crossProduct, ray.Direction})

            ' Only this ray's IsLimited and Length restrict the result.
            Return plane.Intersects(Me)
        End Function

        ''' <summary>
        ''' Calculates the closest intersection of two rays.
        ''' </summary>
        ''' <param name="ray1">The first ray</param>
        ''' <param name="ray2">The second ray</param>
        ''' <returns>Returns a nullable vector3 containing X, Y, Z coordinates of the intersection point, or nothing if they do not intersect.</returns>
        ''' 
        Public Shared Function ClosestIntersection(ByVal ray1 As Ray, ByVal ray2 As Ray) As Nullable(Of Vector3)
            If ray1 Is Nothing OrElse ray2 Is Nothing OrElse ray1.Direction.Length = 0 OrElse ray2.Direction.Length = 0 Then
                Return Nothing
            End If

            ' The result lies on ray1, not on ray2.
            Return ray1.ClosestIntersection(ray2)
        End Function

    End Class
End Namespace
