Imports OpenTK
Imports System.Text

Namespace BraveRia
Public Class Helper
#Region " Encryption "

    Private Shared enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

    ''' <summary>
    ''' Vertex budgets of the display that ValidDataSize checks against, and the cap per entity.
    ''' </summary>
    Private Const MaximumFacets As Integer = 1000000
    Private Const MaximumPoints As Integer = 2000000
    Private Const MaximumLines As Integer = 4000000
    Private Const MaximumEntityVertices As Integer = 1000000

    ''' <summary>
    ''' Returns a two-element array holding the axis-aligned minimum and maximum over every point of
    ''' every box, taken per axis. The X, Y and Z extremes can come from different points. If no
    ''' points are supplied, the result stays inverted, with the minimum at Single.MaxValue and the
    ''' maximum at Single.MinValue, so callers should not treat it as a real box.
    ''' </summary>
    Public Shared Function Bounds(ByVal boundingBoxes As Vector3()()) As Vector3()
        ' Starting at the extreme opposite values means the first point visited replaces both the
        ' minimum and the maximum on every axis.
        Dim minBound As New Vector3(Single.MaxValue)
        Dim maxBound As New Vector3(Single.MinValue)

        Dim b As Integer
        For b = 0 To boundingBoxes.Length - 1
            Dim boundingBox As Vector3() = boundingBoxes(b)
            Dim i As Integer
            For i = 0 To boundingBox.Length - 1
                Dim c As Vector3 = boundingBox(i)

                If c.X > maxBound.X Then
                    maxBound.X = c.X
                End If
                If c.Y > maxBound.Y Then
                    maxBound.Y = c.Y
                End If
                If c.Z > maxBound.Z Then
                    maxBound.Z = c.Z
                End If

                If c.X < minBound.X Then
                    minBound.X = c.X
                End If
                If c.Y < minBound.Y Then
                    minBound.Y = c.Y
                End If
                If c.Z < minBound.Z Then
                    minBound.Z = c.Z
                End If
            Next
        Next

        ' Index 0 is the minimum corner and index 1 the maximum corner, which is the layout
        ' AutoScaleData reads from boundingBox(0) and boundingBox(1).
        Return New Vector3() {minBound, maxBound}
    End Function

    ''' <summary>
    ''' Converts the list to an array so the nested-array overload does all of the work.
    ''' </summary>
    Public Shared Function Bounds(ByVal boundingBoxes As List(Of Vector3())) As Vector3()
        Return Bounds(boundingBoxes.ToArray)
    End Function

    ''' <summary>
    ''' Merges two boxes by treating them as one jagged array, for example {(0,0,0),(1,1,1)} and
    ''' {(-2,0,5),(0,3,0)} give {(-2,0,0),(1,3,5)}.
    ''' </summary>
    Public Shared Function Bounds(ByVal boundingBox1 As Vector3(), ByVal boundingBox2 As Vector3()) As Vector3()
        Return Bounds(New Vector3()() {boundingBox1, boundingBox2})
    End Function

    Public Shared Function AutoScaleData(ByRef data As List(Of Vector3()()), ByRef boundingBox As Vector3()) As Boolean
        ' Uses the defaults: scale up by 1000 when the diagonal is under 1, and scale down by 1000
        ' when it is over 1000.
        Return AutoScaleData(data, boundingBox, 1, 1000, 1000, 1000)
    End Function

    Public Shared Function AutoScaleData(ByRef data As List(Of Vector3()()), ByRef boundingBox As Vector3(), ByVal minSizeBeforeMult1kScaling As Single, ByVal maxSizeBeforeDiv1kScaling As Single) As Boolean
        Return AutoScaleData(data, boundingBox, minSizeBeforeMult1kScaling, maxSizeBeforeDiv1kScaling, 1000.0F, 1000.0F)
    End Function

    ''' <summary>
    ''' Rescales every point and the bounding box by one factor when the box diagonal is too small
    ''' or too large. Only one branch can run per call, and data in between is left untouched. The
    ''' arrays are changed in place, so anything else holding them sees the new values.
    ''' </summary>
    Public Shared Function AutoScaleData(ByRef data As List(Of Vector3()()), ByRef boundingBox As Vector3(), ByVal minSizeBeforeMultScaling As Single, ByVal maxSizeBeforeDivScaling As Single, ByVal multScalingFactor As Single, ByVal divScalingFactor As Single) As Boolean
        Dim dataHasOpenGLCoords As Boolean = False

        ' The diagonal is the distance between the two corners. For example, (0,0,0) to
        ' (0.3,0.4,0) has length 0.5, which is under 1, so it becomes (0,0,0) to (300,400,0).
        If (boundingBox(0) - boundingBox(1)).Length < minSizeBeforeMultScaling Then

            Dim i As Integer
            For i = 0 To data.Count - 1
                Dim j As Integer
                For j = 0 To data(i).Length - 1
                    Dim k As Integer
                    For k = 0 To data(i)(j).Length - 1
                        ' Vector3 is a structure, so the compound assignment writes the scaled
                        ' copy back into the array slot rather than into a temporary.
                        data(i)(j)(k) *= multScalingFactor
                    Next
                Next
            Next

            dataHasOpenGLCoords = True

            ' The box is scaled by the same factor so that it keeps enclosing the scaled data
            ' without being recomputed.
            boundingBox(0) *= multScalingFactor
            boundingBox(1) *= multScalingFactor

        ElseIf (boundingBox(0) - boundingBox(1)).Length > maxSizeBeforeDivScaling Then

            Dim i As Integer
            For i = 0 To data.Count - 1
                Dim j As Integer
                For j = 0 To data(i).Length - 1
                    Dim k As Integer
                    For k = 0 To data(i)(j).Length - 1
                        ' With the defaults, a diagonal of 5000 triggers this branch, and a corner
                        ' at (4000,3000,0) becomes (4,3,0).
                        data(i)(j)(k) /= divScalingFactor
                    Next
                Next
            Next

            dataHasOpenGLCoords = True

            boundingBox(0) /= divScalingFactor
            boundingBox(1) /= divScalingFactor

        End If

        ' True only when one of the two scaling branches ran. It is false when the diagonal lies
        ' within the two limits.
        Return dataHasOpenGLCoords
    End Function

    Public Shared Function Vector3ToString(ByVal vector As Vector3) As String

        ' Each component uses the current culture's default formatting, uppercased so that casing
        ' is uniform, for example NaN renders as NAN. The pipe separator keeps the components
        ' apart even where the culture uses a comma as its decimal mark.
        Return vector.X.ToString.ToUpperInvariant + "|"c + vector.Y.ToString.ToUpperInvariant + "|"c + vector.Z.ToString.ToUpperInvariant

    End Function


    ''' <summary>
    ''' Packs the four bytes of the index, in BitConverter's machine byte order, followed by the
    ''' red, green and blue bytes into a seven-character string. Each byte becomes one character
    ''' through Chr.
    ''' </summary>
    Public Shared Function IndexedColor(ByVal index As Integer, ByVal color As Color) As String

        Dim idxBytes As Byte() = BitConverter.GetBytes(index)
        Dim clrBytes As Byte() = {color.R, color.G, color.B}

        Dim stringBuilder As New StringBuilder

        Dim i As Integer
        For i = 0 To idxBytes.Length - 1
            stringBuilder.Append(Chr(idxBytes(i)))
        Next
        For i = 0 To clrBytes.Length - 1
            stringBuilder.Append(Chr(clrBytes(i)))
        Next

        Return stringBuilder.ToString
    End Function

    ''' <summary>
    ''' Keeps only the first precision bytes of the index, so precision must be 0 to 4, or indexing
    ''' idxBytes fails. With little-endian byte order, an index below 256 fits in one byte, and
    ''' precision 1 then gives a four-character string.
    ''' </summary>
    Public Shared Function IndexedColor(ByVal index As Integer, ByVal color As Color, ByVal precision As Integer) As String

        Dim idxBytes As Byte() = BitConverter.GetBytes(index)
        Dim clrBytes As Byte() = {color.R, color.G, color.B}

        Dim stringBuilder As New StringBuilder

        Dim i As Integer
        For i = 0 To precision - 1
            stringBuilder.Append(Chr(idxBytes(i)))
        Next
        For i = 0 To clrBytes.Length - 1
            stringBuilder.Append(Chr(clrBytes(i)))
        Next

        Return stringBuilder.ToString
    End Function

    Public Shared Function ColorToARGB(ByVal color As Color) As String
        ' Hex gives uppercase digits without leading zeros, so each channel is padded to two
        ' digits. For example, A=255, R=0, G=128, B=10 gives FF00800A.
        Return (Hex(color.A).PadLeft(2, "0"c) + Hex(color.R).PadLeft(2, "0"c) + Hex(color.G).PadLeft(2, "0"c) + Hex(color.B).PadLeft(2, "0"c))
    End Function

    ''' <summary>
    ''' Sums the lengths of all entities and compares the total with the display budgets. The three
    ''' ByRef flags are set to say which primitive kinds may still be drawn. The function returns
    ''' True only when entities had to be truncated. The flags are reset to True first, so a Nothing
    ''' list or a small total leaves everything allowed.
    ''' </summary>
    Public Shared Function ValidDataSize(ByRef Data As List(Of Vector3()()), ByRef allowFacets As Boolean, ByRef allowLines As Boolean, ByRef allowPoints As Boolean) As Boolean

        allowFacets = True
        allowLines = True
        allowPoints = True

        Dim ShrinkingOrReplacementRequired As Boolean = False

        If Data IsNot Nothing Then
            ' Int64 keeps the running total from overflowing, however many entities there are.
            Dim VertexCount As Int64 = 0
            Dim i As Integer
            For i = 0 To Data.Count - 1
                VertexCount += Data(i).Length
            Next

            ' The tiers are checked from the largest budget down. Up to 1,000,000 nothing changes.
            ' Above 4,000,000 entities are truncated and only facets stay on. Above 2,000,000
            ' lines are turned off. Otherwise points are turned off. For example, 3,000,000
            ' disables lines, and 1,500,000 disables points.
            If VertexCount > MaximumFacets Then

                If VertexCount > MaximumLines Then

                    ' Entity indexes from the shortest entity to the longest. Entities longer than
                    ' the cap are cut to it, keeping their first elements, until the data fits.
                    Dim lengths As Integer() = Data.Select(Function(entity) entity.Length).ToArray()
                    ' IndexToContentsLength lists entity indexes in ascending length, which is the
                    ' order the truncation loop visits them.
                    Dim IndexToContentsLength As List(Of Integer) = Enumerable.Range(0, lengths.Length).OrderBy(Function(k) lengths(k)).ToList()
                    Dim consumedIndices As Integer = 0
                    ' The loop always runs at least once, which is safe because this branch needs
                    ' more than 4,000,000 in total, so Data is not empty. It stops once the total
                    ' fits or every entity has been visited, so the total can still exceed the
                    ' budget afterwards.
                    Do
                        Dim entityLength As Integer = Data(IndexToContentsLength(consumedIndices)).Length
                        If entityLength > MaximumEntityVertices Then
                            ' ReDim Preserve replaces the entity array inside the list with one of
                            ' exactly MaximumEntityVertices elements. The subtraction below keeps
                            ' VertexCount consistent with the new length.
                            ReDim Preserve Data(IndexToContentsLength(consumedIndices))(MaximumEntityVertices - 1)
                            VertexCount -= entityLength - MaximumEntityVertices
                        End If

                        consumedIndices += 1
                    Loop While VertexCount > MaximumLines AndAlso consumedIndices < Data.Count

                    ' Truncation always comes with disabling lines and points, so only facets
                    ' remain allowed in this tier.
                    ShrinkingOrReplacementRequired = True
                    allowLines = False
                    allowPoints = False

                ElseIf VertexCount > MaximumPoints Then

                    'Replace lines by points
                    allowLines = False
                    allowPoints = True

                Else

                    ' Between 1,000,000 and 2,000,000 facets and lines stay allowed, and only
                    ' points are disabled.
                    allowPoints = False

                End If

            End If

        End If

        ' False covers both the untouched case and the lines-to-points replacement. Callers must
        ' read the ByRef flags to tell those two apart.
        Return ShrinkingOrReplacementRequired

    End Function

    ''' <summary>
    ''' Decrypts a string made by the Boolean Encrypt overload and reports whether a Boolean could
    ''' be read back. An empty key or input, any exception, or a plaintext that contains both marker
    ''' letters or neither gives False. In those cases decryptedBoolean is left unchanged.
    ''' </summary>
    Public Shared Function Decrypts(ByVal key As String, ByVal encryptedString As String, ByRef decryptedBoolean As Boolean) As Boolean
        Dim couldBeDecrypted As Boolean = False

        If key <> "" AndAlso encryptedString <> "" Then
            Try
                Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
                ' The key and IV must be derived exactly as Encrypt derives them. A different key
                ' or key size makes decryption throw or produce unusable text.
                des.Key = GenerateKey(key, des.KeySize \ 8)
                des.IV = GenerateKey("", des.BlockSize \ 8)

                ' Decrypt can throw FormatException for text that is not Base64, and
                ' CryptographicException when the padding does not check out. Both are caught
                ' below.
                Dim plaintext As String = Decrypt(encryptedString, des)
                ' Encrypt marks True with 't' and no 'f' anywhere in its text, False the other way round.
                If plaintext.Contains("t"c) AndAlso Not plaintext.Contains("f"c) Then
                    couldBeDecrypted = True
                    decryptedBoolean = True
                ElseIf plaintext.Contains("f"c) AndAlso Not plaintext.Contains("t"c) Then
                    couldBeDecrypted = True
                    decryptedBoolean = False
                Else
                    couldBeDecrypted = False
                End If

            Catch ex As System.Security.Cryptography.CryptographicException
                couldBeDecrypted = False
            Catch ex As Exception
                ' Every other exception is also turned into a False result, so no call to Decrypts
                ' throws.
                couldBeDecrypted = False
            End Try
        Else
            couldBeDecrypted = False
        End If

        Return couldBeDecrypted
    End Function

    ''' <summary>
    ''' Same decryption path as the Boolean overload, but the plaintext must parse as an Integer. If
    ''' it does not parse, the output is set to 0. After an exception, the output is left unchanged.
    ''' </summary>
    Public Shared Function Decrypts(ByVal key As String, ByVal encryptedString As String, ByRef decryptedInteger As Integer) As Boolean
        Dim couldBeDecrypted As Boolean = False

        If key <> "" AndAlso encryptedString <> "" Then
            Try
                Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
                des.Key = GenerateKey(key, des.KeySize \ 8)
                des.IV = GenerateKey("", des.BlockSize \ 8)

                Dim plaintext As String = Decrypt(encryptedString, des)
                Dim plainval As Integer
                ' The plaintext is lowercased to match Encrypt, which lowercases before
                ' encrypting. Parsing uses the current culture, so the text round-trips only under
                ' the culture that wrote it.
                If Integer.TryParse(plaintext.ToLowerInvariant, plainval) Then
                    decryptedInteger = plainval
                    couldBeDecrypted = True
                Else
                    decryptedInteger = 0
                    couldBeDecrypted = False
                End If

            Catch ex As System.Security.Cryptography.CryptographicException
                couldBeDecrypted = False
            Catch ex As Exception
                couldBeDecrypted = False
            End Try
        Else
            couldBeDecrypted = False
        End If

        Return couldBeDecrypted
    End Function

    ''' <summary>
    ''' Long variant of the same pattern. On a parse failure it writes 0, and after an exception it
    ''' leaves the output unchanged.
    ''' </summary>
    Public Shared Function Decrypts(ByVal key As String, ByVal encryptedString As String, ByRef decryptedLong As Long) As Boolean
        Dim couldBeDecrypted As Boolean = False

        If key <> "" AndAlso encryptedString <> "" Then
            Try
                Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
                des.Key = GenerateKey(key, des.KeySize \ 8)
                des.IV = GenerateKey("", des.BlockSize \ 8)

                Dim plaintext As String = Decrypt(encryptedString, des)
                Dim plainval As Long
                If Long.TryParse(plaintext.ToLowerInvariant, plainval) Then
                    decryptedLong = plainval
                    couldBeDecrypted = True
                Else
                    decryptedLong = 0
                    couldBeDecrypted = False
                End If

            Catch ex As System.Security.Cryptography.CryptographicException
                couldBeDecrypted = False
            Catch ex As Exception
                couldBeDecrypted = False
            End Try
        Else
            couldBeDecrypted = False
        End If

        Return couldBeDecrypted
    End Function

    ''' <summary>
    ''' Single variant. The text comes from Single.ToString in Encrypt, so culture-specific decimal
    ''' separators must match between the encrypting and decrypting sides.
    ''' </summary>
    Public Shared Function Decrypts(ByVal key As String, ByVal encryptedString As String, ByRef decryptedFloat As Single) As Boolean
        Dim couldBeDecrypted As Boolean = False

        If key <> "" AndAlso encryptedString <> "" Then
            Try
                Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
                des.Key = GenerateKey(key, des.KeySize \ 8)
                des.IV = GenerateKey("", des.BlockSize \ 8)

                Dim plaintext As String = Decrypt(encryptedString, des)
                Dim plainval As Single
                If Single.TryParse(plaintext.ToLowerInvariant, plainval) Then
                    decryptedFloat = plainval
                    couldBeDecrypted = True
                Else
                    decryptedFloat = 0.0F
                    couldBeDecrypted = False
                End If

            Catch ex As System.Security.Cryptography.CryptographicException
                couldBeDecrypted = False
            Catch ex As Exception
                couldBeDecrypted = False
            End Try
        Else
            couldBeDecrypted = False
        End If

        Return couldBeDecrypted
    End Function

    ''' <summary>
    ''' Double variant, with the same culture dependency and the same failure behaviour as the other
    ''' numeric overloads.
    ''' </summary>
    Public Shared Function Decrypts(ByVal key As String, ByVal encryptedString As String, ByRef decryptedReal As Double) As Boolean
        Dim couldBeDecrypted As Boolean = False

        If key <> "" AndAlso encryptedString <> "" Then
            Try
                Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
                des.Key = GenerateKey(key, des.KeySize \ 8)
                des.IV = GenerateKey("", des.BlockSize \ 8)

                Dim plaintext As String = Decrypt(encryptedString, des)
                Dim plainval As Double
                If Double.TryParse(plaintext.ToLowerInvariant, plainval) Then
                    decryptedReal = plainval
                    couldBeDecrypted = True
                Else
                    decryptedReal = 0.0
                    couldBeDecrypted = False
                End If

            Catch ex As System.Security.Cryptography.CryptographicException
                couldBeDecrypted = False
            Catch ex As Exception
                couldBeDecrypted = False
            End Try
        Else
            couldBeDecrypted = False
        End If

        Return couldBeDecrypted
    End Function

    ''' <summary>
    ''' Encodes a Boolean as 221 random characters that contain the letter for the value and never
    ''' the letter for the opposite value, then encrypts them. Two calls with the same key and value
    ''' therefore give different ciphertexts.
    ''' </summary>
    Public Shared Function Encrypt(ByVal key As String, ByVal bool As Boolean) As String
        Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
        des.Key = GenerateKey(key, des.KeySize \ 8)
        des.IV = GenerateKey("", des.BlockSize \ 8)

        ' Randomly populate the array.
        Dim rnd As New Random(CInt(Now.Ticks Mod Integer.MaxValue))
        ' The array has 221 elements because Visual Basic array bounds are inclusive.
        Dim items(220) As Byte
        For i As Integer = 0 To 220
            ' Random.Next excludes its upper bound, so the codes fall in 33 to 249 and never
            ' include control characters or spaces.
            items(i) = CByte(rnd.Next(33, 250))
        Next i

        Dim plaintext As String = ""
        Dim firstChar As String, lastChar As String
        If bool Then
            firstChar = "t"c
            lastChar = "f"c
        Else
            firstChar = "f"c
            lastChar = "t"c
        End If

        For i As Integer = 0 To items.Length - 1
            ' Every occurrence of the opposite marker letter is swapped for the value's letter, so
            ' the plaintext can never hold both.
            If CStr(Chr(items(i))) <> lastChar Then
                plaintext += CStr(Chr(items(i)))
            Else
                plaintext += firstChar
            End If
        Next

        If plaintext.Contains(firstChar) = False Then
            ' Mid is one-based and Next(1, 221) gives 1 to 220, so one existing character is
            ' overwritten and the length stays at 221. This step guarantees the marker letter is
            ' present.
            Mid(plaintext, rnd.Next(1, 221), 1) = firstChar
        End If

        Return Encrypt(plaintext, des)
    End Function

    ''' <summary>
    ''' Numeric overloads encrypt the lowercased culture-formatted text of the value, which the
    ''' matching Decrypts overload parses back.
    ''' </summary>
    Public Shared Function Encrypt(ByVal key As String, ByVal value As Double) As String
        Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
        des.Key = GenerateKey(key, des.KeySize \ 8)
        des.IV = GenerateKey("", des.BlockSize \ 8)

        Dim plaintext As String = value.ToString.ToLowerInvariant

        Return Encrypt(plaintext, des)
    End Function

    Public Shared Function Encrypt(ByVal key As String, ByVal value As Single) As String
        Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
        des.Key = GenerateKey(key, des.KeySize \ 8)
        des.IV = GenerateKey("", des.BlockSize \ 8)

        Dim plaintext As String = value.ToString.ToLowerInvariant

        Return Encrypt(plaintext, des)
    End Function

    Public Shared Function Encrypt(ByVal key As String, ByVal value As Integer) As String
        Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
        des.Key = GenerateKey(key, des.KeySize \ 8)
        des.IV = GenerateKey("", des.BlockSize \ 8)

        Dim plaintext As String = value.ToString.ToLowerInvariant

        Return Encrypt(plaintext, des)
    End Function

    Public Shared Function Encrypt(ByVal key As String, ByVal value As Long) As String
        Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider
        des.Key = GenerateKey(key, des.KeySize \ 8)
        des.IV = GenerateKey("", des.BlockSize \ 8)

        Dim plaintext As String = value.ToString.ToLowerInvariant

        Return Encrypt(plaintext, des)
    End Function

    ''' <summary>
    ''' Hashes the UTF-16 bytes of the password with SHA1 to get 20 bytes, then fits them to the
    ''' requested length. TripleDES asks for 24 key bytes, so ReDim Preserve appends 4 zero bytes.
    ''' Its 8-byte IV uses only the first 8 hash bytes.
    ''' </summary>
    Private Shared Function GenerateKey(ByVal aPassword As String, ByVal desired_length As Integer) As Byte()
        ' Hash the password with SHA1.
        Dim sha1 As New Security.Cryptography.SHA1CryptoServiceProvider

        ' Convert the password into bytes.
        Dim password_bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(aPassword)

        ' Hash the password.
        Dim password_hash() As Byte = sha1.ComputeHash(password_bytes)

        ' ReDim Preserve both truncates and extends, so any desired_length works, and extra bytes
        ' are zero.
        ReDim Preserve password_hash(0 To desired_length - 1)

        Return password_hash
    End Function

    ''' <summary>
    ''' Encrypts the UTF-16 bytes of the text through a write-mode CryptoStream into memory and
    ''' returns the result as Base64, so it can be stored as plain text.
    ''' </summary>
    Private Shared Function Encrypt(ByVal plaintext As String, _
        ByRef des As Security.Cryptography.TripleDESCryptoServiceProvider) As String

        ' Convert the plaintext string into a byte array.
        Dim plaintext_bytes() As Byte = _
            System.Text.Encoding.Unicode.GetBytes(plaintext)

        ' Create the stream.
        Dim ms As New System.IO.MemoryStream
        ' Create the encoder to write to the stream.
        Dim encStream As New Security.Cryptography.CryptoStream(ms, _
            des.CreateEncryptor(), Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        encStream.Write(plaintext_bytes, 0, plaintext_bytes.Length)
        ' FlushFinalBlock pads and writes the last block. Without it, the final block would be
        ' missing from the MemoryStream and decryption would fail.
        encStream.FlushFinalBlock()

        ' Convert the encrypted stream to a printable string.
        Return Convert.ToBase64String(ms.ToArray)
    End Function

    ''' <summary>
    ''' Mirrors Encrypt: Base64 back to bytes, a decrypting CryptoStream into memory, then UTF-16
    ''' bytes back to text.
    ''' </summary>
    Private Shared Function Decrypt(ByVal encryptedtext As String, _
        ByRef des As Security.Cryptography.TripleDESCryptoServiceProvider) As String

        ' Convert the encrypted text string into a byte array.
        Dim encryptedtext_bytes() As Byte = Convert.FromBase64String(encryptedtext)

        ' Create the stream.
        Dim ms As New System.IO.MemoryStream
        ' Create the decoder to write to the stream.
        Dim decStream As New Security.Cryptography.CryptoStream(ms, _
            des.CreateDecryptor(), Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        decStream.Write(encryptedtext_bytes, 0, encryptedtext_bytes.Length)
        ' Padding is checked here. With a wrong key this commonly throws CryptographicException,
        ' which every Decrypts overload catches.
        decStream.FlushFinalBlock()

        ' Convert the plaintext stream to a string.
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function

    ''' <summary>
    ''' Builds a random string of numberOfCharacters characters. The first character is always a
    ''' digit or lowercase letter. The rest come from the full enabled alphabet. A count of zero or
    ''' less still yields one character, because the first character is appended outside the loop.
    ''' </summary>
    Public Shared Function GenerateRandomKey(ByVal numberOfCharacters As Integer, ByVal includeNonAlphanumeric As Boolean, ByVal includeAlphaNumerics As Boolean) As String
        Dim CharacterIndexToCharacter As New Dictionary(Of Integer, String)

        Dim IndexCounter As Integer = 0
        Dim ASCIIValue As Integer = 0

        ' Digits take indexes 0 to 9 and lowercase letters take 10 to 35. These two sets are
        ' always present.
        For ASCIIValue = 48 To 57
            CharacterIndexToCharacter.Add(IndexCounter, Chr(ASCIIValue))
            IndexCounter += 1
        Next ASCIIValue
        For ASCIIValue = 97 To 122
            CharacterIndexToCharacter.Add(IndexCounter, Chr(ASCIIValue))
            IndexCounter += 1
        Next ASCIIValue

        ' LastDigitOrLowercaseIndex is 35, which limits the first character to the 36
        ' always-present symbols.
        Dim LastDigitOrLowercaseIndex As Integer = IndexCounter - 1

        If includeAlphaNumerics Then
            ' With includeAlphaNumerics, uppercase letters take indexes 36 to 61. With both flags,
            ' the 32 punctuation characters follow, giving 94 symbols at indexes 0 to 93.
            For ASCIIValue = 65 To 90
                CharacterIndexToCharacter.Add(IndexCounter, Chr(ASCIIValue))
                IndexCounter += 1
            Next ASCIIValue
        End If

        If includeNonAlphanumeric Then
            For ASCIIValue = 33 To 47
                CharacterIndexToCharacter.Add(IndexCounter, Chr(ASCIIValue))
                IndexCounter += 1
            Next ASCIIValue
            For ASCIIValue = 58 To 64
                CharacterIndexToCharacter.Add(IndexCounter, Chr(ASCIIValue))
                IndexCounter += 1
            Next ASCIIValue
            For ASCIIValue = 91 To 96
                CharacterIndexToCharacter.Add(IndexCounter, Chr(ASCIIValue))
                IndexCounter += 1
            Next ASCIIValue
            For ASCIIValue = 123 To 126
                CharacterIndexToCharacter.Add(IndexCounter, Chr(ASCIIValue))
                IndexCounter += 1
            Next ASCIIValue
        End If

        Dim LastCharacterIndex As Integer = IndexCounter - 1

        ' IndexCounter is reused here as the chosen dictionary key for the first character.
        IndexCounter = SecureNext(0, LastDigitOrLowercaseIndex)


        Dim stringBuilder As New StringBuilder

        stringBuilder.Append(CharacterIndexToCharacter(IndexCounter))

        ' The loop runs numberOfCharacters minus one times, because one character is already in
        ' the builder.
        For i As Integer = 0 To numberOfCharacters - 2
            ASCIIValue = SecureNext(0, LastCharacterIndex)
            stringBuilder.Append(CharacterIndexToCharacter(ASCIIValue))
        Next i

        Return stringBuilder.ToString
    End Function

    ''' <summary>
    ''' Returns a value from minValue to maxValue, with both bounds included, using four bytes from
    ''' the cryptographic random generator. If the range is empty or reversed, minValue is returned
    ''' without drawing.
    ''' </summary>
    Private Shared Function SecureNext(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If maxValue <= minValue Then Return minValue
        Dim buffer(3) As Byte
        Using rng As New Security.Cryptography.RNGCryptoServiceProvider
            rng.GetBytes(buffer)
        End Using
        ' Both bounds can be drawn.
        Dim range As Long = CLng(maxValue) - minValue + 1
        ' The range is computed as a Long so that it cannot overflow for wide bounds. For example,
        ' SecureNext(0, 93) gives range 94, and the unsigned value modulo 94 falls in 0 to 93.
        Return CInt(minValue + (BitConverter.ToUInt32(buffer, 0) Mod range))
    End Function


#End Region

End Class
End Namespace
