Imports System.IO
Imports OpenTK
Imports System.Drawing
Imports Support

Namespace BraveRia
Partial Public Class PolyFileWriter


    Private Sub ReadVertices(ByVal FileName As String)
        Dim Data As String = ""
        Dim i As Integer
        Dim longitud As Long
        Dim TrianglesCount As Integer
        Dim VertexSize As Single
        ' Each call replaces the position list, so positions from an earlier read are dropped, not
        ' appended to.
        _positions = New List(Of Vector3)

        Using binStream As FileStream = ReadBinStream(FileName)

            ' If this key is absent, i keeps its Integer default of 0. Integer.Parse throws
            ' FormatException on text that is not a whole number.
            If _positionProperties.TryGetValue(StringTable.ReadString(5954), Data) Then i = Integer.Parse(Data)
            ' Single.Parse uses the current culture's number format. When the key is absent, a
            ' stored default scale is used instead.
            If _positionProperties.TryGetValue(StringTable.ReadString(5973), Data) Then VertexSize = Single.Parse(Data) Else VertexSize = IntLiterals.ReadSingle(2868)
            ' The triangle count sets where the vertex section ends. A missing or non-numeric
            ' value stops the read here, before any vertex is added.
            TrianglesCount = Integer.Parse(_metadata(StringTable.ReadString(5984)))

            ' The two Select blocks have the same layout. The second block only multiplies each
            ' decoded vector by VertexSize, so the scale is skipped when VertexSize equals the
            ' stored Single. If i matches no Case in either block, no positions are added.
            If VertexSize = IntLiterals.ReadSingle(2872) Then
                Select Case i
                    Case IntLiterals.ReadInt32(2876)
                        ' The section end is _dataOffset plus a per-triangle byte count times
                        ' TrianglesCount, less a stored adjustment. The other cases use the same
                        ' form with their own stored numbers.
                        longitud = _dataOffset + TrianglesCount * IntLiterals.ReadInt32(2884) - IntLiterals.ReadInt32(2888)
                        ' The loop variable is an absolute file offset, and its upper bound is
                        ' clamped to the last byte of the file. Example: if longitud is 400 but
                        ' the file is 150 bytes long, no pass starts past offset 149.
                        For p = _dataOffset To Math.Min(longitud, binStream.Length - 1) Step IntLiterals.ReadInt32(2908)
                            ' A new buffer is made on every pass, so each decoded vector is built
                            ' from its own bytes only.
                            Dim vertArray(IntLiterals.ReadInt32(2892) - 1) As Byte
                            binStream.Seek(p, CType(IntLiterals.ReadInt32(2896), SeekOrigin))
                            binStream.Read(vertArray, IntLiterals.ReadInt32(2900), IntLiterals.ReadInt32(2904))
                            ' ReadNormalizedVector3 takes one byte from each of three slots and
                            ' scales it into the 0 to 1 range.
                            Dim punto As New Vector3(ReadNormalizedVector3(vertArray))
                            _positions.Add(punto)
                        Next
                    Case IntLiterals.ReadInt32(2876) + 1
                        longitud = _dataOffset + TrianglesCount * IntLiterals.ReadInt32(2912) - IntLiterals.ReadInt32(2916)
                        For p = _dataOffset To Math.Min(longitud, binStream.Length - 1) Step IntLiterals.ReadInt32(2936)
                            Dim vertArray(IntLiterals.ReadInt32(2920) - 1) As Byte
                            binStream.Seek(p, CType(IntLiterals.ReadInt32(2924), SeekOrigin))
                            binStream.Read(vertArray, IntLiterals.ReadInt32(2928), IntLiterals.ReadInt32(2932))
                            ' Half-precision components are widened to Single by ReadHalfVector3.
                            Dim punto As New Vector3(ReadHalfVector3(vertArray))
                            _positions.Add(punto)
                        Next
                    Case IntLiterals.ReadInt32(2876) + 3
                        longitud = _dataOffset + TrianglesCount * IntLiterals.ReadInt32(2940) - IntLiterals.ReadInt32(2944)
                        For p = _dataOffset To Math.Min(longitud, binStream.Length - 1) Step IntLiterals.ReadInt32(2964)
                            Dim vertArray(IntLiterals.ReadInt32(2948) - 1) As Byte
                            binStream.Seek(p, CType(IntLiterals.ReadInt32(2952), SeekOrigin))
                            binStream.Read(vertArray, IntLiterals.ReadInt32(2956), IntLiterals.ReadInt32(2960))
                            Dim punto As Vector3 = ReadSingleVector3(vertArray)
                            _positions.Add(punto)
                        Next
                    Case IntLiterals.ReadInt32(2880)
                        longitud = _dataOffset + TrianglesCount * IntLiterals.ReadInt32(2968) - IntLiterals.ReadInt32(2972) 'Se lee diferente porque los valores son hasta 2^52 y no 2^32
                        For p = _dataOffset To Math.Min(longitud, binStream.Length - 1) Step IntLiterals.ReadInt32(2992)
                            Dim vertArray(IntLiterals.ReadInt32(2976) - 1) As Byte
                            binStream.Seek(p, CType(IntLiterals.ReadInt32(2980), SeekOrigin))
                            binStream.Read(vertArray, IntLiterals.ReadInt32(2984), IntLiterals.ReadInt32(2988))
                            ' ReadDoubleVector3 narrows each Double component to Single, so
                            ' precision beyond Single is lost here.
                            Dim punto As New Vector3(ReadDoubleVector3(vertArray))
                            _positions.Add(punto)
                        Next
                End Select

            Else  'Se implementa el vertexscale.

                Select Case i
                    Case IntLiterals.ReadInt32(2996)
                        longitud = _dataOffset + TrianglesCount * IntLiterals.ReadInt32(3004) - IntLiterals.ReadInt32(3008)
                        For p = _dataOffset To Math.Min(longitud, binStream.Length - 1) Step IntLiterals.ReadInt32(3028)
                            Dim vertArray(IntLiterals.ReadInt32(3012) - 1) As Byte
                            binStream.Seek(p, CType(IntLiterals.ReadInt32(3016), SeekOrigin))
                            binStream.Read(vertArray, IntLiterals.ReadInt32(3020), IntLiterals.ReadInt32(3024))
                            ' The normalized 0 to 1 components are multiplied by VertexSize, which
                            ' sets the range of the positions.
                            Dim punto As New Vector3(ReadNormalizedVector3(vertArray) * VertexSize)
                            _positions.Add(punto)
                        Next
                    Case IntLiterals.ReadInt32(2996) + 1
                        longitud = _dataOffset + TrianglesCount * IntLiterals.ReadInt32(3032) - IntLiterals.ReadInt32(3036)
                        For p = _dataOffset To Math.Min(longitud, binStream.Length - 1) Step IntLiterals.ReadInt32(3056)
                            Dim vertArray(IntLiterals.ReadInt32(3040) - 1) As Byte
                            binStream.Seek(p, CType(IntLiterals.ReadInt32(3044), SeekOrigin))
                            binStream.Read(vertArray, IntLiterals.ReadInt32(3048), IntLiterals.ReadInt32(3052))
                            Dim punto As New Vector3(ReadHalfVector3(vertArray) * VertexSize)
                            _positions.Add(punto)
                        Next
                    Case IntLiterals.ReadInt32(2996) + 3
                        longitud = _dataOffset + TrianglesCount * IntLiterals.ReadInt32(3060) - IntLiterals.ReadInt32(3064)
                        For p = _dataOffset To Math.Min(longitud, binStream.Length - 1) Step IntLiterals.ReadInt32(3084)
                            Dim vertArray(IntLiterals.ReadInt32(3068) - 1) As Byte
                            binStream.Seek(p, CType(IntLiterals.ReadInt32(3072), SeekOrigin))
                            binStream.Read(vertArray, IntLiterals.ReadInt32(3076), IntLiterals.ReadInt32(3080))
                            Dim punto As New Vector3(ReadSingleVector3(vertArray) * VertexSize)
                            _positions.Add(punto)
                        Next
                    Case IntLiterals.ReadInt32(3000)
                        longitud = _dataOffset + TrianglesCount * IntLiterals.ReadInt32(3088) - IntLiterals.ReadInt32(3092) 'Se lee diferente porque los valores son hasta 2^52 y no 2^32
                        For p = _dataOffset To Math.Min(longitud, binStream.Length - 1) Step IntLiterals.ReadInt32(3112)
                            Dim vertArray(IntLiterals.ReadInt32(3096) - 1) As Byte
                            binStream.Seek(p, CType(IntLiterals.ReadInt32(3100), SeekOrigin))
                            binStream.Read(vertArray, IntLiterals.ReadInt32(3104), IntLiterals.ReadInt32(3108))
                            Dim punto As New Vector3(ReadDoubleVector3(vertArray) * VertexSize)
                            _positions.Add(punto)
                        Next
                End Select
            End If 'VertexSize

        End Using
    End Sub

    Private Sub ReadPalette(ByVal FileName As String)
        Dim ColorCount1 As Integer
        Dim OriginBinCompression As Long
        ' The colour map is rebuilt on every call. If ColorCount1 matches no Case below, the map
        ' stays empty.
        _overrideColors = New Dictionary(Of Integer, Color)
        Dim i As Integer
        Dim Data As String = ""
        Dim Triangles As Int32
        Dim ColorCount As Integer

        ' ColorCount starts from the metadata value, or from a stored default when the key is
        ' absent.
        If _metadata.TryGetValue(StringTable.ReadString(6011), Data) Then ColorCount = Integer.Parse(Data) Else ColorCount = IntLiterals.ReadInt32(3116)

        If _metadata.TryGetValue(StringTable.ReadString(6042), Data) Then
            ColorCount1 = Integer.Parse(Data)
            ' A compound assignment evaluates its whole right side first, so ColorCount is
            ' multiplied by the sum, not multiplied and then added to.
            ColorCount *= ColorCount1 + IntLiterals.ReadInt32(3120) 'Si el modelo tiene varios array colors
        Else
            ' This replaces the count taken above, and ColorCount1 stays 0, which then selects the
            ' Case below whose stored value is 0, if there is one.
            ColorCount = IntLiterals.ReadInt32(3124) 'Si el modelo no tiene array colors
        End If

        ' Unlike ReadVertices, a missing encoding key here falls back to a stored default rather
        ' than 0.
        If _positionProperties.TryGetValue(StringTable.ReadString(5954), Data) Then i = Integer.Parse(Data) Else i = IntLiterals.ReadInt32(3128)
        Triangles = Integer.Parse(_metadata(StringTable.ReadString(5984)))

        ' This repeats ReadVertices' end-of-section arithmetic for each encoding, so the palette
        ' is read from where the vertex data ends. If i matches no Case, OriginBinCompression
        ' stays 0.
        Select Case i
            Case IntLiterals.ReadInt32(3132)
                OriginBinCompression = _dataOffset + Triangles * IntLiterals.ReadInt32(3140) - IntLiterals.ReadInt32(3144)
            Case IntLiterals.ReadInt32(3132) + 1
                OriginBinCompression = _dataOffset + Triangles * IntLiterals.ReadInt32(3148) - IntLiterals.ReadInt32(3152)
            Case IntLiterals.ReadInt32(3132) + 3
                OriginBinCompression = _dataOffset + Triangles * IntLiterals.ReadInt32(3156) - IntLiterals.ReadInt32(3160)
            Case IntLiterals.ReadInt32(3136)
                OriginBinCompression = _dataOffset + Triangles * IntLiterals.ReadInt32(3164) - IntLiterals.ReadInt32(3168)
        End Select
        ' The start moves past a marker whose length is that of the table string.
        OriginBinCompression += StringTable.ReadString(6075).Length

        Dim colorStream() As Byte

        Using binStream As FileStream = ReadBinStream(FileName)
            ' The count is clamped to the bytes left after the start offset, and never below zero.
            ' Example: a 1000-byte file with a start at 900 and ColorCount 150 gives ColorCount
            ' 100.
            If ColorCount > binStream.Length - OriginBinCompression Then ColorCount = CInt(Math.Max(binStream.Length - OriginBinCompression, 0L))
            ' The buffer length comes from the clamped ColorCount with two stored adjustments. The
            ' loops below index from colorStream.Length, not from ColorCount.
            ReDim colorStream(ColorCount - IntLiterals.ReadInt32(3172) + IntLiterals.ReadInt32(3176) - 1)
            binStream.Seek(OriginBinCompression, CType(IntLiterals.ReadInt32(3180), SeekOrigin))
            binStream.Read(colorStream, IntLiterals.ReadInt32(3184), ColorCount)
        End Using

        ' ColorCount1 chooses how many bytes form each entry's key. The four cases build the key
        ' from one, two, three or four bytes, each byte after the first scaled by its own stored
        ' multiplier.
        Select Case ColorCount1
            Case IntLiterals.ReadInt32(3188)
                Dim c As Integer
                Dim col As Color
                ' The stored end adjustment and step keep index plus its largest stored offset
                ' inside colorStream.
                For index = IntLiterals.ReadInt32(3196) To colorStream.Length - IntLiterals.ReadInt32(3192) Step IntLiterals.ReadInt32(3220)
                    c = colorStream(index)
                    ' Color.FromArgb takes alpha, red, green and blue. The alpha is a stored
                    ' constant, and the three colour channels come from bytes at stored offsets
                    ' after index.
                    col = Color.FromArgb(IntLiterals.ReadInt32(3200), colorStream(index + IntLiterals.ReadInt32(3204)), colorStream(index + IntLiterals.ReadInt32(3208)), colorStream(index + IntLiterals.ReadInt32(3212)))
                    ' ContainsKey is turned into 1 or 0 and compared with a stored number, which
                    ' decides whether the entry is added. Dictionary.Add throws ArgumentException
                    ' if the key is already present.
                    If If(_overrideColors.ContainsKey(c), 1, 0) = IntLiterals.ReadInt32(3216) Then _overrideColors.Add(c, col)
                Next
            Case IntLiterals.ReadInt32(3188) + 1
                Dim c As Integer
                Dim col As Color
                For index = IntLiterals.ReadInt32(3228) To colorStream.Length - IntLiterals.ReadInt32(3224) Step IntLiterals.ReadInt32(3260)
                    ' The two-byte key is the first byte plus a stored multiplier times a later
                    ' byte.
                    c = colorStream(index) + IntLiterals.ReadInt32(3232) * colorStream(index + IntLiterals.ReadInt32(3236))
                    col = Color.FromArgb(IntLiterals.ReadInt32(3240), colorStream(index + IntLiterals.ReadInt32(3244)), colorStream(index + IntLiterals.ReadInt32(3248)), colorStream(index + IntLiterals.ReadInt32(3252)))
                    If If(_overrideColors.ContainsKey(c), 1, 0) = IntLiterals.ReadInt32(3256) Then _overrideColors.Add(c, col)
                Next
            Case IntLiterals.ReadInt32(3188) + 2
                Dim c As Integer
                Dim col As Color
                For index = IntLiterals.ReadInt32(3268) To colorStream.Length - IntLiterals.ReadInt32(3264) Step IntLiterals.ReadInt32(3308)
                    ' The three-byte key adds a third byte with its own stored multiplier.
                    c = colorStream(index) + IntLiterals.ReadInt32(3272) * colorStream(index + IntLiterals.ReadInt32(3276)) + IntLiterals.ReadInt32(3280) * colorStream(index + IntLiterals.ReadInt32(3284))
                    col = Color.FromArgb(IntLiterals.ReadInt32(3288), colorStream(index + IntLiterals.ReadInt32(3292)), colorStream(index + IntLiterals.ReadInt32(3296)), colorStream(index + IntLiterals.ReadInt32(3300)))
                    If If(_overrideColors.ContainsKey(c), 1, 0) = IntLiterals.ReadInt32(3304) Then _overrideColors.Add(c, col)
                Next
            Case IntLiterals.ReadInt32(3188) + 3
                Dim c As Integer
                Dim col As Color
                For index = IntLiterals.ReadInt32(3316) To colorStream.Length - IntLiterals.ReadInt32(3312) Step IntLiterals.ReadInt32(3364)
                    ' The four-byte key follows the same pattern with a fourth weighted byte.
                    c = colorStream(index) + IntLiterals.ReadInt32(3320) * colorStream(index + IntLiterals.ReadInt32(3324)) + IntLiterals.ReadInt32(3328) * colorStream(index + IntLiterals.ReadInt32(3332)) + IntLiterals.ReadInt32(3336) * colorStream(index + IntLiterals.ReadInt32(3340))
                    col = Color.FromArgb(IntLiterals.ReadInt32(3344), colorStream(index + IntLiterals.ReadInt32(3348)), colorStream(index + IntLiterals.ReadInt32(3352)), colorStream(index + IntLiterals.ReadInt32(3356)))
                    If If(_overrideColors.ContainsKey(c), 1, 0) = IntLiterals.ReadInt32(3360) Then _overrideColors.Add(c, col)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' FramesCount and TrianglesCount set how far the loop reaches. Each pass reads one block of
    ''' Bfsize bytes and decodes it with ComputeConvolution into a new array, which is appended to
    ''' IBf.Triangles.
    ''' </summary>
    Private Sub ReadTriangles(ByRef binStream As FileStream, ByRef IBf As IBFData, ByVal FramesCount As Integer, ByVal IBFLong_lo As Long, ByVal TrianglesCount As Integer)
        ' SizeArray is the last offset of the animation data, measured from IBFLong_lo.
        Dim SizeArray As Long = IBFLong_lo + IntLiterals.ReadInt32(3512) * FramesCount * TrianglesCount - IntLiterals.ReadInt32(3516)
        Dim Bfsize As Int32 = IntLiterals.ReadInt32(3520) * TrianglesCount
        ' If a single block is longer than the whole file, this throws before any seek or read.
        If Bfsize > binStream.Length Then Throw New EndOfStreamException()
        ' The buffer is made once and reused, so every pass overwrites the previous block. Each
        ' entry stays separate because ComputeConvolution returns a new array each time.
        Dim BufferAnim(Bfsize - IntLiterals.ReadInt32(3524) + IntLiterals.ReadInt32(3528) - 1) As Byte
        ' The loop end is clamped to the last byte of the file, as in ReadVertices. The step is
        ' one block, so each pass starts right after the block before it.
        For k = IBFLong_lo To Math.Min(SizeArray, binStream.Length - 1) Step Bfsize
            binStream.Seek(k, CType(IntLiterals.ReadInt32(3532), SeekOrigin))
            binStream.Read(BufferAnim, IntLiterals.ReadInt32(3536), Bfsize)
            ' TrianglesCount goes in as ComputeConvolution's bytes-per-value argument, and a
            ' stored number goes in as its value count.
            IBf.Triangles.Add(ComputeConvolution(BufferAnim, TrianglesCount, IntLiterals.ReadInt32(3540)))
        Next k
    End Sub

End Class
End Namespace
