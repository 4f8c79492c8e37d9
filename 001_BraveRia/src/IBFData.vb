' Holds a body's element connectivity as lists of vertex-index arrays (triangles, quads, tets,
' pyramids, prisms, hexagonals), together with lists of Circle, Cylinder, Poly and NurbSurface
' objects and a record of what it was cloned from. DeepClone builds a copy with new lists and new
' index arrays, and the copy constructor takes its lists from such a copy. ToDisplayData appends
' every shape to facet, edge and point lists that the caller owns, in a fixed order starting with
' triangles. Properties hand out and accept the live lists, so edits made through them change this
' object.
Imports OpenTK

Namespace BraveRia
Partial Public Class IBFData
#Region " Private members "
    ''' <summary>
    ''' Each entry is one element's vertex indices; the display code reads triangles by positions 0
    ''' to 2 and quads by positions 0 to 3.
    ''' </summary>
    Private _triangleStore As New List(Of Integer())
    Private _quadStore As New List(Of Integer())
    Private _tetStore As New List(Of Integer())
    Private _pyramidStore As New List(Of Integer())
    Private _prismStore As New List(Of Integer())
    Private _hexagonalStore As New List(Of Integer())
    Private _circleStore As New List(Of Circle)
    Private _cylinderStore As New List(Of Cylinder)
    Private _polyStore As New List(Of Poly)
    Private _nurbStore As New List(Of NurbSurface)
    ''' <summary>
    ''' False means "Original"; while it is False, _cloneReferenceNumber is hidden by both clone
    ''' properties.
    ''' </summary>
    Private _cloneFlag As Boolean = False
    Private _cloneReferenceNumber As Integer
#End Region

#Region " Constructors/Destructor "
    ''' <summary>
    ''' Leaves every list empty but never Nothing, so the early exits in the Add methods take their
    ''' Count = 0 branch.
    ''' </summary>
    Public Sub New()
        Triangles = New List(Of Integer())
        Quads = New List(Of Integer())
        Tets = New List(Of Integer())
        Pyramids = New List(Of Integer())
        Prisms = New List(Of Integer())
        Hexagonals = New List(Of Integer())
        Circles = New List(Of Circle)
        Cylinders = New List(Of Cylinder)
        Polys = New List(Of Poly)
        Nurbs = New List(Of NurbSurface)
    End Sub

    ''' <summary>
    ''' Takes its lists from a fresh deep clone, so later edits to either object do not reach the
    ''' other's lists; a Nothing argument throws.
    ''' </summary>
    Public Sub New(ByVal clonedBody As IBFData)
        With clonedBody.DeepClone
            Triangles = .Triangles
            Quads = .Quads
            Tets = .Tets
            Pyramids = .Pyramids
            Prisms = .Prisms
            Hexagonals = .Hexagonals
            Circles = .Circles
            Cylinders = .Cylinders
            Polys = .Polys
            Nurbs = .Nurbs
        End With
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Getter returns the stored list itself and the setter stores the caller's list without
    ''' copying, so both sides share one list; the other list properties behave the same way.
    ''' </summary>
    Public Property Triangles() As List(Of Integer())
        Get
            Return _triangleStore
        End Get
        Set(ByVal value As List(Of Integer()))
            _triangleStore = value
        End Set
    End Property

    Public Property Quads() As List(Of Integer())
        Get
            Return _quadStore
        End Get
        Set(ByVal value As List(Of Integer()))
            _quadStore = value
        End Set
    End Property

    Public Property Tets() As List(Of Integer())
        Get
            Return _tetStore
        End Get
        Set(ByVal value As List(Of Integer()))
            _tetStore = value
        End Set
    End Property

    Public Property Pyramids() As List(Of Integer())
        Get
            Return _pyramidStore
        End Get
        Set(ByVal value As List(Of Integer()))
            _pyramidStore = value
        End Set
    End Property

    Public Property Prisms() As List(Of Integer())
        Get
            Return _prismStore
        End Get
        Set(ByVal value As List(Of Integer()))
            _prismStore = value
        End Set
    End Property

    Public Property Hexagonals() As List(Of Integer())
        Get
            Return _hexagonalStore
        End Get
        Set(ByVal value As List(Of Integer()))
            _hexagonalStore = value
        End Set
    End Property

    Public Property Circles() As List(Of Circle)
        Get
            Return _circleStore
        End Get
        Set(ByVal value As List(Of Circle))
            _circleStore = value
        End Set
    End Property

    Public Property Cylinders() As List(Of Cylinder)
        Get
            Return _cylinderStore
        End Get
        Set(ByVal value As List(Of Cylinder))
            _cylinderStore = value
        End Set
    End Property

    Public Property Polys() As List(Of Poly)
        Get
            Return _polyStore
        End Get
        Set(ByVal value As List(Of Poly))
            _polyStore = value
        End Set
    End Property

    Public Property Nurbs() As List(Of NurbSurface)
        Get
            Return _nurbStore
        End Get
        Set(ByVal value As List(Of NurbSurface))
            _nurbStore = value
        End Set
    End Property

    Public Property IsClone() As Boolean
        Get
            Return _cloneFlag
        End Get
        Set(ByVal value As Boolean)
            _cloneFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Reads -1 whenever the flag is False, whatever number is stored; setting any value also marks
    ''' the object as a clone.
    ''' </summary>
    Public Property CloneReference() As Integer
        Get
            If _cloneFlag = True Then
                Return _cloneReferenceNumber
            Else
                Return -1
            End If
        End Get
        Set(ByVal value As Integer)
            _cloneReferenceNumber = value
            _cloneFlag = True
        End Set
    End Property

    ''' <summary>
    ''' Getter gives "Clone Of Object n" or "Original".
    ''' </summary>
    Public Property CloneReferenceString() As String
        Get
            If _cloneFlag = True Then
                Return ("Clone Of Object " & _cloneReferenceNumber.ToString)
            Else
                Return "Original"
            End If
        End Get
        Set(ByVal value As String)
            ' The setter expects a bare integer, so the getter's own text cannot be fed back; "-5"
            ' stores 5, non-numeric text throws, and Integer.MinValue overflows in Math.Abs.
            _cloneReferenceNumber = Math.Abs(Integer.Parse(value))
            _cloneFlag = True
        End Set
    End Property
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Builds every list new and copies both clone fields, so a clone of an original still reads as
    ''' "Original".
    ''' </summary>
    Public Function DeepClone() As IBFData
        Dim returnedClone As New IBFData
        With returnedClone
            .Triangles = CloneIndexList(Triangles)
            .Quads = CloneIndexList(Quads)
            .Tets = CloneIndexList(Tets)
            .Pyramids = CloneIndexList(Pyramids)
            .Prisms = CloneIndexList(Prisms)
            .Hexagonals = CloneIndexList(Hexagonals)

            .Circles = CloneCircles(Circles)
            .Cylinders = CloneCylinders(Cylinders)
            .Polys = ClonePolys(Polys)
            .Nurbs = CloneNurbs(Nurbs)

            .IsClone = Me.IsClone
            ' Set through the private field because the CloneReference setter would force the flag
            ' to True.
            ._cloneReferenceNumber = Me._cloneReferenceNumber
        End With
        Return returnedClone
    End Function

    ''' <summary>
    ''' Array.Clone gives a new Integer array per element, and since the items are plain integers
    ''' the copy shares nothing with the source; a Nothing list or entry throws.
    ''' </summary>
    Private Function CloneIndexList(ByVal l As List(Of Integer())) As List(Of Integer())
        Dim returnedClone As New List(Of Integer())
        For i = 0 To l.Count - 1
            returnedClone.Add(CType(l(i).Clone, Integer()))
        Next
        Return returnedClone
    End Function

    ''' <summary>
    ''' Only the list is new here; each item is whatever that item's Clone returns.
    ''' </summary>
    Private Function CloneCircles(ByVal l As List(Of Circle)) As List(Of Circle)
        Dim returnedClone As New List(Of Circle)
        For Each i In l
            returnedClone.Add(i.Clone)
        Next
        Return returnedClone
    End Function

    Private Function CloneCylinders(ByVal l As List(Of Cylinder)) As List(Of Cylinder)
        Dim returnedClone As New List(Of Cylinder)
        For Each i In l
            returnedClone.Add(i.Clone)
        Next
        Return returnedClone
    End Function

    Private Function ClonePolys(ByVal l As List(Of Poly)) As List(Of Poly)
        Dim returnedClone As New List(Of Poly)
        For Each i In l
            returnedClone.Add(i.Clone)
        Next
        Return returnedClone
    End Function

    Private Function CloneNurbs(ByVal l As List(Of NurbSurface)) As List(Of NurbSurface)
        Dim returnedClone As New List(Of NurbSurface)
        For Each i In l
            returnedClone.Add(i.Clone)
        Next
        Return returnedClone
    End Function

    ''' <summary>
    ''' Only appends to the caller's lists, which must not be Nothing; index arrays go through
    ''' unchanged, and only the circle, cylinder and NURBS steps also receive locations.
    ''' </summary>
    Public Sub ToDisplayData(ByRef locations As List(Of Vector3), ByRef facetList As List(Of Integer()), ByRef edgeList As List(Of Integer()), ByRef pointList As List(Of Integer))
        AddTriangleFaces(facetList, edgeList, pointList)
        AddQuadFaces(facetList, edgeList, pointList)
        AddTetFaces(facetList, edgeList, pointList)
        AddPyramidFaces(facetList, edgeList, pointList)
        AddPrismFaces(facetList, edgeList, pointList)
        AddHexagonalFaces(facetList, edgeList, pointList)
        GenerateCircleData(locations, facetList, edgeList, pointList)
        GenerateCylinderData(locations, facetList, edgeList, pointList)
        GeneratePolyData(facetList, edgeList, pointList)
        GenerateNurbData(locations, facetList, edgeList, pointList)
    End Sub

#End Region

#Region " Private Methods "
    ''' <summary>
    ''' For {4,7,9} this adds facet {4,7,9}, edges {4,7}, {7,9} and the closing edge {4,9}, and
    ''' points 4, 7 and 9.
    ''' </summary>
    Private Sub AddTriangleFaces(ByRef facetList As List(Of Integer()), ByRef edgeList As List(Of Integer()), ByRef pointList As List(Of Integer))
        Dim k As Integer
        If (_triangleStore Is Nothing OrElse _triangleStore.Count = 0) Then Exit Sub
        For Each i In _triangleStore
            facetList.Add(New Integer() {i(0), i(1), i(2)})
            ' Edges link neighbouring positions across the whole array, while the facet uses only
            ' the first three indices.
            For k = 0 To i.Length - 2
                edgeList.Add(New Integer() {i(k), i(k + 1)})
            Next
            edgeList.Add(New Integer() {i(0), i(2)})
            For k = 0 To i.Length - 1
                ' Points are added per element with no de-duplication, so a vertex shared by
                ' several triangles appears once for each.
                pointList.Add(i(k))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Splits each quad along its 0-2 diagonal: {10,11,12,13} gives facets {10,11,12} and
    ''' {10,12,13}.
    ''' </summary>
    Private Sub AddQuadFaces(ByRef facetList As List(Of Integer()), ByRef edgeList As List(Of Integer()), ByRef pointList As List(Of Integer))
        Dim k As Integer
        If (_quadStore Is Nothing OrElse _quadStore.Count = 0) Then Exit Sub
        For Each i In _quadStore
            facetList.Add(New Integer() {i(0), i(1), i(2)})
            facetList.Add(New Integer() {i(0), i(2), i(3)})
            For k = 0 To i.Length - 2
                edgeList.Add(New Integer() {i(k), i(k + 1)})
            Next
            ' Closes the outline with edge {0,3}; the 0-2 diagonal used for the facets is never
            ' added as an edge, so only the quad's outline is listed.
            edgeList.Add(New Integer() {i(0), i(3)})
            For k = 0 To i.Length - 1
                pointList.Add(i(k))
            Next
        Next
    End Sub

#End Region

End Class
End Namespace
