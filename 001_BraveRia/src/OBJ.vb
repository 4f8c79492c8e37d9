' Loads Wavefront OBJ meshes into parallel lists of locations, normals, texture coordinates and
' per-face index arrays, and reads colours from the referenced material library. LoadData,
' ToVector3 and ToMesh each run one of three line loaders, chosen by ImportBehavior. Each loader
' resets the shared parser state, sends every line by its leading characters to an add or set
' helper, and reads the material file last. The query members (colours, normals, bounding box,
' triangle lists) then read the filled lists. The WriteToMemory overloads build OBJ text from
' arrays the caller passes, and the Write overloads copy that text into FileName.
Imports OpenTK
Imports Support

Namespace BraveRia
<System.CLSCompliant(True)> _
Partial Public Class OBJ

    Private Const DEFAULT_CODEPAGE As Integer = 0
    Private Const VERSION As String = "obj viewer version3.0a, internal"
    Private Const MSG_TRIAL As String = "<trial-key>"

#Region "internal properties"
    ''' <summary>
    ''' Encoding used for every byte the writer methods produce; reading does not use it, since the
    ''' loaders open a StreamReader that detects the encoding from byte order marks.
    ''' </summary>
    Private m_Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(DEFAULT_CODEPAGE)

    ''' <summary>
    ''' Set from the license check in each constructor and reset to False before the constructor
    ''' returns in the trial case, so it is False on every constructed instance.
    ''' </summary>
    Private m_TrialActive As Boolean = False

    ''' <summary>
    ''' Selects the loader that LoadData and ToVector3 run. All reads every supported line kind.
    ''' GeometryAndColor reads positions, faces, groups and materials but keeps only position
    ''' indices on faces. Geometry reads only positions, faces and smoothing lines.
    ''' </summary>
    Public Enum ImportData
        All = 0
        GeometryAndColor = 1
        Geometry = 2
    End Enum

    Private m_FileName As String = ""
    Private m_ImportBehavior As ImportData = ImportData.All
#End Region

#Region "basic object info"
    ''' <summary>
    ''' Raised at the end of a LoadData call whose loader finished without an exception, after
    ''' LoadTimeInMS is set.
    ''' </summary>
    Public Event DataAvailable(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Raised by LoadData in two cases. It carries a FileNotFoundException when FileName is empty
    ''' or the file is absent, or a wrapper around the loader's exception whose message includes the
    ''' line being parsed.
    ''' </summary>
    Public Event LoadFailed(sender As Object, e As Exception)

    ''' <summary>
    ''' Holds {min, max}. The Single.MinValue start marks the box as not yet computed, which
    ''' BoundingBox tests before rebuilding it.
    ''' </summary>
    Private m_MaxCoords As Vector3() = New Vector3() {New Vector3(Single.MinValue), New Vector3(Single.MinValue)}

    ''' <summary>
    ''' NaN until a load through LoadData or ToVector3 has been timed.
    ''' </summary>
    Private m_LoadTimeInMS As Double = Double.NaN

    ''' <summary>
    ''' Leading comment lines of the last loaded file, each followed by the line terminator string.
    ''' WriteToMemory puts this text at the start of every written file, so a load followed by a
    ''' write carries the header across.
    ''' </summary>
    Private m_HeaderText As String = ""
    Private m_MtlFileContents As String = ""

    ''' <summary>
    ''' Set by setSmoothing while loading, so the last matching line in the file decides the value;
    ''' resetData clears it to False before each load.
    ''' </summary>
    Private m_UseSmoothShading As Boolean = False

    Public Property ImportBehavior() As ImportData
        Get
            Return m_ImportBehavior
        End Get
        Set(value As ImportData)
            m_ImportBehavior = value
        End Set
    End Property

    Public Property MtlFileContents() As String
        Get
            Return m_MtlFileContents
        End Get
        Set(value As String)
            m_MtlFileContents = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(value As String)
            m_FileName = value
        End Set
    End Property

    Public ReadOnly Property UseSmoothShading() As Boolean
        Get
            Return m_UseSmoothShading
        End Get
    End Property

#End Region

#Region "structure"
    ''' <summary>
    ''' Subgroup name to the one-based numbers of the vertices read while that subgroup was current,
    ''' since m_currentVertices starts at 1.
    ''' </summary>
    Private m_subgroupToVerticesMap As New Dictionary(Of String, List(Of Integer))
    ''' <summary>
    ''' Material name to the zero-based indices into m_Polys of the faces read while that material
    ''' was current; GetColors walks it.
    ''' </summary>
    Private m_materialToPolysMap As New Dictionary(Of String, List(Of Integer))
    ''' <summary>
    ''' Group name to the subgroup names that followed it; a subgroup repeated under one group is
    ''' listed again.
    ''' </summary>
    Private m_GroupToSubobjectsMap As New Dictionary(Of String, List(Of String))
    Private m_MaterialToAmbientColor As New Dictionary(Of String, Vector3)
    Private m_MaterialToEmissiveColor As New Dictionary(Of String, Vector3)
    Private m_MaterialToSpecularColor As New Dictionary(Of String, Vector3)
    Private m_MaterialToSpecularComponent As New Dictionary(Of String, Single)
    Private m_MaterialToIllumination As New Dictionary(Of String, Integer)
    Private m_MaterialToTransparency As New Dictionary(Of String, Single)
    ''' <summary>
    ''' Zero-based position list; the face arrays in m_Polys index into it.
    ''' </summary>
    Private m_Locations As New List(Of Vector3)
    Private m_Normals As New List(Of Vector3)
    Private m_Textures As New List(Of Vector2)
    ''' <summary>
    ''' One entry per face. addPoly appends to m_Polys, m_PolyNormals and m_PolyTextures together,
    ''' so one index picks one face's position, normal and texture indices; GetNormals relies on
    ''' that.
    ''' </summary>
    Private m_Polys As New List(Of Integer())
    Private m_PolyNormals As New List(Of Integer())
    Private m_PolyTextures As New List(Of Integer())

    ''' <summary>
    ''' Only the space character splits tokens, so values separated by tabs stay in one token.
    ''' </summary>
    Private m_lineSeparators As Char() = New Char() {" "c}
    Private m_slashSeparators As Char() = New Char() {"/"c}

    Public ReadOnly Property GroupCount() As Integer
        Get
            Return m_GroupToSubobjectsMap.Count
        End Get
    End Property

#End Region

#Region "parser state"
    ''' <summary>
    ''' Running counters. Vertices, normals and textures start at 1 after resetData, matching OBJ's
    ''' one-based numbering. m_currentPoly starts at 0 and equals the index the next face gets in
    ''' m_Polys.
    ''' </summary>
    Private m_currentVertices As Integer
    Private m_currentNormals As Integer
    Private m_currentTextures As Integer
    Private m_currentPoly As Integer
    ''' <summary>
    ''' The Udg flags become True once a subgroup, group or material line has been seen; until then
    ''' vertices and faces are not recorded in the name maps.
    ''' </summary>
    Private m_currentSubGroup As String
    Private m_isCurrentSubGroupUdg As Boolean
    Private m_currentGroup As String
    Private m_isCurrentGroupUdg As Boolean
    Private m_currentMaterial As String
    Private m_isCurrentMaterialUdg As Boolean
    ''' <summary>
    ''' Holds the name taken from the library line and, once the file is found, its resolved full
    ''' path; the found flag tells the loaders whether to read it after the last line.
    ''' </summary>
    Private m_MaterialFile As String
    Private m_MaterialFileFound As Boolean
    ''' <summary>
    ''' Line being parsed by the active loader. It is kept in a field so LoadData can quote it when
    ''' a loader throws.
    ''' </summary>
    Private m_CurrentLine As String
#End Region

