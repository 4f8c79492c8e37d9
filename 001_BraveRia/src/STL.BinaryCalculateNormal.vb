' Reads a binary STL into one four-entry array per facet: three vertices from the file plus a
' normal computed from them. The 80 header bytes go to _headerSection, the count at byte 80
' together with BinaryImport decides where reading stops and sets _headerInfoMatches, and records
' are then read 50 bytes apart. After the file closes, CalculateBoundingBox may widen the box, and
' the elapsed time, that step included, goes to _loadTime.
Imports System.IO
Imports OpenTK

Namespace BraveRia
Partial Public Class STL
    ''' <summary>
    ''' loads a binary stl and calculates the normal of each facet
    ''' </summary>
    Private Function LoadBinaryCalculateNormal() As Vector3()()
        Dim w As New Stopwatch
        w.Start()
        Dim c As Long
        Dim headerBytes(79) As Byte
        Dim data As New List(Of Vector3())
        Using fs As FileStream = OpenFileStream()
            If fs Is Nothing Then Return Nothing
            fs.Seek(0, SeekOrigin.Begin)
            fs.Read(headerBytes, 0, 80)
            _headerSection = ""
            Dim buf() As Byte
            Dim count As Long
            Dim endOffset As Long
            Dim v1, v2, v3, norm As Vector3
            ' Each byte becomes one character, so _headerSection holds exactly 80 characters, zero
            ' bytes included.
            For Each b As Byte In headerBytes
                _headerSection += Chr(b)
            Next

            ReDim buf(3)

            Dim ofs As Long = fs.Seek(80, SeekOrigin.Begin)
            Dim lastbuf As Integer = fs.Read(buf, 0, 4)
            count = BitConverter.ToInt32(buf, 0)
            If count > &HFFFFFFFL Then
                endOffset = fs.Length
                _headerInfoMatches = False
            ElseIf _binaryImport = BinaryLength.FileLength Then
                endOffset = fs.Length
                _headerInfoMatches = ((count * 50 + 4) = fs.Length - 80)
            ElseIf count * 50 + 4 > fs.Length - 80 OrElse _binaryImport = BinaryLength.FileLength Then
                endOffset = count * 50 + 84
                _headerInfoMatches = False
            Else
                endOffset = count * 50 + 84
                _headerInfoMatches = True
            End If
            If (endOffset - 96) Mod 50 = 0 Then endOffset -= 50
            Try
                ' c is a record's first vertex, 12 bytes past the record start, so the stored
                ' normal is skipped; count 3 gives endOffset 234 and c takes 96, 146 and 196.
                For c = 96 To endOffset Step 50

                    ReDim buf(35)
                    fs.Seek(c, SeekOrigin.Begin)
                    lastbuf = fs.Read(buf, 0, 36)
                    v1 = New Vector3(BitConverter.ToSingle(buf, 0), BitConverter.ToSingle(buf, 4), BitConverter.ToSingle(buf, 8))
                    v2 = New Vector3(BitConverter.ToSingle(buf, 12), BitConverter.ToSingle(buf, 16), BitConverter.ToSingle(buf, 20))
                    v3 = New Vector3(BitConverter.ToSingle(buf, 24), BitConverter.ToSingle(buf, 28), BitConverter.ToSingle(buf, 32))
                    ' v1 is the corner shared by both edges, so counter-clockwise vertices give
                    ' the normal the right-hand rule points to; a zero-area facet gives a zero
                    ' cross product.
                    norm = Vector3.Cross(v2 - v1, v3 - v1).Normalized
                    data.Add(New Vector3() {v1, v2, v3, norm})

                Next

            Catch
                Throw
            End Try
        End Using
        Call CalculateBoundingBox(data)
        w.Stop()
        Me._loadTime = w.Elapsed.TotalMilliseconds
        Return data.ToArray
    End Function
End Class
End Namespace
