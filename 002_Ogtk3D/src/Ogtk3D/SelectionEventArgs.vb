' Carries a hit-test Intersect and a Selection together as event data. Both are plain get/set
' properties with no checks, so each stays Nothing until the code raising the event sets it.
Namespace Ogtk3D
    Public Class SelectionEventArgs
        Inherits EventArgs

        Private _intersection As Intersect
        Private _selection As Selection

        Public Property Selections As Selection
            Get
                Return _selection
            End Get
            Set(ByVal value As Selection)
                _selection = value
            End Set
        End Property

        Public Property Intersection As Intersect
            Get
                Return _intersection
            End Get
            Set(ByVal value As Intersect)
                _intersection = value
            End Set
        End Property

    End Class
End Namespace
