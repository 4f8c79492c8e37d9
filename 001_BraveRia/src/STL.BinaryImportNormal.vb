' Reads a binary STL into one four-entry array per facet: the three vertices, then the normal
' exactly as stored in the file, not rescaled. The header text, facet count, stop offset and
' _headerInfoMatches are worked out as in the other binary loaders, but here the end test counts
' from record starts at byte 84. Each 50-byte record is read as one 48-byte block, and the step of
' 50 skips its two attribute bytes. The bounding box step and _loadTime follow once the file is
' closed.
Imports System.IO
Imports OpenTK

Namespace BraveRia
Partial Public Class STL
    ''' <summary>
    ''' loads a binary stl with the normal stored in the file
    ''' </summary>
    Private Function LoadBinaryImportNormal() As Vector3()()
        Dim w As New Stopwatch
        w.Start()
        Dim c As Long
        Dim headerBytes(79) As Byte
        Dim data As New List(Of Vector3())
        Using fs As FileStream = OpenFileStream()
            If fs Is Nothing Then Return Nothing

            Dim ofs As Long = fs.Seek(0, SeekOrigin.Begin)
            Dim lastbuf As Integer = fs.Read(headerBytes, 0, 80)
            _headerSection = ""
            Dim buf() As Byte
            Dim count As Long
            Dim endOffset As Long
            Dim v1, v2, v3, norm As Vector3
            For Each b As Byte In headerBytes
                _headerSection += Chr(b)
            Next

            ReDim buf(3)

            fs.Seek(80, SeekOrigin.Begin)
            lastbuf = fs.Read(buf, 0, 4)
            count = BitConverter.ToInt32(buf, 0)
            ' A count above &HFFFFFFF, that is 268435455, is not used for the end: the file length
            ' is, and the header is marked as not matching.
            If count > &HFFFFFFFL Then
                endOffset = fs.Length
                _headerInfoMatches = False
            ElseIf _binaryImport = BinaryLength.FileLength Then
                ' In FileLength mode the count is only compared: a file of 84 + 50 × count bytes,
                ' such as 184 for count 2, sets _headerInfoMatches.
                endOffset = fs.Length
                _headerInfoMatches = ((count * 50 + 4) = fs.Length - 80)
            ElseIf count * 50 + 4 > fs.Length - 80 OrElse _binaryImport = BinaryLength.FileLength Then
                endOffset = count * 50 + 84
                _headerInfoMatches = False
            Else
                endOffset = count * 50 + 84
                _headerInfoMatches = True
            End If
            ' endOffset is the last record start. A header-based end always passes this test: count
            ' 2 gives 184, trimmed to 134, so the loop reads 84 and 134 and never a record at 184.
            If (endOffset - 84) Mod 50 = 0 Then endOffset -= 50
            Try
                ' With a file-length end of 234 the trim gives 184, so c takes 84, 134 and 184,
                ' three records.
                For c = 84 To endOffset Step 50
                    ReDim buf(47)

                    ofs = fs.Seek(c, SeekOrigin.Begin)
                    lastbuf = fs.Read(buf, 0, 48)
                    norm = New Vector3(BitConverter.ToSingle(buf, 0), BitConverter.ToSingle(buf, 4), BitConverter.ToSingle(buf, 8))
                    v1 = New Vector3(BitConverter.ToSingle(buf, 12), BitConverter.ToSingle(buf, 16), BitConverter.ToSingle(buf, 20))
                    v2 = New Vector3(BitConverter.ToSingle(buf, 24), BitConverter.ToSingle(buf, 28), BitConverter.ToSingle(buf, 32))
                    v3 = New Vector3(BitConverter.ToSingle(buf, 36), BitConverter.ToSingle(buf, 40), BitConverter.ToSingle(buf, 44))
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
