' Serialises a set of bodies, their shared vertex list and optional per-vertex colours into one
' in-memory file made of text markers and packed binary data. A single method writes, in order, a
' header, a model block, one location record per body, a table of contents of fixed-width offset
' slots, the raw vertices, the vertex colours and each body's shape index data. It notes the
' stream offset of every table slot and fills it in with WriteHexLongAt once the matching data
' section is reached, so the table has to be written before any of the data it points to. Bodies
' marked as clones get a location record that points at another body and carry no geometry counts.
Imports System.Drawing
Imports System.IO
Imports OpenTK

Namespace BraveRia

Partial Public Class PolyFileWriter


#Region "Reader - Writer"


#Region "Writing Body Types"


#Region "Writing with memory streams"


    ''' <summary>
    ''' The params dictionary carries bounds, colours and extra attribute text, and both it and
    ''' vertexIndexColor may be Nothing. The returned stream holds the whole file, ending with
    ''' STR_DATA_END.
    ''' </summary>
    Public Function WriteToMemory(ByVal locations As List(Of Vector3), ByVal bodies As List(Of IBFData), ByVal params As Dictionary(Of String, String), Optional ByVal vertexIndexColor As Dictionary(Of Integer, Color) = Nothing) As MemoryStream

        Dim ms = New MemoryStream()

        Dim degree As Integer


        Dim minBox As Vector3
        Dim maxBox As Vector3
        Dim baseColor As String = ""
        Dim i As Integer
        Dim vertexColorBits As String
        Dim vertexColorBytes As Integer
        ' Each of these arrays holds, for each body, the stream offset of one table-of-contents
        ' slot. A slot is recorded while the table is written and filled in later with the offset
        ' where that shape section of that body begins or ends.
        Dim triStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim quadStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim tetStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim pyrStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim prisStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim hexStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim circlestartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim polyStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim polyEndPosition() As Long = New Long(bodies.Count - 1) {}
        Dim cylStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim nurbsStartPosition() As Long = New Long(bodies.Count - 1) {}
        Dim nurbsEndPosition() As Long = New Long(bodies.Count - 1) {}

        ' The clone flags are read once here, so both location passes below see the same value for
        ' each body.
        Dim isCloneByIndex As New Dictionary(Of Integer, Boolean)
        For i = 0 To bodies.Count - 1
            isCloneByIndex.Add(i, bodies(i).IsClone)
        Next

        ' A missing params dictionary is treated as empty, so every lookup below falls back to its
        ' default.
        If params Is Nothing Then params = New Dictionary(Of String, String)

        Dim minBoxattr As String = ""
        Dim maxBoxattr As String = ""
        If params.TryGetValue("MinBox", minBoxattr) = False Then minBoxattr = ""
        If params.TryGetValue("MaxBox", maxBoxattr) = False Then maxBoxattr = ""
        ' The model base colour falls back to DEFAULT_COLOR when the key is absent.
        If params.TryGetValue("BaseColor", baseColor) = False Then baseColor = DEFAULT_COLOR

        ' Bounds are computed from the geometry unless both MinBox and MaxBox are given and both
        ' parse. In that case they are used as given and only the shape count is worked out for
        ' degree.
        If minBoxattr = "" OrElse maxBoxattr = "" Then
            degree = ComputeIndexedBounds(locations, bodies, minBox, maxBox)
        Else
            If TryParseVector3(minBoxattr, minBox) = False OrElse TryParseVector3(maxBoxattr, maxBox) = False Then
                degree = ComputeIndexedBounds(locations, bodies, minBox, maxBox)
            Else
                degree = CountShapes(bodies)
            End If
        End If

        ' The highest vertex index, which is Count - 1, sets how many bytes each vertex index
        ' takes in the shape data. For example, 300 vertices give a highest index of 299, so 16
        ' bits and 2 bytes per index. An empty list gives -1, which falls in the first case and
        ' yields 1 byte.
        Select Case locations.Count - 1
            Case Is < 256
                vertexColorBits = "8"
                vertexColorBytes = 1
            Case Is < 65536
                vertexColorBits = "16"
                vertexColorBytes = 2
            Case Is < 16777216
                vertexColorBits = "24"
                vertexColorBytes = 3
            Case Else
                vertexColorBits = "32"
                vertexColorBytes = 4
        End Select

        ' Turned into a bit count (8, 16, 24 or 32) from the highest colour key. For example, a
        ' highest key of 1000 gives 16. The bit count goes into the header, and each colour key
        ' is written in that many bits, a byte for every eight.
        Dim VertexIndexColorLength As Integer = GetHighestColorKey(vertexIndexColor)
        Select Case VertexIndexColorLength
            Case Is < 256
                VertexIndexColorLength = 8
            Case Is < 65536
                VertexIndexColorLength = 8 * 2
            Case Is < 16777216
                VertexIndexColorLength = 8 * 3
            Case Else
                VertexIndexColorLength = 8 * 4
        End Select

        ' The header markers are written in this fixed sequence, so the order of these calls is
        ' part of the file layout.
        WriteString(ms, STR_BEGIN)
        WriteString(ms, STR_P_BEGIN)
        WriteString(ms, STR_HEADER)
        WriteString(ms, STR_BODY_BEGIN)
        WriteString(ms, STR_BODIES_VERSION)
        WriteString(ms, STR_N_BODIES & bodies.Count.ToString(_cultureInfo) & ">")
        WriteString(ms, STR_N_VERTEXS & locations.Count.ToString(_cultureInfo) & ">")
        ' With no colour dictionary a fixed zero-colour marker is written; otherwise the number of
        ' coloured vertices is written.
        If vertexIndexColor Is Nothing Then
            WriteString(ms, STR_VERTEX_INDEX_COLOR_N0)
        Else
            WriteString(ms, STR_N_VERTEX_INDEX_COLOR & vertexIndexColor.Count.ToString(_cultureInfo) & ">")
        End If
        ' The colour-key bit width worked out above goes under the STR_BASE_COLOR marker, and the
        ' vertex-index bit width goes into the table-of-contents link on the next line.
        WriteString(ms, STR_BASE_COLOR & VertexIndexColorLength.ToString(_cultureInfo) & ">")
        WriteString(ms, STR_BODY_TABLE_OF_CONTENTS_LINK & vertexColorBits & STR_CONTENTS_LINK_TOC_VERSION)
        WriteString(ms, STR_BODY_BODY_INDEX_DEGREE & degree.ToString(_cultureInfo) & STR_DEGREE_END)
        WriteString(ms, STR_BOUNDING_BOX_MIN & minBox.X.ToString(_cultureInfo) & STR_STRING_SEPARATOR & minBox.Y.ToString(_cultureInfo) & STR_STRING_SEPARATOR & minBox.Z.ToString(_cultureInfo) & ">")
        WriteString(ms, STR_BOUNDING_BOX_MAX & maxBox.X.ToString(_cultureInfo) & STR_STRING_SEPARATOR & maxBox.Y.ToString(_cultureInfo) & STR_STRING_SEPARATOR & maxBox.Z.ToString(_cultureInfo) & ">")

        Dim extra As String = ""
        ' Extra header attributes come as entries separated by "|", each with fields separated by
        ' ",". An entry with fewer than three fields is skipped and fields past the third are
        ' ignored. For example, "Tag,Name,x='1" is written as "<Tag name='Name' x='1'>".
        If params.TryGetValue("Params", extra) Then
            Dim extraParams() As String = extra.Split(New Char() {"|"c}, StringSplitOptions.None)
            For Each extraParam In extraParams
                Dim splitParam() As String = extraParam.Split(New Char() {","c}, StringSplitOptions.None)
                If splitParam.Length > 2 Then
                    WriteString(ms, "<" & splitParam(0) & " name='" & splitParam(1) & "' " & splitParam(2) & "'>")
                End If
            Next
        End If

        WriteString(ms, STR_BODY_END)

        WriteString(ms, STR_MODEL)

        WriteString(ms, STR_VERTEX)
        WriteString(ms, STR_X_VALUE)
        WriteString(ms, STR_BODY_BEGIN)
        WriteString(ms, STR_Y_VALUE)
        WriteString(ms, STR_Z_VALUE)
        WriteString(ms, STR_MODEL_BASE_COLOR & baseColor & STR_MODEL_BASE_COLOR_END)


        Dim extraSettings As String = ""
        ' Settings use the same entry and field format as Params, and the elements are written
        ' inside the model block.
        If params.TryGetValue("Settings", extraSettings) Then
            Dim extraParams() As String = extraSettings.Split(New Char() {"|"c}, StringSplitOptions.None)
            For Each extraParam In extraParams
                Dim splitParam() As String = extraParam.Split(New Char() {","c}, StringSplitOptions.None)
                If splitParam.Length > 2 Then
                    WriteString(ms, "<" & splitParam(0) & " name='" & splitParam(1) & "' " & splitParam(2) & "'>")
                End If
            Next
        End If


        WriteString(ms, STR_BODY_END)
        WriteString(ms, STR_MODEL_END)

        Dim hasVertexs As Boolean
        hasVertexs = True
        Dim strBodyIndex As String
        Dim bodyIndex As Integer = 0
        Dim passIndex As Integer
        ' Pass 0 writes the location records of the bodies that are not clones, and pass 1 writes
        ' those of the clones. All originals therefore come before any clone in the file, whatever
        ' their order in the list.
        For passIndex = 0 To 1
            If passIndex = 0 Then
                hasVertexs = True
            Else
                hasVertexs = False
            End If
            For i = 0 To bodies.Count - 1
                If hasVertexs Then
                    ' An original body refers to itself through its position in the bodies list.
                    strBodyIndex = i.ToString
                    If isCloneByIndex(i) Then
                        Continue For
                    End If
                Else
                    ' A clone refers to its source through CloneReferenceString rather than
                    ' through its own index.
                    strBodyIndex = bodies(i).CloneReferenceString
                    If isCloneByIndex(i) = False Then
                        Continue For
                    End If
                End If

                'write the body locations
                WriteString(ms, STR_BODY_LOCATION_INDEX & bodyIndex.ToString & STR_LOCATION_DEFINITION_STR)
                ' bodyIndex numbers the records in the order they are written across both passes,
                ' so it can differ from i. For example, bodies [A, clone B, C] give A as record 0
                ' with reference "0", C as record 1 with reference "2", and B as record 2 with B's
                ' clone reference.
                bodyIndex += 1
                WriteString(ms, STR_BODY_BODY_REFERENCE & strBodyIndex & STR_BODY_BODY_REFERENCE_END)
                Dim BaseColor1str As String = ""
                ' Per-body colours are looked up by the body's list index i, not by its record
                ' number, and fall back to DEFAULT_COLOR.
                If params.TryGetValue(BODY_BASE_COLOR & i.ToString, BaseColor1str) = False Then BaseColor1str = DEFAULT_COLOR
                WriteString(ms, STR_BODY_BODY_BASECOLOR_INDEX & BaseColor1str & STR_BODY_BODY_BASECOLOR_INDEX_END)

                WriteString(ms, STR_BODY_BEGIN)
                If hasVertexs Then
                    ' Only original bodies get the ten shape counts, written in this fixed order;
                    ' clone records carry none.
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_TRIANGLES & bodies(i).Triangles.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_QUADS & bodies(i).Quads.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_TETRAHEDRAL & bodies(i).Tets.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_PYRAMIDS & bodies(i).Pyramids.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_PRISMS & bodies(i).Prisms.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_HEXAGONALS & bodies(i).Hexagonals.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_POINTS & bodies(i).Circles.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_POLYS & bodies(i).Polys.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_ELLIPSES & bodies(i).Cylinders.Count & ">")
                    WriteString(ms, STR_BODY_GEOMETRY_CONTENT_NURBS & bodies(i).Nurbs.Count & ">")
                End If

                Dim model1color As String = ""

                If params.TryGetValue(MODEL_COLOR & i.ToString, model1color) = False Then model1color = DEFAULT_COLOR
                WriteString(ms, STR_BODY_MODEL_INDEX_COLOR & model1color & STR_BODY_MODEL_INDEX_COLOR_END)

                Dim modelStr As String = ""


                ' Model references use the opposite separators from Params: entries are split on
                ' "," and fields on "|". The rule of at least three fields per entry still
                ' applies.
                If params.TryGetValue(MODEL_REFERENCE & i.ToString, modelStr) Then
                    Dim splitModel() As String = modelStr.Split(New Char() {","c}, StringSplitOptions.None)
                    For Each modelPart In splitModel
                        Dim splitParam() As String = modelPart.Split(New Char() {"|"c}, StringSplitOptions.None)
                        If splitParam.Length > 2 Then
                            WriteString(ms, "<" & splitParam(0) & " name='" & splitParam(1) & "' " & splitParam(2) & "'>")
                        End If
                    Next
                End If
                WriteString(ms, STR_BODY_END)
                WriteString(ms, STR_BODY_LOCATION_END)
            Next
        Next

        ' we do it here so we can go backwards on the file lateron
        WriteString(ms, STR_BODY_TABLE_OF_CONTENTS_BREAK)
        WriteString(ms, STR_BODY_TABLE_OF_CONTENTS)
        WriteString(ms, STR_VERSION)

        ' This offset is noted before the table's body is written, and it is later filled with the
        ' offset where the vertex data starts.
        Dim tocFilePosition As Long = ms.Length
        WriteString(ms, STR_BODY_END)

        ' Each body gets twelve slots in this order: triangles, quads, tets, pyramids, prisms,
        ' hexagonals, circles, poly start, poly end, cylinders, nurbs start and nurbs end. Each
        ' offset is taken right after the link string, so it is where the placeholder text that
        ' follows begins.
        For i = 0 To bodies.Count - 1

            WriteString(ms, STR_BODY_LINKED_TRIANGLES & i.ToString & STR_LOCATION_DEFINITION_STR)
            triStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_TRIANGLE_FACE_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_QUADS & i.ToString & STR_LOCATION_DEFINITION_STR)
            quadStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_QUAD_FACE_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_TET & i.ToString & STR_LOCATION_DEFINITION_STR)
            tetStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_TET_FACE_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_PYRAMID & i.ToString & STR_LOCATION_DEFINITION_STR)
            pyrStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_PYRAMID_FACE_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_PRISMS & i.ToString & STR_LOCATION_DEFINITION_STR)
            prisStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_PRISM_FACE_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_HEXAGONALS & i.ToString & STR_LOCATION_DEFINITION_STR)
            hexStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_HEXAGONAL_FACE_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_CIRCLES & i.ToString & STR_LOCATION_DEFINITION_STR)
            circlestartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_CIRCLE_POINT_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_POINTS & i.ToString & STR_LOCATION_DEFINITION_STR)
            polyStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_POINT_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_POINTS_END & i.ToString & STR_LOCATION_DEFINITION_STR)
            polyEndPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_POINT_END_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_CYLINDER & i.ToString & STR_LOCATION_DEFINITION_STR)
            cylStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_ELLIPSE_POINT_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_NURBS & i.ToString & STR_LOCATION_DEFINITION_STR)
            nurbsStartPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_NURBS_POINT_START_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)

            WriteString(ms, STR_BODY_LINKED_NURBS_END & i.ToString & STR_LOCATION_DEFINITION_STR)
            nurbsEndPosition(i) = ms.Length  'this is at the postion for the 000000000000000000
            WriteString(ms, STR_E_NURBS_POINT_END_POSITION & i.ToString & STR_LOCATION_DEFINITION_END)
        Next

        WriteString(ms, STR_BODY_TABLE_OF_CONTENTS)

        WriteString(ms, STR_LINKED_GEOMETRY)
        WriteString(ms, STR_LINKED_VERSIONS)
        ' The current length is now the first byte after the table, which is where the vertex data
        ' begins, and it goes to the slot noted at tocFilePosition.
        WriteHexLongAt(ms, ms.Length, tocFilePosition, 16)

        ' Vertices are written in list order, so an index k in the shape data below refers to the
        ' k-th location.
        For Each location As Vector3 In locations
            WriteVector3(ms, location)
        Next
        WriteString(ms, STR_VERTEX_DATA_END)

        If vertexIndexColor Is Nothing Then
            WriteString(ms, STR_NO_VERTEX_COLORS)
        Else
            WriteString(ms, STR_VERTEX_COLORS_BEGIN)
            ' Colour entries follow the dictionary's enumeration order. Each one is its key in the
            ' width chosen above followed by the colour from WriteColor.
            For Each indexColor As KeyValuePair(Of Integer, Color) In vertexIndexColor
                WriteIntPartial(ms, indexColor.Key, VertexIndexColorLength \ 8)
                WriteColor(ms, indexColor.Value)
            Next
            WriteString(ms, STR_VERTEX_COLORS_END)
        End If

        ' Body data is written in list order for every body, clones included, so slot i always
        ' belongs to body i and not to its location record number.
        For i = 0 To bodies.Count - 1

            WriteString(ms, STR_BODY_OBJECTS & i.ToString & STR_BODY_BODY_REFERENCE_END)


            WriteString(ms, STR_TRIANGLES)
            ' The current length is the start of this body's triangle data, and it is written into
            ' the triangle slot noted for body i.
            WriteHexLongAt(ms, ms.Length, triStartPosition(i), 16)

            ' Each shape array is flattened with every index in the vertex-index width. No
            ' per-shape length is written, so the array sizes are not recorded in the file.
            For Each triangles As Integer() In bodies(i).Triangles
                For Each triangle As Integer In triangles
                    WriteIntPartial(ms, triangle, vertexColorBytes)
                Next
            Next
            WriteString(ms, STR_BODY_TRIANGLES_INDEX_END)


            WriteString(ms, STR_QUADS)
            WriteHexLongAt(ms, ms.Length, quadStartPosition(i), 16)

            For Each quads As Integer() In bodies(i).Quads
                For Each quad As Integer In quads
                    WriteIntPartial(ms, quad, vertexColorBytes)
                Next
            Next
            WriteString(ms, STR_BODY_QUADS_INDEX_END)


            WriteString(ms, STR_TETS)
            WriteHexLongAt(ms, ms.Length, tetStartPosition(i), 16)

            For Each tets As Integer() In bodies(i).Tets
                For Each tet As Integer In tets
                    WriteIntPartial(ms, tet, vertexColorBytes)
                Next
            Next
            WriteString(ms, STR_BODY_TETS_INDEX_END)


            WriteString(ms, STR_PYRAMIDS)
            WriteHexLongAt(ms, ms.Length, pyrStartPosition(i), 16)

            For Each pyramids As Integer() In bodies(i).Pyramids
                For Each pyramid As Integer In pyramids
                    WriteIntPartial(ms, pyramid, vertexColorBytes)
                Next
            Next
            WriteString(ms, STR_BODY_PYRAMIDS_INDEX_END)


            WriteString(ms, STR_PRISMS)
            WriteHexLongAt(ms, ms.Length, prisStartPosition(i), 16)

            For Each prisms As Integer() In bodies(i).Prisms
                For Each prism As Integer In prisms
                    WriteIntPartial(ms, prism, vertexColorBytes)
                Next
            Next
            WriteString(ms, STR_BODY_PRISMS_INDEX_END)


            WriteString(ms, STR_HEXAGONALS)
            WriteHexLongAt(ms, ms.Length, hexStartPosition(i), 16)

            For Each hexagonals As Integer() In bodies(i).Hexagonals
                For Each hexagonal As Integer In hexagonals
                    WriteIntPartial(ms, hexagonal, vertexColorBytes)
                Next
            Next
            WriteString(ms, STR_BODY_THEXAGONALS_INDEX_END)


            WriteString(ms, STR_CIRCLES)
            WriteHexLongAt(ms, ms.Length, circlestartPosition(i), 16)

            ' Every circle begins with one flag byte, 1 when IsFullCircle is set and 0 otherwise,
            ' followed by its defining indexes.
            For Each circles As IBFData.Circle In bodies(i).Circles
                If circles.IsFullCircle Then
                    WriteByte(ms, CByte(1)) ' we want a start byte, which is full circle 1
                Else
                    WriteByte(ms, CByte(0))
                End If

                For Each circle As Integer In circles.DefiningIndexes
                    WriteIntPartial(ms, circle, vertexColorBytes)
                Next
            Next
            WriteString(ms, STR_BODY_CIRCLES_INDEX_END)


            WriteString(ms, STR_POINTS)
            WriteHexLongAt(ms, ms.Length, polyStartPosition(i), 16)

            For Each polys As IBFData.Poly In bodies(i).Polys

                ' Polys have varying lengths, so each one is prefixed with its index count in 4
                ' bytes. For example, a poly of 5 indices over 300 vertices takes 4 + 5 × 2 = 14
                ' bytes.
                WriteIntPartial(ms, polys.DefiningIndexes.Length, 4)

                For Each poly As Integer In polys.DefiningIndexes
                    WriteIntPartial(ms, poly, vertexColorBytes)
                Next
            Next
            ' Along with its start, the poly section's end offset is written into its second slot,
            ' which bounds the variable-length data.
            WriteHexLongAt(ms, ms.Length, polyEndPosition(i), 16)
            WriteString(ms, STR_BODY_POLYS_INDEX_END)


            WriteString(ms, STR_CYLINDERS)
            WriteHexLongAt(ms, ms.Length, cylStartPosition(i), 16)

            ' Cylinders use the same layout as circles: a flag byte from IsFullcylinderBase, then
            ' their defining indexes.
            For Each cylinders As IBFData.Cylinder In bodies(i).Cylinders
                If cylinders.IsFullcylinderBase Then
                    WriteByte(ms, CByte(1))
                Else
                    WriteByte(ms, CByte(0))
                End If

                For Each cylinder As Integer In cylinders.DefiningIndexes
                    WriteIntPartial(ms, cylinder, vertexColorBytes)
                Next
            Next
            WriteString(ms, STR_BODY_CYLINDER_INDEX_END)

            WriteString(ms, STR_NURBS)
            WriteHexLongAt(ms, ms.Length, nurbsStartPosition(i), 16)

            For Each nurb As IBFData.NurbSurface In bodies(i).Nurbs

                ' The U and V counts are combined by HashByte into one byte, which is then written
                ' in a 2-byte field.
                Dim countCombined As Byte = HashByte(nurb.CountU, nurb.CountV, 4)
                WriteIntPartial(ms, countCombined, 2)

                ' Knot points are written in the same width as vertex indices.
                For Each knot As Integer In nurb.KnotPoints
                    WriteIntPartial(ms, knot, vertexColorBytes)
                Next
            Next
            ' Nurbs records vary in length, so like polys their section end offset is filled into
            ' the second nurbs slot.
            WriteHexLongAt(ms, ms.Length, nurbsEndPosition(i), 16)

            WriteString(ms, STR_BODY_AREA_CLOSE)
            WriteString(ms, STR_BODY_AREA_DATA_CLOSE)

        Next

        WriteString(ms, STR_DATA_END)

        ' The stream is returned without being closed, and the caller owns it.
        Return ms
    End Function

#End Region

#End Region

#End Region

End Class

End Namespace
