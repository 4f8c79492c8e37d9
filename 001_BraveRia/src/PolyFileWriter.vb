' Reads a model file in a fixed sequence of steps, exposes the loaded positions, display indexes
' and property dictionaries, and writes bodies back to disk. Each constructor first checks a
' license key and, if the check fails, shows a nag dialog. LoadFile runs its reader steps in a set
' order and times them. The accessors read the shared fields _positions, _bodyData and
' _bodyProperties. WriteToFile builds the whole output in memory before it touches the target
' file.
#If Not LINUX Then
Imports System.Windows.Forms
#End If
Imports System.IO
Imports System.Globalization
Imports System.Text

Imports Ogtk3D
Imports OpenTK
Imports Support

Namespace BraveRia
    <System.CLSCompliant(True)>
    Partial Public Class PolyFileWriter
        Public Event DataAvailable As DataAvailableEventHandler
        Public Event LoadFailed As LoadFailedEventHandler
        ''' <summary>
        ''' Code page 1252 encoding; field initializers run in declaration order, so this must stay
        ''' above _keyBytes, which uses it.
        ''' </summary>
        Private _textEncoding As Encoding = Encoding.GetEncoding(1252)
        Private _cultureInfo As CultureInfo = CultureInfo.InvariantCulture
        Private Const DefaultIndex As Integer = 0
        Private Const FormatVersion As String = "3.0"
        Private Const MaxBodyCount As Integer = 1000000
        Private Const ViewerVersionTag As String = "ibf viewer version3.0a, internal"
        Private Const ContainerPassword As String = "YOUR_PASSWORD"
        Private _isLicensed As Boolean = False
        Private _filePath As String = ""
        Private _importBehavior As ImportData = ImportData.All
        Private _loadTimeMs As Double = 0.0R
        Private _positions As List(Of Vector3) = New List(Of Vector3)
        Private _overrideColors As Dictionary(Of Integer, Color) = New Dictionary(Of Integer, Color)
        Private _bodyData As List(Of IBFData) = New List(Of IBFData)
        Private _metadata As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Private _positionProperties As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ''' <summary>
        ''' Starts as an empty array, so the indexer returns an empty dictionary for every index
        ''' until the array is replaced.
        ''' </summary>
        Private _bodyProperties As Dictionary(Of String, String)() = New Dictionary(Of String, String)() {}
        Private _dataOffset As Long
        Private _cachedText As String
        ''' <summary>
        ''' Depends on _textEncoding already being set, which holds only while this field is
        ''' declared after it.
        ''' </summary>
        Private _keyBytes As Byte() = _textEncoding.GetBytes(StringTable.ReadString(6511))
        Private _cachedStream As MemoryStream
        Private _cachedSource As String
        Private _cachedEndSegment As Boolean
        Private _filterCoefficients As Integer() = CreateFilterCoefficients()

        ''' <summary>
        ''' The array length comes from ReadInt32(5160), and ReadArray fills it from 5164; VB array
        ''' bounds are upper indexes, so a count of 4 gives indexes 0 to 3.
        ''' </summary>
        Private Shared Function CreateFilterCoefficients() As Integer()
            Dim values As Integer() = New Integer(IntLiterals.ReadInt32(5160) - 1) {}
            IntLiterals.ReadArray(values, 5164)
            Return values
        End Function

        ''' <summary>
        ''' Sets the shared LicenseChecker key and validates it in runtime mode. On failure the key
        ''' is cleared and the nag is shown, and _isLicensed is then set to True, so a failed check
        ''' ends with the nag rather than a refusal.
        ''' </summary>
        Public Sub New(ByVal key As String)
            LicenseChecker.LicenseKey = key
            Me._isLicensed = LicenseChecker.Validate(LicenseChecker.LicenseMode.Runtime)
            If Me._isLicensed = False Then
                LicenseChecker.LicenseKey = ""
                Me.ShowNagScreen()
                Me._isLicensed = True
            End If
        End Sub

        ''' <summary>
        ''' Same as the key-only constructor, but also stores fileName as the fallback path for
        ''' LoadFile.
        ''' </summary>
        Public Sub New(ByVal key As String, ByVal fileName As String)
            LicenseChecker.LicenseKey = key
            Me._isLicensed = LicenseChecker.Validate(LicenseChecker.LicenseMode.Runtime)
            Me._filePath = fileName
            If Me._isLicensed = False Then
                LicenseChecker.LicenseKey = ""
                Me.ShowNagScreen()
                Me._isLicensed = True
            End If
        End Sub

#If Not LINUX Then
        ''' <summary>
        ''' Only compiled when LINUX is not defined; the nag dialog is parented to the given window
        ''' before it is shown.
        ''' </summary>
        Public Sub New(ByVal key As String, ByVal parent As IWin32Window)
            LicenseChecker.LicenseKey = key
            Me._isLicensed = LicenseChecker.Validate(LicenseChecker.LicenseMode.Runtime)
            If Me._isLicensed = False Then
                nagUI.SetParent(parent)
                LicenseChecker.LicenseKey = ""
                Me.ShowNagScreen()
                Me._isLicensed = True
            End If
        End Sub

        ''' <summary>
        ''' Combines the fallback file path with a parent window for the nag dialog.
        ''' </summary>
        Public Sub New(ByVal key As String, ByVal fileName As String, ByVal parent As IWin32Window)
            LicenseChecker.LicenseKey = key
            Me._isLicensed = LicenseChecker.Validate(LicenseChecker.LicenseMode.Runtime)
            Me._filePath = fileName
            If Me._isLicensed = False Then
                nagUI.SetParent(parent)
                LicenseChecker.LicenseKey = ""
                Me.ShowNagScreen()
                Me._isLicensed = True
            End If
        End Sub
