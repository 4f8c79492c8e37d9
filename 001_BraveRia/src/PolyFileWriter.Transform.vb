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
    ''' Replaces _obj with a body built from the one that the integer "inst" property names, then
    ''' moves every vertex reference onto transformed points. Without a parseable "inst" value, _obj
    ''' is left as it is.
    ''' </summary>
    Private Sub ApplyTransform(ByRef _obj As IBFData, ByVal index As Integer)
        Dim _insindex As Integer
        Dim _insProg As String = ""
        If _bodyProperties(index).TryGetValue("inst", _insProg) = False Then Return

        Dim _insRot As Quaternion
        Dim _insMTX As Matrix4
        If Integer.TryParse(_insProg, _insindex) = False Then Return

        _obj = New IBFData(_bodyData(_insindex))
        Dim _insRotProg As String = ""
        Dim _insPos As New Vector3(0.0)
        Dim _insPosProg As String = ""
        Dim _insMTXProg As String = ""
        _bodyProperties(index).TryGetValue("inspos", _insPosProg)
        _bodyProperties(index).TryGetValue("insrot", _insRotProg)
        _bodyProperties(index).TryGetValue("insmtx", _insMTXProg)
        If _insPosProg <> "" AndAlso _insPosProg <> Nothing Then
            TryParseVector3(_insPosProg, _insPos)
        Else
            _insPos = New Vector3(0.0)
        End If
        If _insRotProg <> "" AndAlso _insRotProg <> Nothing Then
            TryParseQuaternion(_insRotProg, _insRot)
        Else
            _insRot = Quaternion.Identity
        End If
        If _insMTXProg <> "" AndAlso _insMTXProg <> Nothing Then
            TryParseMatrix4(_insMTXProg, _insMTX)
        Else
            _insMTX = Matrix4.Identity
        End If

        ' OpenTK multiplies row vectors, so points are rotated first, then translated, then
        ' multiplied by the stored "insmtx" matrix.
        Dim _result As Matrix4 = Matrix4.CreateFromQuaternion(_insRot)
        _result = Matrix4.Mult(_result, Matrix4.CreateTranslation(_insPos))
        _result = Matrix4.Mult(_result, _insMTX)
        ' "insmtx" ends up holding the combined matrix, with the type-name prefix removed from its
        ' text form.
        If _bodyProperties(index).ContainsKey("insmtx") Then _bodyProperties(index)("insmtx") = _result.ToString.Replace("OpenTK.Matrix4", "") Else _bodyProperties(index).Add("insmtx", _result.ToString.Replace("OpenTK.Matrix4", ""))

        Dim i, t As Integer
        ' _positions must hold no two equal vectors, or Add throws here.
        Dim indexPoints As New Dictionary(Of Vector3, Integer)
        For i = 0 To _positions.Count - 1
            indexPoints.Add(_positions(i), i)
        Next

        For i = 0 To _obj.Triangles.Count - 1
            For t = 0 To _obj.Triangles(i).Length - 1
                ' Indices still point at the source body's vertices. The transformed point is
                ' matched by exact float equality, so a point that differs only by rounding
                ' becomes a new vertex.
                Dim rv = Vector3.TransformPosition(_positions(_obj.Triangles(i)(t)), _result)
                _obj.Triangles(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Quads.Count - 1
            For t = 0 To _obj.Quads(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Quads(i)(t)), _result)
                _obj.Quads(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Tets.Count - 1
            For t = 0 To _obj.Tets(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Tets(i)(t)), _result)
                _obj.Tets(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Pyramids.Count - 1
            For t = 0 To _obj.Pyramids(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Pyramids(i)(t)), _result)
                _obj.Pyramids(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Prisms.Count - 1
            For t = 0 To _obj.Prisms(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Prisms(i)(t)), _result)
                _obj.Prisms(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Hexagonals.Count - 1
            For t = 0 To _obj.Hexagonals(i).Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Hexagonals(i)(t)), _result)
                _obj.Hexagonals(i)(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Circles.Count - 1
            For t = 0 To _obj.Circles(i).DefiningIndexes.Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Circles(i).DefiningIndexes(t)), _result)
                _obj.Circles(i).DefiningIndexes(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Cylinders.Count - 1
            For t = 0 To _obj.Cylinders(i).DefiningIndexes.Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Cylinders(i).DefiningIndexes(t)), _result)
                _obj.Cylinders(i).DefiningIndexes(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Polys.Count - 1
            For t = 0 To _obj.Polys(i).DefiningIndexes.Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Polys(i).DefiningIndexes(t)), _result)
                _obj.Polys(i).DefiningIndexes(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
        For i = 0 To _obj.Nurbs.Count - 1
            For t = 0 To _obj.Nurbs(i).KnotPoints.Length - 1
                Dim rv = Vector3.TransformPosition(_positions(_obj.Nurbs(i).KnotPoints(t)), _result)
                _obj.Nurbs(i).KnotPoints(t) = GetOrAddVertex(indexPoints, rv)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Keeps _positions and the lookup in step. A new point gets the old Count as its index, so
    ''' with 10 positions it becomes index 10.
    ''' </summary>
    Private Function GetOrAddVertex(ByRef _indexPoints As Dictionary(Of Vector3, Integer), ByVal p As Vector3) As Integer
        Dim _index As Integer
        If _indexPoints.TryGetValue(p, _index) Then Return _index
        _index = _positions.Count
        _positions.Add(p)
        _indexPoints.Add(p, _index)
        Return _index
    End Function

    ''' <summary>
    ''' No length or terminator is written, so the reader must know where the text ends.
    ''' </summary>
    Private Sub WriteString(ByRef output As MemoryStream, ByVal txt As String)
        Dim _array As Byte() = _textEncoding.GetBytes(txt)
        output.Write(_array, 0, _array.Length)
    End Sub

    ''' <summary>
    ''' Alpha is dropped, and the three bytes are written as red, green, blue.
    ''' </summary>
    Private Sub WriteColor(ByRef output As MemoryStream, ByVal c As Color)
        Dim _array As Byte() = New Byte(2) {}
        _array(0) = c.R : _array(1) = c.G : _array(2) = c.B
        output.Write(_array, 0, 3)
    End Sub

    Private Sub WriteStringLines(ByRef output As MemoryStream, ByVal txt() As String)
        For Each _txt As String In txt
            Dim _array As Byte() = _textEncoding.GetBytes(_txt)
            output.Write(_array, 0, _array.Length)
            ' Each string is followed only by the first byte of _keyBytes, so _keyBytes must not
            ' be empty.
            output.Write(_keyBytes, 0, 1)
        Next
    End Sub

    ''' <summary>
    ''' The suffix is written after every item, including the last one.
    ''' </summary>
    Private Sub WriteStringsWithSuffix(ByRef output As MemoryStream, ByVal txt() As String, ByVal txt2 As String)
        For Each _txt As String In txt
            Dim _array As Byte() = _textEncoding.GetBytes(_txt)
            output.Write(_array, 0, _array.Length)
            _array = _textEncoding.GetBytes(txt2)
            output.Write(_array, 0, _array.Length)
        Next
    End Sub

    ''' <summary>
    ''' The byte order follows the machine, as BitConverter does.
    ''' </summary>
    Private Sub WriteInt(ByRef output As MemoryStream, ByVal i As Integer)
        Dim _array As Byte() = BitConverter.GetBytes(i)
        output.Write(_array, 0, 4)
    End Sub

    ''' <summary>
    ''' maxbytes must be 0 to 4, and the bytes follow the machine's order. On little-endian
    ''' hardware, 258 with maxbytes 2 writes 02 01.
    ''' </summary>
    Private Sub WriteIntPartial(ByRef output As MemoryStream, ByVal i As Integer, ByVal maxbytes As Integer)
        Dim _array As Byte() = BitConverter.GetBytes(i)
        output.Write(_array, 0, maxbytes)
    End Sub

    Private Sub WriteLong(ByRef output As MemoryStream, ByVal i As Long)
        Dim _array As Byte() = BitConverter.GetBytes(i)
        output.Write(_array, 0, 8)
    End Sub

    Private Sub WriteFloat(ByRef output As MemoryStream, ByVal f As Single)
        Dim _array As Byte() = BitConverter.GetBytes(f)
        output.Write(_array, 0, 4)
    End Sub

    Private Sub WriteByte(ByRef output As MemoryStream, ByVal s As Byte)
        output.Write(New Byte() {s}, 0, 1)
    End Sub
 End Class

End Namespace
