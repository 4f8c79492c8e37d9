Imports OpenTK

Namespace Ogtk3D.Geometry
    ''' <summary>
    ''' Represents a solid, asymetric shape.
    ''' </summary>

    Public Class Shape
        ''' <summary>
        ''' Stays Nothing when the parameterless constructor is used, until SetTriangles is called.
        ''' </summary>
        Private geometryVar As Collections.ObjectModel.Collection(Of Vector3())

        ''' <summary>
        ''' Creates a new shape with the specified faces.
        ''' </summary>

        Public Sub New(ByVal facets As Collections.ObjectModel.Collection(Of Vector3()))
            ' Throws ArgumentNullException if facets is Nothing.
            geometryVar = New Collections.ObjectModel.Collection(Of Vector3())(facets)
        End Sub

        ''' <summary>
        ''' Creates a new, empty shape.
        ''' </summary>

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Gets the triangles that make up this shape.
        ''' </summary>

        Public ReadOnly Property GetTris() As Collections.ObjectModel.Collection(Of Vector3())
            Get
                ' Returns Nothing for a shape made with the parameterless constructor and never
                ' given triangles.
                Return geometryVar
            End Get
        End Property

        Friend Sub SetTriangles(g As Collections.ObjectModel.Collection(Of Vector3()))
            geometryVar = New Collections.ObjectModel.Collection(Of Vector3())(g)
        End Sub
    End Class
End Namespace
