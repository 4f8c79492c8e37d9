' Decodes the shape sections of a binary file into the lists of an IBFData. Fixed-size shapes are
' read as sizeObj consecutive records starting at an absolute offset. Each record holds a fixed
' number of indices, each num bytes wide. Polys and NURBS are variable-length records, each led by
' a four-byte header, and are read until stop_at. Every record is located by an absolute Seek, so
' the stream position left by an earlier call does not matter. Raw record bytes go through
' ComputeConvolution with the index width and count, and the returned values fill the shape lists.
Imports System.Math
Imports System.IO
Imports System.Drawing
Imports OpenTK
Imports OpenTK.Graphics.OpenGL
Namespace BraveRia
Partial Public Class PolyFileWriter
#Region "methodi di lettura\scrittura"
    ''' <summary>
    ''' A record is 4 indices of num bytes. With sizeObj=3, num=2 and start=100, the loop reads 8
    ''' bytes at 100, 108 and 116, and addr=123 stops it before 124. The other fixed-size readers
    ''' use the same stride with 4, 5, 6, 8 or 7 indices.
    ''' </summary>
    Private Sub ReadQuads(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 4 - 1
        Dim len = 4 * num
        Dim c() = New Byte(len - 1) {}

        For i As Long = start To addr Step len
            Dim l = sr.Seek(i, SeekOrigin.Begin)
            sr.Read(c, 0, len)
            IBF.Quads.Add(ComputeConvolution(c, num, 4))
        Next
    End Sub
    Private Sub ReadTets(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 4 - 1
        Dim len = 4 * num
        Dim c() = New Byte(len - 1) {}

        For i As Long = start To addr Step len
            Dim l = sr.Seek(i, SeekOrigin.Begin)
            Dim x = sr.Read(c, 0, len)
            IBF.Tets.Add(ComputeConvolution(c, num, 4))
        Next
    End Sub
    Private Sub ReadPyramids(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 5 - 1
        Dim len = 5 * num
        Dim c() = New Byte(len - 1) {}

        For i As Long = start To addr Step len
            Dim l = sr.Seek(i, SeekOrigin.Begin)
            sr.Read(c, 0, len)
            IBF.Pyramids.Add(ComputeConvolution(c, num, 5))
        Next
    End Sub
    Private Sub ReadPrisms(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 6 - 1
        Dim len = 6 * num
        Dim c() = New Byte(len - 1) {}

        For i As Long = start To addr Step len
            Dim l = sr.Seek(i, SeekOrigin.Begin)
            Dim x = sr.Read(c, 0, len)
            IBF.Prisms.Add(ComputeConvolution(c, num, 6))
        Next
    End Sub
    Private Sub ReadHexagonals(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 8 - 1
        Dim len = 8 * num
        Dim c() = New Byte(len - 1) {}

        For i As Long = start To addr Step len
            sr.Seek(i, SeekOrigin.Begin)
            Dim x = sr.Read(c, 0, len)
            IBF.Hexagonals.Add(ComputeConvolution(c, num, 8))
        Next
    End Sub
    Private Sub ReadCircles(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 4 - 1
        Dim len = 4 * num
        Dim c() = New Byte(len - 1) {}

        For i As Long = start To addr Step len
            Dim l = sr.Seek(i, SeekOrigin.Begin)
            sr.Read(c, 0, len)
            Dim bytes = ComputeConvolution(c, num, 4)
            ' The fourth decoded value acts as a flag: any positive value sets rdb, and zero or
            ' below clears it. The first three values pass to Circle unchanged.
            Dim rdb = bytes(3) > 0
            IBF.Circles.Add(New IBFData.Circle(bytes(0), bytes(1), bytes(2), rdb))
        Next
    End Sub
    Private Sub ReadCylinders(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 7 - 1
        Dim len = 7 * num
        Dim c() = New Byte(len - 1) {}
        For i As Long = start To addr Step len
            Dim l = sr.Seek(i, SeekOrigin.Begin)
            Dim x = sr.Read(c, 0, len)
            Dim bytes = ComputeConvolution(c, num, 7)
            ' As with circles, the seventh value becomes the flag and the first six go to the
            ' Cylinder.
            Dim rdb = bytes(6) > 0
            IBF.Cylinders.Add(New IBFData.Cylinder(bytes(0), bytes(1), bytes(2), bytes(3), bytes(4), bytes(5), rdb))
        Next
    End Sub
    ''' <summary>
    ''' Polys have no fixed length, so the loop walks header-led records until stop_at instead of
    ''' counting sizeObj records.
    ''' </summary>
    Private Sub ReadPolys(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal stop_at As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 4 - 8
        Dim blockLen = 4 * num
        Dim lastLen(3) As Byte
        For i As Long = start To stop_at - 1
            Dim l = sr.Seek(i, SeekOrigin.Begin)
            ReDim lastLen(3)
            sr.Read(lastLen, 0, 4)
            ' Only the first three header bytes form the index count, little-endian: bytes 5,1,0
            ' give 5+256=261. The fourth byte is ignored.
            Dim len = lastLen(0) + lastLen(1) * 256 + lastLen(2) * 65536
            i += 4
            ' The buffer is resized for the indices, which discards the header. The next pass
            ' sizes it for its header again.
            ReDim lastLen(len * num - 1)
            Dim l2 = sr.Seek(i, SeekOrigin.Begin)
            sr.Read(lastLen, 0, len * num)
            IBF.Polys.Add(New IBFData.Poly(ComputeConvolution(lastLen, num, len)))
            ' The -1 offsets the For loop's own increment, so i lands on the next header. With
            ' num=2, len=3 and a header at 100, the indices fill 104..109, i becomes 109, and the
            ' next pass starts at 110.
            i += num * len - 1
        Next
    End Sub
    ''' <summary>
    ''' NURBS records share the poly layout. Only the header's first byte goes to SplitIndex, which
    ''' returns the index count, and ii, jj and kk are then handed to the NurbSurface.
    ''' </summary>
    Private Sub ReadNurbs(ByRef sr As FileStream, ByRef IBF As IBFData, ByVal sizeObj As Integer, ByVal start As Long, ByVal stop_at As Long, ByVal num As Integer)
        Dim addr = start + sizeObj * num * 3 - 8
        Dim blockLen = 3 * num
        Dim ii As Integer, jj As Integer, kk As Integer
        Dim bytes() As Integer
        Dim lastLen(3) As Byte
        For i As Long = start To stop_at - 1
            sr.Seek(i, SeekOrigin.Begin)
            ReDim lastLen(3)
            sr.Read(lastLen, 0, 4)
            i += 4
            Dim len = SplitIndex(lastLen(0), ii, jj, kk)
            ReDim lastLen(len * num - 1)
            Dim l = sr.Seek(i, SeekOrigin.Begin)
            sr.Read(lastLen, 0, len * num)
            bytes = ComputeConvolution(lastLen, num, len)
            IBF.Nurbs.Add(New IBFData.NurbSurface(ii, jj, bytes, kk))
            ' This uses the same stride as ReadPolys: a four-byte header plus len*num bytes per
            ' record.
            i += num * len - 1
        Next
    End Sub
#End Region
End Class
End Namespace
