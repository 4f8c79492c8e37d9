' Holds shared enumerations, including ViewDirection for Camera3D's view snapping; the private
' constructor prevents instantiating the container.
Namespace Ogtk3D
Public NotInheritable Class Enums
    Private Sub New()
    End Sub
    Public Enum CullMode
        None
        Front
        Back
        FrontAndBack
    End Enum

    Public Enum ViewDirection
        General
        Closest
        Top
        Bottom
        Left
        Right
        Front
        Back
    End Enum

    Public Enum ViewMode
        Perspective
        Orthographic
    End Enum
End Class
End Namespace
