' Both WriteToFile overloads build the whole output in memory through WriteToMemory and only then
' replace the target file; one takes the path as an argument and the other uses the _filePath
' field.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.CompilerServices
Imports OpenTK
Imports OpenTK.Graphics

Namespace BraveRia
Partial Public Class PolyFileWriter

    Public Sub WriteToFile(locations As List(Of Vector3), bodies As List(Of IBFData), params As Dictionary(Of String, String), fileName As String, Optional vertexIndexColor As Dictionary(Of Integer, Color) = Nothing)
        ' Nothing touches the disk until WriteToMemory returns, so an exception while building the
        ' output leaves any existing file in place.
        Using ms = WriteToMemory(locations, bodies, params, vertexIndexColor)
            ' An existing file is deleted permanently, not sent to the recycle bin.
            If My.Computer.FileSystem.FileExists(fileName) Then My.Computer.FileSystem.DeleteFile(fileName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.ThrowException)
            ' WriteThrough makes the operating system write through its cache, and FileShare.None
            ' keeps other handles out while writing.
            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None, CInt(ms.Length), FileOptions.WriteThrough)
                ' WriteTo copies the whole buffer regardless of the stream's current Position.
                ms.WriteTo(fs)
            End Using
        End Using
    End Sub

    Public Sub WriteToFile(locations As List(Of Vector3), bodies As List(Of IBFData), params As Dictionary(Of String, String), Optional vertexIndexColor As Dictionary(Of Integer, Color) = Nothing)
        Using ms = WriteToMemory(locations, bodies, params, vertexIndexColor)
            ' These are the same steps as the other overload, with the target taken from
            ' _filePath.
            If My.Computer.FileSystem.FileExists(_filePath) Then My.Computer.FileSystem.DeleteFile(_filePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.ThrowException)
            Using fs As New FileStream(_filePath, FileMode.Create, FileAccess.Write, FileShare.None, CInt(ms.Length), FileOptions.WriteThrough)
                ms.WriteTo(fs)
            End Using
        End Using
    End Sub

End Class
End Namespace
