Imports OpenTK

Namespace Ogtk3D.Geometry
    ''' <summary>
    ''' Represents an infinite geometrical plane.
    ''' </summary>
    ''' 
    Public Class Plane
        ''' <summary>
        ''' Together with offsetDVar this stores the plane as Normal·x + OffsetD = 0.
        ''' </summary>
        Private normalVar As Vector3
        ''' <summary>
        ''' Chosen so that a point on the plane satisfies the equation. E.g. normal (0,0,1) through
        ''' (0,0,5) gives -5.
        ''' </summary>
        Private offsetDVar As Single

        ''' <summary>
        ''' Creates a plane with specified points.
        ''' </summary>
        ''' <param name="point1">A point.</param>
        ''' <param name="point2">Another point.</param>
        ''' <param name="point3">A third point.</param>

        Public Sub New(ByVal point1 As Vector3, ByVal point2 As Vector3, ByVal point3 As Vector3)
            Dim vec1 As Vector3 = point2 - point1
            Dim vec2 As Vector3 = point3 - point1
            ' The normal follows the order of the points: swapping point2 and point3 reverses it.
            normalVar = Vector3.Cross(vec1, vec2)
            normalVar.Normalize()
            offsetDVar = -(normalVar.X * point1.X + normalVar.Y * point1.Y + normalVar.Z * point1.Z)
        End Sub

        ''' <summary>
        ''' Creates a plane with specified points.
        ''' </summary>
        ''' <param name="points">The points that make up the plane.</param>

        Public Sub New(ByVal points As Vector3())
            If points Is Nothing = False Then
                ' With Nothing or fewer than three points, the normal and offset stay zero.
                If points.Length >= 3 Then
                    Dim vec1 As Vector3 = points(1) - points(0)
                    Dim vec2 As Vector3 = points(2) - points(0)
                    normalVar = Vector3.Cross(vec1, vec2)
                    normalVar.Normalize()
                    offsetDVar = -(normalVar.X * points(0).X + normalVar.Y * points(0).Y + normalVar.Z * points(0).Z)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Creates a plane with specified normal vector and point
        ''' </summary>
        ''' <param name="point">The point to add to the plane</param>
        ''' <param name="normal">The normal vector of the plane.</param>

        Public Sub New(ByVal point As Vector3, ByVal normal As Vector3)
            normalVar = normal
            normalVar.Normalize()
            offsetDVar = -(normalVar.X * point.X + normalVar.Y * point.Y + normalVar.Z * point.Z)
        End Sub

        ''' <summary>
        ''' Creates a plane with specified point and vectors.
        ''' </summary>
        ''' <param name="point">The start point of the plane.</param>
        ''' <param name="vectors">An array of vectors that describe to the plane</param>

        Public Sub New(ByVal point As Vector3, ByVal vectors As Vector3())
            If vectors Is Nothing = False Then
                ' The two vectors lie in the plane, so their cross product is its normal. With
                ' fewer than two, the normal and offset stay zero.
                If vectors.Length >= 2 Then
                    normalVar = Vector3.Cross(vectors(0), vectors(1))
                    normalVar.Normalize()
                    offsetDVar = -(normalVar.X * point.X + normalVar.Y * point.Y + normalVar.Z * point.Z)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Creates a plane with a specified normal vector and offset parameter.
        ''' </summary>
        ''' <param name="normal">The normal vector of th plane.</param>
        ''' <param name="offsetD">The offset from origin</param>

        Public Sub New(ByVal normal As Vector3, ByVal offsetD As Single)
            normalVar = normal
            normalVar.Normalize()
            ' Stored as given and not rescaled after normalizing, so it has to match a unit
            ' normal.
            offsetDVar = offsetD
        End Sub

        ''' <summary>
        ''' Gets or sets the normal vector of the plane.
        ''' </summary>
        ''' <value>A vector3.</value>

        Public Property Normal() As Vector3
            Get
                Return normalVar
            End Get
            Set(ByVal value As Vector3)
                ' Unlike the constructors, this does not normalize and does not adjust OffsetD.
                ' Both must describe the same plane equation for Intersects to be right.
                normalVar = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the offset (parameter d in formulae) of the plane.
        ''' </summary>
        ''' <value>A single.</value>

        Public Property OffsetD() As Single
            Get
                Return offsetDVar
            End Get
            Set(ByVal value As Single)
                offsetDVar = value
            End Set
        End Property

        ''' <summary>
        ''' Calculates the intersection of the plane with a supplied ray.
        ''' </summary>
        ''' <param name="ray">The ray to check intersection with.</param>
        ''' <returns>Returns a vector3 containing X, Y, Z coordinates of the intersection point or nothing if they do not intersect.</returns>

        Public Function Intersects(ByVal ray As Ray) As Nullable(Of Vector3)
            If ray Is Nothing OrElse ray.Direction.Length = 0 Then
                Return Nothing
            End If
            Dim point As Vector3 = ray.StartPoint
            Dim vector As Vector3 = ray.Direction
            Dim length As Single = ray.Length
            ' Solves Normal·(point + lambda·vector) + d = 0 for lambda: lambda = -(d +
            ' Normal·point) / (Normal·vector).
            Dim np As Single = -(offsetDVar + normalVar.X * point.X + normalVar.Y * point.Y + normalVar.Z * point.Z)
            Dim nv As Single = (normalVar.X * vector.X + normalVar.Y * vector.Y + normalVar.Z * vector.Z)

            ' A ray parallel to the plane never meets it, and dividing would fail.
            If nv = 0 Then
                Return Nothing
            End If

            ' Direction is a unit vector, so lambda is the distance along the ray. E.g. normal
            ' (0,0,1), d = -5, ray from the origin along +Z: np = 5, nv = 1, lambda = 5, giving
            ' the hit (0,0,5).
            Dim lambda As Single = np / nv

            If ray.IsLimited = True Then
                ' A limited ray only counts hits from its start point up to Length. Hits behind an
                ' unlimited ray's start are still returned.
                If lambda < 0 OrElse lambda > length Then
                    Return Nothing
                End If
            End If

            Return point + lambda * vector
        End Function

        ''' <summary>
        ''' Calculates the intersection of a supplied ray and plane.
        ''' </summary>
        ''' <param name="ray">The ray to check intersection with.</param>
        ''' <param name="plane">The plane that the ray may intersect.</param>
        ''' <returns>Returns a vector3 containing X, Y, Z coordinates of the intersection point or nothing if they do not intersect.</returns>

        Public Shared Function Intersects(ByVal ray As Ray, ByVal plane As Plane) As Nullable(Of Vector3)
            ' Unlike the instance method, this also rejects a plane whose normal has zero length.
            If ray Is Nothing OrElse ray.Direction.Length = 0 OrElse plane Is Nothing OrElse plane.Normal.Length = 0 Then
                Return Nothing
            Else
                Return plane.Intersects(ray)
            End If
        End Function
    End Class
End Namespace
