' Rebuilds an instanced body from the body it references and writes it back through the ByRef
' argument. It composes the instance's rotation, translation and optional matrix into one
' transform, moves every element's vertex indices onto transformed points in the shared _positions
' list, and appends a point only when no equal point is already there. The remaining helpers
' append raw bytes to a MemoryStream with no length prefixes or padding: encoded strings, RGB
' colors, and integers or floats in BitConverter byte order.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.IO
Imports System.Drawing
Imports OpenTK
Imports Ogtk3D


Namespace BraveRia
 Partial Public Class PolyFileWriter

    ''' <summary>
    ''' Replaces body with a body built from the one that the integer "inst" property names, then
    ''' moves every vertex reference onto transformed points. Without a parseable "inst" value, body
    ''' is left as it is.
    ''' </summary>
    Private Sub ApplyTransform(ByRef body As IBFData, ByVal index As Integer)
        Dim instanceIndex As Integer
        Dim instanceText As String = ""
        If _bodyProperties(index).TryGetValue("inst", instanceText) = False Then Return

        Dim rotation As Quaternion
        Dim matrix As Matrix4
        If Integer.TryParse(instanceText, instanceIndex) = False Then Return

        ' The body is replaced before any position, rotation or matrix text is read, so all index
        ' remapping below acts on the rebuilt object.
        body = New IBFData(_bodyData(instanceIndex))
        Dim rotationText As String = ""
        Dim position As New Vector3(0.0)
        Dim positionText As String = ""
        Dim matrixText As String = ""
        _bodyProperties(index).TryGetValue("inspos", positionText)
        _bodyProperties(index).TryGetValue("insrot", rotationText)
        _bodyProperties(index).TryGetValue("insmtx", matrixText)
        ' A missing or empty property falls back to zero or identity, so that part adds nothing to
        ' the composed transform.
        If positionText <> "" AndAlso positionText <> Nothing Then
            TryParseVector3(positionText, position)
        Else
            position = New Vector3(0.0)
        End If
        If rotationText <> "" AndAlso rotationText <> Nothing Then
            TryParseQuaternion(rotationText, rotation)
        Else
            rotation = Quaternion.Identity
        End If
        If matrixText <> "" AndAlso matrixText <> Nothing Then
            TryParseMatrix4(matrixText, matrix)
        Else
            matrix = Matrix4.Identity
        End If

        ' OpenTK multiplies row vectors, so Mult(A, B) applies A first. Points are rotated, then
        ' translated, then passed through insmtx. For example, with identity rotation and matrix
        ' and inspos (1,0,0), the point (0,0,0) maps to (1,0,0).
        Dim transform As Matrix4 = Matrix4.CreateFromQuaternion(rotation)
        transform = Matrix4.Mult(transform, Matrix4.CreateTranslation(position))
        transform = Matrix4.Mult(transform, matrix)
        ' Stores the composite transform as Matrix4 text with the type name stripped, so later
        ' readers of "insmtx" see the whole instance transform rather than only the original
        ' matrix.
        If _bodyProperties(index).ContainsKey("insmtx") Then _bodyProperties(index)("insmtx") = transform.ToString.Replace("OpenTK.Matrix4", "") Else _bodyProperties(index).Add("insmtx", transform.ToString.Replace("OpenTK.Matrix4", ""))

        Dim i, t As Integer
        ' Maps every existing point to its index so transformed points can reuse matching entries.
        ' Add throws if _positions already holds two equal vectors.
        Dim indexPoints As New Dictionary(Of Vector3, Integer)
        For i = 0 To _positions.Count - 1
            indexPoints.Add(_positions(i), i)
        Next

        ' Each slot is transformed from the position its old index names, then overwritten with
        ' the new index. Appending to _positions never shifts earlier entries, so old indices stay
        ' valid during the pass. A point is reused only when its Vector3 is exactly equal to an
        ' existing one.
        For i = 0 To body.Triangles.Count - 1
            For t = 0 To body.Triangles(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Triangles(i)(t)), transform)
                body.Triangles(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To body.Quads.Count - 1
            For t = 0 To body.Quads(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Quads(i)(t)), transform)
                body.Quads(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To body.Tets.Count - 1
            For t = 0 To body.Tets(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Tets(i)(t)), transform)
                body.Tets(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To body.Pyramids.Count - 1
            For t = 0 To body.Pyramids(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Pyramids(i)(t)), transform)
                body.Pyramids(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To body.Prisms.Count - 1
            For t = 0 To body.Prisms(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Prisms(i)(t)), transform)
                body.Prisms(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To body.Hexagonals.Count - 1
            For t = 0 To body.Hexagonals(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Hexagonals(i)(t)), transform)
                body.Hexagonals(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        ' Circles, cylinders and polys keep their vertices in DefiningIndexes and nurbs keep
        ' theirs in KnotPoints, but each is remapped the same way as the element arrays above.
        For i = 0 To body.Circles.Count - 1
            For t = 0 To body.Circles(i).DefiningIndexes.Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Circles(i).DefiningIndexes(t)), transform)
                body.Circles(i).DefiningIndexes(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To body.Cylinders.Count - 1
            For t = 0 To body.Cylinders(i).DefiningIndexes.Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Cylinders(i).DefiningIndexes(t)), transform)
                body.Cylinders(i).DefiningIndexes(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To body.Polys.Count - 1
            For t = 0 To body.Polys(i).DefiningIndexes.Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Polys(i).DefiningIndexes(t)), transform)
                body.Polys(i).DefiningIndexes(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To body.Nurbs.Count - 1
            For t = 0 To body.Nurbs(i).KnotPoints.Length - 1
                Dim rv = Vector3.TransformPosition(_positions(body.Nurbs(i).KnotPoints(t)), transform)
                body.Nurbs(i).KnotPoints(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the existing index for an equal point. Otherwise it appends the point to both
    ''' _positions and the map, which keeps the two in step. For example, with 10 positions a new
    ''' point gets index 10.
    ''' </summary>
    Private Function GetOrAddVertex(ByRef indexPoints As Dictionary(Of Vector3, Integer), ByVal p As Vector3) As Integer
        Dim index As Integer
        If indexPoints.TryGetValue(p, index) Then Return index
        index = _positions.Count
        _positions.Add(p)
        indexPoints.Add(p, index)
        Return index
    End Function

    ''' <summary>
    ''' Writes only the encoded bytes, with no length or terminator, so the reader must know where
    ''' the text ends.
    ''' </summary>
    Private Sub WriteString(ByRef output As MemoryStream, ByVal txt As String)
        Dim bytes As Byte() = _textEncoding.GetBytes(txt)
        output.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Writes exactly three bytes in R, G, B order, and the alpha channel is dropped.
    ''' </summary>
    Private Sub WriteColor(ByRef output As MemoryStream, ByVal c As Color)
        Dim bytes As Byte() = New Byte(2) {}
        bytes(0) = c.R : bytes(1) = c.G : bytes(2) = c.B
        output.Write(bytes, 0, 3)
    End Sub

    ''' <summary>
    ''' Follows each string with the first byte of _keyBytes as a separator, including after the
    ''' last string.
    ''' </summary>
    Private Sub WriteStringLines(ByRef output As MemoryStream, ByVal txt() As String)
        For Each item As String In txt
            Dim bytes As Byte() = _textEncoding.GetBytes(item)
            output.Write(bytes, 0, bytes.Length)
            output.Write(_keyBytes, 0, 1)
        Next
    End Sub

    ''' <summary>
    ''' Appends txt2 after every item, the last included, and re-encodes it on each pass.
    ''' </summary>
    Private Sub WriteStringsWithSuffix(ByRef output As MemoryStream, ByVal txt() As String, ByVal txt2 As String)
        For Each item As String In txt
            Dim bytes As Byte() = _textEncoding.GetBytes(item)
            output.Write(bytes, 0, bytes.Length)
            bytes = _textEncoding.GetBytes(txt2)
            output.Write(bytes, 0, bytes.Length)
        Next
    End Sub

    Private Sub WriteInt(ByRef output As MemoryStream, ByVal i As Integer)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        output.Write(bytes, 0, 4)
    End Sub

    ''' <summary>
    ''' On a little-endian machine this writes the low maxbytes bytes. For example, 300 with
    ''' maxbytes 1 writes the single byte 44. A maxbytes above 4 makes Write throw.
    ''' </summary>
    Private Sub WriteIntPartial(ByRef output As MemoryStream, ByVal i As Integer, ByVal maxbytes As Integer)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        output.Write(bytes, 0, maxbytes)
    End Sub

    ''' <summary>
    ''' Writes all eight bytes of the Long in BitConverter order.
    ''' </summary>
    Private Sub WriteLong(ByRef output As MemoryStream, ByVal i As Long)
        Dim bytes As Byte() = BitConverter.GetBytes(i)
        output.Write(bytes, 0, 8)
    End Sub

    ''' <summary>
    ''' Writes the four bytes of the Single in BitConverter order.
    ''' </summary>
    Private Sub WriteFloat(ByRef output As MemoryStream, ByVal f As Single)
        Dim bytes As Byte() = BitConverter.GetBytes(f)
        output.Write(bytes, 0, 4)
    End Sub

    Private Sub WriteByte(ByRef output As MemoryStream, ByVal s As Byte)
        output.Write(New Byte() {s}, 0, 1)
    End Sub
 End Class

End Namespace