#End If

        ''' <summary>
        ''' If showing the nag throws, the error text is shown in a message box and the exception is
        ''' rethrown, so the calling constructor fails too.
        ''' </summary>
        Private Sub ShowNagScreen()
            Try
                nagUI.ShowNag(StringTable.ReadString(1))
            Catch ex As Exception
                MsgBox(Err.Description)
                Throw
            End Try
        End Sub

        Public Property ImportBehavior As ImportData
            Get
                Return Me._importBehavior
            End Get
            Set(ByVal value As ImportData)
                Me._importBehavior = value
            End Set
        End Property

        Public Property FileName As String
            Get
                Return Me._filePath
            End Get
            Set(ByVal value As String)
                Me._filePath = value
            End Set
        End Property

        Public ReadOnly Property LoadTimeInMS As Double
            Get
                Return Me._loadTimeMs
            End Get
        End Property

        ''' <summary>
        ''' Default indexer. A negative index, or one at or past the array length, returns a fresh
        ''' dictionary each time, so entries added to it are lost. With 3 bodies, index 3 gives an
        ''' empty one.
        ''' </summary>
        Default Public ReadOnly Property BodyProperties(ByVal bodyIndex As Integer) As Dictionary(Of String, String)
            Get
                If bodyIndex >= 0 AndAlso bodyIndex < Me._bodyProperties.Length Then
                    Return Me._bodyProperties(bodyIndex)
                Else
                    Return New Dictionary(Of String, String)
                End If
            End Get
        End Property

        Public ReadOnly Property GlobalProperties As Dictionary(Of String, String)
            Get
                Return Me._metadata
            End Get
        End Property

        Public ReadOnly Property PositionProperties As Dictionary(Of String, String)
            Get
                Return Me._positionProperties
            End Get
        End Property

        ''' <summary>
        ''' Returns a value only when key exactly equals one table string; every other key,
        ''' including Nothing, gives an empty string.
        ''' </summary>
        Public ReadOnly Property ModuleParam(ByVal key As String) As String
            Get
                If key = StringTable.ReadString(66) Then
                    Return StringTable.ReadString(87)
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Sub LoadFile(ByVal fileName As String)
            ' A null or empty argument falls back to the FileName property; if that is empty as
            ' well, FileNotFoundException is thrown before any step runs.
            If fileName Is Nothing OrElse fileName = "" Then
                If Me._filePath <> "" Then
                    fileName = Me._filePath
                Else
                    Throw New FileNotFoundException
                End If
            End If

            Dim sw As Stopwatch = New Stopwatch
            sw.Start()
            Me.LoadMetadata(fileName)
            Me.ReadHeader(fileName)
            Me.ReadPositionProperties(fileName)
            Me.ReadBodyProperties(fileName)
            ' Reset between the property reads and ReadVertices, so the remaining steps start with
            ' no cached stream or source.
            Me._cachedStream = Nothing
            Me._cachedSource = ""
            Me.ReadVertices(fileName)
            Me.ReadPalette(fileName)
            Me.ReadBodies(fileName)
            sw.Stop()
            ' Covers all seven steps. If any step throws, this line is skipped and the previous
            ' load time is kept.
            Me._loadTimeMs = sw.Elapsed.TotalMilliseconds
        End Sub

        ''' <summary>
        ''' The caller's variable is replaced only when positions exist; otherwise it is left as
        ''' passed, possibly Nothing. Keys are list positions, so three positions give keys 0, 1 and
        ''' 2.
        ''' </summary>
        Public Sub GetLocations(ByRef locationDictionary As Dictionary(Of Integer, Vector3))
            If Not Me._positions Is Nothing AndAlso Me._positions.Count > 0 Then
                locationDictionary = New Dictionary(Of Integer, Vector3)
                For i As Integer = 0 To Me._positions.Count - 1
                    locationDictionary.Add(i, Me._positions(i))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Same rule as the Vector3 overload, but each position is wrapped in a Vertex and colors
        ''' are applied from the body data and body properties afterwards.
        ''' </summary>
        Public Sub GetLocations(ByRef locationDictionary As Dictionary(Of Integer, Vertex))
            If Me._positions Is Nothing OrElse Me._positions.Count < 1 Then
            Else
                locationDictionary = New Dictionary(Of Integer, Vertex)
                For i As Integer = 0 To Me._positions.Count - 1
                    Dim v As Vertex = New Vertex(Me._positions.Item(i))
                    locationDictionary.Add(i, v)
                Next
                Me.ApplyColors(locationDictionary, Me._bodyData, Me._bodyProperties)
            End If
        End Sub

        ''' <summary>
        ''' Hands back a new list copied from the positions, so later changes by the caller do not
        ''' alter the internal list.
        ''' </summary>
        Public Sub GetLocations(ByRef locationList As List(Of Vector3))
            If Not Me._positions Is Nothing AndAlso Me._positions.Count > 0 Then
                locationList = New List(Of Vector3)(Me._positions)
            End If
        End Sub

        ''' <summary>
        ''' All three lists are always replaced, even when there are no bodies. Each body then
        ''' appends to the same lists in body order, resolving against the shared positions.
        ''' </summary>
        Public Sub GetIndexes(ByRef facetIndexes As List(Of Integer()), ByRef edgeIndexes As List(Of Integer()), ByRef pointIndexes As List(Of Integer))
            facetIndexes = New List(Of Integer())
            edgeIndexes = New List(Of Integer())
            pointIndexes = New List(Of Integer)

            For i As Integer = 0 To Me._bodyData.Count - 1
                Me._bodyData(i).ToDisplayData(Me._positions, facetIndexes, edgeIndexes, pointIndexes)
            Next
        End Sub

        ''' <summary>
        ''' The output is built fully in memory first, so a failure while building it happens before
        ''' any existing file is deleted.
        ''' </summary>
        Public Sub WriteToFile(ByVal bodies As List(Of Vector3()()), _
                               ByVal params As Dictionary(Of String, String), _
                               ByVal fileName As String, _
                               Optional ByVal vertexIndexColor As Dictionary(Of Integer, Color) = Nothing)
            Using ms As MemoryStream = Me.WriteToMemory(bodies, params, vertexIndexColor)
                If My.Computer.FileSystem.FileExists(fileName) Then
                    ' Needed because FileMode.CreateNew fails if the file exists. The delete is
                    ' permanent rather than to the recycle bin, and a cancel throws.
                    My.Computer.FileSystem.DeleteFile(fileName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.ThrowException)
                End If
                ' The buffer is sized to the whole output, and WriteThrough asks the OS to write
                ' straight to disk rather than holding the data in its cache.
                Using fs As FileStream = New FileStream(fileName, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None, CInt(ms.Length), FileOptions.WriteThrough)
                    ms.WriteTo(fs)
                End Using
            End Using
        End Sub
    End Class
End Namespace
