' Exposes a surface patch's grid size, derived orders, subdivision flags and division counts, and
' turns its grid of knot indices into positions for tessellation. GenerateData is the entry point:
' it hands the caller's vertex list to BuildVertices. BuildVertices reads positions from that list
' by knot index, then passes the list, the index rows and the position rows to TessellatePatch.
' Clone copies the knot array and re-encodes both subdivision flags as one summed integer for the
' constructor.
Imports OpenTK

Namespace BraveRia
Partial Public Class IBFData


#Region "NurbSurface"



	Partial Public Class NurbSurface

	#Region "Properties"
	Public ReadOnly Property Facets() As Integer()
		Get
			Return _facets
		End Get
	End Property
	Public ReadOnly Property CountU() As Integer
		Get
			Return _uCount
		End Get
	End Property
	Public ReadOnly Property OrderU() As Integer
		Get
			' The U count is reduced by a looked-up offset, but Math.Max keeps the result from
			' dropping below a looked-up minimum; OrderV below works the same way.
			Return Math.Max(_uCount - Support.IntLiterals.GetValue(14500), Support.IntLiterals.GetValue(14504))
		End Get
	End Property
	Public ReadOnly Property CountV() As Integer
		Get
			Return _vCount
		End Get
	End Property
	Public ReadOnly Property OrderV() As Integer
		Get
			Return Math.Max(_vCount - Support.IntLiterals.GetValue(14508), Support.IntLiterals.GetValue(14512))
		End Get
	End Property
	Public ReadOnly Property SubDivideAlongU() As Boolean
		Get
			Return _alongU
		End Get
	End Property
	Public ReadOnly Property SubDivideAlongV() As Boolean
		Get
			Return _alongV
		End Get
	End Property
	Public Property DivisionsU() As Integer
		Get
			Return _divisionsU
		End Get
		Set(ByVal value As Integer)
			_divisionsU = value
		End Set
	End Property
	Public Property DivisionsV() As Integer
		Get
			Return _divisionsV
		End Get
		Set(ByVal value As Integer)
			_divisionsV = value
		End Set
	End Property
	#End Region

		Public Sub GenerateData(ByRef vertexData As List(Of Vector3))
			BuildVertices(vertexData)
		End Sub

		''' <summary>
		''' Lays the knots out as _vCount rows of _uCount vertex indices, looks up their positions
		''' and tessellates the patch from them.
		''' </summary>
		Private Sub BuildVertices(ByRef vertexData As List(Of Vector3))
			Dim rows(_vCount - 1) As List(Of Integer)
			Dim positions(_vCount - 1) As List(Of Vector3)
			For v As Integer = 0 To _vCount - 1
				rows(v) = New List(Of Integer)
				positions(v) = New List(Of Vector3)
				For u As Integer = 0 To _uCount - 1
					' Knots are stored row by row, so with _uCount = 4 the entry at v = 1, u = 2
					' is _knotPoints(6). The array must hold at least _uCount * _vCount entries,
					' each a valid index into vertexData.
					rows(v).Add(_knotPoints(v * _uCount + u))
					positions(v).Add(vertexData(rows(v)(u)))
				Next
			Next
			TessellatePatch(vertexData, rows, positions, _alongU, _alongV)
		End Sub

		Public Function Clone() As NurbSurface
			' The knot array is cloned so the copy does not share it with this surface, and each
			' flag adds one of two looked-up values to the final argument.
			Return New NurbSurface(_uCount, _vCount, DirectCast(KnotPoints.Clone(), Integer()), CInt(IIf(_alongU, Support.IntLiterals.GetValue(14516), Support.IntLiterals.GetValue(14520))) + CInt(IIf(_alongV, Support.IntLiterals.GetValue(14524), Support.IntLiterals.GetValue(14528))))
		End Function

	End Class
	#End Region

End Class
End Namespace
