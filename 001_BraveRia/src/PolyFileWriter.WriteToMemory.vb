' Serializes a list of bodies into one in-memory stream made of markup text and binary records:
' first a preamble of counts and settings, then per-body descriptions, then an offset table, then
' the binary data. Fog and background vectors come from params when both parse, otherwise from
' ComputeBounds. AssignVertexIndices builds one shared vertex-to-index dictionary that both the
' vertex block and each body's triangle index list use. The offset table is written as
' 16-character zero placeholders whose positions are remembered, and the placeholders are
' overwritten through WriteHexLongAt as each later section is reached.
Imports System.Drawing
Imports System.IO
Imports OpenTK

Namespace BraveRia
Partial Public Class PolyFileWriter

    ''' <summary>
    ''' Each element of bodies is one lod, made of paths that are arrays of vertices. Params are
    ''' optional string settings, and vertexIndexColor, when given, adds a color table to the
    ''' output.
    ''' </summary>
    Public Function WriteToMemory(ByVal bodies As List(Of Vector3()()), ByVal params As Dictionary(Of String, String), Optional ByVal vertexIndexColor As Dictionary(Of Integer, Color) = Nothing) As MemoryStream

        Dim mem As New MemoryStream()
        Dim colorsCount As Integer = 0
        ' A Vector3 set to Nothing is the zero vector, so these stay (0,0,0) unless ComputeBounds
        ' or TryParseVector3 fills them.
        Dim background As Vector3 = Nothing
        Dim fog As Vector3 = Nothing

        Dim description As String = ""

        ' A null params is replaced by an empty dictionary, so every later TryGetValue simply
        ' misses and each fallback text is used.
        If params Is Nothing Then params = New Dictionary(Of String, String)

        Dim fov As Integer

        Dim backgroundColorStr As String = ""
        Dim fogColorStr As String = ""

        ' A missing key leaves an empty string, which the check below treats the same as an
        ' unparsable color.
        If Not params.TryGetValue("backgroundColor", backgroundColorStr) Then backgroundColorStr = ""
        If Not params.TryGetValue("fogColor", fogColorStr) Then fogColorStr = ""

        If Not params.TryGetValue("description", description) Then description = "i'm doing nothing yet."

        ' The params colors are used only when both are present and both parse. Otherwise
        ' ComputeBounds supplies both vectors and the color count, even if one of them parsed.
        If backgroundColorStr = "" OrElse fogColorStr = "" Then
            colorsCount = ComputeBounds(bodies, fog, background)
        Else
            ' Because of OrElse, an unparsable background skips parsing the fog string altogether.
            If (Not TryParseVector3(backgroundColorStr, background)) OrElse (Not TryParseVector3(fogColorStr, fog)) Then
                colorsCount = ComputeBounds(bodies, fog, background)
            Else
                ' With both colors given, only the count comes from CountShapes, and the vectors
                ' keep their parsed values.
                colorsCount = CountShapes(bodies)
            End If
        End If

        Dim vertexIndexVector As Dictionary(Of Vector3, Integer) = Nothing
        ' The dictionary filled here is read later for the vertex count, the vertex block and the
        ' triangle indices, so it must be non-null after this call.
        fov = AssignVertexIndices(bodies, vertexIndexVector)
        Dim fovName As String
        Dim bytesPerFov As Integer

        ' The smallest unsigned width that holds the returned value is chosen. For example, 300 is
        ' not below 256 but is below 65536, so it gives UnsignedShort with 2 bytes per index.
        If fov < 256 Then
            fovName = "UnsignedByte"
            bytesPerFov = 1
        ElseIf fov < 65536 Then
            fovName = "UnsignedShort"
            bytesPerFov = 2
        ElseIf fov < 16777216 Then
            fovName = "UnsignedInt24"
            bytesPerFov = 3
        Else
            fovName = "UnsignedInt"
            bytesPerFov = 4
        End If

        ' The variable first holds the highest color key and is then overwritten with the byte
        ' width for writing keys. For example, a highest key of 70000 becomes 3.
        Dim colorIndexCount As Integer = GetHighestColorKey(vertexIndexColor)

        If colorIndexCount < 256 Then
            colorIndexCount = 1
        ElseIf colorIndexCount < 65536 Then
            colorIndexCount = 2
        ElseIf colorIndexCount < 16777216 Then
            colorIndexCount = 3
        Else
            colorIndexCount = 4
        End If

        ' Everything up to the vertex block is plain text, so its only binary content is the hex
        ' offsets patched in later.
        WriteString(mem, "<BraveRiaBinaryFormat majorVersion=""1"" minorVersion=""0"">")
        WriteString(mem, "<preamble>")
        WriteString(mem, "<!-- colorsCount tells how many 24bit colors will follow. -->")
        WriteString(mem, "<!-- ""--"" -->")
        WriteString(mem, "<!-- bodiesCount tells how many bodies the file contains. -->")
        ' The counts are formatted with _cultureInfo, so their text does not depend on the
        ' machine's culture.
        WriteString(mem, "<set name=""bodiesCount"" value=""" & bodies.Count.ToString(_cultureInfo) & """ />")
        WriteString(mem, "<set name=""vertexCount"" value=""" & vertexIndexVector.Count.ToString(_cultureInfo) & """ />")
        If vertexIndexColor Is Nothing Then
            WriteString(mem, "<!-- vertexIndexColor is not defined in this file. -->")
        Else
            WriteString(mem, "<set name=""vertexIndexColorCount"" value=""" & vertexIndexColor.Count.ToString(_cultureInfo) & """ />")
        End If
        WriteString(mem, "<set name=""bytesPerColorIndex"" value=""" & colorIndexCount.ToString(_cultureInfo) & """ />")
        WriteString(mem, "<set name=""bytesPerFov"" value=""" & fovName & """ />")
        WriteString(mem, "<set name=""colorsCount"" value=""" & colorsCount.ToString(_cultureInfo) & """ />")
        ' Each vector is written as its three components separated by spaces, using the same
        ' culture.
        WriteString(mem, "<vector3 name=""fogPoint"" value=""" & fog.X.ToString(_cultureInfo) & " " & fog.Y.ToString(_cultureInfo) & " " & fog.Z.ToString(_cultureInfo) & """ />")
        WriteString(mem, "<vector3 name=""backgroundColor"" value=""" & background.X.ToString(_cultureInfo) & " " & background.Y.ToString(_cultureInfo) & " " & background.Z.ToString(_cultureInfo) & """ />")
        Dim paramString As String = ""
        ' The value is read as entries separated by semicolons, each in the form name=value=type.
        ' For example, "a=1=int;b=2" writes only a, because b splits into just two parts. Parts
        ' after the third are ignored.
        If params.TryGetValue("param", paramString) Then
            For Each param In paramString.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' Empty pieces are dropped, so "a==int" splits into two parts and is skipped.
                Dim parts = param.Split({"="c}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length > 2 Then
                    WriteString(mem, "<param name=""" & parts(0) & """ value=""" & parts(1) & """ type=""" & parts(2) & """ />")
                End If
            Next
        End If

        WriteString(mem, "<!-- end of the parameters -->")
        WriteString(mem, "</preamble>")

        'start the lods
        WriteString(mem, "<!-- start the lods -->")
        WriteString(mem, "<lods>")
        WriteString(mem, "<!-- ""--"" -->")
        WriteString(mem, "<date>2011-07-09</date>")
        WriteString(mem, "<!-- lodDefinition  -->")
        ' The description text is inserted as given, with the default text used when the key is
        ' absent.
        WriteString(mem, "<description>" & description & "</description>")

        Dim lodDefinition As String = ""
        ' The lodDefinition entries use the same name=value=type rule as the param entries above.
        If params.TryGetValue("lodDefinition", lodDefinition) Then
            For Each lod In lodDefinition.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts = lod.Split({"="c}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length > 2 Then
                    WriteString(mem, "<param name=""" & parts(0) & """ value=""" & parts(1) & """ type=""" & parts(2) & """ />")
                End If
            Next
        End If

        WriteString(mem, "<!-- end of the parameters -->")
        WriteString(mem, "</lods>")

        ' This pass writes only the descriptive header for each body. Its index i is the same lod
        ' number later used for the offset arrays and the binary sections.
        For i = 0 To bodies.Count - 1
            WriteString(mem, "<!-- lod " & i.ToString() & " -->")
            WriteString(mem, "<objectLOD name=""" & i.ToString() & """>")

            Dim lodTexture As String = ""
            ' The per-lod keys are built by appending the index, so lod 0 reads "lodTexture0",
            ' "lodDescription0" and "lodCustom0".
            If Not params.TryGetValue("lodTexture" & i.ToString(), lodTexture) Then lodTexture = "none"
            WriteString(mem, "<texture name=""" & lodTexture & """ />")

            WriteString(mem, "<!-- ""--"" -->")
            ' The primitiveLength counts every path in the body, including paths that are not
            ' written as triangles below.
            WriteString(mem, "<primitiveLists primitiveLength=""" & bodies(i).Length & """ />")

            WriteString(mem, "<!-- primitives have a lighting vector called normal, and one or more faces with a color attribute. -->")
            WriteString(mem, "<!-- each face has point or more vertices. -->")
            WriteString(mem, "<!-- globalNormals flag tells whether the normal array will be defind per face or per primitive.   -->")
            WriteString(mem, "<!-- by default, normals are globals (true).  -->")

            WriteString(mem, "<!-- uvs have a path and ontop of that a path.  -->")
            WriteString(mem, "<!-- for each primitive defined in the material, there will be a uv. -->")
            WriteString(mem, "<!-- the indexOffset specifies the start of the uv in the uv arrays. -->")
            WriteString(mem, "<!-- the uvLength specifies how many index offsets (also points) the uv consists of. -->")
            WriteString(mem, "<!-- faceLength specifies how many points the face consists of. -->")

            Dim lodDescription As String = ""
            Dim fallbackText As String
            If params.TryGetValue("lodDescription" & i.ToString(), lodDescription) Then
                fallbackText = lodDescription
            Else
                fallbackText = "undefined"
            End If
            WriteString(mem, "<param name=""description"" value=""" & fallbackText & """ />")

            Dim paramLodLine As String = ""
            If params.TryGetValue("lodCustom" & i.ToString(), paramLodLine) Then
                For Each param In paramLodLine.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim parts = param.Split({"="c}, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length > 2 Then
                        WriteString(mem, "<param name=""" & parts(0) & """ value=""" & parts(1) & """ type=""" & parts(2) & """ />")
                    End If
                Next
            End If

            WriteString(mem, "<!-- end of the parameters -->")
            WriteString(mem, "</objectLOD>")
        Next

        ' The arrays are declared with upper bound Count - 1, giving one slot per body. Each slot
        ' holds the stream position of a placeholder to overwrite later. With no bodies the arrays
        ' are empty and both lod loops are skipped.
        Dim lodPrimitiveOffsetPosition(bodies.Count - 1) As Long
        Dim lodVertexOffsetPosition(bodies.Count - 1) As Long
        Dim lodNormalOffsetPosition(bodies.Count - 1) As Long
        Dim lodColorOffsetPosition(bodies.Count - 1) As Long
        Dim lodUVOffsetPosition(bodies.Count - 1) As Long
        Dim lodFaceOffsetPosition(bodies.Count - 1) As Long
        Dim lodVertexOffsetIndexOffsetPosition(bodies.Count - 1) As Long
        Dim lodVertexOffsetIndexEndPosition(bodies.Count - 1) As Long
        Dim lodOptionOffsetPosition(bodies.Count - 1) As Long
        Dim lodTagOffsetPosition(bodies.Count - 1) As Long
        Dim lodTagEndPosition(bodies.Count - 1) As Long
        Dim lodActionOffsetPosition(bodies.Count - 1) As Long

        WriteString(mem, "<!-- to the lod         -->")
        WriteString(mem, "<!-- start remembering the memory map             -->")

        'start drawing on the lods
        WriteString(mem, "<lods>")

        ' The position is remembered before the line is written, so the binary-data placeholder
        ' begins exactly at startIBD.
        Dim startIBD As Long = mem.Length
        WriteString(mem, "0000000000000000 <!-- offset of the binary data -->")

        ' Each placeholder's position is taken right after the opening text of its value
        ' attribute, so the remembered position points at the first of its 16 zero characters.
        For i = 0 To bodies.Count - 1
            WriteString(mem, "<set name=""primitiveOffset"" lod=""" & i.ToString() & """ value=""")
            lodPrimitiveOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""primitiveOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""vertexOffset"" lod=""" & i.ToString() & """ value=""")
            lodVertexOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""vertexOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""normalOffset"" lod=""" & i.ToString() & """ value=""")
            lodNormalOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""normalOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""colorOffset"" lod=""" & i.ToString() & """ value=""")
            lodColorOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""colorOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""uvOffset"" lod=""" & i.ToString() & """ value=""")
            lodUVOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""uvOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""faceOffset"" lod=""" & i.ToString() & """ value=""")
            lodFaceOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""faceOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""vertexOffsetIndexOffset"" lod=""" & i.ToString() & """ value=""")
            lodVertexOffsetIndexOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""vertexOffsetIndexOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""vertexOffsetIndexEnd"" lod=""" & i.ToString() & """ value=""")
            lodVertexOffsetIndexEndPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""vertexOffsetIndexEnd" & i.ToString() & """ />")
            WriteString(mem, "<set name=""optionOffset"" lod=""" & i.ToString() & """ value=""")
            lodOptionOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""optionOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""tagOffset"" lod=""" & i.ToString() & """ value=""")
            lodTagOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""tagOffset" & i.ToString() & """ />")
            WriteString(mem, "<set name=""tagEnd"" lod=""" & i.ToString() & """ value=""")
            lodTagEndPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""tagEnd" & i.ToString() & """ />")
            WriteString(mem, "<set name=""actionOffset"" lod=""" & i.ToString() & """ value=""")
            lodActionOffsetPosition(i) = mem.Length
            WriteString(mem, "0000000000000000"" id=""actionOffset" & i.ToString() & """ />")
        Next

        WriteString(mem, "</lods>")
        WriteString(mem, "<!-- the binary data follows: the vertices, the vertexIndexColor array and the data of each lod. -->")
        WriteString(mem, "<vertices>")

        ' The current length, which is where the vertex records start, goes into the placeholder
        ' at startIBD. The width of 16 matches the 16 zeros reserved for it.
        WriteHexLongAt(mem, mem.Length, startIBD, 16)
        ' Vertices are written in the dictionary's key enumeration order, and nothing here sorts
        ' them by their assigned index.
        For Each v In vertexIndexVector.Keys
            WriteVector3(mem, v)
        Next

        WriteString(mem, "</vertices>")
        If vertexIndexColor Is Nothing Then
            WriteString(mem, "<!-- no vertexIndex->color definition. -->")
        Else
            WriteString(mem, "<vertexIndexColor>")
            For Each pair In vertexIndexColor
                ' Each color entry is its vertex key, written in the width computed above,
                ' followed by the color.
                WriteIntPartial(mem, pair.Key, colorIndexCount)
                WriteColor(mem, pair.Value)
            Next
            WriteString(mem, "</vertexIndexColor>")
        End If

        'now the vertices, to the respective lods.
        Dim currentLod As Integer = -1

        ' currentLod starts at -1, so the first body gets 0 and matches the index used when its
        ' placeholders were recorded.
        For Each body As Vector3()() In bodies
            currentLod += 1
            WriteString(mem, "<lod name=""" & currentLod.ToString() & """>")
            WriteString(mem, "<!-- the primitives  -->")
            ' The primitive offset of this lod is set to the point where its index data begins.
            WriteHexLongAt(mem, mem.Length, lodPrimitiveOffsetPosition(currentLod), 16)
            For Each path In body
                ' Only paths with exactly three vertices are written. For example, with
                ' bytesPerFov 1, a triangle whose vertices map to 5, 9 and 12 adds three bytes,
                ' while a four-vertex path adds nothing.
                If path.Length = 3 Then
                    For Each vertex In path
                        ' A vertex missing from the dictionary is skipped without any placeholder
                        ' value, so that triangle contributes fewer indices.
                        If vertexIndexVector.ContainsKey(vertex) Then
                            WriteIntPartial(mem, vertexIndexVector(vertex), bytesPerFov)
                        End If
                    Next
                End If
            Next
            WriteString(mem, "<!-- the vertices  -->")
            WriteString(mem, "<!-- the vertices follow the header once for all lods. -->")
            ' No per-lod vertex data follows, because vertices were written once for all lods.
            ' This offset and the ones below therefore mark positions separated only by comment
            ' text.
            WriteHexLongAt(mem, mem.Length, lodVertexOffsetPosition(currentLod), 16)

            WriteString(mem, "<!-- the normals  -->")
            WriteString(mem, "<!-- cross product of 2 vectors of a face -->")
            WriteHexLongAt(mem, mem.Length, lodNormalOffsetPosition(currentLod), 16)

            'all color attributes in the form of an array that references the vertexIndexColor() array.
            WriteString(mem, "<!-- the colors   -->")
            WriteString(mem, "<!-- only if vertexIndexColorCount > 0 -->")
            WriteHexLongAt(mem, mem.Length, lodColorOffsetPosition(currentLod), 16)

            WriteString(mem, "<!-- the uvs      -->")
            WriteString(mem, "<!-- one uv for each primitive -->")
            WriteHexLongAt(mem, mem.Length, lodUVOffsetPosition(currentLod), 16)

            WriteString(mem, "<!-- the faces    -->")
            WriteString(mem, "<!-- faceLength points for each face -->")
            WriteHexLongAt(mem, mem.Length, lodFaceOffsetPosition(currentLod), 16)

            WriteString(mem, "<!-- the vertex offsets   -->")
            WriteString(mem, "<!-- indexOffset of each uv -->")
            WriteHexLongAt(mem, mem.Length, lodVertexOffsetIndexOffsetPosition(currentLod), 16)

            WriteString(mem, "<!-- the primitive options -->")
            WriteString(mem, "<!-- panel effects, tags and actions -->")
            ' The vertex-offset-index end and the option offset are both given the same position,
            ' because nothing is written between them.
            WriteHexLongAt(mem, mem.Length, lodVertexOffsetIndexEndPosition(currentLod), 16)
            WriteHexLongAt(mem, mem.Length, lodOptionOffsetPosition(currentLod), 16)

            WriteString(mem, "<!-- the tags   -->")
            WriteString(mem, "<!-- one tag list for each primitive list -->")
            WriteHexLongAt(mem, mem.Length, lodTagOffsetPosition(currentLod), 16)

            WriteString(mem, "<!-- the actions   -->")
            WriteString(mem, "<!-- one action list for each primitive list -->")
            ' The tag end and the action offset also share one position, for the same reason.
            WriteHexLongAt(mem, mem.Length, lodTagEndPosition(currentLod), 16)
            WriteHexLongAt(mem, mem.Length, lodActionOffsetPosition(currentLod), 16)

            WriteString(mem, "</lod>")
            WriteString(mem, "<!-- end of the lod -->")
        Next

        WriteString(mem, "</BraveRiaBinaryFormat>")

        ' The stream is returned without being closed, so the caller owns it. Its position is left
        ' however the write helpers set it.
        Return mem
    End Function

End Class
End Namespace
