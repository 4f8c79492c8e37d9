' Exposes the loader's settings and results over the private fields. Setters store values without
' checks, and they are read when the next load runs; FileName also names the writers' target.
' HeaderSection, HeaderInfoMatches and LoadTimeInMS hold what the last binary load set.
Imports OpenTK

Namespace BraveRia
Partial Public Class STL
    ''' <summary>
    ''' Filename to laod STL
    ''' </summary>
    Public Property FileName() As String
        Set(ByVal value As String)
            _fileName = value
        End Set
        Get
            Return _fileName
        End Get
    End Property
    Public Property ImportBehavior() As LoadBehavior
        Set(ByVal value As LoadBehavior)
            _importBehavior = value
        End Set
        Get
            Return _importBehavior
        End Get
    End Property
    Public Property BinaryImport() As BinaryLength
        Set(ByVal value As BinaryLength)
            _binaryImport = value
        End Set
        Get
            Return _binaryImport
        End Get
    End Property

    Public Property LoadDataInfo() As DataInfo
        Set(ByVal value As DataInfo)
            _loadDataInfo = value
        End Set
        Get
            Return _loadDataInfo
        End Get
    End Property
    Public ReadOnly Property IsBinary() As Boolean
        Get
            ' Not cached: each read runs DetectBinary, reopening the current FileName, so the
            ' answer follows the file on disk.
            Return DetectBinary()
        End Get
    End Property
    Public ReadOnly Property LoadTimeInMS() As Double
        Get
            Return _loadTime
        End Get
    End Property
    Public ReadOnly Property HeaderSection() As String
        Get
            Return _headerSection
        End Get
    End Property
    Public ReadOnly Property HeaderInfoMatches() As Boolean
        Get
            Return _headerInfoMatches
        End Get
    End Property
    ''' <summary>
    ''' Starts empty (minimum above maximum) and is only widened by loads with CalcBoundingBox,
    ''' never reset.
    ''' </summary>
    Public ReadOnly Property BoundingBoxMin() As Vector3
        Get
            Return _boundingBoxMin
        End Get
    End Property
    Public ReadOnly Property BoundingBoxMax() As Vector3
        Get
            Return _boundingBoxMax
        End Get
    End Property
    Public ReadOnly Property BoundingBox() As Vector3()
        Get
            ' A new two-entry array, minimum then maximum, on each read; Vector3 is a structure,
            ' so editing the array leaves the fields unchanged.
            Dim v(1) As Vector3
            v(0) = _boundingBoxMin
            v(1) = _boundingBoxMax
            Return v
        End Get
    End Property
    Default Public ReadOnly Property ModuleParam(ByVal key As String) As String
        Get
            ' Only the key ModuleKey yields a value; any other key, Nothing included, yields an
            ' empty string.
            If key = "ModuleKey" Then
                Return "ModuleValue"
            Else

                Return ""
            End If
        End Get
    End Property
End Class
End Namespace
