' Writes facet arrays as ASCII or binary STL, either to a MemoryStream the caller owns or, through
' the file wrappers, to FileName. A facet needs at least three entries or it is skipped, entries
' after index 3 are ignored, and index 3, when present, is the normal written unless
' calculateNormal asks for one from the vertices. The file wrappers build the whole output in
' memory first, so null or empty input writes nothing and leaves any existing file untouched. The
' binary layout is the one the binary loaders read back.
Imports System.IO
Imports OpenTK

Namespace BraveRia
''' <summary>
''' Loader for STL and Binary STL
''' </summary>
''' <remarks>Binary import with mode FileLength can give false value when matching header info in file
''' It differs between ascii and binary STL so use .HeaderInfoMatches to check mode original or via filelength generated
''' </remarks>
<CLSCompliant(True)> _
Partial Public Class STL
    Private Const _BUFFEROFFSET As Integer = &H384
    Private Const _FLOATLENGTH As Integer = &H3DE
    ''' <summary>
    ''' write asc file
    ''' </summary>
    <CLSCompliant(True)> _
    Public Sub WriteAscSTL(ByVal data As Vector3()(), ByVal calculateNormal As Boolean)
        ' Nothing from an empty input makes Using skip disposal and the length check skip the
        ' write.
        Using f As MemoryStream = WriteAscSTLToMemory(data, calculateNormal)
            If Not f Is Nothing AndAlso f.Length > 0 Then
                ' Create replaces an existing file, and the buffer is sized to the whole content.
                Using writeStream As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.Read, CInt(f.Length), FileOptions.Asynchronous)
                    f.WriteTo(writeStream)
                End Using
            End If
        End Using
    End Sub
    ''' <summary>
    ''' write asc file
    ''' </summary>
    <CLSCompliant(True)> _
    Public Function WriteAscSTLToMemory(ByVal data As Vector3()(), ByVal calculateNormal As Boolean) As MemoryStream
        ' The caller owns and must dispose the returned stream; Nothing comes back for null or
        ' empty data.
        If data Is Nothing OrElse data.Length = 0 Then Return Nothing
        Dim line(), endfacet(), outerloop(), endloop(), facet() As Byte
        Try
            ' Keyword lines are encoded with code page 1252 and end in CR only; the solid name is
            ' always AUTOGEN, never the header text.
            line = AsciiEncoding.GetBytes("solid AUTOGEN" + vbCr)
            endfacet = AsciiEncoding.GetBytes("endfacet" + vbCr)
            outerloop = AsciiEncoding.GetBytes("outer loop" + vbCr)
            endloop = AsciiEncoding.GetBytes(" endloop" + vbCr)
            facet = AsciiEncoding.GetBytes("facet normal ")
        Catch
            Throw
        End Try
        ' Created only after the keyword lines are encoded, so a failure there leaves nothing to
        ' dispose.
        Dim f As MemoryStream = New MemoryStream
        Dim a, v As Integer
        Dim x, y, z As String
        Try
            f.Write(line, 0, line.Length)
            If calculateNormal Then
                For a = 0 To data.Length - 1
                    ' Facets with fewer than three entries are skipped without error, so the
                    ' output can hold fewer facets than data.
                    If data(a).Length > 2 Then
                        f.Write(facet, 0, facet.Length)
                        ' Cross(p0 - p1, p0 - p2) equals Cross(p1 - p0, p2 - p0) because both
                        ' edges are negated, so this normal points the same way as the one the
                        ' binary loader computes.
                        With Vector3.Cross(data(a)(0) - data(a)(1),
                                data(a)(0) - data(a)(2)).Normalized
                            x = SingleConvert(.X)
                            y = SingleConvert(.Y)
                            z = SingleConvert(.Z)
                        End With

                        ' Fields are space-separated, giving for example facet normal
                        ' 0.0000000e+000 0.0000000e+000 1.0000000e+000.
                        Dim s() As Byte = AsciiEncoding.GetBytes(x & " " & y & " " & z & vbCr)
                        f.Write(s, 0, s.Length)
                        f.Write(outerloop, 0, outerloop.Length)
                        For v = 0 To 2
                            With data(a)(v)
                                x = SingleConvert(.X)
                                y = SingleConvert(.Y)
                                z = SingleConvert(.Z)
                            End With
                            ' Each vertex line comes out like vertex 1.0000000e+000 -2.000000e+000
                            ' 0.0000000e+000.
                            Dim k() As Byte = AsciiEncoding.GetBytes("vertex " & x & " " & y & " " & z & vbCr)
                            f.Write(k, 0, k.Length)
                        Next
                        f.Write(endloop, 0, endloop.Length)
                        f.Write(endfacet, 0, endfacet.Length)
                    End If
                Next
            Else
                ' Here the normal field takes the stored normal at index 3, or zero without one.
                For a = 0 To data.Length - 1
                    If data(a).Length > 2 Then
                        f.Write(facet, 0, facet.Length)
                        With If(data(a).Length > 3, data(a)(3), Vector3.Zero)
                            x = SingleConvert(.X)
                            y = SingleConvert(.Y)
                            z = SingleConvert(.Z)
                        End With
                        Dim s() As Byte = AsciiEncoding.GetBytes(x & " " & y & " " & z & vbCr)
                        f.Write(s, 0, s.Length)
                        f.Write(outerloop, 0, outerloop.Length)
                        For v = 0 To 2
                            With data(a)(v)
                                x = SingleConvert(.X)
                                y = SingleConvert(.Y)
                                z = SingleConvert(.Z)
                            End With
                            Dim k() As Byte = AsciiEncoding.GetBytes("vertex " & x & " " & y & " " & z & vbCr)
                            f.Write(k, 0, k.Length)
                        Next
                        f.Write(endloop, 0, endloop.Length)
                        f.Write(endfacet, 0, endfacet.Length)
                    End If
                Next
            End If
            line = AsciiEncoding.GetBytes("endsolid AUTOGEN" + vbCr)
            f.Write(line, 0, line.Length)
        Catch
            ' On failure the partial stream is disposed before the rethrow, so a caller never
            ' receives half-written output.
            f.Dispose()
            Throw
        End Try
        Return f
    End Function
    ''' <summary>
    ''' formats a single value for the ascii file
    ''' </summary>
    Private Shared Function SingleConvert(ByVal value As Single) As String
        ' Negative values get one fewer decimal, so the minus sign keeps widths equal: 1.5 gives
        ' 1.5000000e+000 and -1.5 gives -1.500000e+000, both 14 characters.
        If value < 0.0F Then
            Return Format(value, _FORMATNEGATIVE)
        Else
            Return Format(value, _FORMATPOSITIVE)
        End If
    End Function
    ''' <summary>
    ''' write binary file
    ''' </summary>
    ''' <param name="data">the data</param>
    ''' <param name="calculateNormal">if true will calculate normal</param>
    <CLSCompliant(True)> _
    Public Sub WriteBinarySTL(ByVal data As Vector3()(), ByVal calculateNormal As Boolean)
        ' As in the ASCII wrapper, the file is only created when the binary image is non-empty.
        Using f As MemoryStream = WriteBinarySTLToMemory(data, calculateNormal)
            If Not f Is Nothing AndAlso f.Length > 0 Then
                Using writeStream As New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.Read, CInt(f.Length), FileOptions.Asynchronous)
                    f.WriteTo(writeStream)
                End Using
            End If
        End Using
    End Sub
    ''' <summary>
    ''' write binary file
    ''' </summary>
    ''' <param name="data">the data</param>
    ''' <param name="calculateNormal">if true will calculate normal</param>
    <CLSCompliant(True)> _
    Public Function WriteBinarySTLToMemory(ByVal data As Vector3()(), ByVal calculateNormal As Boolean) As MemoryStream
        ' Returns Nothing for null or empty data; otherwise the caller owns the stream, left
        ' positioned at its end.
        If data Is Nothing OrElse data.Length = 0 Then Return Nothing
        Dim b, v As Integer
        Dim byte4(3) As Byte
        Dim bytezero(1) As Byte
        Dim f As MemoryStream = New MemoryStream
        Try
            ' The binary header is exactly 80 bytes. A shorter _headerSection is padded with
            ' spaces, so an empty one becomes 80 spaces, and a longer one is cut.
            Dim header As String = If(_headerSection.Length < 80, _headerSection + Space(80 - _headerSection.Length), _
                Mid(_headerSection, 1, 80)).ToString
            ' Code page 1252 uses one byte per character, so the 80 header characters give 80
            ' bytes.
            Dim s() As Byte = AsciiEncoding.GetBytes(header)
            f.Write(s, 0, s.Length)
            Dim count(3) As Byte
            ' The Int32 facet count follows the header, so the first record starts at byte 84.
            ' It counts the records written: facets with fewer than three entries are skipped.
            count = BitConverter.GetBytes(data.Count(Function(d) d.Length > 2))
            ' Two facets give 80 + 4 + 2 × 50 = 184 bytes, the 84 + 50 × count length that the
            ' loaders treat as matching the header.
            f.Write(count, 0, 4)
            If calculateNormal Then
                For b = 0 To data.Length - 1
                    If data(b).Length > 2 Then
                        ' Normalized as in the ASCII writer; any stored index-3 normal is ignored
                        ' in this branch.
                        With Vector3.Cross(data(b)(0) - data(b)(1),
                                data(b)(0) - data(b)(2)).Normalized
                            ' BitConverter uses the machine's byte order, the same one the loaders
                            ' read with.
                            byte4 = BitConverter.GetBytes(.X)
                            f.Write(byte4, 0, 4)
                            byte4 = BitConverter.GetBytes(.Y)
                            f.Write(byte4, 0, 4)
                            byte4 = BitConverter.GetBytes(.Z)
                            f.Write(byte4, 0, 4)
                            For v = 0 To 2
                                byte4 = BitConverter.GetBytes(data(b)(v).X)
                                f.Write(byte4, 0, 4)
                                byte4 = BitConverter.GetBytes(data(b)(v).Y)
                                f.Write(byte4, 0, 4)
                                byte4 = BitConverter.GetBytes(data(b)(v).Z)
                                f.Write(byte4, 0, 4)
                            Next
                            ' The two zero attribute bytes complete the 50-byte record: 12 normal,
                            ' 36 vertex and 2 attribute bytes.
                            f.Write(bytezero, 0, 2)
                        End With
                    End If
                Next
            Else
                For b = 0 To data.Length - 1
                    If data(b).Length > 2 Then
                        ' Without calculation the normal slot takes the stored normal at
                        ' index 3, or zero without one.
                        Dim n As Vector3 = If(data(b).Length > 3, data(b)(3), Vector3.Zero)
                        byte4 = BitConverter.GetBytes(n.X)
                        f.Write(byte4, 0, 4)
                        byte4 = BitConverter.GetBytes(n.Y)
                        f.Write(byte4, 0, 4)
                        byte4 = BitConverter.GetBytes(n.Z)
                        f.Write(byte4, 0, 4)
                        For v = 0 To 2
                            byte4 = BitConverter.GetBytes(data(b)(v).X)
                            f.Write(byte4, 0, 4)
                            byte4 = BitConverter.GetBytes(data(b)(v).Y)
                            f.Write(byte4, 0, 4)
                            byte4 = BitConverter.GetBytes(data(b)(v).Z)
                            f.Write(byte4, 0, 4)
                        Next
                        f.Write(bytezero, 0, 2)
                    End If
                Next
            End If
        Catch
            ' Disposed before the rethrow, as in the ASCII writer.
            f.Dispose()
            Throw
        End Try
        Return f
    End Function
End Class
End Namespace
