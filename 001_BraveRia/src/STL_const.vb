Namespace BraveRia
Partial Public Class STL
    Private Const _BUFFERED As Boolean = True
    Private Const _FLOATMODE As Boolean = True
    ''' <summary>
    ''' default header text
    ''' </summary>
    Private Const _DEFAULTHEADER As String = "stl viewer version3.0a, internal"
    Private Const _LICENSECODE As String = "LICENSE_CODE_PLACEHOLDER"
    ''' <summary>
    ''' The negative format has one fraction digit fewer, so signed and unsigned values print with
    ''' the same width.
    ''' </summary>
    Private Const _FORMATPOSITIVE As String = "0.0000000e+000"
    Private Const _FORMATNEGATIVE As String = "0.000000e+000"
    ''' <summary>
    ''' STL
    ''' </summary>
    Public Enum DataInfo

        ''' <summary>
        ''' The bounding box is not computed, and BoundingBoxMin and BoundingBoxMax keep their
        ''' previous values.
        ''' </summary>
        None
        ''' <summary>
        ''' the list .Boundig box will be filled after load
        ''' </summary>
        CalcBoundingBox
    End Enum
    ''' <summary>
    ''' STL enum
    ''' </summary>
    Public Enum LoadBehavior

        ''' <summary>
        ''' Binary loaders return four entries per facet: three vertices, then the computed normal
        ''' at index 3.
        ''' </summary>
        CalculateNormal
        ''' <summary>
        ''' Same layout, with the normal read from the file and not renormalized.
        ''' </summary>
        ImportNormal
        ''' <summary>
        ''' no normal calculation and no normal import from file
        ''' </summary>
        None
    End Enum
    ''' <summary>
    ''' detetect binary file length mode
    ''' </summary>
    Public Enum BinaryLength
        ''' <summary>
        ''' extract binary length by Header
        ''' </summary>
        HeaderBased
        ''' <summary>
        ''' length of binary file
        ''' </summary>
        FileLength
    End Enum
End Class
End Namespace
