Imports System.Text
Imports OpenTK

Namespace BraveRia
Partial Public Class STL

    ''' <summary>
    ''' Code page 1252 is single-byte, so each header character becomes one byte and 80 characters
    ''' stay 80 bytes.
    ''' </summary>
    Private AsciiEncoding As Encoding = Encoding.GetEncoding(1252)
    Private IsValid As Boolean = False
    Private _fileName As String = ""

    Private _importBehavior As LoadBehavior = LoadBehavior.CalculateNormal

    Private _binaryImport As BinaryLength = BinaryLength.HeaderBased

    ''' <summary>
    ''' Last STL loading time in ms
    ''' </summary>
    Private _loadTime As Double = 0
    ''' <summary>
    ''' Written as the binary header. After a binary load it holds all 80 header bytes as
    ''' characters, NULs included.
    ''' </summary>
    Private _headerSection As String = ""
    ''' <summary>
    ''' for internal purpose set to true if file length or header fits to the info on header and real length in header answer to header binary length
    ''' </summary>
    Private _headerInfoMatches As Boolean = False

    ''' <summary>
    ''' The default None means loads leave the bounding box untouched.
    ''' </summary>
    Private _loadDataInfo As DataInfo = DataInfo.None

    ''' <summary>
    ''' Minimalbox will be filled by load with ListModeBoundingBox; it starts above any value
    ''' </summary>
    Private _boundingBoxMin As Vector3 = New Vector3(Single.MaxValue)

    ''' <summary>
    ''' Maximalbox will be filled by load with ListModeBoundingBox; it starts below any value
    ''' </summary>
    Private _boundingBoxMax As Vector3 = New Vector3(Single.MinValue)

End Class
End Namespace
