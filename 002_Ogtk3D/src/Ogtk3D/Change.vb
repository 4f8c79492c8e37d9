Imports System.Collections.ObjectModel

Namespace Ogtk3D
''' <summary>
''' A structure that defines a modification to one kind of a geometrical entity in a scene.
''' </summary>

''' <remarks></remarks>
Public Structure Change

#Region "Properties"

    Private _itemIndex As Integer

    ''' <summary>
    ''' The index of the relevant item in the _items collection to be modified.
    ''' </summary>
    Public Property ItemIndex As Integer
        Get
            Return _itemIndex
        End Get
        Set(ByVal value As Integer)
            _itemIndex = value
        End Set
    End Property

    ''' <summary>
    ''' History stores ItemType as its integer argument Mod 255, so the byte ranges from 0 to 254
    ''' and an argument of 255 arrives here as 0.
    ''' </summary>
    Private _itemType As Byte

    ''' <summary>
    ''' The type of the item in the _items collection to be modified.
    ''' </summary>
    ''' <remarks>
    ''' Must be a Ogtk3D.Drawing.Item class 8 bit integer. To convert from an integer ensure it is less than 255.
    ''' </remarks>
    Public Property ItemType As Byte
        Get
            Return _itemType
        End Get
        Set(ByVal value As Byte)
            _itemType = value
        End Set
    End Property

    ''' <summary>
    ''' The vertices as they are prior to any changes.
    ''' </summary>
    Private _verts As Vertex()

    ''' <summary>
    ''' The vertices as they are prior to any changes.
    ''' </summary>
    Public ReadOnly Property Verts As ReadOnlyCollection(Of Vertex)
        Get
            ' This wraps the stored array rather than a copy. If SetVerts was never given an
            ' array, _verts is Nothing and the ReadOnlyCollection constructor throws
            ' ArgumentNullException.
            Return New ReadOnlyCollection(Of Vertex)(_verts)
        End Get
    End Property

    ''' <summary>
    ''' The vertices as they are prior to any changes.
    ''' </summary>
    ''' <param name="verts">A System.Array of Verts</param>
    Public Sub SetVerts(ByVal verts As Vertex())
        ' A Nothing argument is ignored and leaves the previous array in place. The clone keeps
        ' later edits to the caller's array out of the logged state.
        If Not verts Is Nothing Then
            _verts = DirectCast(verts.Clone, Vertex())
        End If
    End Sub

    ''' <summary>
    ''' The triangle indexes associated with this change.
    ''' </summary>
    Private _indexes As Integer()

    ''' <summary>
    ''' The triangle indexes associated with this change.
    ''' </summary>
    Public ReadOnly Property Indexes As ReadOnlyCollection(Of Integer)
        Get
            Return New ReadOnlyCollection(Of Integer)(_indexes)
        End Get
    End Property

    ''' <summary>
    ''' As SetVerts, set the indexes.
    ''' </summary>
    ''' <param name="indexes">A System.Array of indexes</param>
    Public Sub SetIndexes(ByVal indexes() As Integer)
        If Not indexes Is Nothing Then
            _indexes = DirectCast(indexes.Clone, Integer())
        End If
    End Sub

    Private _isAdded As Boolean

    ''' <summary>
    ''' If set to true the item was added by this change.
    ''' </summary>
    Public Property IsAdded As Boolean
        Get
            Return _isAdded
        End Get
        Set(ByVal value As Boolean)
            _isAdded = value
        End Set
    End Property

    Private _isMod As Boolean

    ''' <summary>
    ''' If set to true the item was modified by this change.
    ''' </summary>
    Public Property IsMod As Boolean
        Get
            Return _isMod
        End Get
        Set(ByVal value As Boolean)
            _isMod = value
        End Set
    End Property

    Private _tag As Object

    ''' <summary>
    ''' A property to hold arbitary data...
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Tag As Object
        Get
            Return _tag
        End Get
        Set(ByVal value As Object)
            _tag = value
        End Set
    End Property

    ''' <summary>
    ''' Test for equality between two Changes.
    ''' These are equatable by:
    ''' The item index
    ''' The item type
    ''' The associated verts
    ''' Additive, modification or removed type.
    ''' </summary>
    ''' <param name="obj">The change</param>
    ''' <returns>True or false</returns>
    ''' <remarks></remarks>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is Change Then Return False
        Dim other As Change = DirectCast(obj, Change)
        ' The arrays are compared by reference, not by content. Because SetVerts and SetIndexes
        ' clone their input, two changes built from the same arrays are still unequal. Only copies
        ' that share the same arrays, such as those from Clone, compare equal. Tag takes no part
        ' in equality.
        Return _itemIndex = other._itemIndex AndAlso _itemType = other._itemType AndAlso
            _verts Is other._verts AndAlso _indexes Is other._indexes AndAlso
            _isAdded = other._isAdded AndAlso _isMod = other._isMod
    End Function

    ''' <summary>
    ''' Get a hashcode
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetHashCode() As Integer
        ' Only the index and type feed the hash, and equal changes always share both, so this
        ' agrees with Equals. For example, index 3 and type 2 give 3 Xor 512 = 515.
        Return _itemIndex Xor (CInt(_itemType) << 8)
    End Function

    ''' <summary>
    ''' Test for equality
    ''' </summary>
    ''' <param name="change1"></param>
    ''' <param name="change2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Operator =(ByVal change1 As Change, ByVal change2 As Change) As Boolean
        ' Change is a structure, so neither operand can be Nothing here.
        Return change1.Equals(change2)

    End Operator

    ''' <summary>
    ''' Test for inequality
    ''' </summary>
    ''' <param name="change1"></param>
    ''' <param name="change2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Operator <>(ByVal change1 As Change, ByVal change2 As Change) As Boolean
        Return Not change1.Equals(change2)
    End Operator

#End Region

#Region "Methods"

    ''' <summary>
    ''' Clone the change into a new instance.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Change
        ' MemberwiseClone copies the array references, so the clone shares its vertex and index
        ' arrays with the original and compares equal to it.
        Dim c As Object = Me.MemberwiseClone

        If c Is Nothing Then
            Return Nothing
        Else
            Return DirectCast(c, Change)
        End If

    End Function

#End Region

End Structure
End Namespace
