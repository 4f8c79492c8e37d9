Imports System.IO
Imports OpenTK

Namespace BraveRia
Partial Public Class STL
    ''' <summary>
    ''' the very slow way to load a binary stl
    ''' </summary>
    Private Function LoadBinaryNoNormal() As Vector3()()
        ' Returns three vertices per facet. The stored normal is skipped by starting each read 12
        ' bytes into the record.
        Dim w As New Stopwatch
        w.Start()
        Dim c As Long
        Dim headerBytes(79) As Byte
        Dim data As New List(Of Vector3())
        Using fs As FileStream = OpenFileStream()
            If fs Is Nothing Then Return Nothing
            Dim lastbuf As Integer = fs.Read(headerBytes, 0, 80)
            _headerSection = ""
            Dim buf() As Byte
            Dim count, endOffset As Long
            Dim v1, v2, v3 As Vector3
            For Each b As Byte In headerBytes
                _headerSection += Chr(b)
            Next

            ReDim buf(3)

            ' Records are 50 bytes from offset 84: a 12-byte normal, three 12-byte vertices and a
            ' 2-byte attribute.
            Dim ofs As Long = fs.Seek(80, SeekOrigin.Begin)
            lastbuf = fs.Read(buf, 0, 4)
            count = BitConverter.ToInt32(buf, 0)
            ' A count above &HFFFFFFF is not trusted, and the file length bounds the read instead.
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
            ' endOffset is the last allowed vertex start. A header-based end never passes this test.
            ' A file-length end that lands exactly on a vertex start is pulled back, so length 196
            ' becomes 146.
            If (endOffset - 96) Mod 50 = 0 Then endOffset -= 50
            Try
                ' c is the position of a record's first vertex. Count 2 gives endOffset 184, so c
                ' takes 96 and 146.
                For c = 96 To endOffset Step 50

                    ' ReDim zeroes the buffer, so a short read at the end of the file leaves the
                    ' missing coordinates at zero.
                    ReDim buf(35)
                    fs.Seek(c, SeekOrigin.Begin)

                    lastbuf = fs.Read(buf, 0, 36)
                    v1 = New Vector3(BitConverter.ToSingle(buf, 0), BitConverter.ToSingle(buf, 4), BitConverter.ToSingle(buf, 8))
                    v2 = New Vector3(BitConverter.ToSingle(buf, 12), BitConverter.ToSingle(buf, 16), BitConverter.ToSingle(buf, 20))
                    v3 = New Vector3(BitConverter.ToSingle(buf, 24), BitConverter.ToSingle(buf, 28), BitConverter.ToSingle(buf, 32))

                    data.Add(New Vector3() {v1, v2, v3})

                Next
            Catch
                Throw
            End Try
        End Using
        ' Runs after the stream is closed and is included in the measured load time.
        Call CalculateBoundingBox(data)
        w.Stop()
        Me._loadTime = w.Elapsed.TotalMilliseconds
        Return data.ToArray
    End Function
End Class
End Namespace
