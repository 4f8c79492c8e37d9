Imports OpenTK
Imports Ogtk3D.Geometry

Namespace Ogtk3D
	''' <summary>
	''' Holds information about how a 3D item in the scene has been intersected by a hit test.
	''' </summary>
	''' <remarks>Has public read only properties, is created internally.
	''' Intersect can be NullReferenceException test compatible.</remarks>
	Public Class Intersect

#Region "Properties"
		Private _intersectionPoint As Vector3
		Private _itemIndex As Integer
		Private _color As Color = Color.White
		Private _hitTestPoints As Vector3() = {}
		Private _itemIndexes As Integer() = {}
		Private _screenRay As Ray
		Private _hasIntersections As Boolean = False
		Private _screenMousePoint As Point

		''' <summary>
		''' Initialise internally.
		''' </summary>
		''' <param name="cornerPoints">The vertices that were intersected by the screen to model ray</param>
		''' <param name="cornerIndexes">The indexes that were tested for intersection. The only available index is the 0 element</param>
		''' <param name="itemIndex">The first representative item, single at present</param>
		''' <param name="screenRay">The ray cast into the scene aligned with the mouse cursor</param>
		''' <param name="mousePoint">The mouse point used to create the have intersection rays</param>
		''' <remarks></remarks>
		Public Sub New(ByVal cornerPoints As Vector3(), ByVal cornerIndexes As Integer(), ByVal itemIndex As Integer, ByVal screenRay As Ray,
					   ByVal mousePoint As Point, ByVal intersectColor As Color)
			' If either array is Nothing, the object stays as empty as the parameterless one: no
			' points, no indexes, a White colour and HasIntersection False.
			If Not cornerPoints Is Nothing AndAlso Not cornerIndexes Is Nothing Then
				' Both arrays are cloned so that later edits by the caller cannot change a
				' reported hit.
				_itemIndexes = DirectCast(cornerIndexes.Clone, Integer())
				_itemIndex = itemIndex
				_hitTestPoints = DirectCast(cornerPoints.Clone, Vector3())
				_screenRay = screenRay
				_screenMousePoint = mousePoint
				'find the intersection
				_intersectionPoint = ComputeIntersectionPoint()
				_color = intersectColor
				'check
				If Single.IsNaN(_intersectionPoint.X) Then
					_hasIntersections = False
				Else
					_hasIntersections = True
				End If
			End If
		End Sub

		''' <summary>
		''' Creates an empty intersection without any hit test points.
		''' </summary>
		''' <remarks></remarks>
		Public Sub New()
		End Sub

		''' <summary>
		''' The first item index that was intersected
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property ItemIndex As Integer
			Get
				' This returns 0 both for a miss and for a hit on index 0, so callers must check
				' HasIntersection first.
				If _hasIntersections AndAlso Not _itemIndexes Is Nothing AndAlso _itemIndexes.Count > 0 Then
					Return _itemIndexes(0)
				End If
				Return 0
			End Get
		End Property

		Public Enum IntersectedType
			None
			Facet
			Line
			Vertex
		End Enum

		''' <summary>
		''' Gets the type of item intersected, a facet, line or vertex.
		''' This is made wild guess on the type of item from the number of corners returned by a hit test.
		''' This could fail in certain circumstances.
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property IntersectedItem As IntersectedType
			Get
				' The point count alone decides the kind. Zero points, or four or more, give None.
				Select Case _hitTestPoints.Length
					Case 1
						Return IntersectedType.Vertex
					Case 2
						Return IntersectedType.Line
					Case 3
						Return IntersectedType.Facet
					Case Else
						Return IntersectedType.None
				End Select
			End Get
		End Property

		''' <summary>
		''' Defines the intersection point of a 3D hit test ray. This will be Single.NaN values if there was no intersection.
		''' </summary>
		''' <remarks>In OpenGL term the third dimesion is Z and the intersection point always lies in the same plane parallel 
		''' to the viewing vector</remarks>
		Public ReadOnly Property IntersectionPoint As Vector3
			Get
				If _hasIntersections Then
					Return _intersectionPoint
				End If
				' This returns NaN whenever there was no hit, whatever value is stored.
				Return New Vector3(Single.NaN, Single.NaN, Single.NaN)
			End Get
		End Property

		''' <summary>
		''' The points in the scene corresponding to the three corners of the enclosing triangle found by a call to a HitTest method.
		''' A zero length list means no intersection. 
		''' </summary>
		Public ReadOnly Property HitTestPoints As Collections.ObjectModel.ReadOnlyCollection(Of Vector3)
			Get
				Return New Collections.ObjectModel.ReadOnlyCollection(Of Vector3)(_hitTestPoints)
			End Get
		End Property

		''' <summary>
		''' The indexes of the intersected item representing the corners of the triangle in the HitTestPoint collection that has been intersected.
		''' </summary>
		Public ReadOnly Property IntersectionIndexes As Collections.ObjectModel.ReadOnlyCollection(Of Integer)
			Get
				Return New Collections.ObjectModel.ReadOnlyCollection(Of Integer)(_itemIndexes)
			End Get
		End Property

		''' <summary>
		''' Did the mouse cursor pick up the mesh point in the scene?
		''' Will return true when IntersectionIndexes > 0
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property HasIntersection As Boolean
			Get
				Return _hasIntersections
			End Get
		End Property

		''' <summary>
		''' The point in screen space coordinates of the invoking mouse point as supplied in the HitTest method.
		''' </summary>
		Public ReadOnly Property ScreenMousePoint As Point
			Get
				Return _screenMousePoint
			End Get
		End Property

		''' <summary>
		''' The screen ray that was used in the HitTest call.
		''' </summary>
		Public ReadOnly Property ScreenRay As Ray
			Get
				Return _screenRay
			End Get
		End Property

		''' <summary>
		''' If the item intersected displays a Color property then it will be available here.
		''' </summary>
		Public ReadOnly Property IntersectionIndexColor As Color
			Get
				Return _color
			End Get
		End Property

		''' <summary>
		''' The scene item that was intersected.
		''' </summary>
		Public ReadOnly Property IntersectionIndex As Integer
			Get
				' Unlike ItemIndex, this returns the itemIndex argument unchanged, even when
				' nothing was hit.
				Return _itemIndex
			End Get
		End Property

		''' <summary>
		''' Compuate the hit test point.
		''' Uses the first item index, a vertex, can be a point, line or facet. The second index version is the two
		''' consequtive indexes. The third version builds a plane from the indexes and intersects this with the ray to find
		''' the intersection point.
		''' </summary>
		''' <remarks></remarks>
		Private Function ComputeIntersectionPoint() As Vector3
			' A single point is returned as it stands, without testing it against the ray.
			If _hitTestPoints.Length = 1 Then
				'point so just use the supplied point
				Return _hitTestPoints(0)
			ElseIf _hitTestPoints.Length = 2 Then
				'line so compute the point closest to the ray
				Dim line As New Ray(_hitTestPoints)
				Dim pq = _screenRay.ClosestIntersection(line)

				' A result with no value is reported as NaN, so the constructor records a miss.
				If pq.HasValue Then
					Return pq.Value
				End If

				Return New Vector3(Single.NaN, Single.NaN, Single.NaN)

			ElseIf _hitTestPoints.Length = 3 Then
				'facet, been assembled from 3 items so build 
				Dim facet As New Plane(_hitTestPoints)
				' A plane built from the three corners is intersected, so a ray that meets the
				' plane outside the triangle still yields a point here.
				Dim pq = facet.Intersects(_screenRay)

				If pq.HasValue Then
					Return pq.Value
				End If

			End If

			' This is reached for zero points, for more than three points, or when the facet
			' returns no value.
			Return New Vector3(Single.NaN, Single.NaN, Single.NaN)

		End Function

#End Region

	End Class
End Namespace
