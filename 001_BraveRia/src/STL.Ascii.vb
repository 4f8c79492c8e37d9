Imports System.Globalization
Imports System.IO
Imports OpenTK

Namespace BraveRia
Partial Public Class STL
    ''' <summary>
    ''' Opens FileName read-only. Nothing when it is unset or the file can't be opened.
    ''' </summary>
    Private Function OpenFileStream() As FileStream
        If String.IsNullOrEmpty(_fileName) Then Return Nothing
        Try
            Return New FileStream(_fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function LoadAsciiCalculateNormal() As Vector3()()
        Return LoadAscii(LoadBehavior.CalculateNormal)
    End Function

    Private Function LoadAsciiImportNormal() As Vector3()()
        Return LoadAscii(LoadBehavior.ImportNormal)
    End Function

    Private Function LoadAsciiNoNormal() As Vector3()()
        Return LoadAscii(LoadBehavior.None)
    End Function

    ''' <summary>
    ''' Reads an ASCII STL facet by facet, with lines ending in CR, LF or CRLF. Each facet gives
    ''' its three vertices and, at index 3, the computed unit normal (CalculateNormal), the normal
    ''' of its "facet normal" line (ImportNormal) or nothing (None).
    ''' </summary>
    Private Function LoadAscii(ByVal behavior As LoadBehavior) As Vector3()()
        Dim w As New Stopwatch
        w.Start()
        Dim text As String
        Using fs As FileStream = OpenFileStream()
            If fs Is Nothing Then Return Nothing
            Using reader As New StreamReader(fs, AsciiEncoding)
                text = reader.ReadToEnd()
            End Using
        End Using
        Dim data As New List(Of Vector3())
        Dim normal As Vector3
        Dim verts As New List(Of Vector3)
        For Each line As String In text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts() As String = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then Continue For
            Select Case parts(0).ToLowerInvariant()
                Case "facet"
                    ' "facet normal x y z"
                    normal = ParseVector(parts, 2)
                    verts.Clear()
                Case "vertex"
                    verts.Add(ParseVector(parts, 1))
                Case "endfacet"
                    If verts.Count >= 3 Then
                        Select Case behavior
                            Case LoadBehavior.CalculateNormal
                                data.Add({verts(0), verts(1), verts(2), Vector3.Cross(verts(1) - verts(0), verts(2) - verts(0)).Normalized})
                            Case LoadBehavior.ImportNormal
                                data.Add({verts(0), verts(1), verts(2), normal})
                            Case Else
                                data.Add({verts(0), verts(1), verts(2)})
                        End Select
                    End If
            End Select
        Next
        Call CalculateBoundingBox(data)
        w.Stop()
        Me._loadTime = w.Elapsed.TotalMilliseconds
        Return data.ToArray
    End Function

    Private Shared Function ParseVector(ByVal parts() As String, ByVal first As Integer) As Vector3
        Dim c(2) As Single
        For i As Integer = 0 To 2
            c(i) = Single.Parse(parts(first + i), NumberStyles.Float, CultureInfo.InvariantCulture)
        Next
        Return New Vector3(c(0), c(1), c(2))
    End Function
End Class
End Namespace
