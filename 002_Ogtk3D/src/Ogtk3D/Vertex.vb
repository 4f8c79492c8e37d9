Imports OpenTK

Namespace Ogtk3D
''' <summary>
''' Sequential layout keeps the fields in declared order: normal at byte 0, position at 12, display
''' colour RGBA at 24 and index colour RGBA at 28, so 32 bytes per vertex. Reordering or adding
''' fields moves these offsets for anything that reads the structure as raw memory.
''' </summary>
<System.Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
Public Structure Vertex
    Private m_Normal As Vector3
    Private m_Position As Vector3
    Private m_ColorR As Byte
    Private m_ColorG As Byte
    Private m_ColorB As Byte
    Private m_ColorA As Byte
    ''' <summary>
    ''' The index colour is kept apart from the display colour so a vertex can be drawn in one
    ''' colour while being picked by another; the copy constructors carry it over unless a new index
    ''' is given.
    ''' </summary>
    Private m_ColorIndexR As Byte
    Private m_ColorIndexG As Byte
    Private m_ColorIndexB As Byte
    Private m_ColorIndexA As Byte

    ''' <summary>
    ''' Copy the content to a new vertex object
    ''' </summary>
    ''' <param name="vert">Vertex to copy from</param>
    Public Sub New(ByVal vert As Vertex)
        ' Me.New() zeroes every field first, so any colour not assigned afterwards stays all zero,
        ' alpha included.
        Me.New()
        Me.m_Position = vert.Position
        Me.m_Normal = vert.Normal
        Me.m_ColorA = vert.m_ColorA
        Me.m_ColorR = vert.m_ColorR
        Me.m_ColorG = vert.m_ColorG
        Me.m_ColorB = vert.m_ColorB

        Me.m_ColorIndexA = vert.m_ColorIndexA
        Me.m_ColorIndexR = vert.m_ColorIndexR
        Me.m_ColorIndexG = vert.m_ColorIndexG
        Me.m_ColorIndexB = vert.m_ColorIndexB
    End Sub

    ''' <summary>
    ''' Copies a vertex and only sets a new color.
    ''' </summary>
    ''' <param name="vert">Vertex to copy</param>
    ''' <param name="newColor">new Color to set (4 (RGBA) or 3) elements or null to just copy.</param>
    Public Sub New(ByVal vert As Vertex, ByVal newColor As Byte())
        Me.New()
        Me.m_Position = vert.Position
        Me.m_Normal = vert.Normal

        ' Fewer than three elements keep the source colour. Exactly four take the fourth as alpha.
        ' Three, or more than four, use the first three bytes with alpha fixed at 255.
        If newColor Is Nothing OrElse newColor.Length < 3 Then
            Me.m_ColorA = vert.m_ColorA
            Me.m_ColorR = vert.m_ColorR
            Me.m_ColorG = vert.m_ColorG
            Me.m_ColorB = vert.m_ColorB
        ElseIf newColor.Length = 4 Then
            'We apply the alpha value
            Me.m_ColorA = newColor(3)
            Me.m_ColorR = newColor(0)
            Me.m_ColorG = newColor(1)
            Me.m_ColorB = newColor(2)
        Else
            Me.m_ColorA = 255
            Me.m_ColorR = newColor(0)
            Me.m_ColorG = newColor(1)
            Me.m_ColorB = newColor(2)
        End If

        Me.m_ColorIndexA = vert.m_ColorIndexA
        Me.m_ColorIndexR = vert.m_ColorIndexR
        Me.m_ColorIndexG = vert.m_ColorIndexG
        Me.m_ColorIndexB = vert.m_ColorIndexB
    End Sub


    ''' <summary>
    ''' Copy the content to a new vertex object and set a new color.
    ''' </summary>
    ''' <param name="vert">Vertex to copy from</param>
    Public Sub New(ByVal vert As Vertex, ByVal newColor As System.Drawing.Color)
        Me.New()
        Me.m_Position = vert.Position
        Me.m_Normal = vert.Normal
        Me.m_ColorA = newColor.A
        Me.m_ColorR = newColor.R
        Me.m_ColorG = newColor.G
        Me.m_ColorB = newColor.B

        Me.m_ColorIndexA = vert.m_ColorIndexA
        Me.m_ColorIndexR = vert.m_ColorIndexR
        Me.m_ColorIndexG = vert.m_ColorIndexG
        Me.m_ColorIndexB = vert.m_ColorIndexB
    End Sub

    ''' <summary>
    ''' Creates a vertex without normal (set to +Z) and Color (all components zero) at position
    ''' </summary>
    ''' <param name="position">Position</param>
    Public Sub New(ByVal position As Vector3)
        ' The index colour is left all zero here, alpha included, unlike the index constructors
        ' which set index alpha to 255.
        Me.New()
        m_Position = position
        m_Normal = Vector3.UnitZ
    End Sub

    ''' <summary>
    ''' Creates a vertex with position and normal. Color (all components zero)
    ''' </summary>
    ''' <param name="position">position</param>
    ''' <param name="normal">normal</param>
    Public Sub New(ByVal position As Vector3, ByVal normal As Vector3)
        Me.New()
        m_Position = position
        m_Normal = normal
    End Sub

    ''' <summary>
    ''' Creates a vertex with position and color. Normal set to +Z.
    ''' </summary>
    ''' <param name="position">position</param>
    ''' <param name="color">color</param>
    Public Sub New(ByVal position As Vector3, ByVal color As System.Drawing.Color)
        Me.New()
        m_Position = position
        m_Normal = New Vector3(0, 0, 1)
        Me.m_ColorA = color.A
        Me.m_ColorR = color.R
        Me.m_ColorG = color.G
        Me.m_ColorB = color.B
    End Sub

    ''' <summary>
    ''' Creates a vertex with position, normal and color
    ''' </summary>
    ''' <param name="position">position</param>
    ''' <param name="normal">normal</param>
    ''' <param name="color">color</param>
    Public Sub New(ByVal position As Vector3, ByVal normal As Vector3, ByVal color As System.Drawing.Color)
        Me.New()
        m_Position = position
        m_Normal = normal
        Me.m_ColorA = color.A
        Me.m_ColorR = color.R
        Me.m_ColorG = color.G
        Me.m_ColorB = color.B
    End Sub

    ''' <summary>
    ''' Creates a vertex with position, normal and index color.
    ''' </summary>
    ''' <param name="Vert">position and color</param>
    ''' <param name="normal">normal</param>
    ''' <param name="indexcolor">index color for selection/indentifcation</param>
    Public Sub New(ByVal Vert As Vertex, ByVal normal As Vector3, ByVal indexcolor As Integer)
        ' Position and display colour come from Vert, but its index colour is replaced by the one
        ' derived from indexcolor.
        Me.New()
        Me.m_Position = Vert.Position
        m_Normal = normal
        Me.m_ColorA = Vert.m_ColorA
        Me.m_ColorR = Vert.m_ColorR
        Me.m_ColorG = Vert.m_ColorG
        Me.m_ColorB = Vert.m_ColorB

        'RGB Index Ordering
        Dim arrIndexCol As Byte() = IndexToRgb(indexcolor)

        ' Index alpha is always 255, whatever the integer index, so every index colour built from
        ' an integer is opaque.
        Me.m_ColorIndexA = 255
        Me.m_ColorIndexR = arrIndexCol(0)
        Me.m_ColorIndexG = arrIndexCol(1)
        Me.m_ColorIndexB = arrIndexCol(2)
    End Sub

    ''' <summary>
    ''' Creates a vertex with position, normal and color plus an additional index color
    ''' </summary>
    ''' <param name="normal">normal</param>
    ''' <param name="indexcolor">index color for selection/indentifcation</param>
    Public Sub New(ByVal position As Vector3, ByVal normal As Vector3, ByVal color As System.Drawing.Color, ByVal indexcolor As Integer)
        Me.New()
        m_Position = position
        m_Normal = normal
        Me.m_ColorA = color.A
        Me.m_ColorR = color.R
        Me.m_ColorG = color.G
        Me.m_ColorB = color.B

        'RGB Index Ordering
        Dim arrIndexCol As Byte() = IndexToRgb(indexcolor)

        Me.m_ColorIndexA = 255
        Me.m_ColorIndexR = arrIndexCol(0)
        Me.m_ColorIndexG = arrIndexCol(1)
        Me.m_ColorIndexB = arrIndexCol(2)
    End Sub

    ''' <summary>
    ''' Copies a vertex and sets a new normal. Colors and index colors are kept.
    ''' </summary>
    ''' <param name="Vert">position and color</param>
    ''' <param name="normal">normal</param>
    Public Sub New(ByVal Vert As Vertex, ByVal normal As Vector3)
        Me.New()
        Me.m_Position = Vert.Position
        Me.m_Normal = normal
        Me.m_ColorA = Vert.m_ColorA
        Me.m_ColorR = Vert.m_ColorR
        Me.m_ColorG = Vert.m_ColorG
        Me.m_ColorB = Vert.m_ColorB
        ' Unlike the constructors taking an integer index, this one keeps the index colour of
        ' Vert.
        Me.m_ColorIndexA = Vert.ColorIndexA
        Me.m_ColorIndexR = Vert.ColorIndexR
        Me.m_ColorIndexG = Vert.ColorIndexG
        Me.m_ColorIndexB = Vert.ColorIndexB
    End Sub

    ''' <summary>
    ''' Creates a vertex with position, normal and RGB color.
    ''' </summary>
    ''' <param name="rgbColor">RGB vertex color</param>
    ''' <param name="normal">normal</param>
    ''' <param name="position">position</param>
    Public Sub New(ByVal position As Vector3, ByVal normal As Vector3, ByVal rgbColor As Byte())
        Me.New()
        If rgbColor Is Nothing Then Exit Sub
        If rgbColor.Length >= 3 Then
            Me.m_Position = position
            Me.m_Normal = normal
            Me.m_ColorA = 255
            Me.m_ColorR = rgbColor(0)
            Me.m_ColorG = rgbColor(1)
            Me.m_ColorB = rgbColor(2)
        End If
    End Sub

    ''' <summary>
    ''' Creates a vertex with position, normal, RGB color and RGB index color
    ''' </summary>
    ''' <param name="normal">normal</param>
    ''' <param name="position">position</param>
    Public Sub New(ByVal position As Vector3, ByVal normal As Vector3, ByVal rgbColor As Byte(), ByVal indexColor As Byte())
        ' Both arrays need at least three elements. Alpha of both colours is fixed at 255, and any
        ' fourth element is ignored.
        Me.New()
        If rgbColor Is Nothing Then Exit Sub
        If rgbColor.Length >= 3 Then
            If indexColor Is Nothing Then Exit Sub
            If indexColor.Length < 3 Then Exit Sub
            Me.m_Position = position
            Me.m_Normal = normal
            Me.m_ColorA = 255
            Me.m_ColorR = rgbColor(0)
            Me.m_ColorG = rgbColor(1)
            Me.m_ColorB = rgbColor(2)
            Me.m_ColorIndexA = 255
            Me.m_ColorIndexR = indexColor(0)
            Me.m_ColorIndexG = indexColor(1)
            Me.m_ColorIndexB = indexColor(2)
        End If
    End Sub

    ''' <summary>
    ''' Copy the content to a new vertex object and set a new selection color.
    ''' </summary>
    ''' <param name="vert">Vertex to copy from</param>
    Public Sub New(ByVal vert As Vertex, ByVal indexColor As Integer)
        Me.New()
        Me.m_Position = vert.Position
        Me.m_Normal = vert.Normal
        Me.m_ColorA = vert.m_ColorA
        Me.m_ColorR = vert.m_ColorR
        Me.m_ColorG = vert.m_ColorG
        Me.m_ColorB = vert.m_ColorB

        'RGB Index Ordering
        Dim arrIndexCol As Byte() = IndexToRgb(indexColor)

        Me.m_ColorIndexA = 255
        Me.m_ColorIndexR = arrIndexCol(0)
        Me.m_ColorIndexG = arrIndexCol(1)
        Me.m_ColorIndexB = arrIndexCol(2)
    End Sub

    ''' <summary>
    ''' Copy the content to a new vertex object and set a new color.
    ''' </summary>
    ''' <param name="vert">Vertex to copy from</param>
    Public Sub New(ByVal vert As Vertex, ByVal color As System.Drawing.Color, ByVal indexColor As Integer)
        Me.New()
        Me.m_Position = vert.Position
        Me.m_Normal = vert.Normal
        Me.m_ColorA = color.A
        Me.m_ColorR = color.R
        Me.m_ColorG = color.G
        Me.m_ColorB = color.B

        'RGB Index Ordering
        Dim arrIndexCol As Byte() = IndexToRgb(indexColor)

        Me.m_ColorIndexA = 255
        Me.m_ColorIndexR = arrIndexCol(0)
        Me.m_ColorIndexG = arrIndexCol(1)
        Me.m_ColorIndexB = arrIndexCol(2)
    End Sub

    ''' <summary>
    ''' Creates a vertex with location, changes index colors
    ''' </summary>
    ''' <param name="location">position of the vertex</param>
    ''' <param name="color">Displaycolor</param>
    ''' <param name="indexColor">Index color for selection</param>
    Public Sub New(ByVal location As Vector3, ByVal color As System.Drawing.Color, ByVal indexColor As Integer)
        Me.New()
        Me.m_Position = location
        Me.m_Normal = Vector3.UnitZ
        Me.m_ColorA = color.A
        Me.m_ColorR = color.R
        Me.m_ColorG = color.G
        Me.m_ColorB = color.B

        'RGB Index Ordering
        Dim arrIndexCol As Byte() = IndexToRgb(indexColor)

        Me.m_ColorIndexA = 255
        Me.m_ColorIndexR = arrIndexCol(0)
        Me.m_ColorIndexG = arrIndexCol(1)
        Me.m_ColorIndexB = arrIndexCol(2)
    End Sub

    ''' <summary>
    ''' Splits the low 24 bits of index into bytes, high to low. For example, 70000 gives R = 1, G =
    ''' 17, B = 112, since 1*65536 + 17*256 + 112 = 70000. Indices above 16777215 wrap, because only
    ''' the low 24 bits survive. A negative index gives negative remainders, which CByte rejects
    ''' with an OverflowException.
    ''' </summary>
    Private Function IndexToRgb(ByVal index As Integer) As Byte()
        'RGB Index Ordering
        Dim R As Byte = CByte(index \ (256 * 256) Mod 256)
        Dim G As Byte = CByte(index \ 256 Mod 256)
        Dim B As Byte = CByte(index Mod 256)
        Return New Byte() {R, G, B}
    End Function

    Public Property Normal() As Vector3
        Get
            Return m_Normal
        End Get
        Set(ByVal value As Vector3)
            m_Normal = value
        End Set
    End Property
    Public Property Position() As Vector3
        Get
            Return m_Position
        End Get
        Set(ByVal value As Vector3)
            m_Position = value
        End Set
    End Property

    Public Property ColorR() As Byte
        Get
            Return m_ColorR
        End Get
        Set(ByVal value As Byte)
            m_ColorR = value
        End Set
    End Property
    Public Property ColorG() As Byte
        Get
            Return m_ColorG
        End Get
        Set(ByVal value As Byte)
            m_ColorG = value
        End Set
    End Property
    Public Property ColorB() As Byte
        Get
            Return m_ColorB
        End Get
        Set(ByVal value As Byte)
            m_ColorB = value
        End Set
    End Property
    Public Property ColorA() As Byte
        Get
            Return m_ColorA
        End Get
        Set(ByVal value As Byte)
            m_ColorA = value
        End Set
    End Property


    Public Property ColorIndexR() As Byte
        Get
            Return m_ColorIndexR
        End Get
        Set(ByVal value As Byte)
            m_ColorIndexR = value
        End Set
    End Property
    Public Property ColorIndexG() As Byte
        Get
            Return m_ColorIndexG
        End Get
        Set(ByVal value As Byte)
            m_ColorIndexG = value
        End Set
    End Property
    Public Property ColorIndexB() As Byte
        Get
            Return m_ColorIndexB
        End Get
        Set(ByVal value As Byte)
            m_ColorIndexB = value
        End Set
    End Property
    Public Property ColorIndexA() As Byte
        Get
            Return m_ColorIndexA
        End Get
        Set(ByVal value As Byte)
            m_ColorIndexA = value
        End Set
    End Property

    ''' <summary>
    ''' Property to access the visible color of the vertex as System.Drawing.Color.FromArgb(a,r,g,b)
    ''' </summary>
    ''' <value>New Visible color</value>
    ''' <returns>Current visible color</returns>
    Public Property VisibleColor() As System.Drawing.Color
        Get
            ' The stored bytes are already within 0 to 255, so FromArgb always accepts them.
            Return System.Drawing.Color.FromArgb(m_ColorA, m_ColorR, m_ColorG, m_ColorB)
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me.m_ColorA = value.A
            Me.m_ColorR = value.R
            Me.m_ColorG = value.G
            Me.m_ColorB = value.B
        End Set
    End Property

    ''' <summary>
    ''' Sets the visible color
    ''' </summary>
    ''' <param name="displayColor">Color including Alpha value</param>
    Public Sub SetVisibleColor(ByVal displayColor As System.Drawing.Color)
        Me.m_ColorA = displayColor.A
        Me.m_ColorR = displayColor.R
        Me.m_ColorG = displayColor.G
        Me.m_ColorB = displayColor.B
    End Sub

    ''' <summary>
    ''' Sets the visible color
    ''' </summary>
    ''' <param name="displayColor">3 (RGB) or 4 (RGBA) components</param>
    Public Sub SetVisibleColor(ByVal displayColor As Single())
        If displayColor Is Nothing Then Exit Sub
        ' Alpha changes only for exactly four elements; three, or five and more, leave alpha as it
        ' was. Components are scaled by 255 from a 0-to-1 range. A one- or two-element array
        ' changes nothing.
        If displayColor.Length = 4 Then
            Me.m_ColorA = CByte(CInt(System.Math.Round(displayColor(3) * 255)))
        End If
        If displayColor Is Nothing OrElse displayColor.Length < 3 Then Exit Sub
        Dim R As Byte = CByte(CInt(System.Math.Round(displayColor(0) * 255)))
        Me.m_ColorR = R
        Dim G As Byte = CByte(CInt(System.Math.Round(displayColor(1) * 255)))
        Me.m_ColorG = G
        Dim B As Byte = CByte(CInt(System.Math.Round(displayColor(2) * 255)))
        Me.m_ColorB = B
    End Sub

    ''' <summary>
    ''' Sets the visible color
    ''' </summary>
    ''' <param name="displayColor">3 (RGB) or 4 (RGBA) components</param>
    Public Sub SetVisibleColor(ByVal displayColor As Byte())
        If displayColor Is Nothing Then Exit Sub
        ' Alpha changes only for exactly four elements; one or two elements change nothing.
        If displayColor.Length = 4 Then
            Me.m_ColorA = displayColor(3)
        End If
        If displayColor Is Nothing OrElse displayColor.Length < 3 Then Exit Sub
        Dim R As Byte = displayColor(0)
        Me.m_ColorR = R
        Dim G As Byte = displayColor(1)
        Me.m_ColorG = G
        Dim B As Byte = displayColor(2)
        Me.m_ColorB = B
    End Sub

    ''' <summary>
    ''' Property to access the index color of the vertex as System.Drawing.Color.FromArgb(a,r,g,b)
    ''' </summary>
    ''' <value>New Index color</value>
    ''' <returns>Current Index color</returns>
    Public Property IndexColor() As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(Me.m_ColorIndexA, Me.m_ColorIndexR, Me.m_ColorIndexG, Me.m_ColorIndexB)
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me.m_ColorIndexA = value.A
            Me.m_ColorIndexR = value.R
            Me.m_ColorIndexG = value.G
            Me.m_ColorIndexB = value.B
        End Set
    End Property

    ' Equals and GetHashCode are ValueType's: Equals compares every field, so two vertices at the
    ' same place with the same display colour still differ when their index colours or normals
    ' differ. Positions and normals are compared as exact floats, with no tolerance.

    ''' <summary>
    ''' Both operators go through Equals, so they follow the same field-by-field rule.
    ''' </summary>
    Public Shared Operator =(ByVal vertex1 As Vertex, ByVal vertex2 As Vertex) As Boolean
        Return (vertex1.Equals(vertex2))
    End Operator

    Public Shared Operator <>(ByVal vertex1 As Vertex, ByVal vertex2 As Vertex) As Boolean
        Return Not (vertex1.Equals(vertex2))
    End Operator

    ''' <summary>
    ''' Vertex is a value type, so plain assignment already copies all fields; Clone gives the same
    ''' result.
    ''' </summary>
    Public Function Clone() As Vertex
        Dim vert As Object = Me.MemberwiseClone
        If vert Is Nothing Then Return Nothing
        Return CType(vert, Vertex)
    End Function

End Structure
End Namespace
