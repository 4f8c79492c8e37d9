Imports System.IO

Namespace BraveRia
Partial Public Class PolyFileWriter
    Private Function ReadBinStream(ByVal path As String) As FileStream
        Return New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
    End Function

    Private Function LoadFileAsStream(ByVal path As String) As Stream
        Return ReadBinStream(path)
    End Function

#Region "Stand-ins for the hidden IBF header format"
    ' The IBF header's markers and keys are hidden text that is not in the repository, so reading
    ' an IBF file cannot work here: these plain stand-ins throw NotSupportedException saying so.

    Private Shared ReadOnly Property MyBRFSTandardSegment As String
        Get
            Throw HiddenFormat()
        End Get
    End Property

    Private Shared ReadOnly Property BRFEndSegment As String
        Get
            Throw HiddenFormat()
        End Get
    End Property

    Private Sub ReadHeader(ByVal fileName As String)
        Throw HiddenFormat()
    End Sub

    Private Sub ReadPositionProperties(ByVal fileName As String)
        Throw HiddenFormat()
    End Sub

    Private Sub ReadBodyProperties(ByVal fileName As String)
        Throw HiddenFormat()
    End Sub

    Private Sub ReadBodies(ByVal fileName As String)
        Throw HiddenFormat()
    End Sub

    Private Shared Function HiddenFormat() As NotSupportedException
        Return New NotSupportedException("The IBF header format is hidden text that is not available; IBF files can't be read.")
    End Function
#End Region
End Class
End Namespace
