' Serializes the bodies and parameters to memory, then replaces the file at the stored path with
' those bytes.
Imports OpenTK
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Namespace BraveRia
Partial Public Class PolyFileWriter
    ''' <summary>
    ''' Writes the IBF to file.
    ''' </summary>
    ''' <param name="bodies">Bodies.</param>
    ''' <param name="params">Parameters.</param>
    ''' <param name="vertexIndexColor">Optional vertex index color specification.</param>
    Public Sub WriteToFile(bodies As List(Of Vector3()()),
                           params As Dictionary(Of String, String),
                           Optional vertexIndexColor As Dictionary(Of Integer, Color) = Nothing)
        ' Building the output first means a serialization failure leaves any existing file
        ' untouched.
        Using m As MemoryStream = Me.WriteToMemory(bodies, params, vertexIndexColor)
            If My.Computer.FileSystem.FileExists(_filePath) Then
                ' Deletion must come before the open, since CreateNew throws if the file still
                ' exists.
                My.Computer.FileSystem.DeleteFile(_filePath, UIOption.OnlyErrorDialogs, RecycleOption.DeletePermanently, UICancelOption.DoNothing)
            End If
            Using s As New FileStream(_filePath, FileMode.CreateNew, FileAccess.Write, FileShare.None, CInt(m.Length), FileOptions.WriteThrough)
                ' WriteTo copies the whole buffer regardless of the stream's current position.
                m.WriteTo(s)
            End Using
        End Using
    End Sub

End Class
End Namespace