#Region "constructors"
    ''' <summary>
    ''' Stores the key and asks LicenseChecker whether it is a trial key. In that case it clears the
    ''' key and shows the nag dialog before returning, and an exception from the dialog leaves the
    ''' constructor.
    ''' </summary>
    Public Sub New(key As String)
        LicenseChecker.LicenseKey = key
        m_TrialActive = LicenseChecker.IsTrial(LicenseChecker.LicenseMode.Standard)
        If m_TrialActive Then
            LicenseChecker.LicenseKey = ""
            showNag()
            m_TrialActive = False
        End If
    End Sub

    ''' <summary>
    ''' Same license steps as the key-only constructor. It also sets FileName, so LoadData can run
    ''' without setting the property.
    ''' </summary>
    Public Sub New(key As String, fileName As String)
        LicenseChecker.LicenseKey = key
        m_TrialActive = LicenseChecker.IsTrial(LicenseChecker.LicenseMode.Standard)
        m_FileName = fileName
        If m_TrialActive Then
            LicenseChecker.LicenseKey = ""
            showNag()
            m_TrialActive = False
        End If
    End Sub

    ''' <summary>
    ''' Same as the key-only constructor, except that the nag dialog is given the parent window
    ''' before it is shown.
    ''' </summary>
    Public Sub New(key As String, parent As System.Windows.Forms.IWin32Window)
        LicenseChecker.LicenseKey = key
        m_TrialActive = LicenseChecker.IsTrial(LicenseChecker.LicenseMode.Standard)
        If m_TrialActive Then
            nagUI.SetParent(parent)
            LicenseChecker.LicenseKey = ""
            showNag()
            m_TrialActive = False
        End If
    End Sub

    Public Sub New(key As String, fileName As String, parent As System.Windows.Forms.IWin32Window)
        LicenseChecker.LicenseKey = key
        m_TrialActive = LicenseChecker.IsTrial(LicenseChecker.LicenseMode.Standard)
        m_FileName = fileName
        If m_TrialActive Then
            nagUI.SetParent(parent)
            LicenseChecker.LicenseKey = ""
            showNag()
            m_TrialActive = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the nag text from StringTable. If that fails, a critical message box shows the error
    ''' description and the exception is thrown again to the constructor.
    ''' </summary>
    Private Sub showNag()
        Try
            nagUI.ShowNag(StringTable.ReadString(6535))
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Throw ex
        End Try
    End Sub
#End Region

#Region "color info"

    ''' <summary>
    ''' Default property, so obj(name) returns the ambient colour. Like the other per-material
    ''' getters, an unknown name returns a zero value instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property MaterialKA(materialName As String) As Vector3
        Get
            If m_MaterialToAmbientColor.ContainsKey(materialName) Then
                Return m_MaterialToAmbientColor(materialName)
            End If
            Return New Vector3()
        End Get
    End Property

    ''' <summary>
    ''' Returns the Kd colour, which loadMaterialFile stores in the emissive map.
    ''' </summary>
    Public ReadOnly Property MaterialKD(materialName As String) As Vector3
        Get
            If m_MaterialToEmissiveColor.ContainsKey(materialName) Then
                Return m_MaterialToEmissiveColor(materialName)
            End If

            Return New Vector3()
        End Get
    End Property

    Public ReadOnly Property MaterialKS(materialName As String) As Vector3
        Get
            If m_MaterialToSpecularColor.ContainsKey(materialName) Then
                Return m_MaterialToSpecularColor(materialName)
            End If

            Return New Vector3()
        End Get
    End Property

    Public ReadOnly Property IlluminationMode(materialName As String) As Integer
        Get
            If m_MaterialToIllumination.ContainsKey(materialName) Then
                Return m_MaterialToIllumination(materialName)
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property SpecularComponent(materialName As String) As Single
        Get
            If m_MaterialToSpecularComponent.ContainsKey(materialName) Then
                Return m_MaterialToSpecularComponent(materialName)
            End If

            Return 0.0F
        End Get
    End Property

    Public ReadOnly Property Transparency(materialName As String) As Single
        Get
            If m_MaterialToTransparency.ContainsKey(materialName) Then
                Return m_MaterialToTransparency(materialName)
            End If

            Return 0.0F
        End Get
    End Property

    Public ReadOnly Property LoadTimeInMS() As Double
        Get
            Return m_LoadTimeInMS
        End Get
    End Property

    ''' <summary>
    ''' Computed lazily and returned as the cached array itself, so changing the returned elements
    ''' changes the cached box.
    ''' </summary>
    Public ReadOnly Property BoundingBox() As Vector3()
        Get
            ' Rebuilds the box when resetData has set the array to Nothing or when the minimum X
            ' still holds the initial Single.MinValue. With no locations the rebuilt box is
            ' {MaxValue, MinValue} per axis. Its minimum X is then no longer MinValue, so the next
            ' call does not rebuild it.
            If m_MaxCoords Is Nothing OrElse m_MaxCoords.Length < 2 OrElse m_MaxCoords(0).X = Single.MinValue Then
                m_generateBoundingBox()
            End If
            Return m_MaxCoords
        End Get
    End Property

#End Region

#Region "specific module information"
    ''' <summary>
    ''' Answers one key only, returning a StringTable string; every other key returns an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property ModuleParam(key As String) As String
        Get
            If key = StringTable.ReadString(66) Then
                Return StringTable.ReadString(6562)
            Else
                Return ""
            End If
        End Get
    End Property

#End Region

#Region "loading"

    ''' <summary>
    ''' Runs the loader chosen by ImportBehavior and reports the outcome through events instead of
    ''' exceptions. Each call raises exactly one of LoadFailed or DataAvailable.
    ''' </summary>
    Public Sub LoadData()
        Dim sw As Stopwatch
        ' When the file is missing, LoadFailed is raised and no loader runs. Data from any earlier
        ' load stays in place and LoadTimeInMS is not changed.
        If m_FileName = "" OrElse My.Computer.FileSystem.FileExists(m_FileName) = False Then
            RaiseEvent LoadFailed(Me, New IO.FileNotFoundException())
        Else
            sw = New Stopwatch()
            sw.Start()
            Try
                ' An ImportBehavior value outside the three members runs no loader, yet
                ' DataAvailable is still raised over the earlier data.
                Select Case m_ImportBehavior
                    Case ImportData.All
                        loadAll()
                    Case ImportData.GeometryAndColor
                        loadGeometryAndColor()
                    Case ImportData.Geometry
                        loadGeometry()
                End Select
            Catch ex As Exception
                sw.Stop()
                m_LoadTimeInMS = sw.Elapsed.TotalMilliseconds
                ' The wrapper keeps the loader's exception as InnerException. m_CurrentLine still
                ' holds the line that was being read when it failed.
                Dim failure As New Exception(StringTable.ReadString(6627) & m_CurrentLine & StringTable.ReadString(1085), ex)
                RaiseEvent LoadFailed(Me, failure)
                ' A failed load raises only LoadFailed.
                Return
            End Try
            sw.Stop()
            m_LoadTimeInMS = sw.Elapsed.TotalMilliseconds
            RaiseEvent DataAvailable(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Loads the file and returns each face as triangles of location vectors. Unlike LoadData it
    ''' raises no events and lets loader exceptions propagate. It returns Nothing when FileName is
    ''' empty or the file is missing.
    ''' </summary>
    Public Function ToVector3() As Vector3()()
        Dim sw As Stopwatch
        Dim faces As List(Of Vector3())
        Dim i As Integer
        If m_FileName = "" OrElse My.Computer.FileSystem.FileExists(m_FileName) = False Then
            Return Nothing
        End If

        sw = New Stopwatch()
        sw.Start()
        Select Case m_ImportBehavior
            Case ImportData.All
                loadAll()
            Case ImportData.GeometryAndColor
                loadGeometryAndColor()
            Case ImportData.Geometry
                loadGeometry()
        End Select
        sw.Stop()
        m_LoadTimeInMS = sw.Elapsed.TotalMilliseconds

        faces = New List(Of Vector3())
        ' Faces with fewer than three corners yield nothing. A quad {a,b,c,d} becomes (a,b,c) and
        ' (a,c,d). A face of n > 4 corners becomes the fan (0,i,i+1) for i = 1 to n-2, so five
        ' corners give three triangles.
        For Each poly As Integer() In m_Polys
            Dim points As New List(Of Vector3)
            If poly.Length = 3 Then
                For i = 0 To 2
                    points.Add(m_Locations(poly(i)))
                Next
                faces.Add(points.ToArray())
            ElseIf poly.Length = 4 Then
                For i = 0 To 2
                    points.Add(m_Locations(poly(i)))
                Next
                faces.Add(points.ToArray())
                faces.Add(New Vector3() {m_Locations(poly(0)), m_Locations(poly(2)), m_Locations(poly(3))})
            ElseIf poly.Length > 4 Then
                For i = 1 To poly.Length - 2
                    faces.Add(New Vector3() {m_Locations(poly(0)), m_Locations(poly(i)), m_Locations(poly(i + 1))})
                Next
            End If
        Next

        Return faces.ToArray()
    End Function

    ''' <summary>
    ''' Copies the loaded lists into the ByRef arrays. An optional output is filled only when the
    ''' caller passes a non-Nothing array in it; that array only signals the request and is replaced
    ''' by a new one.
    ''' </summary>
    Public Sub ToMesh(ByRef locations As Vector3(), ByRef facetIndices As Integer()(), Optional ByRef normals As Vector3() = Nothing, Optional ByRef facetNormals As Integer()() = Nothing, Optional ByRef textures As Vector2() = Nothing, Optional ByRef facetTextures As Integer()() = Nothing)
        ' Loads on first use. When no locations or faces are held, LoadData runs, raising its
        ' events, and the box is rebuilt. If that load fails, the outputs hold whatever the lists
        ' contain afterwards.
        If m_Locations Is Nothing OrElse m_Polys Is Nothing OrElse m_Locations.Count = 0 OrElse m_Polys.Count = 0 Then
            LoadData()
            m_generateBoundingBox()
        End If

        locations = m_Locations.ToArray()
        facetIndices = m_Polys.ToArray()
        If normals IsNot Nothing Then normals = m_Normals.ToArray()
        If facetNormals IsNot Nothing Then facetNormals = m_PolyNormals.ToArray()
        If textures IsNot Nothing Then textures = m_Textures.ToArray()
        If facetTextures IsNot Nothing Then facetTextures = m_PolyTextures.ToArray()
    End Sub

#End Region

#Region "retrieval"

    ''' <summary>
    ''' Fan-triangulates faces of more than three corners, so {4,7,9,2} becomes {4,7,9} and {4,9,2}.
    ''' Faces of three or fewer corners are passed through as the same array objects. Null or empty
    ''' input gives an empty array.
    ''' </summary>
    Public Shared Function SimplifyPolys(ByVal facetIndices As Integer()()) As Integer()()
        'facetIndices can be either zero- or one- based. It doesn't matter.
        Dim f As New List(Of Integer())
        If facetIndices Is Nothing OrElse facetIndices.Length = 0 Then
            Return f.ToArray()
        End If
        Dim iv, fv As Integer
        For iv = 0 To facetIndices.Length - 1
            If facetIndices(iv).Length > 3 Then
                For fv = 1 To facetIndices(iv).Length - 2
                    f.Add(New Integer() {facetIndices(iv)(0), facetIndices(iv)(fv), facetIndices(iv)(fv + 1)})
                Next
            Else
                f.Add(facetIndices(iv))
            End If
        Next

        Return f.ToArray()
    End Function

    ''' <summary>
    ''' Maps each zero-based location index, as stored in m_Polys, to an RGB byte triple taken from
    ''' the Kd colour of the material of a face that uses it. A location shared by faces of
    ''' different materials keeps the colour of whichever material the dictionary enumerates last.
    ''' </summary>
    Public Function GetColors() As Dictionary(Of Integer, Byte())
        Dim m As New Dictionary(Of Integer, Byte())

        Dim k1 As KeyValuePair(Of String, List(Of Integer))
        Dim b() As Byte
        ' MaterialKD returns a Vector3, never Nothing, so HasValue is always True and a material
        ' without a Kd line gives black.
        Dim c As Nullable(Of Vector3)

        For Each k1 In Me.m_materialToPolysMap
            ReDim b(2)
            c = Me.MaterialKD(k1.Key)
            ' A component whose scaled value rounds outside 0-255 makes CInt or CByte throw
            ' OverflowException; 1.01 gives 257.55, which rounds to 258. A NaN component from an
            ' unparsable Kd value throws the same way.
            If c.HasValue Then
                ' Components are scaled to 0-255 and rounded with CInt's banker's rounding. For
                ' example, 0.5 * 255 = 127.5 becomes 128, and 1.0 gives 255.
                b(0) = CByte(CInt(c.Value.X * 255))
                b(1) = CByte(CInt(c.Value.Y * 255))
                b(2) = CByte(CInt(c.Value.Z * 255))

                ' All location indices of one material share the same byte array; the ReDim above
                ' makes a fresh array for each material.
                For Each k As Integer In k1.Value
                    For Each index As Integer In Me.m_Polys(k)
                        If m.ContainsKey(index) = False Then
                            m.Add(index, b)
                        Else
                            m(index) = b
                        End If
                    Next
                Next
            End If
        Next

        Return m

    End Function

    ''' <summary>
    ''' Maps each location vector to the normal given at the same corner of a face that lists it.
    ''' Keys compare by Vector3 equality, so two locations with equal coordinates share one entry.
    ''' </summary>
    Public Function GetNormals() As Dictionary(Of Vector3, Vector3)
        Dim m As New Dictionary(Of Vector3, Vector3)

        Dim index As Integer
        Dim i As Integer
        ' Empty when no faces were loaded. In the two geometry modes every face has an empty
        ' normal array, so the result is also empty.
        If Me.m_PolyNormals Is Nothing OrElse Me.m_PolyNormals.Count = 0 Then
            Return m
        End If

        For Each q As Integer() In Me.m_Polys
            Dim corners As New List(Of Vector3)
            Dim cornerNormals As List(Of Vector3)
            For Each vertIndex As Integer In q
                corners.Add(Me.m_Locations(vertIndex))
            Next

            cornerNormals = New List(Of Vector3)
            ' index walks m_PolyNormals in step with m_Polys; it starts at 0, the default value of
            ' the local.
            For Each normalIndex As Integer In Me.m_PolyNormals(index)
                ' The -1 mark of a missing normal and indices past the end of m_Normals are
                ' dropped. cornerNormals can then be shorter than corners, and the remaining
                ' corners get no entry.
                If normalIndex > -1 AndAlso m_Normals.Count > normalIndex Then cornerNormals.Add(Me.m_Normals(normalIndex))
            Next

            ' The first face to supply a normal for a location wins; later faces never replace it.
            For i = 0 To corners.Count - 1
                If m.ContainsKey(corners(i)) = False AndAlso i < cornerNormals.Count Then m.Add(corners(i), cornerNormals(i))
            Next

            index += 1
        Next

        Return m

    End Function

#End Region

#Region "utility"
    ''' <summary>
    ''' Empties the six geometry lists in place. Arrays handed out earlier by ToMesh were made with
    ''' ToArray and are not affected. Group, material and colour maps are kept.
    ''' </summary>
    Public Sub ClearGeometry()
        m_Locations.Clear()
        m_Polys.Clear()
        m_Normals.Clear()
        m_PolyNormals.Clear()
        m_Textures.Clear()
        m_PolyTextures.Clear()

    End Sub

    ''' <summary>
    ''' Replaces the three name maps with new empty ones; geometry and colours are kept.
    ''' </summary>
    Public Sub ClearGroupInfo()
        m_subgroupToVerticesMap = New Dictionary(Of String, List(Of Integer))()
        m_materialToPolysMap = New Dictionary(Of String, List(Of Integer))()
        m_GroupToSubobjectsMap = New Dictionary(Of String, List(Of String))()
    End Sub

    ''' <summary>
    ''' Replaces all six colour maps with new empty ones.
    ''' </summary>
    Public Sub ClearColorInfo()
        m_MaterialToAmbientColor = New Dictionary(Of String, Vector3)()
        m_MaterialToEmissiveColor = New Dictionary(Of String, Vector3)()
        m_MaterialToSpecularColor = New Dictionary(Of String, Vector3)()
        m_MaterialToSpecularComponent = New Dictionary(Of String, Single)()
        m_MaterialToIllumination = New Dictionary(Of String, Integer)()
        m_MaterialToTransparency = New Dictionary(Of String, Single)()
    End Sub
#End Region

#Region "writer"

    ''' <summary>
    ''' Writes nothing when FileName is empty. Otherwise the whole text is first built in memory and
    ''' then written to a file opened with FileMode.Create, which replaces any existing file.
    ''' </summary>
    Public Sub Write(locations As Vector3(), facetIndices As Integer()(), Optional zeroBased As Boolean = False)
        If m_FileName <> "" Then
            Using ms As IO.MemoryStream = WriteToMemory(locations, facetIndices, zeroBased)
                ' The buffer size equals the text length, so the copy goes out in one buffered
                ' write.
                Using fs As New IO.FileStream(m_FileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, CInt(ms.Length), IO.FileOptions.None)
                    ms.WriteTo(fs)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Turns faces given as lists of vectors into an indexed mesh before writing. Each distinct
    ''' position, by exact Vector3 equality, gets the next index in order of first appearance. Faces
    ''' (p,q,r) and (q,s,r) become {0,1,2} and {1,3,2}. Positions that differ by any amount stay
    ''' separate.
    ''' </summary>
    Public Sub Write(locations As Vector3()())
        If m_FileName <> "" Then
            Dim index, found As Integer
            Dim faces As New List(Of Integer())
            Dim lookup As New Dictionary(Of Vector3, Integer)
            Dim seen As New Dictionary(Of Vector3, Boolean)
            index = 0
            Dim points As List(Of Vector3)
            For Each face As Vector3() In locations
                Dim ids As New List(Of Integer)
                For Each v As Vector3 In face
                    If seen.ContainsKey(v) = False Then seen.Add(v, True)
                    If lookup.TryGetValue(v, found) Then
                        ids.Add(found)
                    Else
                        lookup.Add(v, index)
                        ids.Add(index)
                        index += 1
                    End If
                Next
                faces.Add(ids.ToArray())
            Next

            ' The location list comes from the keys of seen, which holds the same positions that
            ' lookup numbered. The indices are zero-based, hence zeroBased True in the call.
            points = New List(Of Vector3)(seen.Keys)
            Using ms As IO.MemoryStream = WriteToMemory(points.ToArray(), faces.ToArray(), True)
                Using fs As New IO.FileStream(m_FileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, CInt(ms.Length), IO.FileOptions.None)
                    ms.WriteTo(fs)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds OBJ text encoded with m_Encoding. It writes the stored header, a fixed intro and one
    ''' line per location, then a group line, a face intro and one line per face. Numbers use the
    ''' invariant culture, so a decimal point is written whatever the system locale. The stream is
    ''' returned positioned at its end: a caller reading it must seek to 0 first, while the WriteTo
    ''' used by Write copies all of it anyway.
    ''' </summary>
    Public Function WriteToMemory(locations As Vector3(), facetIndices As Integer()(), Optional zeroBased As Boolean = False) As IO.MemoryStream
        Dim ms As New IO.MemoryStream()
        Dim i As Integer
        Dim header As Byte() = m_Encoding.GetBytes(m_HeaderText & StringTable.ReadString(6511))
        ms.Write(header, 0, header.Length)
        Dim intro As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6670))
        ms.Write(intro, 0, intro.Length)
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim groupLine, faceIntro As Byte()

        For Each v As Vector3 In locations
            Dim vertexLine As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6697) & v.X.ToString(culture) & StringTable.ReadString(6702) & v.Y.ToString(culture) & StringTable.ReadString(6702) & v.Z.ToString(culture) & StringTable.ReadString(6511))
            ms.Write(vertexLine, 0, vertexLine.Length)
        Next

        groupLine = m_Encoding.GetBytes(StringTable.ReadString(6705))
        faceIntro = m_Encoding.GetBytes(StringTable.ReadString(6736))
        ms.Write(groupLine, 0, groupLine.Length)
        ms.Write(faceIntro, 0, faceIntro.Length)

        ' With zeroBased, each index is raised by one for OBJ's one-based numbering, so face
        ' {0,1,2} is written as 1, 2 and 3; otherwise indices are written as given. face(0) is
        ' always read, so an empty face array throws IndexOutOfRangeException.
        If zeroBased Then
            For Each face As Integer() In facetIndices
                Dim sb As New System.Text.StringBuilder()
                sb.Append(face(0) + 1)
                Dim faceLine As Byte()
                For i = 1 To face.Length - 1
                    sb.Append(StringTable.ReadString(6702))
                    sb.Append(face(i) + 1)
                Next
                faceLine = m_Encoding.GetBytes(StringTable.ReadString(6753) & sb.ToString() & StringTable.ReadString(6511))
                ms.Write(faceLine, 0, faceLine.Length)
            Next
        Else
            For Each face As Integer() In facetIndices
                Dim sb As New System.Text.StringBuilder()
                sb.Append(face(0))
                Dim faceLine As Byte()
                For i = 1 To face.Length - 1
                    sb.Append(StringTable.ReadString(6702))
                    sb.Append(face(i))
                Next
                faceLine = m_Encoding.GetBytes(StringTable.ReadString(6753) & sb.ToString() & StringTable.ReadString(6511))
                ms.Write(faceLine, 0, faceLine.Length)
            Next
        End If

        ' Only the first two bytes of the encoded terminator string end the text.
        ms.Write(m_Encoding.GetBytes(StringTable.ReadString(6511)), 0, 2)
        Return ms
    End Function

    Public Sub Write(locations As Vector3(), normals As Vector3(), facetIndices As Integer()(), facetNormalIndices As Integer()(), Optional zeroBased As Boolean = False)
        If m_FileName <> "" Then
            Using ms As IO.MemoryStream = WriteToMemory(locations, normals, facetIndices, facetNormalIndices, zeroBased)
                Using fs As New IO.FileStream(m_FileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, CInt(ms.Length), IO.FileOptions.None)
                    ms.WriteTo(fs)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Works like the first WriteToMemory and adds one line per normal after the locations. Each
    ''' corner is written as a position index and a normal index joined by a separator string.
    ''' Returns Nothing when the face and face-normal counts differ. Each face's normal array needs
    ''' at least as many entries as the face, since faceNormals(i) is read for every corner.
    ''' </summary>
    Public Function WriteToMemory(locations As Vector3(), normals As Vector3(), facetIndices As Integer()(), facetNormalIndices As Integer()(), Optional zeroBased As Boolean = False) As IO.MemoryStream
        If facetIndices.Length <> facetNormalIndices.Length Then
            Return Nothing
        End If

        Dim ms As New IO.MemoryStream()
        Dim i As Integer
        Dim header As Byte() = m_Encoding.GetBytes(m_HeaderText & StringTable.ReadString(6511))
        ms.Write(header, 0, header.Length)
        Dim intro As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6670))
        ms.Write(intro, 0, intro.Length)
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim groupLine, faceIntro As Byte()
        Dim faceIndex As Integer

        For Each v As Vector3 In locations
            Dim vertexLine As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6697) & v.X.ToString(culture) & StringTable.ReadString(6702) & v.Y.ToString(culture) & StringTable.ReadString(6702) & v.Z.ToString(culture) & StringTable.ReadString(6511))
            ms.Write(vertexLine, 0, vertexLine.Length)
        Next

        For Each n As Vector3 In normals
            Dim normalLine As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6758) & n.X.ToString(culture) & StringTable.ReadString(6702) & n.Y.ToString(culture) & StringTable.ReadString(6702) & n.Z.ToString(culture) & StringTable.ReadString(6511))
            ms.Write(normalLine, 0, normalLine.Length)
        Next

        groupLine = m_Encoding.GetBytes(StringTable.ReadString(6705))
        faceIntro = m_Encoding.GetBytes(StringTable.ReadString(6736))
        ms.Write(groupLine, 0, groupLine.Length)
        ms.Write(faceIntro, 0, faceIntro.Length)

        ' faceIndex pairs face k with facetNormalIndices(k), because the For Each over
        ' facetIndices gives no index.
        faceIndex = 0
        If zeroBased Then
            For Each face As Integer() In facetIndices
                Dim faceNormals As Integer() = facetNormalIndices(faceIndex)
                Dim sb As New System.Text.StringBuilder()
                sb.Append(face(0) + 1)
                sb.Append(StringTable.ReadString(6765))
                sb.Append(faceNormals(0) + 1)
                Dim faceLine As Byte()
                For i = 1 To face.Length - 1
                    sb.Append(StringTable.ReadString(6702))
                    sb.Append(face(i) + 1)
                    sb.Append(StringTable.ReadString(6765))
                    sb.Append(faceNormals(i) + 1)
                Next
                faceLine = m_Encoding.GetBytes(StringTable.ReadString(6753) & sb.ToString() & StringTable.ReadString(6511))
                ms.Write(faceLine, 0, faceLine.Length)
                faceIndex += 1
            Next
        Else
            For Each face As Integer() In facetIndices
                Dim faceNormals As Integer() = facetNormalIndices(faceIndex)
                Dim sb As New System.Text.StringBuilder()
                sb.Append(face(0))
                sb.Append(StringTable.ReadString(6765))
                sb.Append(faceNormals(0))
                Dim faceLine As Byte()
                For i = 1 To face.Length - 1
                    sb.Append(StringTable.ReadString(6702))
                    sb.Append(face(i))
                    sb.Append(StringTable.ReadString(6765))
                    sb.Append(faceNormals(i))
                Next
                faceLine = m_Encoding.GetBytes(StringTable.ReadString(6753) & sb.ToString() & StringTable.ReadString(6511))
                ms.Write(faceLine, 0, faceLine.Length)
                faceIndex += 1
            Next
        End If

        ms.Write(m_Encoding.GetBytes(StringTable.ReadString(6511)), 0, 2)
        Return ms
    End Function

    Public Sub Write(locations As Vector3(), normals As Vector3(), textures As Vector2(), facetIndices As Integer()(), facetNormalIndices As Integer()(), facetTextureIndices As Integer()(), Optional zeroBased As Boolean = False)
        If m_FileName <> "" Then
            Using ms As IO.MemoryStream = WriteToMemory(locations, normals, textures, facetIndices, facetNormalIndices, facetTextureIndices, zeroBased)
                Using fs As New IO.FileStream(m_FileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, CInt(ms.Length), IO.FileOptions.None)
                    ms.WriteTo(fs)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Adds texture-coordinate lines after the normals and writes each corner as position, texture
    ''' and normal indices in that order, joined by one separator string. Returns Nothing unless all
    ''' three face arrays have the same length. zeroBased raises all three indices by one.
    ''' </summary>
    Public Function WriteToMemory(locations As Vector3(), normals As Vector3(), textures As Vector2(), facetIndices As Integer()(), facetNormalIndices As Integer()(), facetTextureIndices As Integer()(), Optional zeroBased As Boolean = False) As IO.MemoryStream
        If facetIndices.Length <> facetNormalIndices.Length OrElse facetIndices.Length <> facetTextureIndices.Length Then
            Return Nothing
        End If

        Dim ms As New IO.MemoryStream()
        Dim i As Integer
        Dim header As Byte() = m_Encoding.GetBytes(m_HeaderText & StringTable.ReadString(6511))
        ms.Write(header, 0, header.Length)
        Dim intro As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6670))
        ms.Write(intro, 0, intro.Length)
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim groupLine, faceIntro As Byte()
        Dim faceIndex As Integer

        For Each v As Vector3 In locations
            Dim vertexLine As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6697) & v.X.ToString(culture) & StringTable.ReadString(6702) & v.Y.ToString(culture) & StringTable.ReadString(6702) & v.Z.ToString(culture) & StringTable.ReadString(6511))
            ms.Write(vertexLine, 0, vertexLine.Length)
        Next

        For Each n As Vector3 In normals
            Dim normalLine As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6758) & n.X.ToString(culture) & StringTable.ReadString(6702) & n.Y.ToString(culture) & StringTable.ReadString(6702) & n.Z.ToString(culture) & StringTable.ReadString(6511))
            ms.Write(normalLine, 0, normalLine.Length)
        Next

        For Each t As Vector2 In textures
            Dim textureLine As Byte() = m_Encoding.GetBytes(StringTable.ReadString(6770) & t.X.ToString(culture) & StringTable.ReadString(6702) & t.Y.ToString(culture) & StringTable.ReadString(6511))
            ms.Write(textureLine, 0, textureLine.Length)
        Next

        groupLine = m_Encoding.GetBytes(StringTable.ReadString(6705))
        faceIntro = m_Encoding.GetBytes(StringTable.ReadString(6736))
        ms.Write(groupLine, 0, groupLine.Length)
        ms.Write(faceIntro, 0, faceIntro.Length)

        faceIndex = 0
        If zeroBased Then
            For Each face As Integer() In facetIndices
                Dim faceNormals As Integer() = facetNormalIndices(faceIndex)
                ' Texture and normal arrays are read at the same face position and corner, so both
                ' must be at least as long as the face.
                Dim faceTextures As Integer() = facetTextureIndices(faceIndex)
                Dim sb As New System.Text.StringBuilder()
                sb.Append(face(0) + 1)
                sb.Append(StringTable.ReadString(6777))
                sb.Append(faceTextures(0) + 1)
                sb.Append(StringTable.ReadString(6777))
                sb.Append(faceNormals(0) + 1)
                Dim faceLine As Byte()
                For i = 1 To face.Length - 1
                    sb.Append(StringTable.ReadString(6702))
                    sb.Append(face(i) + 1)
                    sb.Append(StringTable.ReadString(6777))
                    sb.Append(faceTextures(i) + 1)
                    sb.Append(StringTable.ReadString(6777))
                    sb.Append(faceNormals(i) + 1)
                Next
                faceLine = m_Encoding.GetBytes(StringTable.ReadString(6753) & sb.ToString() & StringTable.ReadString(6511))
                ms.Write(faceLine, 0, faceLine.Length)
                faceIndex += 1
            Next
        Else
            For Each face As Integer() In facetIndices
                Dim faceNormals As Integer() = facetNormalIndices(faceIndex)
                Dim faceTextures As Integer() = facetTextureIndices(faceIndex)
                Dim sb As New System.Text.StringBuilder()
                sb.Append(face(0))
                sb.Append(StringTable.ReadString(6777))
                sb.Append(faceTextures(0))
                sb.Append(StringTable.ReadString(6777))
                sb.Append(faceNormals(0))
                Dim faceLine As Byte()
                For i = 1 To face.Length - 1
                    sb.Append(StringTable.ReadString(6702))
                    sb.Append(face(i))
                    sb.Append(StringTable.ReadString(6777))
                    sb.Append(faceTextures(i))
                    sb.Append(StringTable.ReadString(6777))
                    sb.Append(faceNormals(i))
                Next
                faceLine = m_Encoding.GetBytes(StringTable.ReadString(6753) & sb.ToString() & StringTable.ReadString(6511))
                ms.Write(faceLine, 0, faceLine.Length)
                faceIndex += 1
            Next
        End If

        ms.Write(m_Encoding.GetBytes(StringTable.ReadString(6511)), 0, 2)
        Return ms
    End Function

#End Region

#Region "local file: header"

    ''' <summary>
    ''' Collects the comment lines at the top of the file into m_HeaderText. Reading stops at the
    ''' first line whose first character does not match the comment marker, or at the end of the
    ''' stream, so comments further down are not collected. The loader then opens the file a second
    ''' time.
    ''' </summary>
    Private Sub loadHeaderComments(ByVal fileName As String)
        m_HeaderText = ""
        Dim s As String
        Using reader As New IO.StreamReader(fileName)
            Dim atEnd As Boolean
            Do
                s = reader.ReadLine()
                If Mid(s, 1, 1) = StringTable.ReadString(6780) Then
                    m_HeaderText += s & StringTable.ReadString(6511)
                Else
                    Exit Do
                End If
                atEnd = reader.EndOfStream
            Loop While atEnd = False

        End Using
    End Sub

#End Region

#Region "loaders"

    ''' <summary>
    ''' Full loader. Each line is classified by its first two characters, six for the material
    ''' library line, after ToUpperInvariant, so keywords match in either case. Lines matching none
    ''' of the prefixes are ignored.
    ''' </summary>
    Private Sub loadAll()
        If m_FileName = "" OrElse My.Computer.FileSystem.FileExists(m_FileName) = False Then Exit Sub

        ' Header comments are read before resetData, which leaves m_HeaderText alone.
        loadHeaderComments(m_FileName)
        resetData()

        Using reader As New IO.StreamReader(m_FileName, True)
            While reader.EndOfStream = False
                ' Stored in the field instead of a local, so LoadData can quote it in its failure
                ' message.
                m_CurrentLine = reader.ReadLine()
                If Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6783) Then
                    addVertex(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6788) Then
                    addVertexNormal(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6793) Then
                    addVertexTexture(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6798) Then
                    addIndexedPoly(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6803) Then
                    addGroup(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6808) Then
                    ' Sets the group name to the text from the third character on and marks it
                    ' active; addGroup then lists the following subgroup lines under it.
                    m_currentGroup = Mid(m_CurrentLine, 3)
                    m_isCurrentGroupUdg = True
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6813) Then
                    useMaterial(m_CurrentLine)
                ElseIf m_CurrentLine.Length > 6 AndAlso Mid(m_CurrentLine.ToUpperInvariant(), 1, 6) = StringTable.ReadString(6818) Then
                    setMaterialLibrary(m_CurrentLine, m_FileName)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6831) Then
                    setSmoothing(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6836) Then
                    setSmoothing(m_CurrentLine)
                End If
            End While
        End Using

        ' The material library is read once, after all lines, from the last library line seen.
        ' When that line's file was not found, no colours are loaded, even if an earlier library
        ' line was found.
        If m_MaterialFileFound Then
            loadMaterialFile(m_MaterialFile)
        End If
    End Sub

    ''' <summary>
    ''' Same dispatch as loadAll without normal and texture lines. Faces go through
    ''' addIndexedPolyGeometry, so only position indices are kept while group and material tracking
    ''' still runs.
    ''' </summary>
    Private Sub loadGeometryAndColor()
        If m_FileName = "" OrElse My.Computer.FileSystem.FileExists(m_FileName) = False Then Exit Sub

        loadHeaderComments(m_FileName)
        resetData()

        Using reader As New IO.StreamReader(m_FileName, True)
            While reader.EndOfStream = False
                m_CurrentLine = reader.ReadLine()
                If Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6783) Then
                    addVertex(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6798) Then
                    addIndexedPolyGeometry(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6803) Then
                    addGroup(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6808) Then
                    m_currentGroup = Mid(m_CurrentLine, 3)
                    m_isCurrentGroupUdg = True
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6813) Then
                    useMaterial(m_CurrentLine)
                ElseIf m_CurrentLine.Length > 6 AndAlso Mid(m_CurrentLine.ToUpperInvariant(), 1, 6) = StringTable.ReadString(6818) Then
                    setMaterialLibrary(m_CurrentLine, m_FileName)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6831) Then
                    setSmoothing(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6836) Then
                    setSmoothing(m_CurrentLine)
                End If
            End While
        End Using

        If m_MaterialFileFound Then
            loadMaterialFile(m_MaterialFile)
        End If
    End Sub

    ''' <summary>
    ''' Reads only location, face and smoothing lines. Group and material lines are skipped, so the
    ''' name maps stay empty after resetData and no material file is read; MtlFileContents keeps its
    ''' earlier value.
    ''' </summary>
    Private Sub loadGeometry()
        If m_FileName = "" OrElse My.Computer.FileSystem.FileExists(m_FileName) = False Then Exit Sub

        loadHeaderComments(m_FileName)
        resetData()

        Using reader As New IO.StreamReader(m_FileName, True)

            While reader.EndOfStream = False
                m_CurrentLine = reader.ReadLine()
                If Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6783) Then
                    addVertex(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6798) Then
                    addIndexedPolyGeometry(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6831) Then
                    setSmoothing(m_CurrentLine)
                ElseIf Mid(m_CurrentLine.ToUpperInvariant(), 1, 2) = StringTable.ReadString(6836) Then
                    setSmoothing(m_CurrentLine)
                End If
            End While

        End Using

    End Sub

    ''' <summary>
    ''' Makes one pass keeping the per-axis minimum and maximum. NaN coordinates from unparsable
    ''' values fail every comparison and never enter the box. For example, locations (1,5,0) and
    ''' (-2,3,4) give min (-2,3,0) and max (1,5,4).
    ''' </summary>
    Private Sub m_generateBoundingBox()
        Dim min As New Vector3(Single.MaxValue)
        Dim max As New Vector3(Single.MinValue)

        For Each location As Vector3 In m_Locations
            If location.X > max.X Then
                max.X = location.X
            End If
            If location.Y > max.Y Then
                max.Y = location.Y
            End If
            If location.Z > max.Z Then
                max.Z = location.Z
            End If
            If location.X < min.X Then
                min.X = location.X
            End If
            If location.Y < min.Y Then
                min.Y = location.Y
            End If
            If location.Z < min.Z Then
                min.Z = location.Z
            End If
        Next

        m_MaxCoords = New Vector3() {New Vector3(min), New Vector3(max)}

    End Sub

    ''' <summary>
    ''' Clears everything one load builds except m_HeaderText, which loadHeaderComments sets, and
    ''' the colour maps and MtlFileContents, which loadMaterialFile fills. Colours from a previous
    ''' file therefore remain, and since addColor* keeps the first value per material name, a
    ''' reloaded library cannot replace them.
    ''' </summary>
    Private Sub resetData()
        m_subgroupToVerticesMap = New Dictionary(Of String, List(Of Integer))()
        m_materialToPolysMap = New Dictionary(Of String, List(Of Integer))()
        m_GroupToSubobjectsMap = New Dictionary(Of String, List(Of String))()
        m_Locations = New List(Of Vector3)()
        m_Normals = New List(Of Vector3)()
        m_Textures = New List(Of Vector2)()
        m_Polys = New List(Of Integer())()
        m_PolyNormals = New List(Of Integer())()
        m_PolyTextures = New List(Of Integer())()
        m_currentVertices = 1
        m_currentPoly = 0
        m_currentNormals = 1
        m_currentTextures = 1
        m_currentSubGroup = ""
        m_isCurrentSubGroupUdg = False
        m_currentGroup = ""
        m_isCurrentGroupUdg = False
        m_currentMaterial = ""
        m_isCurrentMaterialUdg = False
        m_MaterialFile = ""
        m_MaterialFileFound = False
        m_UseSmoothShading = False
        ' The box of earlier data is dropped; BoundingBox builds it again.
        m_MaxCoords = Nothing
    End Sub

#End Region

#Region "add lines"

    ''' <summary>
    ''' Needs the keyword and three values. Shorter lines are skipped without advancing the counter,
    ''' so later face numbers count only accepted vertices. Values after the third are ignored. An
    ''' unparsable value becomes NaN, but the vertex is still added, which keeps later face indices
    ''' aligned.
    ''' </summary>
    Private Sub addVertex(line As String)

        Dim lineData As String() = line.Split(m_lineSeparators, StringSplitOptions.RemoveEmptyEntries)
        If lineData.Length <= 3 Then
            Exit Sub
        End If

        Dim vert As New Vector3()
        If Single.TryParse(lineData(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.X) = False Then
            vert.X = Single.NaN
        End If

        If Single.TryParse(lineData(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Y) = False Then
            vert.Y = Single.NaN
        End If

        If Single.TryParse(lineData(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Z) = False Then
            vert.Z = Single.NaN
        End If

        m_Locations.Add(vert)

        ' Records the vertex's one-based number under the current subgroup once a subgroup line
        ' has been seen.
        If m_isCurrentSubGroupUdg Then
            If m_subgroupToVerticesMap.ContainsKey(m_currentSubGroup) Then
                m_subgroupToVerticesMap(m_currentSubGroup).Add(m_currentVertices)
            Else
                Dim templist As New List(Of Integer)
                templist.Add(m_currentVertices)
                m_subgroupToVerticesMap.Add(m_currentSubGroup, templist)
            End If
        End If
        ' Advanced only for accepted vertices, so it stays one more than m_Locations.Count.
        m_currentVertices += 1

    End Sub

    ''' <summary>
    ''' Same parsing rules as addVertex; normals are not tracked per subgroup.
    ''' </summary>
    Private Sub addVertexNormal(line As String)

        Dim lineData As String() = line.Split(m_lineSeparators, StringSplitOptions.RemoveEmptyEntries)
        If lineData.Length <= 3 Then
            Exit Sub
        End If

        Dim vert As New Vector3()
        If Single.TryParse(lineData(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.X) = False Then
            vert.X = Single.NaN
        End If

        If Single.TryParse(lineData(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Y) = False Then
            vert.Y = Single.NaN
        End If

        If Single.TryParse(lineData(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Z) = False Then
            vert.Z = Single.NaN
        End If

        m_Normals.Add(vert)
        m_currentNormals += 1
    End Sub

    ''' <summary>
    ''' Needs the keyword and two values; any third value is ignored.
    ''' </summary>
    Private Sub addVertexTexture(line As String)

        Dim lineData As String() = line.Split(m_lineSeparators, StringSplitOptions.RemoveEmptyEntries)

        If lineData.Length <= 2 Then
            Exit Sub
        End If

        Dim vert As New Vector2()
        If Single.TryParse(lineData(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.X) = False Then
            vert.X = Single.NaN
        End If

        If Single.TryParse(lineData(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Y) = False Then
            vert.Y = Single.NaN
        End If

        m_Textures.Add(vert)
        m_currentTextures += 1

    End Sub

    ''' <summary>
    ''' Splits each corner token on slashes into position, texture and normal numbers. Each number
    ''' is lowered by one to zero-based, and -1 is stored where a part is absent or unparsable. For
    ''' example, 1//3 splits into "1", "" and "3" and gives position 0, texture -1 and normal 2.
    ''' </summary>
    Private Sub addIndexedPoly(line As String)

        Dim lineData As String() = line.Split(m_lineSeparators, StringSplitOptions.RemoveEmptyEntries)
        Dim polyHere As String()
        Dim corner, val As Integer
        Dim positionIndexes As New List(Of Integer)
        Dim textureIndexes As New List(Of Integer)
        Dim normalIndexes As New List(Of Integer)

        'polys and indexes
        For corner = 1 To lineData.Length - 1

            'process layer into subelements
            polyHere = lineData(corner).Split(m_slashSeparators, StringSplitOptions.None)

            ' For one- and two-part corners an unparsable position is left out instead of stored
            ' as -1, so the position list can be shorter than the texture and normal lists.
            ' Three-part corners always add all three.
            If polyHere.Length = 1 Then

                'Ex: f 1 2 3  {or}  f # # # ...
                If Integer.TryParse(polyHere(0), val) Then
                    positionIndexes.Add(val - 1)
                End If

                'has no sub-information
                textureIndexes.Add(-1)
                normalIndexes.Add(-1)

            ElseIf polyHere.Length = 2 Then

                'Ex: f 1/1 2/2 3/3  {or}  f #/t #/t #/t ...
                If Integer.TryParse(polyHere(0), val) Then
                    positionIndexes.Add(val - 1)
                End If

                If Integer.TryParse(polyHere(1), val) Then
                    textureIndexes.Add(val - 1)
                Else
                    textureIndexes.Add(-1)
                End If

                'has no normal information
                normalIndexes.Add(-1)

            ElseIf polyHere.Length >= 3 Then

                'Ex: f 1/1/1 2/2/2 3/3/3  {or}  f #/t/n #/t/n #/t/n ...
                If Integer.TryParse(polyHere(0), val) Then
                    positionIndexes.Add(val - 1)
                Else
                    positionIndexes.Add(-1)
                End If

                If Integer.TryParse(polyHere(1), val) Then
                    textureIndexes.Add(val - 1)
                Else
                    textureIndexes.Add(-1)
                End If

                If Integer.TryParse(polyHere(2), val) Then
                    normalIndexes.Add(val - 1)
                Else
                    normalIndexes.Add(-1)
                End If

            End If
        Next

        'relative (negative) index resolution
        For corner = 0 To positionIndexes.Count - 1
            If positionIndexes(corner) < -1 Then
                ' A negative OBJ index counts back from the elements read so far. The value was
                ' already lowered by one, so -1 is stored as -2. With 10 locations it resolves to
                ' 10 - 2 + 1 = 9, the last zero-based entry. -1 stays: it marks an index that
                ' is not there.
                positionIndexes(corner) = m_Locations.Count + positionIndexes(corner) + 1
            End If
        Next
        For corner = 0 To textureIndexes.Count - 1
            If textureIndexes(corner) < -1 Then
                textureIndexes(corner) = m_Textures.Count + textureIndexes(corner) + 1
            End If
        Next
        For corner = 0 To normalIndexes.Count - 1
            If normalIndexes(corner) < -1 Then
                normalIndexes(corner) = m_Normals.Count + normalIndexes(corner) + 1
            End If
        Next

        addPoly(positionIndexes.ToArray(), normalIndexes.ToArray(), textureIndexes.ToArray())
    End Sub

    ''' <summary>
    ''' addIndexedPoly for positions only. The face gets empty normal and texture entries, so the
    ''' three face lists stay in step.
    ''' </summary>
    Private Sub addIndexedPolyGeometry(line As String)
        Dim lineData As String() = line.Split(m_lineSeparators, StringSplitOptions.RemoveEmptyEntries)
        Dim positionIndexes As New List(Of Integer)
        Dim val As Integer
        For corner As Integer = 1 To lineData.Length - 1
            ' Only the text before the first slash is read, and a corner whose position does not
            ' parse is left out. With 10 locations, f -1 gives -2 after lowering, which resolves
            ' to 10 - 2 + 1 = 9.
            If Integer.TryParse(lineData(corner).Split(m_slashSeparators)(0), val) Then
                ' Negative indices count back from the locations read so far, as in addIndexedPoly.
                val -= 1
                If val < 0 Then val = m_Locations.Count + val + 1
                positionIndexes.Add(val)
            End If
        Next
        addPoly(positionIndexes.ToArray(), New Integer() {}, New Integer() {})
    End Sub

    ''' <summary>
    ''' Appends one face to the three parallel face lists. Once a material line has been seen, it
    ''' also records the face's zero-based index under the current material.
    ''' </summary>
    Private Sub addPoly(positions As Integer(), normals As Integer(), textures As Integer())
        m_Polys.Add(positions)
        m_PolyNormals.Add(normals)
        m_PolyTextures.Add(textures)

        'track polygon per material
        If m_isCurrentMaterialUdg Then
            If m_materialToPolysMap.ContainsKey(m_currentMaterial) Then
                m_materialToPolysMap(m_currentMaterial).Add(m_currentPoly)
            Else
                Dim templist As New List(Of Integer)
                templist.Add(m_currentPoly)
                m_materialToPolysMap.Add(m_currentMaterial, templist)
            End If
        End If
        m_currentPoly += 1

    End Sub

    ''' <summary>
    ''' Makes the material named from the eighth character on current; each following face is
    ''' recorded under it.
    ''' </summary>
    Private Sub useMaterial(line As String)
        m_currentMaterial = Mid(line, 8)
        m_isCurrentMaterialUdg = True
    End Sub

    ''' <summary>
    ''' Reads the material library into MtlFileContents and its colours into the material maps:
    ''' Ka ambient, Kd emissive (read back by MaterialKD) and Ks specular, each under the name of
    ''' the newmtl line before it.
    ''' </summary>
    Private Sub loadMaterialFile(ByVal path As String)
        ' Reads the whole library into MtlFileContents, replacing the previous contents.
        m_MtlFileContents = My.Computer.FileSystem.ReadAllText(path)
        Dim material As String = ""
        ' Splitting on both CR and LF with empty entries removed handles CRLF, LF and CR endings
        ' alike and drops blank lines.
        For Each line As String In m_MtlFileContents.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            line = line.Trim()
            ' Keywords match in any case, and other keywords are ignored. Colour lines before the
            ' first newmtl line are stored under the empty name.
            Select Case line.Split(m_lineSeparators)(0).ToUpperInvariant()
                Case "NEWMTL"
                    material = Mid(line, 8)
                Case "KA"
                    addColorAmbient(line, material)
                Case "KD"
                    addColorEmissive(line, material)
                Case "KS"
                    addColorSpecular(line, material)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The subgroup name is the text from the third character on. When a group has been set, the
    ''' name is also appended to that group's list.
    ''' </summary>
    Private Sub addGroup(line As String)
        m_currentSubGroup = Mid(line, 3)
        m_isCurrentSubGroupUdg = True

        If m_isCurrentGroupUdg Then
            If m_GroupToSubobjectsMap.ContainsKey(m_currentGroup) Then
                m_GroupToSubobjectsMap(m_currentGroup).Add(m_currentSubGroup)
            Else
                Dim templist As New List(Of String)
                templist.Add(m_currentSubGroup)
                m_GroupToSubobjectsMap.Add(m_currentGroup, templist)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the library name from the eighth character on and resolves it against the folder of
    ''' the OBJ file. m_MaterialFile gets the full path only when the file exists inside that
    ''' folder; otherwise the found flag is cleared.
    ''' </summary>
    Private Sub setMaterialLibrary(line As String, ByVal fileName As String)
        m_MaterialFile = Mid(line, 8)
        Dim info As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fileName)
        Dim folder As String = info.DirectoryName

        If m_MaterialFile <> "" Then
            Dim localPath As String = resolveMaterialPath(folder, m_MaterialFile)
            If localPath IsNot Nothing AndAlso My.Computer.FileSystem.FileExists(localPath) Then
                m_MaterialFileFound = True
                m_MaterialFile = localPath
            Else
                m_MaterialFileFound = False
            End If
        Else
            m_MaterialFileFound = False
        End If
    End Sub

    ''' <summary>
    ''' Returns the full path of name under folder, or Nothing when the path lies outside folder or
    ''' resolving it throws. A rooted name replaces root in Path.Combine and passes only if it lies
    ''' under the folder.
    ''' </summary>
    Private Function resolveMaterialPath(ByVal folder As String, ByVal name As String) As String
        Try
            ' The trailing separator stops a sibling folder from passing the prefix test. With
            ' folder C:\m, the name ..\mx\a.mtl resolves to C:\mx\a.mtl, which does not start with
            ' C:\m\; a climbing name such as ..\a.mtl is rejected the same way.
            Dim root As String = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Dim full As String = IO.Path.GetFullPath(IO.Path.Combine(root, name))
            If full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                Return full
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A line longer than two characters has one string replaced by another and is then compared by
    ''' its first four characters, uppercased, against one string that turns smooth shading on and
    ''' one that turns it off. A line of exactly two characters turns it on when it matches a third
    ''' string. Any other line leaves the setting unchanged.
    ''' </summary>
    Private Sub setSmoothing(ByVal line As String)
        If line.Length > 2 Then
            line = line.Replace(StringTable.ReadString(5201), StringTable.ReadString(6702))
            If Mid(line.ToUpperInvariant(), 1, 4) = StringTable.ReadString(6985) Then
                m_UseSmoothShading = True
            ElseIf Mid(line.ToUpperInvariant(), 1, 4) = StringTable.ReadString(6994) Then
                m_UseSmoothShading = False
            End If
        ElseIf line.Length > 1 AndAlso Mid(line.ToUpperInvariant(), 1, 2) = StringTable.ReadString(7003) Then
            m_UseSmoothShading = True
        End If
    End Sub

    ''' <summary>
    ''' Stores the first ambient colour seen for a material. Later Ka lines for the same name, and
    ''' lines with fewer than three values, are skipped; unparsable values become NaN.
    ''' </summary>
    Private Sub addColorAmbient(color As String, ByVal key As String)
        Dim lineData As String() = color.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If lineData.Length <= 3 OrElse m_MaterialToAmbientColor.ContainsKey(key) Then
            Exit Sub
        End If

        Dim vert As New Vector3()
        If Single.TryParse(lineData(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.X) = False Then
            vert.X = Single.NaN
        End If

        If Single.TryParse(lineData(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Y) = False Then
            vert.Y = Single.NaN
        End If

        If Single.TryParse(lineData(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Z) = False Then
            vert.Z = Single.NaN
        End If

        m_MaterialToAmbientColor.Add(key, vert)

    End Sub

    ''' <summary>
    ''' Same rules as addColorAmbient, for the Kd colour that MaterialKD and GetColors read.
    ''' </summary>
    Private Sub addColorEmissive(color As String, ByVal key As String)
        Dim lineData As String() = color.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If lineData.Length <= 3 OrElse m_MaterialToEmissiveColor.ContainsKey(key) Then
            Exit Sub
        End If

        Dim vert As New Vector3()
        If Single.TryParse(lineData(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.X) = False Then
            vert.X = Single.NaN
        End If

        If Single.TryParse(lineData(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Y) = False Then
            vert.Y = Single.NaN
        End If

        If Single.TryParse(lineData(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Z) = False Then
            vert.Z = Single.NaN
        End If

        m_MaterialToEmissiveColor.Add(key, vert)

    End Sub

    ''' <summary>
    ''' Same rules as addColorAmbient, for the Ks colour that MaterialKS reads.
    ''' </summary>
    Private Sub addColorSpecular(color As String, ByVal key As String)
        Dim lineData As String() = color.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If lineData.Length <= 3 OrElse m_MaterialToSpecularColor.ContainsKey(key) Then
            Exit Sub
        End If

        Dim vert As New Vector3()
        If Single.TryParse(lineData(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.X) = False Then
            vert.X = Single.NaN
        End If

        If Single.TryParse(lineData(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Y) = False Then
            vert.Y = Single.NaN
        End If

        If Single.TryParse(lineData(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vert.Z) = False Then
            vert.Z = Single.NaN
        End If

        m_MaterialToSpecularColor.Add(key, vert)

    End Sub

#End Region
End Class
End Namespace
