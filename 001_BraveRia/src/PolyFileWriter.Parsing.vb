' Helpers for PolyFileWriter that count shapes across a list of body data, find the largest key in
' a color map, turn bracketed comma-separated text into OpenTK vectors, quaternions and matrices,
' and read element name/value pairs from an XML file into _metadata. TryParseQuaternion and
' TryParseMatrix4 both go through TryParseVector4, so they share its bracket stripping and its
' rule that a component that won't parse becomes zero. LoadMetadata replaces _metadata on every
' call and keeps whatever it gathered before a read error or the end of an "executable" element.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports OpenTK

Namespace BraveRia
Partial Public Class PolyFileWriter

#Region "Generic Methoden"

    Private Function CountShapes(ByVal bodies As List(Of IBFData)) As Integer
        ' The loop skips the first and last bodies and adds 2 in their place. With 5 bodies only
        ' indices 1 to 3 are summed; with 0, 1 or 2 bodies the loop never runs and the result is
        ' 2.
        Dim c As Integer = 1 * 2 'First Index and last incomplete 
        For i As Integer = 1 To bodies.Count - 2
            c += bodies(i).Circles.Count
            c += bodies(i).Cylinders.Count
            c += bodies(i).Hexagonals.Count
            c += bodies(i).Nurbs.Count
            c += bodies(i).Polys.Count
            c += bodies(i).Prisms.Count
            c += bodies(i).Pyramids.Count
            c += bodies(i).Quads.Count
            c += bodies(i).Tets.Count
            c += bodies(i).Triangles.Count
        Next
        Return c
    End Function

    Private Function GetHighestColorKey(ByVal colors As Dictionary(Of Integer, Color)) As Integer
        ' Starting at 0 means a null or empty map, or one with only negative keys, gives 0.
        Dim maxValue As Integer = 0
        If colors IsNot Nothing AndAlso colors.Count > 0 Then
            For Each sV As KeyValuePair(Of Integer, Color) In colors
                If sV.Key > maxValue Then
                    maxValue = sV.Key
                End If
            Next
        End If
        Return maxValue
    End Function

    ''' <summary>
    ''' All brackets are removed and the rest is split on commas. At least three pieces are needed
    ''' and any extra are ignored. A piece that won't parse becomes 0 but the result is still True,
    ''' so "(1, x, 3)" gives (1, 0, 3). Null text fails at the first Replace and the exception goes
    ''' to the caller.
    ''' </summary>
    Private Function TryParseVector3(ByVal text As String, ByRef vector As Vector3) As Boolean
        Try
            text = text.Replace("(", "")
            text = text.Replace(")", "")
            text = text.Replace("]", "")
            text = text.Replace("[", "")
            text = text.Replace("{", "")
            text = text.Replace("}", "")

            Dim values As String() = text.Split(New Char() {","c}, StringSplitOptions.None)
            If values.Length > 2 Then
                vector = New Vector3()
                Dim tmp As Single
                If Single.TryParse(values(0), tmp) Then
                    vector.X = tmp
                Else
                    vector.X = 0
                End If
                If Single.TryParse(values(1), tmp) Then
                    vector.Y = tmp
                Else
                    vector.Y = 0
                End If
                If Single.TryParse(values(2), tmp) Then
                    vector.Z = tmp
                Else
                    vector.Z = 0
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works like TryParseVector3 but needs at least four pieces, filling X, Y, Z and W in that
    ''' order.
    ''' </summary>
    Private Function TryParseVector4(ByVal text As String, ByRef vector As Vector4) As Boolean
        Try
            text = text.Replace("(", "")
            text = text.Replace(")", "")
            text = text.Replace("]", "")
            text = text.Replace("[", "")
            text = text.Replace("{", "")
            text = text.Replace("}", "")

            Dim values As String() = text.Split(New Char() {","c}, StringSplitOptions.None)
            If values.Length > 3 Then
                vector = New Vector4()
                Dim tmp As Single
                If Single.TryParse(values(0), tmp) Then
                    vector.X = tmp
                Else
                    vector.X = 0
                End If
                If Single.TryParse(values(1), tmp) Then
                    vector.Y = tmp
                Else
                    vector.Y = 0
                End If
                If Single.TryParse(values(2), tmp) Then
                    vector.Z = tmp
                Else
                    vector.Z = 0
                End If
                If Single.TryParse(values(3), tmp) Then
                    vector.W = tmp
                Else
                    vector.W = 0
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function TryParseQuaternion(ByVal text As String, ByRef rotation As Quaternion) As Boolean
        Try
            Dim v4 As Vector4
            If TryParseVector4(text, v4) Then
                Dim v3 As New Vector3(v4.X, v4.Y, v4.Z)
                ' The first three values form the axis and the fourth is the angle, so
                ' "(0,0,1,1.57)" turns 1.57 about Z.
                rotation = Quaternion.FromAxisAngle(v3, v4.W)
                Return True
            Else
                ' On failure the caller still gets a usable identity rotation.
                rotation = Quaternion.Identity
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Every bracket style becomes a brace before splitting on braces, so
    ''' "[(1,0,0,0),(0,1,0,0),(0,0,1,0),(0,0,0,1)]" breaks into row texts and commas. If fewer than
    ''' four rows parse, indexing v4List throws and the exception reaches the caller.
    ''' </summary>
    Private Function TryParseMatrix4(ByVal text As String, ByRef matrix As Matrix4) As Boolean
        Try
            text = text.Replace("]", "}")
            text = text.Replace("[", "{")
            text = text.Replace(")", "}")
            text = text.Replace("(", "{")

            Dim values As String() = text.Split(New Char() {"{"c, "}"c}, StringSplitOptions.None)
            Dim v4List As New List(Of Vector4)
            Dim v4 As Vector4
            If values.Length > 0 Then
                For Each item As String In values
                    Dim p = TryParseVector4(item, v4)
                    If p Then v4List.Add(v4)
                Next
                ' The first four pieces that parse become the matrix rows, in order; empty and
                ' comma-only pieces between the brackets are skipped.
                matrix = New Matrix4(v4List(0), v4List(1), v4List(2), v4List(3))
                Return True
            Else
                matrix = Matrix4.Identity
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Sub LoadMetadata(ByVal fileName As String)

        _metadata = New Dictionary(Of String, String)

        Dim o As MemoryStream = LoadTextStream(fileName, True)
        Dim r As New XmlTextReader(o)
        ' With no resolver, the reader doesn't fetch external resources such as DTDs referenced by
        ' the file.
        r.XmlResolver = Nothing
        Dim lastname As String = ""

        Dim lastReadWasValid As Boolean = True
        ' Any exception from Read ends the loop quietly, and the entries found so far are kept.
        While lastReadWasValid
            Try
                lastReadWasValid = r.Read()
            Catch ex As System.Text.DecoderFallbackException
                lastReadWasValid = False
                Exit While
            Catch ex As System.InvalidOperationException
                lastReadWasValid = False
                Exit While
            Catch ex As Exception
                lastReadWasValid = False
                Exit While
            End Try

            If r.NodeType = XmlNodeType.Comment Then
                Continue While
            End If

            ' The latest element name is held until the next node that has a value, which is
            ' stored under that name. So <Name>Tool</Name> adds "Name" = "Tool". Whitespace after
            ' a parent's start tag can also become that parent's value.
            If r.Name <> String.Empty AndAlso r.NodeType = XmlNodeType.Element Then
                lastname = r.Name
            End If
            If r.Value <> String.Empty OrElse r.NodeType = XmlNodeType.Text Then
                If lastname <> String.Empty Then
                    ' Add throws on a repeated element name, and that exception is outside the
                    ' try.
                    _metadata.Add(lastname, r.Value)
                    lastname = ""
                End If
            End If
            ' Reading stops at the end of the first "executable" element. A "commandalias" element
            ' is stored by its name attribute instead.
            If r.Name.ToLowerInvariant() = "executable" AndAlso r.NodeType = XmlNodeType.EndElement Then
                Exit While
            ElseIf r.Name.ToLowerInvariant() = "commandalias" AndAlso r.NodeType = XmlNodeType.Element Then
                _metadata.Add("CommandAlias", r.GetAttribute("name"))
                lastname = ""
            End If

        End While


        ' The version entries are dropped after reading, so callers never see them.
        If _metadata.ContainsKey("AssemblyVersion") Then
            _metadata.Remove("AssemblyVersion")
        End If
        If _metadata.ContainsKey("FixedVersion") Then
            _metadata.Remove("FixedVersion")
        End If
    End Sub

#End Region

End Class
End Namespace
